' Shows the auxiliary outputs of a panel and lets the user switch them all on or off, or arm,
' disarm or revert single outputs to their time-zone schedule. Each button click and each of the
' three routed commands casts a data context to the model type and calls one method on it. A
' SecurityException becomes a no-permission message, and any other failure becomes a generic error
' box. A one-second dispatcher timer, started and stopped by the text-mode check box, polls each
' output of the selected ACU for fresh status. On unload the timer stops and the view model is
' disposed.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Input
Imports System.Windows.Threading
Imports Valvivio.ResourceTools

Public Class AuxiliaryOutputStatusContent

    ''' <summary>
    ''' Shared, so one command object of each kind serves every instance; the Executed and
    ''' CanExecute handler pairs below answer for each command.
    ''' </summary>
    Public Shared ArmCommand As New RoutedCommand()
    Public Shared DisarmCommand As New RoutedCommand()
    Public Shared RevertCommand As New RoutedCommand()

    ''' <summary>
    ''' The timer that refreshes the device list when the text mode is used.
    ''' </summary>
    Private _refreshTimer As DispatcherTimer

    Public Sub New()
        InitializeComponent()
    End Sub

    Private ReadOnly Property RefreshTimer As DispatcherTimer
        Get
            ' The timer is created on first access and started at once, so whichever handler
            ' touches this property first also starts polling. When that is TextMode_Unchecked or
            ' Unloaded, their Stop call halts it immediately after.
            If _refreshTimer Is Nothing Then
                _refreshTimer = New DispatcherTimer()
                AddHandler _refreshTimer.Tick, AddressOf RefreshDeviceStatus
                _refreshTimer.Interval = New TimeSpan(0, 0, 1)
                _refreshTimer.Start()
            End If
            Return _refreshTimer
        End Get
    End Property


    ''' <summary>
    ''' Refresh the status of the devices while in text mode.
    ''' </summary>
    Private Sub RefreshDeviceStatus(ByVal sender As Object, ByVal e As EventArgs)

        ' TryCast yields Nothing when the DataContext is not the view model, so the tick does
        ' nothing instead of throwing; a tick with no selected panel is likewise skipped.
        Dim viewmodel As AuxiliaryOutputStatusViewModel = TryCast(DataContext, AuxiliaryOutputStatusViewModel)
        If viewmodel IsNot Nothing Then
            If viewmodel.SelectedPanel IsNot Nothing Then
                ' DirectCast requires the selected panel to be an ACU at runtime; each of its
                ' outputs then reloads its own status.
                For Each device As AuxiliaryOutput In DirectCast(viewmodel.SelectedPanel, ACU).AuxiliaryOutputs
                    device.RefreshStatus()
                Next
            End If
        End If

    End Sub


    Private Sub AllOff_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles AllOff.Click

        Try
            ' sender.datacontext is resolved late-bound, so the button's DataContext must be an
            ' ACU, and a failed cast lands in the general Catch. False switches every auxiliary
            ' output relay off.
            CType(sender.datacontext, ACU).FlipAuxOutputRelayAll(False)
        Catch ex As Security.SecurityException
            ' A SecurityException means the current user lacks the right. NoPermission is a format
            ' string whose {0} receives the action title, here the ToggleAllOff text.
            Dim title = CType(LocalizationExtension.GetResource("ToggleAllOff"), String)
            MessageBox.Show(String.Format(LocalizationExtension.GetResource("NoPermission"), title), title, MessageBoxButton.OK, MessageBoxImage.Error)
        Catch ex As Exception
            ' Any other failure shows the generic Toggle text under the ToggleAllOff caption.
            MessageBox.Show(CType(Valvivio.ResourceTools.LocalizationExtension.GetResource("Toggle"), String), CType(Valvivio.ResourceTools.LocalizationExtension.GetResource("ToggleAllOff"), String), MessageBoxButton.OK, MessageBoxImage.Error)
        End Try

    End Sub


    Private Sub AllOn_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles AllOn.Click

        Try
            ' Mirror of AllOff_Click, passing True to switch every relay on.
            CType(sender.datacontext, ACU).FlipAuxOutputRelayAll(True)
        Catch ex As Security.SecurityException
            Dim title = CType(LocalizationExtension.GetResource("ToggleAllOn"), String)
            MessageBox.Show(String.Format(LocalizationExtension.GetResource("NoPermission"), title), title, MessageBoxButton.OK, MessageBoxImage.Error)
        Catch ex As Exception
            MessageBox.Show(CType(Valvivio.ResourceTools.LocalizationExtension.GetResource("Toggle"), String), CType(Valvivio.ResourceTools.LocalizationExtension.GetResource("ToggleAllOn"), String), MessageBoxButton.OK, MessageBoxImage.Error)
        End Try

    End Sub

    Private Sub ToggleDevice(ByVal sender As Object, ByVal e As RoutedEventArgs)

        Try
            ' The DataContext comes from the element that raised the event, so the device of that
            ' row is toggled. ToggleArmedStatus only flips the state, and the CanExecute handlers
            ' decide whether that flip acts as arm or disarm.
            CType(e.OriginalSource.DataContext, TogglableDevice).ToggleArmedStatus()
        Catch ex As Security.SecurityException
            ' Unlike the other handlers, this title appends the exception message, as in
            ' "<ToggleDevice text> - <message>", and that whole string is also placed into
            ' NoPermission.
            Dim title = String.Format("{0} - {1}", LocalizationExtension.GetResource("ToggleDevice"), ex.Message)
            MessageBox.Show(String.Format(LocalizationExtension.GetResource("NoPermission"), title), title, MessageBoxButton.OK, MessageBoxImage.Error)
        Catch ex As Exception
            MessageBox.Show(CType(Valvivio.ResourceTools.LocalizationExtension.GetResource("CannotToggle"), String), CType(Valvivio.ResourceTools.LocalizationExtension.GetResource("ToggleDevice"), String), MessageBoxButton.OK, MessageBoxImage.Error)
        End Try

    End Sub

    Private Sub RevertDevice(ByVal sender As Object, ByVal e As RoutedEventArgs)

        Try
            ' Hands control of the output back to the status assigned by its time zone.
            CType(e.OriginalSource.DataContext, TogglableDevice).RevertToTimeZoneAssignedStatus()
        Catch ex As Security.SecurityException
            Dim title = CType(Valvivio.ResourceTools.LocalizationExtension.GetResource("Toggle"), String)
            MessageBox.Show(String.Format(LocalizationExtension.GetResource("NoPermission"), title), title, MessageBoxButton.OK, MessageBoxImage.Error)
        Catch ex As Exception
            MessageBox.Show(CType(Valvivio.ResourceTools.LocalizationExtension.GetResource("CannotRevert"), String), CType(Valvivio.ResourceTools.LocalizationExtension.GetResource("Toggle"), String), MessageBoxButton.OK, MessageBoxImage.Error)
        End Try

    End Sub

    Private Sub ArmCommand_Executed(ByVal sender As Object, ByVal e As ExecutedRoutedEventArgs)
        ' Arm and Disarm share ToggleDevice because each command's CanExecute already ensures the
        ' current state is the opposite of the target.
        ToggleDevice(sender, e)
    End Sub
    Private Sub ArmCommand_CanExecute(ByVal sender As Object, ByVal e As CanExecuteRoutedEventArgs)

        ' The role is read from Thread.CurrentPrincipal on every query. Arm and Revert also
        ' require that the output is not Armed; Disarm requires that it is Armed.
        If System.Threading.Thread.CurrentPrincipal.IsInRole("CanArm") AndAlso Not Object.Equals(CType(e.OriginalSource.DataContext, TogglableDevice).ArmedStatus, Enums.ArmedStatus.Armed) Then
            e.CanExecute = True
        Else
            e.CanExecute = False
        End If

    End Sub

    Private Sub DisarmCommand_Executed(ByVal sender As Object, ByVal e As ExecutedRoutedEventArgs)
        ToggleDevice(sender, e)
    End Sub
    Private Sub DisarmCommand_CanExecute(ByVal sender As Object, ByVal e As CanExecuteRoutedEventArgs)

        ' Only an Armed output can be disarmed, and only by a principal in the CanDisarm role.
        If System.Threading.Thread.CurrentPrincipal.IsInRole("CanDisarm") AndAlso Object.Equals(CType(e.OriginalSource.DataContext, TogglableDevice).ArmedStatus, Enums.ArmedStatus.Armed) Then
            e.CanExecute = True
        Else
            e.CanExecute = False
        End If

    End Sub

    Private Sub RevertCommand_Executed(ByVal sender As Object, ByVal e As ExecutedRoutedEventArgs)
        RevertDevice(sender, e)
    End Sub
    Private Sub RevertCommand_CanExecute(ByVal sender As Object, ByVal e As CanExecuteRoutedEventArgs)

        ' Revert is offered under the same state rule as Arm but needs the CanRevertToSchedule
        ' role.
        If System.Threading.Thread.CurrentPrincipal.IsInRole("CanRevertToSchedule") AndAlso Not Object.Equals(CType(e.OriginalSource.DataContext, TogglableDevice).ArmedStatus, Enums.ArmedStatus.Armed) Then
            e.CanExecute = True
        Else
            e.CanExecute = False
        End If

    End Sub


    Private Sub TextMode_Unchecked(ByVal sender As Object, ByVal e As RoutedEventArgs)
        ' Leaving text mode stops polling; the timer object is kept so TextMode_Checked can
        ' restart it.
        RefreshTimer.Stop()
    End Sub

    Private Sub TextMode_Checked(ByVal sender As Object, ByVal e As RoutedEventArgs)
        RefreshTimer.Start()
    End Sub

    Private Sub AuxiliaryOutputStatusContent_Unloaded(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles Me.Unloaded
        ' Polling stops before the view model is disposed, so no later tick reads it; disposing
        ' here means this control ends the view model's life on unload.
        RefreshTimer.Stop()
        Dim viewmodel As AuxiliaryOutputStatusViewModel = TryCast(DataContext, AuxiliaryOutputStatusViewModel)
        If viewmodel IsNot Nothing Then
            viewmodel.Dispose()
        End If
    End Sub

End Class
