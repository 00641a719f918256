''' <summary>
''' The intrusion area status widget's selection: site, panel and text mode.
''' </summary>
Friend Class AreaStatusViewModel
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
    Property TextMode As Boolean
        Get
            Return _textMode
        End Get
        Set(value As Boolean)
            _textMode = value
            OnPropertyChanged("TextMode")
        End Set
    End Property
    Private _textMode As Boolean
End Class
