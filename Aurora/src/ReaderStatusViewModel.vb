''' <summary>
''' Holds the site and panel chosen for viewing reader status, plus a text-mode flag, and reports
''' changes through the inherited OnPropertyChanged. Choosing a site clears the panel. Choosing any
''' panel that is not an ICU reloads its children and its reader status before the view is notified.
''' </summary>
Friend Class ReaderStatusViewModel
    Inherits StatusViewModel
    Public Property Title
    Property SelectedSite As Site
        Get
            Return _selectedSite
        End Get
        Set(value As Site)
            _selectedSite = value
            ' Drops the panel chosen under the earlier site, so a second notice for SelectedPanel
            ' follows.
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
            ' Null or ICU values leave the earlier panel in place. Other panel types are refreshed
            ' through Panel itself, with no cast.
            If value IsNot Nothing AndAlso Not TypeOf value Is ICU Then
                _selectedPanel = value
                value.RefreshChildren(True)
                value.RefreshReaderStatus()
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
