''' <summary>
''' The panel status widget's (and window's) selection: the site whose panels are listed.
''' </summary>
Friend Class PanelStatusViewModel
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
End Class
