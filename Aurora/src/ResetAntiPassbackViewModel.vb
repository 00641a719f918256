''' <summary>
''' The reset anti-passback widget's selection: the site.
''' </summary>
Friend Class ResetAntiPassbackViewModel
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
