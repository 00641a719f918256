''' <summary>
''' The map tile of a camera (AuroraMap places one per device): its image and status, as the other
''' device tiles show them.
''' </summary>
Partial Public Class CameraStatus
    Inherits AuroraDeviceStatus

    Public Sub New()
        InitializeComponent()
        Initialize(RootElement, DeviceImage)

        Dim defaultImage = ApplicationSettings.DefaultDeviceImages.FirstOrDefault(Function(x) x.Type = Enums.DeviceType.Camera)
        If defaultImage IsNot Nothing Then AddHandler defaultImage.PropertyChanged, AddressOf DefaultImageHasChanged
        FollowDefaultImage(Enums.DeviceType.Camera)
    End Sub

    Protected Overrides Sub PropertyHasChanged(sender As Object, e As System.ComponentModel.PropertyChangedEventArgs)
    End Sub

    Private Sub CameraStatus_IsVisibleChanged(sender As Object, e As DependencyPropertyChangedEventArgs) Handles Me.IsVisibleChanged
        ' The refresh timer runs only while the tile is visible.
        RefreshTimerEnabled = IsVisible
    End Sub

End Class
