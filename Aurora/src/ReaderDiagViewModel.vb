''' <summary>
''' The reader diagnostics widget's selection: site, panel and credential format.
''' </summary>
Friend Class ReaderDiagViewModel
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
    Property SelectedFormat As Enums.CredentialType
        Get
            Return _selectedFormat
        End Get
        Set(value As Enums.CredentialType)
            _selectedFormat = value
            OnPropertyChanged("SelectedFormat")
        End Set
    End Property
    Private _selectedFormat As Enums.CredentialType
End Class
