''' <summary>
''' Holds the site and panel chosen for viewing auxiliary output status, plus a text-mode flag, and
''' reports changes through the inherited OnPropertyChanged. Choosing a site clears the panel.
''' Choosing an ACU panel reloads its children and its auxiliary output status before the view is
''' notified.
''' </summary>
Friend Class AuxiliaryOutputStatusViewModel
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
            ' Null or non-ACU values leave the earlier panel in place, yet the notice below still
            ' fires.
            If value IsNot Nothing AndAlso TypeOf value Is ACU Then
                _selectedPanel = value
                CType(value, ACU).RefreshChildren(True)
                CType(value, ACU).RefreshAuxiliaryOutputStatus()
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
