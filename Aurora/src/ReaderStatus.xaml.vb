' Status control for a reader device that follows the reader's default image from application
' settings, switches the bound Reader's time zone mode from routed event handlers, and runs its
' refresh timer only while visible.
Imports Valvivio.Enums

Partial Public Class ReaderStatus
    Inherits AuroraTogglableDeviceStatus
    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        Initialize(RootElement, DeviceImage)

        ' Hooks the first reader-type default image so its changes reach DefaultImageHasChanged;
        ' First throws if no such entry exists.
        AddHandler ApplicationSettings.DefaultDeviceImages.First(Function(x) x.Type = Enums.DeviceType.Reader).PropertyChanged, AddressOf DefaultImageHasChanged
        FollowDefaultImage(Enums.DeviceType.Reader)

    End Sub

    Private Sub ModeCardOrKeypad(sender As Object, e As RoutedEventArgs)
        ' DataContext must be a Reader.
        DirectCast(Me.DataContext, Reader).ChangeMode(TimeZoneMode.CardOrKeypad)
    End Sub

    Private Sub CardOnly(sender As Object, e As RoutedEventArgs)
        DirectCast(Me.DataContext, Reader).ChangeMode(TimeZoneMode.CardOnly)
    End Sub

    Private Sub ModeCardAndKeypad(sender As Object, e As RoutedEventArgs)
        DirectCast(Me.DataContext, Reader).ChangeMode(TimeZoneMode.CardAndKeypad)

    End Sub

    Protected Overrides Sub PropertyHasChanged(sender As Object, e As System.ComponentModel.PropertyChangedEventArgs)

    End Sub

    Private Sub ReaderStatus_IsVisibleChanged(sender As Object, e As DependencyPropertyChangedEventArgs) Handles Me.IsVisibleChanged
        ' Stops refreshing while the control is hidden.
        RefreshTimerEnabled = IsVisible
    End Sub
End Class
