' Shows the status of an IOCB output device that is bound through DataContext, and gives menu
' actions to toggle or pulse it. The constructor hooks the control into the base class and into
' the IOCBOutput default-image preference. Loaded then shows or hides the Toggle and Pulse menu
' items based on the current principal's roles, and records the device's starting status.
' PropertyHasChanged compares each new Status with that recorded value and plays the alarm sound
' when the status moves into Alarm. Visibility switches the base refresh timer on and off, and
' Unloaded detaches the device's PropertyChanged handler.
Imports System.ComponentModel
Imports System.Timers
Imports System.Threading
Imports System.Windows
Imports Valvivio.ResourceTools.LocalizationExtension

''' <summary>
''' Interaction logic for IOCBOutputStatus.xaml
''' </summary>
Partial Public Class IOCBOutputStatus
    Inherits AuroraTogglableDeviceStatus

    ''' <summary>
    ''' Holds the last Status seen, so the alarm plays once per move into Alarm and not on every
    ''' repeated Status notification.
    ''' </summary>
    Private oldStatus As [Enum]

    Public Sub New()
        ' This call is required by the designer.
        Call InitializeComponent()
        ' Add any initialization after the InitializeComponent() call.
        Call Initialize(RootElement, DeviceImage)

        ' whenever this item's image preference changes, change it
        AddHandler ApplicationSettings.DefaultDeviceImages.First(Function(x) x.Type = Enums.DeviceType.IOCBOutput).PropertyChanged, AddressOf DefaultImageHasChanged
        ' Applies the IOCBOutput entry's image right away, because the handler above reacts only
        ' to later changes.
        FollowDefaultImage(Enums.DeviceType.IOCBOutput)
    End Sub

    Private Sub IOCBOutputStatus_IsVisibleChanged(sender As Object, e As System.Windows.DependencyPropertyChangedEventArgs) Handles Me.IsVisibleChanged
        ' The refresh timer runs only while the control is visible.
        RefreshTimerEnabled = Me.IsVisible
    End Sub

    Private Sub IOCBOutputStatus_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        UpdatePermissionBindings()
        ' Seeds oldStatus with the current status, so a device that is already in Alarm when
        ' loaded does not sound.
        oldStatus = CType(DataContext, IOCB).Status
    End Sub

    Private Sub UpdatePermissionBindings()
        ' One check covers both menu items: holding either CanArm or CanDisarm shows Toggle and
        ' Pulse together.
        If TryCast(Thread.CurrentPrincipal, ValvivioPrincipal).IsInRole("CanArm") OrElse TryCast(Thread.CurrentPrincipal, ValvivioPrincipal).IsInRole("CanDisarm") Then
            ToggleDeviceMenuItem.Visibility = Visibility.Visible
            PulseMenuItem.Visibility = Visibility.Visible
        Else
            ToggleDeviceMenuItem.Visibility = Visibility.Collapsed
            PulseMenuItem.Visibility = Visibility.Collapsed
        End If
    End Sub

    Private Sub ToggleDevice(sender As Object, e As RoutedEventArgs)
        Try
            CType(DataContext, IOCB).Toggle()
        Catch sec As Security.SecurityException
            Dim caption As String = CType(GetResource("Toggle"), String)
            Dim message As String = String.Format(GetResource("NoPermission"), caption)
            MessageBox.Show(message, caption, MessageBoxButton.OK, MessageBoxImage.Error)
        Catch ex As Exception
            Dim message As String = CType(GetResource("ToggleDeviceError"), String)
            ' The log entry is "Toggle Error", the exception text and the stack trace, with {1}
            ' reused as the newline between each part.
            ErrorManagement.LogError(String.Format("{0}{1}{2}{1}{3}", "Toggle Error", Environment.NewLine, ex.ToString, ex.StackTrace))
            MessageBox.Show(message, CType(GetResource("Toggle"), String), MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub

    Private Sub Pulse(sender As Object, e As RoutedEventArgs)
        Try
            CType(DataContext, IOCB).Pulse()
        Catch sec As Security.SecurityException
            Dim caption As String = CType(GetResource("Pulse"), String)
            Dim message As String = String.Format(GetResource("NoPermission"), caption)
            MessageBox.Show(message, caption, MessageBoxButton.OK, MessageBoxImage.Error)
        Catch ex As Exception
            ' Here any other failure is shown with the full exception text and is not logged.
            MessageBox.Show(ex.ToString, CType(GetResource("Pulse"), String), MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub

    Protected Overrides Sub PropertyHasChanged(ByVal sender As Object, ByVal e As System.ComponentModel.PropertyChangedEventArgs)
        Select Case e.PropertyName
            Case "Status"
                ' Equals on the boxed enums compares both type and value, so a repeated
                ' notification of the same status does nothing.
                If Not Equals(CType(DataContext, IOCB).Status, oldStatus) Then
                    If Equals(CType(DataContext, IOCB).Status, Enums.DeviceStatus.Alarm) Then
                        ' Background mode returns at once, so playback does not block the UI
                        ' thread.
                        My.Computer.Audio.Play(My.Resources.AuroraResources.alarm, AudioPlayMode.Background)
                    End If
                    oldStatus = CType(DataContext, IOCB).Status
                End If
        End Select
    End Sub

    Private Sub IOCBOutputStatus_Unloaded(sender As Object, e As System.Windows.RoutedEventArgs) Handles Me.Unloaded
        ' Detaches from the device so it no longer calls into this control after it unloads.
        RemoveHandler CType(DataContext, IOCB).PropertyChanged, AddressOf PropertyHasChanged
    End Sub

End Class
