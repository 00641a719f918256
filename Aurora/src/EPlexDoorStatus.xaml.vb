' Code-behind for a WPF status control bound to an EPlexDoor: it plays lock, unlock and alarm
' sounds when the door's ArmedStatus or Status changes, and it serves the door's context-menu
' commands. Most commands pair a CanExecute handler with an Executed handler. The CanExecute
' handler enables the command only when the sender's DataContext is a TogglableDevice whose
' ArmedStatus is not Unknown, and some also require roles of the current thread principal. The
' Executed handler calls the matching door method and turns a SecurityException into a
' NoPermission message and any other exception into a localized failure message. Loaded snapshots
' the statuses that PropertyHasChanged compares against, and the date picker handlers supply the
' time that the timed unlock reads.
Imports System.Windows.Input
Imports Valvivio.Enums

Partial Public Class EPlexDoorStatus
    Inherits AuroraTogglableDeviceStatus

    ''' <summary>
    ''' Written only by UnlockUntil_SelectionChanged and read only by TimedUnlockCommand_Executed;
    ''' until a selection arrives it holds the DateTime default, DateTime.MinValue.
    ''' </summary>
    Private unlockUntilValue As DateTime
    ''' <summary>
    ''' Typed as [Enum] so Equals compares boxed enum values; both fields are Nothing until Loaded
    ''' runs, so a change seen before then always counts as a transition.
    ''' </summary>
    Private oldArmedStatus As [Enum]
    Private oldStatus As [Enum]

    ''' <summary>
    ''' Shared, so one RoutedCommand instance serves every EPlexDoorStatus; each has Executed and
    ''' CanExecute handlers below with the same name prefix.
    ''' </summary>
    Public Shared TimedUnlockCommand As New RoutedCommand
    Public Shared IdentifyCommand As New RoutedCommand
    Public Shared PageCommand As New RoutedCommand
    Public Shared SyncCommand As New RoutedCommand
    Public Shared FullProgrammingCommand As New RoutedCommand
    Public Shared SyncClockCommand As New RoutedCommand
    Public Shared PutOutOfServiceCommand As New RoutedCommand
    Public Shared AuditCommand As New RoutedCommand
    Public Shared ToggleCommand As New RoutedCommand
    Public Shared PulseCommand As New RoutedCommand
    Public Shared RevertCommand As New RoutedCommand

#Region "Constructor, Inialization, Focus, and Loading"

    ''' <summary>
    ''' Initialize receives the root element and image before the default-image subscription, which
    ''' uses First and so throws InvalidOperationException if ApplicationSettings has no default
    ''' image of type EplexDoor.
    ''' </summary>
    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        Me.Initialize(RootElement, DeviceImage)

        'Bind the default image to property changed
        AddHandler ApplicationSettings.DefaultDeviceImages.First(Function(defaultImage As DefaultDeviceImage) defaultImage.Type = DeviceType.EplexDoor).PropertyChanged, AddressOf DefaultImageHasChanged
        FollowDefaultImage(DeviceType.EplexDoor)

    End Sub

    ''' <summary>
    ''' Ties RefreshTimerEnabled to visibility, so the flag turns off while the control is hidden
    ''' and back on when it shows again.
    ''' </summary>
    Private Sub EPlexDoorStatus_IsVisibleChanged(sender As Object, e As System.Windows.DependencyPropertyChangedEventArgs) Handles Me.IsVisibleChanged
        RefreshTimerEnabled = IsVisible
    End Sub

    ''' <summary>
    ''' Assumes DataContext is already an EPlexDoor when Loaded fires; the CType calls throw on any
    ''' other type.
    ''' </summary>
    Private Sub EPlexDoorStatus_Loaded(sender As Object, e As System.Windows.RoutedEventArgs) Handles MyBase.Loaded
        'set permissions
        UpdatePermissionBindings()

        ' Snapshots the current statuses so the first later change is compared against real
        ' values, not against Nothing, and existing states make no sound at load.
        oldArmedStatus = (CType(DataContext, EPlexDoor)).ArmedStatus
        oldStatus = (CType(DataContext, EPlexDoor)).Status
    End Sub

    'Property Changed Handler
    Protected Overrides Sub PropertyHasChanged(sender As Object, e As System.ComponentModel.PropertyChangedEventArgs)
        ' Sounds fire only on a transition. For example, with oldArmedStatus Disarmed, a change to
        ' Armed plays DoorLock and stores Armed, so a repeated Armed notification plays nothing.
        Select Case e.PropertyName
            Case "ArmedStatus"
                If Not Equals((CType(DataContext, EPlexDoor)).ArmedStatus, oldArmedStatus) Then
                    If Equals((CType(DataContext, EPlexDoor)).ArmedStatus, ArmedStatus.Armed) Then
                        My.Computer.Audio.Play(My.Resources.AuroraResources.DoorLock, AudioPlayMode.Background)
                    ElseIf Equals((CType(DataContext, EPlexDoor)).ArmedStatus, ArmedStatus.Disarmed) Then
                        My.Computer.Audio.Play(My.Resources.AuroraResources.DoorUnlock, AudioPlayMode.Background)
                    End If
                    ' Updated even when the new value is neither Armed nor Disarmed, so a change
                    ' from Unknown to Armed still counts as a transition and plays the lock sound.
                    oldArmedStatus = (CType(DataContext, EPlexDoor)).ArmedStatus
                End If
            Case "Status"
                If Not Equals((CType(DataContext, EPlexDoor)).Status, oldStatus) Then
                    ' Only a change into Alarm plays a sound; every other change, including one
                    ' out of Alarm, just updates the snapshot.
                    If Equals((CType(DataContext, EPlexDoor)).Status, DeviceStatus.Alarm) Then
                        My.Computer.Audio.Play(My.Resources.AuroraResources.alarm, AudioPlayMode.Background)
                    End If
                    oldStatus = (CType(DataContext, EPlexDoor)).Status
                End If
        End Select
    End Sub

    ''' <summary>
    ''' Sets only menu visibility; the door calls themselves are still checked separately, as the
    ''' SecurityException handlers below show.
    ''' </summary>
    Private Sub UpdatePermissionBindings()
        'this will allow the user to see the sub menu if they can arm or disarm
        If TryCast(System.Threading.Thread.CurrentPrincipal, ValvivioPrincipal).IsInRole("CanArm") OrElse TryCast(System.Threading.Thread.CurrentPrincipal, ValvivioPrincipal).IsInRole("CanDisarm") Then
            ' One role is enough because the menu holds both the Open (unlock) and Closed (lock)
            ' items.
            ToggleDeviceMenuItem.Visibility = Windows.Visibility.Visible
        Else
            ToggleDeviceMenuItem.Visibility = Windows.Visibility.Collapsed
        End If

        'Pulse's visibility comes from its style's DataTrigger on ArmedStatus, which holds no binding expression
        If PulseMenuItem.GetBindingExpression(VisibilityProperty) IsNot Nothing Then PulseMenuItem.GetBindingExpression(VisibilityProperty).UpdateTarget()
    End Sub

#End Region

#Region "Toggle"
    ''' <summary>
    ''' Passes sender and arguments straight to the base class ToggleDevice.
    ''' </summary>
    Private Sub ToggleCommand_Executed(sender As Object, e As ExecutedRoutedEventArgs)
        ToggleDevice(sender, e)
    End Sub
    ''' <summary>
    ''' sender is late-bound to read DataContext; any DataContext that is not a TogglableDevice, or
    ''' an ArmedStatus of Unknown, disables the command.
    ''' </summary>
    Private Sub ToggleCommand_CanExecute(sender As Object, e As CanExecuteRoutedEventArgs)
        Dim device As TogglableDevice = TryCast(sender.DataContext, TogglableDevice)
        If device IsNot Nothing AndAlso Not Equals(device.ArmedStatus, ArmedStatus.Unknown) Then
            e.CanExecute = True
        Else
            e.CanExecute = False
        End If
    End Sub

    ''' <summary>
    ''' The toggle menu's Open item unlocks the door and its Closed item locks it; the door checks
    ''' CanDisarm or CanArm, the roles that show the menu.
    ''' </summary>
    Private Sub UnlockDoor(sender As Object, e As RoutedEventArgs)
        Try
            CType(DataContext, IDoor).Unlock()
        Catch ex As Security.SecurityException
            ' SecurityException is listed before the general Exception clause because VB tests
            ' Catch clauses in order; reversed, a permission failure would show the generic
            ' ToggleDeviceError instead of NoPermission.
            Dim title As String = ResourceTools.LocalizationExtension.GetResource("ToggleDevice", Nothing)
            MessageBox.Show(String.Format(ResourceTools.LocalizationExtension.GetResource("NoPermission", Nothing), title), title, MessageBoxButton.OK, MessageBoxImage.Error)
        Catch ex As Exception
            MessageBox.Show(ResourceTools.LocalizationExtension.GetResource("ToggleDeviceError", Nothing), ResourceTools.LocalizationExtension.GetResource("ToggleDevice", Nothing), MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Mirrors UnlockDoor with Lock, using the same titles and messages.
    ''' </summary>
    Private Sub LockDoor(sender As Object, e As RoutedEventArgs)
        Try
            CType(DataContext, IDoor).Lock()
        Catch ex As Security.SecurityException
            Dim title As String = ResourceTools.LocalizationExtension.GetResource("ToggleDevice", Nothing)
            MessageBox.Show(String.Format(ResourceTools.LocalizationExtension.GetResource("NoPermission", Nothing), title), title, MessageBoxButton.OK, MessageBoxImage.Error)
        Catch ex As Exception
            MessageBox.Show(ResourceTools.LocalizationExtension.GetResource("ToggleDeviceError", Nothing), ResourceTools.LocalizationExtension.GetResource("ToggleDevice", Nothing), MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub
#End Region

#Region "Pulse"
    ''' <summary>
    ''' Pulse is the only command here that also writes a failure to ErrorManagement before showing
    ''' the message.
    ''' </summary>
    Private Sub PulseCommand_Executed(sender As Object, e As ExecutedRoutedEventArgs)
        Try
            CType(DataContext, IDoor).Pulse()
        Catch pulseSecurityException As Security.SecurityException
            Dim title As String = ResourceTools.LocalizationExtension.GetResource("Pulse", Nothing)
            MessageBox.Show(String.Format(ResourceTools.LocalizationExtension.GetResource("NoPermission", Nothing), title), title, MessageBoxButton.OK, MessageBoxImage.Error)
        Catch pulseException As Exception
            Dim message As String = ResourceTools.LocalizationExtension.GetResource("PulseError", Nothing)
            ' Log layout: the text "Pulse Error", a newline, the exception's ToString, a newline,
            ' then its StackTrace.
            ErrorManagement.LogError(String.Format("{0}{1}{2}{1}{3}", "Pulse Error", Environment.NewLine, pulseException.ToString, pulseException.StackTrace))
            MessageBox.Show(message, ResourceTools.LocalizationExtension.GetResource("Pulse", Nothing), MessageBoxButton.OK, MessageBoxImage.Error)
        End Try

    End Sub

    Private Sub PulseCommand_CanExecute(sender As Object, e As CanExecuteRoutedEventArgs)
        Dim device As TogglableDevice = TryCast(sender.DataContext, TogglableDevice)
        If device IsNot Nothing AndAlso Not Equals(device.ArmedStatus, ArmedStatus.Unknown) Then
            e.CanExecute = True
        Else
            e.CanExecute = False
        End If
    End Sub
#End Region

#Region "Revert Device"
    Private Sub RevertCommand_Executed(sender As Object, e As ExecutedRoutedEventArgs)
        RevertDeviceStatus(sender, e)
    End Sub
    ''' <summary>
    ''' Besides a known ArmedStatus, the principal must be in the CanRevertToSchedule role.
    ''' </summary>
    Private Sub RevertCommand_CanExecute(sender As Object, e As CanExecuteRoutedEventArgs)
        Dim device As TogglableDevice = TryCast(sender.DataContext, TogglableDevice)
        If device IsNot Nothing AndAlso Not Equals(device.ArmedStatus, ArmedStatus.Unknown) AndAlso Threading.Thread.CurrentPrincipal.IsInRole("CanRevertToSchedule") Then
            e.CanExecute = True
        Else
            e.CanExecute = False
        End If

    End Sub
#End Region

#Region "Set Unlock Until Time"

    ''' <summary>
    ''' Rebuilds the selected value from the typed text when focus leaves the picker. For example,
    ''' text that DateTime.Parse rejects, or any other exception, sets the value to now plus 5
    ''' minutes, so at 10:00 it becomes 10:05.
    ''' </summary>
    Private Sub UnlockUntil_LostFocus(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Dim spinner As Telerik.Windows.Controls.RadDateTimePicker = TryCast(e.Source, Telerik.Windows.Controls.RadDateTimePicker)

        'Ensure we have the right spinner and something has changed.
        If spinner IsNot Nothing Then
            Try
                spinner.SetValue(Telerik.Windows.Controls.RadDateTimePicker.SelectedValueProperty, DateTime.Parse(spinner.GetValue(Telerik.Windows.Controls.RadDateTimePicker.DateTimeTextProperty)))
            Catch argEx As Exception
                spinner.SetValue(Telerik.Windows.Controls.RadDateTimePicker.SelectedValueProperty, DateTime.Now.AddMinutes(5))
            End Try

        End If

    End Sub

    ''' <summary>
    ''' The only writer of unlockUntilValue; it stores whatever the picker now holds as its selected
    ''' value.
    ''' </summary>
    Private Sub UnlockUntil_SelectionChanged(ByVal sender As Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs)
        Dim spinner As Telerik.Windows.Controls.RadDateTimePicker = DirectCast(e.OriginalSource, Telerik.Windows.Controls.RadDateTimePicker)
        unlockUntilValue = spinner.SelectedValue
    End Sub

    ''' <summary>
    ''' Unlocks until the time taken from the picker. EPlexDoor.TimedUnlock takes minutes, so the
    ''' time is given as the whole minutes from now.
    ''' </summary>
    Private Sub TimedUnlockCommand_Executed(sender As Object, e As ExecutedRoutedEventArgs)
        Try
            ' The minutes are truncated toward zero. For example, a picker value of 10:37:30 with
            ' the time now 10:30:00 gives 7.5 minutes, which is passed as 7. A time 2.5 minutes in
            ' the past is passed as -2.
            CType(DataContext, EPlexDoor).TimedUnlock(CInt(Math.Truncate(unlockUntilValue.Subtract(DateTime.Now).TotalMinutes)))
            ' Closes the menu only after TimedUnlock returns; on either exception the menu stays
            ' open behind the message box.
            RootElementMenu.IsOpen = False
        Catch ex As Security.SecurityException
            Dim title As String = ResourceTools.LocalizationExtension.GetResource("TimedUnlock", Nothing)
            MessageBox.Show(String.Format(ResourceTools.LocalizationExtension.GetResource("NoPermission", Nothing), title), title, MessageBoxButton.OK, MessageBoxImage.Error)
        Catch ex As Exception
            MessageBox.Show(ResourceTools.LocalizationExtension.GetResource("TimedUnlockError", Nothing), ResourceTools.LocalizationExtension.GetResource("TimedUnlock", Nothing), MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub

    Private Sub TimedUnlockCommand_CanExecute(sender As Object, e As CanExecuteRoutedEventArgs)
        Dim device As TogglableDevice = TryCast(sender.DataContext, TogglableDevice)
        ' Needs a known ArmedStatus and the CanTimed role.
        If device IsNot Nothing AndAlso Not Equals(device.ArmedStatus, ArmedStatus.Unknown) AndAlso Threading.Thread.CurrentPrincipal.IsInRole("CanTimed") Then
            e.CanExecute = True
        Else
            e.CanExecute = False
        End If
    End Sub

#End Region

#Region "Unload"
    Private Sub EPlexDoorStatus_Unloaded(sender As Object, e As System.Windows.RoutedEventArgs) Handles MyBase.Unloaded
        ' Detaches PropertyHasChanged from the bound door, so a door that outlives this control
        ' stops calling into it and stops triggering its sounds.
        RemoveHandler CType(DataContext, EPlexDoor).PropertyChanged, AddressOf Me.PropertyHasChanged
    End Sub
#End Region

#Region "Page"
    Private Sub PageCommand_Executed(sender As Object, e As ExecutedRoutedEventArgs)

        Try
            ' Page is called on the door directly, with no confirmation.
            CType(DataContext, EPlexDoor).Page()
        Catch pageSecurityException As Security.SecurityException
            Dim title As String = ResourceTools.LocalizationExtension.GetResource("Page", Nothing)
            MessageBox.Show(String.Format(ResourceTools.LocalizationExtension.GetResource("NoPermission", Nothing), title), title, MessageBoxButton.OK, MessageBoxImage.Error)
        Catch pageException As Exception
            MessageBox.Show(ResourceTools.LocalizationExtension.GetResource("FailedToPage", Nothing), ResourceTools.LocalizationExtension.GetResource("Page", Nothing), MessageBoxButton.OK, MessageBoxImage.Error)
        End Try

    End Sub

    Private Sub PageCommand_CanExecute(sender As Object, e As CanExecuteRoutedEventArgs)
        Dim device As TogglableDevice = TryCast(sender.DataContext, TogglableDevice)
        If device IsNot Nothing AndAlso Not Equals(device.ArmedStatus, ArmedStatus.Unknown) Then
            e.CanExecute = True
        Else
            e.CanExecute = False
        End If
    End Sub
#End Region

#Region "Identify"
    Private Sub IdentifyCommand_Executed(sender As Object, e As ExecutedRoutedEventArgs)
        Try
            ' Identify is on EPlexDoor itself, so this cast is a different type from the
            ' TogglableDevice the CanExecute check accepts.
            CType(DataContext, EPlexDoor).Identify()
        Catch ex As Security.SecurityException
            Dim title As String = ResourceTools.LocalizationExtension.GetResource("Identify", Nothing)
            MessageBox.Show(String.Format(ResourceTools.LocalizationExtension.GetResource("NoPermission", Nothing), title), title, MessageBoxButton.OK, MessageBoxImage.Error)
        Catch ex As Exception
            ' Unlike the other commands, a general failure here shows the exception's own message
            ' rather than a localized one.
            MessageBox.Show(ex.Message, ResourceTools.LocalizationExtension.GetResource("Identify", Nothing), MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub

    Private Sub IdentifyCommand_CanExecute(sender As Object, e As CanExecuteRoutedEventArgs)
        Dim device As TogglableDevice = TryCast(sender.DataContext, TogglableDevice)
        If device IsNot Nothing AndAlso Not Equals(device.ArmedStatus, ArmedStatus.Unknown) Then
            e.CanExecute = True
        Else
            e.CanExecute = False
        End If
    End Sub
#End Region

#Region "Sync"
    Private Sub SyncCommand_Executed(sender As Object, e As ExecutedRoutedEventArgs)
        Try
            ' False selects the ordinary sync; FullProgrammingCommand runs the same method with
            ' True and shares these titles and messages.
            CType(DataContext, EPlexDoor).Sync(False)
        Catch ex As Security.SecurityException
            Dim title As String = ResourceTools.LocalizationExtension.GetResource("Sync", Nothing)
            MessageBox.Show(String.Format(ResourceTools.LocalizationExtension.GetResource("NoPermission", Nothing), title), title, MessageBoxButton.OK, MessageBoxImage.Error)
        Catch ex As Exception
            MessageBox.Show(ResourceTools.LocalizationExtension.GetResource("FailedToSync", Nothing), ResourceTools.LocalizationExtension.GetResource("Sync", Nothing), MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub

    Private Sub SyncCommand_CanExecute(sender As Object, e As CanExecuteRoutedEventArgs)
        Dim device As TogglableDevice = TryCast(sender.DataContext, TogglableDevice)
        ' Besides a known ArmedStatus, the principal needs Master or Administrator; either role is
        ' enough.
        If device IsNot Nothing AndAlso Not Equals(device.ArmedStatus, ArmedStatus.Unknown) AndAlso (Threading.Thread.CurrentPrincipal.IsInRole("Master") OrElse Threading.Thread.CurrentPrincipal.IsInRole("Administrator")) Then
            e.CanExecute = True
        Else
            e.CanExecute = False
        End If
    End Sub

    Private Sub FullProgrammingCommand_Executed(sender As Object, e As ExecutedRoutedEventArgs)
        Try
            CType(DataContext, EPlexDoor).Sync(True)
        Catch ex As Security.SecurityException
            Dim title As String = ResourceTools.LocalizationExtension.GetResource("Sync", Nothing)
            MessageBox.Show(String.Format(ResourceTools.LocalizationExtension.GetResource("NoPermission", Nothing), title), title, MessageBoxButton.OK, MessageBoxImage.Error)
        Catch ex As Exception
            MessageBox.Show(ResourceTools.LocalizationExtension.GetResource("FailedToSync", Nothing), ResourceTools.LocalizationExtension.GetResource("Sync", Nothing), MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub

    Private Sub FullProgrammingCommand_CanExecute(sender As Object, e As CanExecuteRoutedEventArgs)
        Dim device As TogglableDevice = TryCast(sender.DataContext, TogglableDevice)
        ' Same gate as SyncCommand, so both sync variants are always enabled or disabled together.
        If device IsNot Nothing AndAlso Not Equals(device.ArmedStatus, ArmedStatus.Unknown) AndAlso (Threading.Thread.CurrentPrincipal.IsInRole("Master") OrElse Threading.Thread.CurrentPrincipal.IsInRole("Administrator")) Then
            e.CanExecute = True
        Else
            e.CanExecute = False
        End If
    End Sub
#End Region

#Region "SyncClock"
    Private Sub SyncClockCommand_Executed(sender As Object, e As ExecutedRoutedEventArgs)
        Try
            ' Needs only a known ArmedStatus; no role is checked before the call.
            CType(DataContext, EPlexDoor).SyncClock()
        Catch ex As Security.SecurityException
            Dim title As String = ResourceTools.LocalizationExtension.GetResource("SyncClock", Nothing)
            MessageBox.Show(String.Format(ResourceTools.LocalizationExtension.GetResource("NoPermission", Nothing), title), title, MessageBoxButton.OK, MessageBoxImage.Error)
        Catch ex As Exception
            MessageBox.Show(ResourceTools.LocalizationExtension.GetResource("FailedToSyncClock", Nothing), ResourceTools.LocalizationExtension.GetResource("SyncClock", Nothing), MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub

    Private Sub SyncClockCommand_CanExecute(sender As Object, e As CanExecuteRoutedEventArgs)
        Dim device As TogglableDevice = TryCast(sender.DataContext, TogglableDevice)
        If device IsNot Nothing AndAlso Not Equals(device.ArmedStatus, ArmedStatus.Unknown) Then
            e.CanExecute = True
        Else
            e.CanExecute = False
        End If
    End Sub
#End Region

#Region "PutOutOfService"
    Private Sub PutOutOfServiceCommand_Executed(sender As Object, e As ExecutedRoutedEventArgs)
        Try
            ' The door is put out of service only on an explicit Yes; No closes the dialog and
            ' does nothing.
            If MessageBox.Show(ResourceTools.LocalizationExtension.GetResource("ConfirmPutOutOfSerivce", Nothing), ResourceTools.LocalizationExtension.GetResource("PutOutOfService", Nothing), MessageBoxButton.YesNo, MessageBoxImage.Exclamation) = MessageBoxResult.Yes Then
                CType(DataContext, EPlexDoor).PutOutOfService()
            End If
        Catch ex As Security.SecurityException
            Dim title As String = ResourceTools.LocalizationExtension.GetResource("PutOutOfService", Nothing)
            MessageBox.Show(String.Format(ResourceTools.LocalizationExtension.GetResource("NoPermission", Nothing), title), title, MessageBoxButton.OK, MessageBoxImage.Error)
        Catch ex As Exception
            MessageBox.Show(ResourceTools.LocalizationExtension.GetResource("FailedToPutOutOfService", Nothing), ResourceTools.LocalizationExtension.GetResource("PutOutOfService", Nothing), MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub

    Private Sub PutOutOfServiceCommand_CanExecute(sender As Object, e As CanExecuteRoutedEventArgs)
        ' Role-only gate: unlike the other commands it does not look at the DataContext or
        ' ArmedStatus, so it stays enabled while the status is Unknown.
        If Threading.Thread.CurrentPrincipal.IsInRole("Master") OrElse Threading.Thread.CurrentPrincipal.IsInRole("Administrator") Then
            e.CanExecute = True
        Else
            e.CanExecute = False
        End If
    End Sub
#End Region

#Region "Audit"
    Private Sub AuditCommand_Executed(sender As Object, e As ExecutedRoutedEventArgs)
        Try
            'Pre-Process Request
            Dim auditCount As Integer

            ' The command parameter wins whenever it is supplied; the text box is read only when
            ' there is no parameter. A non-numeric parameter or text leaves auditCount at 0.
            If e.Parameter Is Nothing AndAlso Not String.IsNullOrWhiteSpace(AuditNumberTxt.Text) AndAlso IsNumeric(AuditNumberTxt.Text) Then
                ' Implicit String-to-Integer conversion rounds, so "12.6" becomes 13. A value too
                ' large for Integer throws OverflowException, which lands in the general Catch and
                ' shows FailedToRequestTransactions.
                auditCount = AuditNumberTxt.Text
            ElseIf e.Parameter IsNot Nothing AndAlso IsNumeric(e.Parameter) Then
                auditCount = e.Parameter
            End If

            ' Accepted range is 1 to 6000. For example, 250 is sent; 0 from unreadable input, or
            ' 7000, shows BadEPlexTransactionRequestValue and sends nothing.
            If auditCount <= 0 OrElse auditCount > 6000 Then
                MessageBox.Show(ResourceTools.LocalizationExtension.GetResource("BadEPlexTransactionRequestValue", Nothing), ResourceTools.LocalizationExtension.GetResource("Transactions", Nothing), MessageBoxButton.OK, MessageBoxImage.Error, MessageBoxResult.OK)
            Else
                CType(DataContext, EPlexDoor).Audit(auditCount)
            End If

        Catch ex As System.Security.SecurityException
            Dim title As String = ResourceTools.LocalizationExtension.GetResource("Transactions", Nothing)
            MessageBox.Show(String.Format(ResourceTools.LocalizationExtension.GetResource("NoPermission", Nothing), title), title, MessageBoxButton.OK, MessageBoxImage.Error)
        Catch ex As Exception
            MessageBox.Show(ResourceTools.LocalizationExtension.GetResource("FailedToRequestTransactions", Nothing), ResourceTools.LocalizationExtension.GetResource("Transactions", Nothing), MessageBoxButton.OK, MessageBoxImage.Error)
        Finally
            ' Finally closes the menu on every path: success, range rejection and either
            ' exception.
            RootElementMenu.IsOpen = False
        End Try

    End Sub

    Private Sub AuditCommand_CanExecute(sender As Object, e As CanExecuteRoutedEventArgs)
        Dim device As TogglableDevice = TryCast(sender.DataContext, TogglableDevice)
        ' Same gate as the sync commands: a known ArmedStatus plus Master or Administrator.
        If device IsNot Nothing AndAlso Not Equals(device.ArmedStatus, ArmedStatus.Unknown) AndAlso (Threading.Thread.CurrentPrincipal.IsInRole("Master") OrElse Threading.Thread.CurrentPrincipal.IsInRole("Administrator")) Then
            e.CanExecute = True
        Else
            e.CanExecute = False
        End If
    End Sub
#End Region

End Class
