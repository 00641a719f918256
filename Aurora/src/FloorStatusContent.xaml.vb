' Drives a floor-status view in which WPF routed commands arm, disarm, revert or time-unlock the
' device or floor bound to the element that raised the command. Two buttons call SecureAll on
' every eligible ECU of the selected bank. Each command pairs an Executed handler with a
' CanExecute handler, and the CanExecute handler checks a role of the current thread principal and
' the device's ArmedStatus. A date-time picker feeds unlockUntilValue, which the timed unlock uses
' when the command carries no parameter. A one-second dispatcher timer, started and stopped by the
' text-mode check box, refreshes each floor of the selected bank, and unloading stops it and
' disposes the view model.
Imports System.Windows.Controls
Imports System.Windows.Input
Imports Valvivio.Enums
Imports Valvivio.ResourceTools
Imports Telerik.Windows.Controls
Imports System.Windows.Threading
Imports System.Timers

''' <summary>
''' Interaction logic for FloorStatusContent.xaml
''' </summary>
Partial Public Class FloorStatusContent
    Inherits UserControl

    ''' <summary>
    ''' These are Shared, so every instance of this control uses the same command objects.
    ''' </summary>
    Public Shared ArmCommand As New RoutedCommand
    Public Shared DisarmCommand As New RoutedCommand
    Public Shared TimedUnlockCommand As New RoutedCommand

    ''' <summary>
    ''' Holds the last date picked in the unlock-until picker. It keeps Date's default value until a
    ''' selection is made, and the timed unlock falls back to it when the command carries no
    ''' parameter.
    ''' </summary>
    Private unlockUntilValue As Date

    Public Shared RevertCommand As New RoutedCommand
#Region "Timer for device status refresh"
    Private _refreshTimer As DispatcherTimer
    ''' <summary>
    ''' The timer is created lazily on first read and started at once. Any first access starts a
    ''' one-second timer, even one made only to call Stop on it.
    ''' </summary>
    Private ReadOnly Property RefreshTimer As DispatcherTimer
        Get
            If _refreshTimer Is Nothing Then
                _refreshTimer = New DispatcherTimer
                AddHandler _refreshTimer.Tick, AddressOf RefreshDeviceStatus
                _refreshTimer.Interval = New TimeSpan(0, 0, 1)
                _refreshTimer.Start()
            End If
            Return _refreshTimer
        End Get
    End Property
    ''' <summary>
    ''' Runs on the dispatcher thread on each tick. It does nothing without a FloorStatusViewModel
    ''' data context or a selected bank; otherwise it asks each floor of that bank to refresh its
    ''' status.
    ''' </summary>
    Private Sub RefreshDeviceStatus(sender As Object, e As EventArgs)
        Dim viewModel As FloorStatusViewModel = TryCast(Me.DataContext, FloorStatusViewModel)
        If viewModel IsNot Nothing AndAlso viewModel.SelectedBank IsNot Nothing Then
            For Each floorItem In viewModel.SelectedBank.Floors
                floorItem.RefreshStatus()
            Next
        End If
    End Sub


#End Region

    Private Sub AllOff_Click(sender As Object, e As RoutedEventArgs) Handles AllOff.Click
        Try
            ' DataContext is read late-bound here, so selectedBank is resolved by name at run
            ' time; the TypeOf check then guards the cast to Bank.
            If Me.DataContext.selectedBank IsNot Nothing Then

                If TypeOf Me.DataContext.selectedBank Is Bank Then
                    ' ECUs with the Aurora16 or BACnet panel type are skipped; every other ECU of
                    ' the bank gets SecureAll(False).
                    For Each ecu In CType(Me.DataContext.selectedBank, Bank).ECUs.Where(Function(x) x.PanelType <> PanelType.Aurora16 AndAlso x.PanelType <> Valvivio.Enums.PanelType.BACnet)
                        ecu.SecureAll(False)
                    Next
                End If
            End If
        Catch ex As System.Security.SecurityException
            ' A SecurityException shows the NoPermission text with the title inserted into it; any
            ' other exception shows the generic Toggle message under the same title.
            Dim title As String = GetResource("UnsecureAll", Nothing)
            MessageBox.Show(String.Format(GetResource("NoPermission", Nothing), title), title, MessageBoxButton.OK, MessageBoxImage.Error)
        Catch
            MessageBox.Show(GetResource("Toggle", Nothing), GetResource("UnsecureAll", Nothing), MessageBoxButton.OK, MessageBoxImage.Error)

        End Try
    End Sub

    Private Sub AllOn_Click(sender As Object, e As RoutedEventArgs) Handles AllOn.Click
        Try
            If Me.DataContext.selectedBank IsNot Nothing Then

                If TypeOf Me.DataContext.selectedBank Is Bank Then
                    ' This is the same walk as AllOff_Click, with the same panel types skipped,
                    ' but it passes True.
                    For Each ecu In CType(Me.DataContext.selectedBank, Bank).ECUs.Where(Function(x) x.PanelType <> PanelType.Aurora16 AndAlso x.PanelType <> Valvivio.Enums.PanelType.BACnet)
                        ecu.SecureAll(True)
                    Next
                End If
            End If
        Catch ex As System.Security.SecurityException
            Dim title As String = GetResource("SecureAll", Nothing)
            MessageBox.Show(String.Format(GetResource("NoPermission", Nothing), title), title, MessageBoxButton.OK, MessageBoxImage.Error)
        Catch
            MessageBox.Show(GetResource("Toggle", Nothing), GetResource("SecureAll", Nothing), MessageBoxButton.OK, MessageBoxImage.Error)

        End Try
    End Sub

    ''' <summary>
    ''' Toggles the armed status of the device behind the command source.
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    Private Sub ToggleDevice(ByVal sender As Object, ByVal e As RoutedEventArgs)

        Try
            ' The device is the data context of the element that raised the event, so each row
            ' acts on its own device. ToggleArmedStatus flips the current state rather than
            ' setting a given one.
            CType(e.OriginalSource.DataContext, TogglableDevice).ToggleArmedStatus()
        Catch ex As System.Security.SecurityException
            ' The title here also carries the exception text, in the form "<ToggleDevice text> -
            ' <exception message>".
            Dim title As String = String.Format("{0} - {1}", GetResource("ToggleDevice", Nothing), ex.Message)
            MessageBox.Show(String.Format(GetResource("NoPermission", Nothing), title), title, MessageBoxButton.OK, MessageBoxImage.Error)
        Catch
            MessageBox.Show(GetResource("CannotToggle", Nothing), GetResource("ToggleDevice", Nothing), MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub

    Private Sub RevertDevice(ByVal sender As Object, ByVal e As RoutedEventArgs)

        Try
            ' The bound device returns to the status its time zone assigns; failures are reported
            ' the same way as in ToggleDevice.
            CType(e.OriginalSource.DataContext, TogglableDevice).RevertToTimeZoneAssignedStatus()
        Catch ex As System.Security.SecurityException
            Dim title As String = GetResource("Toggle", Nothing)
            MessageBox.Show(String.Format(GetResource("NoPermission", Nothing), title), title, MessageBoxButton.OK, MessageBoxImage.Error)
        Catch
            MessageBox.Show(GetResource("CannotRevert", Nothing), GetResource("Toggle", Nothing), MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub

    Private Sub CommandBinding_Executed(sender As Object, e As ExecutedRoutedEventArgs)

        Try
            ' With no parameter, the picker's date in unlockUntilValue is passed; a parameter is
            ' converted with CInt, so it has to be numeric.
            CType(e.OriginalSource.DataContext, Floor).TimedUnlock(If(e.Parameter Is Nothing, unlockUntilValue, CInt(e.Parameter)))
        Catch ex As System.Security.SecurityException
            Dim title As String = GetResource("TimedUnlock", Nothing)
            MessageBox.Show(String.Format(GetResource("NoPermission", Nothing), title), title, MessageBoxButton.OK, MessageBoxImage.Error)
        Catch
            MessageBox.Show(GetResource("CannotTimedUnlock", Nothing), GetResource("TimedUnlock", Nothing), MessageBoxButton.OK, MessageBoxImage.Error)
        End Try

    End Sub

    Private Sub CommandBinding_CanExecute(sender As Object, e As CanExecuteRoutedEventArgs)

        ' Enabled only when the principal is in the CanTimed role and the device's status is not
        ' Unknown.
        If Threading.Thread.CurrentPrincipal.IsInRole("CanTimed") AndAlso Not Object.Equals(CType(e.OriginalSource.DataContext, TogglableDevice).ArmedStatus, ArmedStatus.Unknown) Then
            e.CanExecute = True
        Else
            e.CanExecute = False
        End If

    End Sub

    Private Sub ArmCommand_Executed(sender As Object, e As ExecutedRoutedEventArgs)

        ' Arm and Disarm both go through ToggleDevice, which toggles the current state rather than
        ' setting one, so Arm is allowed only while the floor is not armed and Disarm only while it is.
        ToggleDevice(sender, e)

    End Sub

    ''' <summary>
    ''' A device whose ArmedStatus is NotSet or Armed cannot be armed, whatever the user's role.
    ''' </summary>
    Private Sub ArmCommand_CanExecute(sender As Object, e As CanExecuteRoutedEventArgs)

        ' All three checks have to pass: the CanArm role, a status other than Unknown, and a
        ' status other than Armed.
        If Threading.Thread.CurrentPrincipal.IsInRole("CanArm") AndAlso Not Object.Equals(CType(e.OriginalSource.DataContext, TogglableDevice).ArmedStatus, ArmedStatus.Unknown) AndAlso Not Object.Equals(CType(e.OriginalSource.DataContext, TogglableDevice).ArmedStatus, ArmedStatus.Armed) Then
            e.CanExecute = True
        Else
            e.CanExecute = False
        End If

    End Sub

    Private Sub DisarmCommand_Executed(sender As Object, e As ExecutedRoutedEventArgs)

        ToggleDevice(sender, e)

    End Sub

    Private Sub DisarmCommand_CanExecute(sender As Object, e As CanExecuteRoutedEventArgs)

        ' Only a device whose status is Armed can be disarmed, and only by a principal in the
        ' CanDisarm role; every other status disables the command.
        If Threading.Thread.CurrentPrincipal.IsInRole("CanDisarm") AndAlso Object.Equals(CType(e.OriginalSource.DataContext, TogglableDevice).ArmedStatus, ArmedStatus.Armed) Then
            e.CanExecute = True
        Else
            e.CanExecute = False
        End If

    End Sub

    Private Sub RevertCommand_Executed(sender As Object, e As ExecutedRoutedEventArgs)

        RevertDevice(sender, e)

    End Sub

    Private Sub RevertCommand_CanExecute(sender As Object, e As CanExecuteRoutedEventArgs)

        ' Reverting needs the CanRevertToSchedule role and a known status; unlike Arm and Disarm,
        ' the device may be in any known state.
        If Threading.Thread.CurrentPrincipal.IsInRole("CanRevertToSchedule") AndAlso Not Object.Equals(CType(e.OriginalSource.DataContext, TogglableDevice).ArmedStatus, ArmedStatus.Unknown) Then
            e.CanExecute = True
        Else
            e.CanExecute = False
        End If

    End Sub

    Private Sub UnlockUntil_SelectionChanged(ByVal sender As Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs)

        Dim dtPicker As RadDateTimePicker = e.OriginalSource
        ' A cleared selection returns early and leaves unlockUntilValue as it was.
        If Not dtPicker.SelectedValue.HasValue Then Return
        ' The chosen value is written back into the text so the typed text and the selection
        ' agree.
        dtPicker.DateTimeText = dtPicker.SelectedValue.Value
        unlockUntilValue = dtPicker.SelectedValue.Value

    End Sub

    Private Sub UnlockUntil_IsVisibleChanged(ByVal sender As Object, ByVal e As DependencyPropertyChangedEventArgs)

        Dim dtPicker As RadDateTimePicker = TryCast(sender, RadDateTimePicker)
        If dtPicker IsNot Nothing Then

            ' A single captured time keeps both bounds consistent. At 10:00 the allowed range runs
            ' from 10:05 today to 10:00 seven days later, and 10:05 is preselected.
            Dim _now As DateTime = DateTime.Now
            dtPicker.DisplayDateStart = _now.AddMinutes(5)
            dtPicker.DisplayDateEnd = _now.AddDays(7)
            dtPicker.SelectedValue = dtPicker.DisplayDateStart

        End If

    End Sub

    Private Sub UnlockUntil_LostFocus(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Dim dtPicker As RadDateTimePicker = TryCast(e.Source, RadDateTimePicker)
        If dtPicker IsNot Nothing Then

            Try
                ' Typed text is parsed into SelectedValue when focus leaves. Text that fails to
                ' parse lands in the catch, which resets the value to five minutes from now, the
                ' same earliest time set when the picker became visible.
                dtPicker.SetValue(RadDateTimePicker.SelectedValueProperty, DateTime.Parse(dtPicker.GetValue(RadDateTimePicker.DateTimeTextProperty)))
            Catch ex As Exception
                'set back to the default date time.
                dtPicker.SetValue(RadDateTimePicker.SelectedValueProperty, DateTime.Now.AddMinutes(5))

            End Try
        End If

    End Sub

    Private Sub TextMode_Unchecked(sender As Object, e As RoutedEventArgs)
        ' If the timer does not exist yet, reading RefreshTimer creates and starts it, and it is
        ' then stopped at once.
        RefreshTimer.Stop()

    End Sub

    Private Sub TextMode_Checked(sender As Object, e As RoutedEventArgs)
        ' Calling Start on a timer that is already running leaves it running.
        RefreshTimer.Start()
    End Sub

    Private Sub FloorStatusContent_Unloaded(sender As Object, e As RoutedEventArgs) Handles Me.Unloaded
        ' The timer is stopped before the view model is disposed, so no later tick walks a
        ' disposed model's floors.
        RefreshTimer.Stop()
        Dim fsvm As FloorStatusViewModel = TryCast(Me.DataContext, FloorStatusViewModel)
        If fsvm IsNot Nothing Then
            fsvm.Dispose()
        End If
    End Sub

End Class
