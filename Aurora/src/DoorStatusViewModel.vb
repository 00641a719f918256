''' <summary>
''' The door status widget's selection: site, panel (its doors are listed) and text mode.
''' </summary>
Friend Class DoorStatusViewModel
    Inherits StatusViewModel
    Public Property Title
    Property SelectedSite As Site
        Get
            Return _selectedSite
        End Get
        Set(value As Site)
            _selectedSite = value
            _selectedPanel = Nothing
            OnPropertyChanged("SelectedSite")
            OnPropertyChanged("SelectedPanel")
        End Set
    End Property
    Private _selectedSite As Site
    Property SelectedPanel As Panel
        Get
            Return _selectedPanel
        End Get
        Set(value As Panel)
            ' ICU panels hold no doors, so they keep the previous panel.
            If value IsNot Nothing AndAlso Not TypeOf value Is ICU Then
                _selectedPanel = value
                value.RefreshChildren(True)
            End If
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
