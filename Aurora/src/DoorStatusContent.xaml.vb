' Code-behind for a door status view: a one-second DispatcherTimer refreshes each door of the
' selected ACU panel. Click handlers and routed commands lock, unlock, arm, disarm, pulse, revert
' or time-unlock doors through the DataContext of the element that raised the event. Each
' command's CanExecute handler checks a role on the current thread principal and the device's
' armed status, so its controls enable or disable themselves. A date-time picker feeds
' unlockUntilValue, which timed unlock uses when the command carries no parameter. The text-mode
' toggle starts and stops the refresh timer, and unloading stops it and disposes the view model.
Imports System.Windows.Controls
Imports System.Windows.Threading
Public Class DoorStatusContent
    ''' <summary>
    ''' Holds the default Date until the picker's selection handler sets it. Timed unlock falls back
    ''' to it when the command has no parameter.
    ''' </summary>
    Private unlockUntilValue As Date

    Private _refreshTimer As DispatcherTimer
    ''' <summary>
    ''' Creates the timer on first read, hooks Tick to RefreshDeviceStatus and starts it at once. So
    ''' when TextMode_Unchecked or the Unloaded handler is the first caller, the timer is created,
    ''' started and stopped in the same call.
    ''' </summary>
    Private ReadOnly Property RefreshTimer As DispatcherTimer
        Get
            If _refreshTimer Is Nothing Then
                _refreshTimer = New DispatcherTimer
                AddHandler _refreshTimer.Tick, AddressOf Me.RefreshDeviceStatus
                ' TimeSpan(0, 0, 1) is hours, minutes, seconds, so the timer ticks once per second
                ' on the UI dispatcher.
                _refreshTimer.Interval = New TimeSpan(0, 0, 1)
                _refreshTimer.Start()
            End If
            Return _refreshTimer
        End Get
    End Property
    ''' <summary>
    ''' Each tick refreshes every door of the selected panel. It does nothing while there is no view
    ''' model or the selected panel is not an ACU (only ACUs hold doors).
    ''' </summary>
    Private Sub RefreshDeviceStatus(sender As Object, e As EventArgs)
        Dim vm As DoorStatusViewModel = TryCast(DataContext, DoorStatusViewModel)
        If vm IsNot Nothing AndAlso TypeOf vm.SelectedPanel Is ACU Then
            For Each d As Door In CType(vm.SelectedPanel, ACU).Doors
                d.RefreshStatus()
            Next
        End If
    End Sub
    Private Sub LockAll_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles LockAll.Click
        ' The SecurityException catch must stay ahead of the general Exception catch, which would
        ' otherwise take it first. The first catch shows the permission message formatted with the
        ' action caption; the second shows a generic failure message.
        Try
            ' sender is Object, so datacontext is resolved late, at run time. LockAll passes False
            ' and UnlockAll passes True to the same ACU call.
            CType(sender.datacontext, ACU).DoorArmedStatusAll(False)
        Catch sEx As System.Security.SecurityException
            Dim sCaption As String = CType(ResourceTools.GetResource("LockAll"), String)
            MessageBox.Show(String.Format(ResourceTools.GetResource("NoPermission"), sCaption), sCaption, MessageBoxButton.OK, MessageBoxImage.Error)
        Catch ex As Exception
            MessageBox.Show(CType(ResourceTools.GetResource("Toggle"), String), CType(ResourceTools.GetResource("LockAll"), String), MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub
    Private Sub UnlockAll_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles UnlockAll.Click
        Try
            CType(sender.datacontext, ACU).DoorArmedStatusAll(True)
        Catch sEx As System.Security.SecurityException
            Dim sCaption As String = CType(ResourceTools.GetResource("UnlockAll"), String)
            MessageBox.Show(String.Format(ResourceTools.GetResource("NoPermission"), sCaption), sCaption, MessageBoxButton.OK, MessageBoxImage.Error)
        Catch ex As Exception
            MessageBox.Show(CType(ResourceTools.GetResource("Toggle"), String), CType(ResourceTools.GetResource("UnlockAll"), String), MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Shared by ArmCommand and DisarmCommand. e.OriginalSource is the element that raised the
    ''' command, and its DataContext is the device row, so one toggle serves both directions while
    ''' the CanExecute handlers decide which direction is offered.
    ''' </summary>
    Private Sub ToggleDevice(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        Try
            CType(e.OriginalSource.DataContext, TogglableDevice).ToggleArmedStatus()
        Catch sEx As System.Security.SecurityException
            ' Unlike the other handlers, this caption carries the exception message after the
            ' action name.
            Dim sCaption As String = String.Format("{0} - {1}", ResourceTools.GetResource("ToggleDevice"), sEx.Message)
            MessageBox.Show(String.Format(ResourceTools.GetResource("NoPermission"), sCaption), sCaption, MessageBoxButton.OK, MessageBoxImage.Error)
        Catch ex As Exception
            MessageBox.Show(CType(ResourceTools.GetResource("CannotToggle"), String), CType(ResourceTools.GetResource("ToggleDevice"), String), MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub

    Private Sub PulseDevice(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        Try
            ' Pulse is called on a Door, so a row that is not a Door fails the cast and reaches
            ' the general catch with the CannotPulse message.
            CType(e.OriginalSource.DataContext, Door).Pulse()
        Catch sEx As System.Security.SecurityException
            Dim sCaption As String = CType(ResourceTools.GetResource("Pulse"), String)
            MessageBox.Show(String.Format(ResourceTools.GetResource("NoPermission"), sCaption), sCaption, MessageBoxButton.OK, MessageBoxImage.Error)
        Catch ex As Exception
            MessageBox.Show(CType(ResourceTools.GetResource("CannotPulse"), String), CType(ResourceTools.GetResource("Pulse"), String), MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub

    Private Sub RevertDevice(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        Try
            ' Returns the device to the status its time zone assigns. Both dialogs use the Toggle
            ' caption.
            CType(e.OriginalSource.DataContext, TogglableDevice).RevertToTimeZoneAssignedStatus()
        Catch sEx As System.Security.SecurityException
            Dim sCaption As String = CType(ResourceTools.GetResource("Toggle"), String)
            MessageBox.Show(String.Format(ResourceTools.GetResource("NoPermission"), sCaption), sCaption, MessageBoxButton.OK, MessageBoxImage.Error)
        Catch ex As Exception
            MessageBox.Show(CType(ResourceTools.GetResource("CannotRevert"), String), CType(ResourceTools.GetResource("Toggle"), String), MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub

    Private Sub CommandBinding_Executed(sender As Object, e As System.Windows.Input.ExecutedRoutedEventArgs)
        Try
            ' An explicit command parameter is converted with CInt and passed on. Without one, the
            ' date last chosen in the picker is passed.
            CType(e.OriginalSource.DataContext, Door).TimedUnlock(If(e.Parameter Is Nothing, unlockUntilValue, CInt(e.Parameter)))
        Catch sEx As System.Security.SecurityException
            Dim sCaption As String = CType(ResourceTools.GetResource("TimedUnlock"), String)
            MessageBox.Show(String.Format(ResourceTools.GetResource("NoPermission"), sCaption), sCaption, MessageBoxButton.OK, MessageBoxImage.Error)
        Catch ex As Exception
            MessageBox.Show(CType(ResourceTools.GetResource("CannotTimedUnlock"), String), CType(ResourceTools.GetResource("TimedUnlock"), String), MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub

    Private Sub CommandBinding_CanExecute(sender As Object, e As System.Windows.Input.CanExecuteRoutedEventArgs)
        ' Timed unlock needs the CanTimed role and a known armed status, so an Unknown door
        ' disables it.
        If Threading.Thread.CurrentPrincipal.IsInRole("CanTimed") AndAlso Not Object.Equals(CType(e.OriginalSource.DataContext, TogglableDevice).ArmedStatus, Enums.ArmedStatus.Unknown) Then
            e.CanExecute = True
        Else
            e.CanExecute = False
        End If
    End Sub

    Public Shared ArmCommand As New System.Windows.Input.RoutedCommand()
    ''' <summary>
    ''' Arm and Disarm both run the same toggle, so CanExecute allows Arm only while the door is not
    ''' armed and Disarm only while it is.
    ''' </summary>
    Private Sub ArmCommand_Executed(sender As Object, e As System.Windows.Input.ExecutedRoutedEventArgs)
        ToggleDevice(sender, e)
    End Sub

    Private Sub ArmCommand_CanExecute(sender As Object, e As System.Windows.Input.CanExecuteRoutedEventArgs)
        ' Arm is offered only when the status is known and not already Armed. An Unknown or an
        ' Armed door disables it.
        If Threading.Thread.CurrentPrincipal.IsInRole("CanArm") AndAlso Not Object.Equals(CType(e.OriginalSource.DataContext, TogglableDevice).ArmedStatus, Enums.ArmedStatus.Unknown) AndAlso Not Object.Equals(CType(e.OriginalSource.DataContext, TogglableDevice).ArmedStatus, Enums.ArmedStatus.Armed) Then
            e.CanExecute = True
        Else
            e.CanExecute = False
        End If
    End Sub

    Public Shared DisarmCommand As New System.Windows.Input.RoutedCommand()
    Private Sub DisarmCommand_Executed(sender As Object, e As System.Windows.Input.ExecutedRoutedEventArgs)
        ToggleDevice(sender, e)
    End Sub

    Private Sub DisarmCommand_CanExecute(sender As Object, e As System.Windows.Input.CanExecuteRoutedEventArgs)
        ' Only an Armed status enables Disarm, so Unknown is excluded without a separate check.
        If Threading.Thread.CurrentPrincipal.IsInRole("CanDisarm") AndAlso Object.Equals(CType(e.OriginalSource.DataContext, TogglableDevice).ArmedStatus, Enums.ArmedStatus.Armed) Then
            e.CanExecute = True
        Else
            e.CanExecute = False
        End If
    End Sub

    Public Shared PulseCommand As New System.Windows.Input.RoutedCommand()
    Private Sub PulseCommand_Executed(sender As Object, e As System.Windows.Input.ExecutedRoutedEventArgs)
        PulseDevice(sender, e)
    End Sub

    Private Sub PulseCommand_CanExecute(sender As Object, e As System.Windows.Input.CanExecuteRoutedEventArgs)
        ' Pulse needs the CanPulse role and a known status. The check reads the row as a
        ' TogglableDevice, while execution casts it to Door.
        If Threading.Thread.CurrentPrincipal.IsInRole("CanPulse") AndAlso Not Object.Equals(CType(e.OriginalSource.DataContext, TogglableDevice).ArmedStatus, Enums.ArmedStatus.Unknown) Then
            e.CanExecute = True
        Else
            e.CanExecute = False
        End If
    End Sub

    Public Shared TimedUnlockCommand As New System.Windows.Input.RoutedCommand()

    Public Shared RevertCommand As New System.Windows.Input.RoutedCommand()
    Private Sub RevertCommand_Executed(sender As Object, e As System.Windows.Input.ExecutedRoutedEventArgs)
        RevertDevice(sender, e)
    End Sub

    Private Sub RevertCommand_CanExecute(sender As Object, e As System.Windows.Input.CanExecuteRoutedEventArgs)
        ' Revert needs the CanRevertToSchedule role and a known armed status.
        If Threading.Thread.CurrentPrincipal.IsInRole("CanRevertToSchedule") AndAlso Not Object.Equals(CType(e.OriginalSource.DataContext, TogglableDevice).ArmedStatus, Enums.ArmedStatus.Unknown) Then
            e.CanExecute = True
        Else
            e.CanExecute = False
        End If
    End Sub

    Private Sub UnlockUntil_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        Dim picker As Telerik.Windows.Controls.RadDateTimePicker = CType(e.OriginalSource, Telerik.Windows.Controls.RadDateTimePicker)
        ' A cleared selection leaves unlockUntilValue at its last value. A set one is written back
        ' as text with CStr, in the current culture's format, and stored.
        If picker.SelectedValue.HasValue Then
            picker.DateTimeText = CStr(picker.SelectedValue.Value)
            unlockUntilValue = picker.SelectedValue.Value
        End If
    End Sub

    Private Sub UnlockUntil_IsVisibleChanged(sender As Object, e As DependencyPropertyChangedEventArgs)
        Dim picker As Telerik.Windows.Controls.RadDateTimePicker = TryCast(sender, Telerik.Windows.Controls.RadDateTimePicker)
        If picker IsNot Nothing Then
            ' Now is read once so both bounds share the same instant. Each visibility change
            ' resets the window: shown at 10:00, the picker allows 10:05 up to 10:00 seven days
            ' later and preselects 10:05, the earliest allowed time.
            Dim d As Date = Date.Now
            picker.DisplayDateStart = d.AddMinutes(5)
            picker.DisplayDateEnd = d.AddDays(7)
            picker.SelectedValue = picker.DisplayDateStart
        End If
    End Sub

    Private Sub UnlockUntil_LostFocus(sender As Object, e As RoutedEventArgs)
        Dim timer As Telerik.Windows.Controls.RadDateTimePicker = TryCast(e.Source, Telerik.Windows.Controls.RadDateTimePicker)
        If timer IsNot Nothing Then
            Try
                ' Typed text is parsed with DateTime.Parse in the current culture and pushed into
                ' SelectedValue. Empty or unparsable text throws, and the catch falls back to five
                ' minutes from now, the same as the picker's earliest offered time.
                timer.SetValue(Telerik.Windows.Controls.RadDateTimePicker.SelectedValueProperty, DateTime.Parse(CStr(timer.GetValue(Telerik.Windows.Controls.RadDateTimePicker.DateTimeTextProperty))))
            Catch ex As Exception
                timer.SetValue(Telerik.Windows.Controls.RadDateTimePicker.SelectedValueProperty, Date.Now.AddMinutes(5))
            End Try
        End If
    End Sub

    Private Sub TextMode_Unchecked(sender As Object, e As RoutedEventArgs)
        ' Turning text mode off stops the per-second door refreshes until TextMode_Checked
        ' restarts them.
        RefreshTimer.Stop()
    End Sub

    Private Sub TextMode_Checked(sender As Object, e As RoutedEventArgs)
        RefreshTimer.Start()
    End Sub

    Private Sub DoorStatusContent_Unloaded(sender As Object, e As RoutedEventArgs) Handles Me.Unloaded
        ' The timer is stopped before the view model is disposed, because each tick reads the view
        ' model from DataContext. The view model is disposed only when DataContext really is a
        ' DoorStatusViewModel.
        RefreshTimer.Stop()
        Dim vm As DoorStatusViewModel = TryCast(DataContext, DoorStatusViewModel)
        If vm IsNot Nothing Then
            vm.Dispose()
        End If
    End Sub
End Class
