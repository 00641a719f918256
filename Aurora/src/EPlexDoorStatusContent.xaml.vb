' Code-behind for a WPF door status panel. Buttons lock, unlock or multi-sync a whole door group,
' and routed commands act on one door. Each command has a CanExecute handler that checks the
' device's ArmedStatus and, for most commands, the current principal's roles; its Executed handler
' casts the DataContext of the element that raised the command and calls one device operation.
' Every action catches SecurityException to show the localized NoPermission message and any other
' exception to show a localized failure message. A DispatcherTimer refreshes the selected group
' once a second while text mode is on, and unloading stops it and disposes the view model. The
' picker and textbox events store values in fields that the timed unlock and audit commands read
' later, so those events must fire before the command runs.
Imports System.ComponentModel
Imports System.Threading
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports Valvivio.Enums
Imports System.Windows.Threading
Imports Valvivio.Rules
Imports ValviVio.BaseClasses.Rules
Imports Valvivio.ResourceTools
Imports Valvivio.ResourceTools.LocalizationExtension

Public Class EPlexDoorStatusContent
    Inherits UserControl

    ''' <summary>
    ''' These are Shared, so every instance of this control uses the same twelve command objects.
    ''' Each one's Executed and CanExecute handlers below follow the naming pattern
    ''' CommandName_Executed and CommandName_CanExecute.
    ''' </summary>
    Public Shared ArmCommand As RoutedCommand = New RoutedCommand()
    Public Shared DisarmCommand As RoutedCommand = New RoutedCommand()
    Public Shared PulseCommand As RoutedCommand = New RoutedCommand()
    Public Shared TimedUnlockCommand As RoutedCommand = New RoutedCommand()
    Public Shared RevertCommand As RoutedCommand = New RoutedCommand()
    Public Shared IdentifyCommand As RoutedCommand = New RoutedCommand()
    Public Shared PageCommand As RoutedCommand = New RoutedCommand()
    Public Shared SyncCommand As RoutedCommand = New RoutedCommand()
    Public Shared FullProgrammingCommand As RoutedCommand = New RoutedCommand()
    Public Shared SyncClockCommand As RoutedCommand = New RoutedCommand()
    Public Shared AuditCommand As RoutedCommand = New RoutedCommand()
    Public Shared PutOutOfServiceCommand As RoutedCommand = New RoutedCommand()
    ''' <summary>
    ''' Written only by UnlockUntil_SelectionChanged when the picker has a value. Until then it
    ''' holds DateTime's default value, and TimedUnlockCommand_Executed reads it as is.
    ''' </summary>
    Private unlockUntilValue As DateTime
    ''' <summary>
    ''' Starts at 0 and changes only on valid textbox input. If no command parameter is given before
    ''' that, AuditCommand_Executed sees 0, which fails its 1 to 6000 range check.
    ''' </summary>
    Private numberOfAudits As Int32

    Private _refreshTimer As DispatcherTimer
    ''' <summary>
    ''' The timer is created on first access, gets the tick handler and a one-second interval, and
    ''' starts at once. So the first access starts it even when the caller goes on to call Stop, as
    ''' the Unloaded and TextMode_Unchecked handlers do.
    ''' </summary>
    Private ReadOnly Property RefreshTimer() As DispatcherTimer
        Get
            If _refreshTimer Is Nothing Then
                _refreshTimer = New DispatcherTimer()

                AddHandler _refreshTimer.Tick, AddressOf RefreshDeviceStatus
                _refreshTimer.Interval = New TimeSpan(0, 0, 1)
                _refreshTimer.Start()
            End If
            Return _refreshTimer
        End Get
    End Property

    Private stylesDictionary As New ResourceDictionary

    ''' <summary>
    ''' DispatcherTimer ticks run on the dispatcher thread, so the view model and doors are touched
    ''' from the UI thread. The handler does nothing unless the DataContext is an
    ''' EPlexDoorStatusViewModel with a selected group. It refreshes the group first and then each
    ''' assigned door's status.
    ''' </summary>
    Private Sub RefreshDeviceStatus(sender As Object, e As EventArgs)
        Dim vm As EPlexDoorStatusViewModel = TryCast(DataContext, EPlexDoorStatusViewModel)
        If vm IsNot Nothing AndAlso vm.SelectedDoorGroup IsNot Nothing Then
            vm.SelectedDoorGroup.Refresh(False)
            For Each door As EPlexDoor In vm.SelectedDoorGroup.AssignedDoors
                door.RefreshStatus()
            Next
        End If
    End Sub

    Private Sub LockAll_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles LockAll.Click
        Try
            ' sender.datacontext is resolved late-bound at run time. The button's context must be
            ' a DoorGroup, or the cast throws and the generic Toggle message is shown. False locks
            ' every door in the group.
            DirectCast(sender.datacontext, DoorGroup).EPlexArmedStatusAll(False)
        Catch ex As Security.SecurityException
            ' NoPermission is used as a format string whose {0} takes the action name. The same
            ' name is also the caption.
            Dim action As String = GetResource("LockAll", Nothing)
            MessageBox.Show(String.Format(GetResource("NoPermission", Nothing), action), action, MessageBoxButton.OK, MessageBoxImage.Error)
        Catch ex As Exception
            MessageBox.Show(GetResource("Toggle", Nothing), GetResource("LockAll", Nothing), MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub

    Private Sub UnlockAll_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles UnlockAll.Click
        Try
            ' Same path as LockAll_Click, but True unlocks every door in the group.
            DirectCast(sender.datacontext, DoorGroup).EPlexArmedStatusAll(True)
        Catch ex As Security.SecurityException
            Dim action As String = GetResource("UnlockAll", Nothing)
            MessageBox.Show(String.Format(GetResource("NoPermission", Nothing), action), action, MessageBoxButton.OK, MessageBoxImage.Error)
        Catch ex As Exception
            MessageBox.Show(GetResource("Toggle", Nothing), GetResource("UnlockAll", Nothing), MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub

    Private Sub Multisync_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles MultiSync.Click
        Try
            ' The default button is No, so only an explicit Yes opens the sync dialog. Any other
            ' answer does nothing.
            If MessageBox.Show(GetResource("EPlexMultiSyncWarning", Nothing), GetResource("MultiSync", Nothing), MessageBoxButton.YesNo, MessageBoxImage.Exclamation, MessageBoxResult.No) = MessageBoxResult.Yes Then
                Dim dialog As New ValvivioDialogWindow
                ' The style dictionary is loaded from the pack URI only on the first confirmed
                ' click for this control instance. Later clicks reuse it.
                If stylesDictionary.Source Is Nothing Then
                    stylesDictionary.Source = New Uri("pack://application:,,,/Resources/ValvivioDialogStyles.xaml")
                End If
                Dim vm As New EPlexSyncViewModel(DirectCast(sender.datacontext, DoorGroup))
                dialog.DataContext = vm

                dialog.Title = GetResource("MultiSync", Nothing).ToString()

                ' The indexer returns Object, and the late-bound assignment needs the key to name
                ' a Style in that dictionary.
                dialog.Style = stylesDictionary("EPlexMultiSyncDialogStyle")
                dialog.MaxWidth = 400
                dialog.MinHeight = 400

                ' ShowDialog blocks this handler until the sync dialog closes. Exceptions raised
                ' while it is open reach the catches below.
                dialog.ShowDialog()
            End If
        Catch ex As Security.SecurityException
            Dim action As String = GetResource("MultiSync", Nothing)
            MessageBox.Show(String.Format(GetResource("NoPermission", Nothing), action), action, MessageBoxButton.OK, MessageBoxImage.Error)
        Catch ex As Exception
            ' Non-permission failures use the SyncAll caption, while a permission failure uses
            ' MultiSync.
            MessageBox.Show(GetResource("FailedToSync", Nothing), GetResource("SyncAll", Nothing), MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Shared by the Arm and Disarm commands. Both call ToggleArmedStatus, so the direction depends
    ''' on the device's current state. Their CanExecute handlers allow Arm only when the device is
    ''' not Armed and Disarm only when it is. Unlike the other handlers, the permission message also
    ''' includes the exception's own message.
    ''' </summary>
    Private Sub ToggleDevice(sender As Object, e As RoutedEventArgs)
        Try
            ' OriginalSource is the element that raised the command. Its DataContext is read
            ' late-bound and must be a TogglableDevice.
            DirectCast(e.OriginalSource.DataContext, TogglableDevice).ToggleArmedStatus()
        Catch ex As Security.SecurityException
            Dim action As String = String.Format("{0} - {1}", GetResource("ToggleDevice", Nothing), ex.Message)
            MessageBox.Show(String.Format(GetResource("NoPermission", Nothing), action), action, MessageBoxButton.OK, MessageBoxImage.Error)
        Catch ex As Exception
            MessageBox.Show(GetResource("CannotToggle", Nothing), GetResource("ToggleDevice", Nothing), MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub

    Private Sub PulseDevice(sender As Object, e As RoutedEventArgs)
        Try
            ' The cast needs the context to implement IDoor, while PulseCommand_CanExecute checks
            ' only for TogglableDevice. A context that passes that check but is not an IDoor falls
            ' into the generic CannotPulse message.
            DirectCast(e.OriginalSource.DataContext, IDoor).Pulse()
        Catch ex As Security.SecurityException
            Dim action As String = GetResource("Pulse", Nothing)
            MessageBox.Show(String.Format(GetResource("NoPermission", Nothing), action), action, MessageBoxButton.OK, MessageBoxImage.Error)
        Catch ex As Exception
            MessageBox.Show(GetResource("CannotPulse", Nothing), GetResource("Pulse", Nothing), MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub

    Private Sub RevertDevice(sender As Object, e As RoutedEventArgs)
        Try
            ' Returns the device to the status its time zone assigns. The permission message
            ' reuses the Toggle resource as its action name.
            DirectCast(e.OriginalSource.DataContext, TogglableDevice).RevertToTimeZoneAssignedStatus()
        Catch ex As Security.SecurityException
            Dim action As String = GetResource("Toggle", Nothing)
            MessageBox.Show(String.Format(GetResource("NoPermission", Nothing), action), action, MessageBoxButton.OK, MessageBoxImage.Error)
        Catch ex As Exception
            MessageBox.Show(GetResource("CannotRevert", Nothing), GetResource("Toggle", Nothing), MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub

    Private Sub ArmCommand_Executed(sender As Object, e As ExecutedRoutedEventArgs)
        ToggleDevice(sender, e)
    End Sub

    Private Sub ArmCommand_CanExecute(sender As System.Object, e As System.Windows.Input.CanExecuteRoutedEventArgs)
        Dim selectedDevice As TogglableDevice = TryCast(e.OriginalSource.DataContext, TogglableDevice)
        ' The shared Equals compares the boxed enum values by value. Example: an Armed device, or
        ' a user without the CanArm role, disables the command; any other status with that role
        ' enables it.
        If selectedDevice IsNot Nothing AndAlso Not Equals(selectedDevice.ArmedStatus, ArmedStatus.Armed) AndAlso Thread.CurrentPrincipal.IsInRole("CanArm") Then
            e.CanExecute = True
        Else
            e.CanExecute = False
        End If
    End Sub

    Private Sub DisarmCommand_Executed(sender As Object, e As ExecutedRoutedEventArgs)
        ToggleDevice(sender, e)
    End Sub

    Private Sub DisarmCommand_CanExecute(sender As System.Object, e As System.Windows.Input.CanExecuteRoutedEventArgs)
        Dim selectedDevice As TogglableDevice = TryCast(e.OriginalSource.DataContext, TogglableDevice)
        ' Disarm is the inverse of Arm: it needs the Armed status and the CanDisarm role.
        If selectedDevice IsNot Nothing AndAlso Equals(selectedDevice.ArmedStatus, ArmedStatus.Armed) AndAlso Thread.CurrentPrincipal.IsInRole("CanDisarm") Then
            e.CanExecute = True
        Else
            e.CanExecute = False
        End If
    End Sub

    Private Sub PulseCommand_Executed(sender As Object, e As ExecutedRoutedEventArgs)
        PulseDevice(sender, e)
    End Sub

    Private Sub PulseCommand_CanExecute(sender As System.Object, e As System.Windows.Input.CanExecuteRoutedEventArgs)
        Dim selectedDevice As TogglableDevice = TryCast(e.OriginalSource.DataContext, TogglableDevice)
        ' Same gate as Arm except that the role is CanPulse.
        If selectedDevice IsNot Nothing AndAlso Not Equals(selectedDevice.ArmedStatus, ArmedStatus.Armed) AndAlso Thread.CurrentPrincipal.IsInRole("CanPulse") Then
            e.CanExecute = True
        Else
            e.CanExecute = False
        End If
    End Sub

    Private Sub RevertCommand_Executed(sender As Object, e As ExecutedRoutedEventArgs)
        RevertDevice(sender, e)
    End Sub

    Private Sub RevertCommand_CanExecute(sender As System.Object, e As System.Windows.Input.CanExecuteRoutedEventArgs)
        Dim selectedDevice As TogglableDevice = TryCast(e.OriginalSource.DataContext, TogglableDevice)
        ' Same gate as Arm except that the role is CanRevertToSchedule.
        If selectedDevice IsNot Nothing AndAlso Not Equals(selectedDevice.ArmedStatus, ArmedStatus.Armed) AndAlso Thread.CurrentPrincipal.IsInRole("CanRevertToSchedule") Then
            e.CanExecute = True
        Else
            e.CanExecute = False
        End If
    End Sub

    ''' <summary>
    ''' Copies the selected value back into the picker's text and stores it for the timed unlock.
    ''' Clearing the selection leaves the previously stored value in place.
    ''' </summary>
    Private Sub UnlockUntil_SelectionChanged(ByVal sender As Object, ByVal e As SelectionChangedEventArgs)
        Dim picker As Telerik.Windows.Controls.RadDateTimePicker = DirectCast(e.OriginalSource, Telerik.Windows.Controls.RadDateTimePicker)
        If picker.SelectedValue.HasValue Then
            picker.DateTimeText = picker.SelectedValue
            unlockUntilValue = picker.SelectedValue
        End If
    End Sub

    ''' <summary>
    ''' Commits typed text when the picker loses focus. Null or unparsable text makes DateTime.Parse
    ''' throw, and the catch sets the selection to five minutes from now instead.
    ''' </summary>
    Private Sub UnlockUntil_LostFocus(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Dim picker As Telerik.Windows.Controls.RadDateTimePicker = TryCast(e.Source, Telerik.Windows.Controls.RadDateTimePicker)
        If picker IsNot Nothing Then
            Try
                picker.SetValue(Telerik.Windows.Controls.RadDateTimePicker.SelectedValueProperty, DateTime.Parse(picker.GetValue(Telerik.Windows.Controls.RadDateTimePicker.DateTimeTextProperty)))
            Catch ex As Exception
                picker.SetValue(Telerik.Windows.Controls.RadDateTimePicker.SelectedValueProperty, DateTime.Now.AddMinutes(5))
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Unlocks until the time taken from the picker. EPlexDoor.TimedUnlock takes minutes, so the
    ''' time is given as the whole minutes from now.
    ''' </summary>
    Private Sub TimedUnlockCommand_Executed(sender As Object, e As ExecutedRoutedEventArgs)
        Try
            ' Example: with unlockUntilValue 10:30:50 and now 10:00:20, the difference is 30.5
            ' minutes and 30 is passed. Truncation goes toward zero, so a time 0.5 minutes in the
            ' past gives 0 and 1.5 minutes in the past gives -1.
            DirectCast(e.OriginalSource.DataContext, EPlexDoor).TimedUnlock(CInt(Math.Truncate(unlockUntilValue.Subtract(DateTime.Now).TotalMinutes)))
        Catch ex As Security.SecurityException
            Dim action As String = GetResource("TimedUnlock", Nothing)
            MessageBox.Show(String.Format(GetResource("NoPermission", Nothing), action), action, MessageBoxButton.OK, MessageBoxImage.Error)
        Catch ex As Exception
            MessageBox.Show(GetResource("CannotTimedUnlock", Nothing), GetResource("TimedUnlock", Nothing), MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub

    Private Sub TimedUnlockCommand_CanExecute(sender As System.Object, e As System.Windows.Input.CanExecuteRoutedEventArgs)
        Dim selectedDevice As TogglableDevice = TryCast(e.OriginalSource.DataContext, TogglableDevice)
        ' Unlike Arm, Pulse and Revert, this allows an Armed device. Only the Unknown status
        ' blocks it, along with a missing CanTimed role.
        If selectedDevice IsNot Nothing AndAlso Not Equals(selectedDevice.ArmedStatus, ArmedStatus.Unknown) AndAlso Thread.CurrentPrincipal.IsInRole("CanTimed") Then
            e.CanExecute = True
        Else
            e.CanExecute = False
        End If
    End Sub

    Private Sub IdentifyCommand_Executed(sender As Object, e As ExecutedRoutedEventArgs)
        Try
            DirectCast(e.OriginalSource.DataContext, EPlexDoor).Identify()
        Catch ex As Security.SecurityException
            Dim action As String = GetResource("Identify", Nothing)
            MessageBox.Show(String.Format(GetResource("NoPermission", Nothing), action), action, MessageBoxButton.OK, MessageBoxImage.Error)
        Catch ex As Exception
            ' Other failures show the exception's own message, not a localized resource.
            MessageBox.Show(ex.Message, GetResource("Identify", Nothing), MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub

    ''' <summary>
    ''' No role check here, as with Page; EPlexDoor.Identify checks none.
    ''' </summary>
    Private Sub IdentifyCommand_CanExecute(sender As System.Object, e As System.Windows.Input.CanExecuteRoutedEventArgs)
        Dim selectedDevice As TogglableDevice = TryCast(e.OriginalSource.DataContext, TogglableDevice)
        ' Only a missing TogglableDevice context or the Unknown status disables this command.
        If selectedDevice IsNot Nothing AndAlso Not Equals(selectedDevice.ArmedStatus, ArmedStatus.Unknown) Then
            e.CanExecute = True
        Else
            e.CanExecute = False
        End If
    End Sub

    Private Sub PageCommand_Executed(sender As Object, e As ExecutedRoutedEventArgs)
        Try
            DirectCast(e.OriginalSource.DataContext, EPlexDoor).Page()
        Catch ex As Security.SecurityException
            Dim action As String = GetResource("Page", Nothing)
            MessageBox.Show(String.Format(GetResource("NoPermission", Nothing), action), action, MessageBoxButton.OK, MessageBoxImage.Error)
        Catch ex As Exception
            MessageBox.Show(GetResource("FailedToPage", Nothing), GetResource("Page", Nothing), MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub

    Private Sub PageCommand_CanExecute(sender As System.Object, e As System.Windows.Input.CanExecuteRoutedEventArgs)
        Dim selectedDevice As TogglableDevice = TryCast(e.OriginalSource.DataContext, TogglableDevice)
        ' No role is checked here. The device only has to be present and not Armed.
        If selectedDevice IsNot Nothing AndAlso Not Equals(selectedDevice.ArmedStatus, ArmedStatus.Armed) Then
            e.CanExecute = True
        Else
            e.CanExecute = False
        End If
    End Sub

    Private Sub SyncCommand_Executed(sender As Object, e As ExecutedRoutedEventArgs)
        Try
            ' False asks for a normal sync. FullProgrammingCommand passes True to the same method
            ' and shows the same messages.
            DirectCast(e.OriginalSource.DataContext, EPlexDoor).Sync(False)
        Catch ex As Security.SecurityException
            Dim action As String = GetResource("Sync", Nothing)
            MessageBox.Show(String.Format(GetResource("NoPermission", Nothing), action), action, MessageBoxButton.OK, MessageBoxImage.Error)
        Catch ex As Exception
            MessageBox.Show(GetResource("FailedToSync", Nothing), GetResource("Sync", Nothing), MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub

    Private Sub SyncCommand_CanExecute(sender As System.Object, e As System.Windows.Input.CanExecuteRoutedEventArgs)
        Dim selectedDevice As TogglableDevice = TryCast(e.OriginalSource.DataContext, TogglableDevice)
        ' Any status other than Armed is allowed, but only for the Master or Administrator role.
        If selectedDevice IsNot Nothing AndAlso Not Equals(selectedDevice.ArmedStatus, ArmedStatus.Armed) AndAlso (Thread.CurrentPrincipal.IsInRole("Master") OrElse Thread.CurrentPrincipal.IsInRole("Administrator")) Then
            e.CanExecute = True
        Else
            e.CanExecute = False
        End If
    End Sub

    Private Sub FullProgrammingCommand_Executed(sender As Object, e As ExecutedRoutedEventArgs)
        Try
            DirectCast(e.OriginalSource.DataContext, EPlexDoor).Sync(True)
        Catch ex As Security.SecurityException
            Dim action As String = GetResource("Sync", Nothing)
            MessageBox.Show(String.Format(GetResource("NoPermission", Nothing), action), action, MessageBoxButton.OK, MessageBoxImage.Error)
        Catch ex As Exception
            MessageBox.Show(GetResource("FailedToSync", Nothing), GetResource("Sync", Nothing), MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub

    Private Sub FullProgrammingCommand_CanExecute(sender As System.Object, e As System.Windows.Input.CanExecuteRoutedEventArgs)
        Dim selectedDevice As TogglableDevice = TryCast(e.OriginalSource.DataContext, TogglableDevice)
        ' Same gate as SyncCommand: not Armed, and Master or Administrator.
        If selectedDevice IsNot Nothing AndAlso Not Equals(selectedDevice.ArmedStatus, ArmedStatus.Armed) AndAlso (Thread.CurrentPrincipal.IsInRole("Master") OrElse Thread.CurrentPrincipal.IsInRole("Administrator")) Then
            e.CanExecute = True
        Else
            e.CanExecute = False
        End If
    End Sub

    Private Sub SyncClockCommand_Executed(sender As Object, e As ExecutedRoutedEventArgs)
        Try
            DirectCast(e.OriginalSource.DataContext, EPlexDoor).SyncClock()
        Catch ex As Security.SecurityException
            Dim action As String = GetResource("SyncClock", Nothing)
            MessageBox.Show(String.Format(GetResource("NoPermission", Nothing), action), action, MessageBoxButton.OK, MessageBoxImage.Error)
        Catch ex As Exception
            MessageBox.Show(GetResource("FailedToSyncClock", Nothing), GetResource("SyncClock", Nothing), MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub

    Private Sub SyncClockCommand_CanExecute(sender As System.Object, e As System.Windows.Input.CanExecuteRoutedEventArgs)
        Dim selectedDevice As TogglableDevice = TryCast(e.OriginalSource.DataContext, TogglableDevice)
        ' No role is checked, only that the device is present and not Armed.
        If selectedDevice IsNot Nothing AndAlso Not Equals(selectedDevice.ArmedStatus, ArmedStatus.Armed) Then
            e.CanExecute = True
        Else
            e.CanExecute = False
        End If
    End Sub

    Private Sub PutOutOfServiceCommand_Executed(sender As Object, e As ExecutedRoutedEventArgs)
        Try
            ' Nothing happens unless the user answers Yes. The resource key is looked up exactly
            ' as written.
            If MessageBox.Show(GetResource("ConfirmPutOutOfSerivce", Nothing), GetResource("PutOutOfService", Nothing), MessageBoxButton.YesNo, MessageBoxImage.Exclamation) = MessageBoxResult.Yes Then
                DirectCast(e.OriginalSource.DataContext, EPlexDoor).PutOutOfService()
            End If
        Catch ex As Security.SecurityException
            Dim action As String = GetResource("PutOutOfService", Nothing)
            MessageBox.Show(String.Format(GetResource("NoPermission", Nothing), action), action, MessageBoxButton.OK, MessageBoxImage.Error)
        Catch ex As Exception
            MessageBox.Show(GetResource("FailedToPutOutOfService", Nothing), GetResource("PutOutOfService", Nothing), MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub

    Private Sub PutOutOfServiceCommand_CanExecute(sender As System.Object, e As System.Windows.Input.CanExecuteRoutedEventArgs)
        ' Only roles are checked, not the DataContext or its status. If the command runs on an
        ' element whose context is not an EPlexDoor, the cast fails inside the Executed handler
        ' and FailedToPutOutOfService is shown.
        If Thread.CurrentPrincipal.IsInRole("Master") OrElse Thread.CurrentPrincipal.IsInRole("Administrator") Then
            e.CanExecute = True
        Else
            e.CanExecute = False
        End If
    End Sub

    Private Sub TextMode_Unchecked(ByVal sender As Object, ByVal e As RoutedEventArgs)
        ' Reading RefreshTimer creates and starts the timer if needed before Stop runs, so
        ' unchecking always leaves it stopped.
        RefreshTimer.Stop()
    End Sub

    Private Sub TextMode_Checked(ByVal sender As Object, ByVal e As RoutedEventArgs)
        ' Restarts the one timer. Its tick handler was attached when it was created, so restarting
        ' adds no second handler.
        RefreshTimer.Start()
    End Sub

    Private Sub EPlexDoorStatusContent_Unloaded(sender As Object, e As RoutedEventArgs) Handles Me.Unloaded
        ' Stopping first matters because a DispatcherTimer keeps ticking until it is stopped.
        ' Otherwise RefreshDeviceStatus would keep reaching the view model after it is disposed
        ' below.
        RefreshTimer.Stop()
        Dim vm As EPlexDoorStatusViewModel = TryCast(DataContext, EPlexDoorStatusViewModel)
        If vm IsNot Nothing Then
            vm.Dispose()
        End If
    End Sub

    Private Sub NumberOfAudits_TextChanged(sender As Object, e As RoutedEventArgs)
        Dim text As TextBox = TryCast(e.Source, TextBox)
        ' The range check is done on the Double value so that out-of-range text is rejected before
        ' the implicit conversion to Int32 could overflow. Example: "3000000000" is numeric but
        ' exceeds Int32.MaxValue and is ignored.
        If text IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(text.Text) AndAlso IsNumeric(text.Text) AndAlso CDbl(text.Text) >= Int32.MinValue AndAlso CDbl(text.Text) <= Int32.MaxValue Then
            ' Only numeric text within the Int32 range updates the field; anything else keeps the
            ' previous count.
            ' Fractional text is rounded to the nearest integer with ties to even: "12.5" stores
            ' 12, "12.7" stores 13.
            numberOfAudits = text.Text
        End If
    End Sub

    Private Sub AuditCommand_Executed(sender As Object, e As ExecutedRoutedEventArgs)
        Try
            Dim audits As Integer
            ' A command parameter takes precedence over the textbox count. A non-numeric parameter
            ' leaves audits at 0, and the range check below then rejects it.
            If e.Parameter Is Nothing Then
                audits = numberOfAudits
            ElseIf e.Parameter IsNot Nothing AndAlso IsNumeric(e.Parameter) Then
                ' A numeric string parameter is converted with banker's rounding, so "2.5" becomes
                ' 2 and "3.5" becomes 4.
                audits = e.Parameter
            End If

            ' Valid counts are 1 through 6000 inclusive. Example: 6000 is sent to Audit, while 0,
            ' -3 and 6001 show the bad-value message and request nothing.
            If audits <= 0 OrElse audits > 6000 Then
                MessageBox.Show(GetResource("BadEPlexTransactionRequestValue", Nothing), GetResource("Transactions", Nothing), MessageBoxButton.OK, MessageBoxImage.Error, MessageBoxResult.OK)
            Else
                DirectCast(e.OriginalSource.DataContext, EPlexDoor).Audit(audits)
            End If
        Catch ex As Security.SecurityException
            Dim action As String = GetResource("Transactions", Nothing)
            MessageBox.Show(String.Format(GetResource("NoPermission", Nothing), action), action, MessageBoxButton.OK, MessageBoxImage.Error)
        Catch ex As Exception
            MessageBox.Show(GetResource("FailedToRequestTransactions", Nothing), GetResource("Transactions", Nothing), MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub

    Private Sub AuditCommand_CanExecute(sender As System.Object, e As System.Windows.Input.CanExecuteRoutedEventArgs)
        Dim selectedDevice As TogglableDevice = TryCast(e.OriginalSource.DataContext, TogglableDevice)
        ' Same gate as SyncCommand: a device that is not Armed, and the Master or Administrator
        ' role.
        If selectedDevice IsNot Nothing AndAlso Not Equals(selectedDevice.ArmedStatus, ArmedStatus.Armed) AndAlso (Thread.CurrentPrincipal.IsInRole("Master") OrElse Thread.CurrentPrincipal.IsInRole("Administrator")) Then
            e.CanExecute = True
        Else
            e.CanExecute = False
        End If
    End Sub

End Class
