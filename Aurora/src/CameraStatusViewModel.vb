''' <summary>
''' Stores the chosen site and video device with no base class and no change notices.
''' </summary>
Friend Class CameraStatusViewModel
    Public Property Title

    Property SelectedSite As Site
        Get
            Return _selectedSite
        End Get
        Set(value As Site)
            _selectedSite = value

        End Set
    End Property
    Private _selectedSite As Site

    Property SelectedVideoDevice As VideoDevice
        Get
            Return _SelectedVideoDevice
        End Get
        Set(value As VideoDevice)
            ' A null device is ignored, so the last device chosen stays selected.
            If value IsNot Nothing Then
                _SelectedVideoDevice = value
            End If
        End Set
    End Property
    Private _SelectedVideoDevice As VideoDevice
End Class
