''' <summary>
''' The time zone (schedule) status widget's selection: site and panel.
''' </summary>
Friend Class TimeZoneStatusViewModel
    Inherits StatusViewModel
    Public Property Title
    Property SelectedSite As Site
        Get
            Return _selectedSite
        End Get
        Set(value As Site)
            _selectedSite = value
            OnPropertyChanged("SelectedSite")
        End Set
    End Property
    Private _selectedSite As Site
    Property SelectedPanel As Panel
        Get
            Return _selectedPanel
        End Get
        Set(value As Panel)
            _selectedPanel = value
            OnPropertyChanged("SelectedPanel")
        End Set
    End Property
    Private _selectedPanel As Panel
End Class
