''' <summary>
''' The wireless door status widget's selection: site, door group (its doors are listed) and text mode.
''' </summary>
Friend Class EPlexDoorStatusViewModel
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
    Property SelectedDoorGroup As DoorGroup
        Get
            Return _selectedDoorGroup
        End Get
        Set(value As DoorGroup)
            _selectedDoorGroup = value
            OnPropertyChanged("SelectedDoorGroup")
        End Set
    End Property
    Private _selectedDoorGroup As DoorGroup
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
