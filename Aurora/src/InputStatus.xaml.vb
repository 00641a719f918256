Imports System.ComponentModel
Imports System.Threading
Imports System.Windows
Imports Valvivio.Enums
Imports Valvivio.ResourceTools

Public Class InputStatus
    ''' <summary>
    ''' Last status seen for the bound Input, kept so that the alarm sound plays only when the
    ''' status changes.
    ''' </summary>
    Private oldStatus As [Enum]

    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        Initialize(RootElement, DeviceImage)

        ' First throws if no DefaultDeviceImages entry has type Input. Otherwise this control
        ' subscribes to that entry's PropertyChanged, so changes to the Input default image reach
        ' DefaultImageHasChanged.
        AddHandler ApplicationSettings.DefaultDeviceImages.First(Function(x) x.Type = DeviceType.Input).PropertyChanged, AddressOf DefaultImageHasChanged
        FollowDefaultImage(DeviceType.Input)

    End Sub

    ''' <summary>
    ''' Shunts the Input bound as DataContext. A missing permission is reported as such; any other
    ''' exception is logged and shown as a generic error.
    ''' </summary>
    Private Sub ToggleDevice(sender As Object, e As RoutedEventArgs)
        Try
            DirectCast(DataContext, Input).Shunt()
        Catch ex As Security.SecurityException
            Dim title As String = CStr(LocalizationExtension.GetResource("Shunt", Nothing))
            ' Formats the localized Shunt title into the NoPermission text and also uses it as the
            ' message box caption.
            MessageBox.Show(String.Format(LocalizationExtension.GetResource("NoPermission", Nothing), title), title, MessageBoxButton.OK, MessageBoxImage.Error)
        Catch ex As Exception
            Dim message As String = CStr(LocalizationExtension.GetResource("ToggleDeviceError", Nothing))
            ' The log entry holds a "Shunt Error" label, then ex.ToString, then the stack trace,
            ' separated by newlines.
            ErrorManagement.LogError(String.Format("{0}{1}{2}{1}{3}", "Shunt Error", Environment.NewLine, ex.ToString, ex.StackTrace))
            MessageBox.Show(message, CStr(LocalizationExtension.GetResource("Shunt", Nothing)), MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub

    Private Sub InputStatus_IsVisibleChanged(sender As Object, e As System.Windows.DependencyPropertyChangedEventArgs) Handles Me.IsVisibleChanged
        ' Turns refresh on while shown and off while hidden.
        RefreshTimerEnabled = IsVisible
    End Sub

    Private Sub InputStatus_Loaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Loaded

        UpdatePermissionBindings()
        ' Taking the status at load means an Input that starts in Alarm does not sound when it is
        ' first shown.
        oldStatus = DirectCast(DataContext, Input).Status

    End Sub

    Private Sub UpdatePermissionBindings()

        ' Shunting is offered to users holding CanArm or CanDisarm. Without either role the menu
        ' item is collapsed and takes no layout space.
        If TryCast(Thread.CurrentPrincipal, ValvivioPrincipal).IsInRole("CanArm") OrElse TryCast(Thread.CurrentPrincipal, ValvivioPrincipal).IsInRole("CanDisarm") Then
            ToggleDeviceMenuItem.Visibility = Visibility.Visible
        Else
            ToggleDeviceMenuItem.Visibility = Visibility.Collapsed
        End If

    End Sub

    Protected Overrides Sub PropertyHasChanged(ByVal sender As Object, ByVal e As System.ComponentModel.PropertyChangedEventArgs)

        Select Case e.PropertyName
            Case "Status"

                ' Ignores Status notifications whose value equals the last one recorded.
                If Not Object.Equals(DirectCast(DataContext, Input).Status, oldStatus) Then

                    ' The sound plays once per change into Alarm, for example Normal→Alarm. A
                    ' change out of Alarm is only recorded.
                    If Object.Equals(DirectCast(DataContext, Input).Status, DeviceStatus.Alarm) Then
                        My.Computer.Audio.Play(My.Resources.AuroraResources.alarm, AudioPlayMode.Background)
                    End If

                    oldStatus = DirectCast(DataContext, Input).Status
                End If
        End Select

    End Sub

    Private Sub InputStatus_Unloaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Unloaded

        ' Unsubscribes from the Input's changes when the control leaves the visual tree.
        RemoveHandler DirectCast(DataContext, Input).PropertyChanged, AddressOf PropertyHasChanged

    End Sub

End Class
