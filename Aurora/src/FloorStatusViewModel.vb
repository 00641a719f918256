''' <summary>
''' The floor status widget's selection: site, elevator bank (its floors are listed) and text mode.
''' </summary>
Friend Class FloorStatusViewModel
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
    Property SelectedBank As Bank
        Get
            Return _selectedBank
        End Get
        Set(value As Bank)
            _selectedBank = value
            OnPropertyChanged("SelectedBank")
        End Set
    End Property
    Private _selectedBank As Bank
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
