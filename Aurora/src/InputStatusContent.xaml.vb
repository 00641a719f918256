' Shows the input devices of the selected panel and lets the user arm, disarm or revert one
' device, or switch all of a panel's inputs at once. Per-device actions go through three shared
' routed commands: CanExecute checks the current principal's role and the device's armed status,
' and Executed passes the work to ToggleDevice or RevertDevice. A one-second dispatcher timer,
' driven by the text mode toggle, refreshes every input of the selected panel. Security failures
' and other errors are reported in separate localized message boxes.
Imports System.Threading
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Threading
Imports Valvivio.ResourceTools.LocalizationExtension

Public Class InputStatusContent
    Inherits UserControl

    ''' <summary>
    ''' Stays Nothing until the RefreshTimer property first reads it, and only that property assigns
    ''' it.
    ''' </summary>
    Private _refreshTimer As DispatcherTimer

    Private ReadOnly Property RefreshTimer As DispatcherTimer
        Get
            ' Creating the timer also starts it, so the first read starts ticks even when the
            ' caller stops it at once, as the Unchecked and Unloaded handlers do.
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
    ''' Runs on the UI thread at each tick. It does nothing when the DataContext is not an
    ''' InputStatusViewModel or no panel is selected, and otherwise expects SelectedPanel to be an
    ''' ACU.
    ''' </summary>
    Private Sub RefreshDeviceStatus(sender As Object, e As EventArgs)
        Dim viewModel = TryCast(DataContext, InputStatusViewModel)
        If viewModel IsNot Nothing AndAlso viewModel.SelectedPanel IsNot Nothing Then
            For Each inputDevice In CType(viewModel.SelectedPanel, ACU).Inputs
                inputDevice.RefreshStatus()
            Next
        End If
    End Sub

    Public Shared ArmCommand As New RoutedCommand
    Public Shared DisarmCommand As New RoutedCommand
    Public Shared RevertCommand As New RoutedCommand

    Private Sub DisarmedStatusAll_Click(sender As Object, e As RoutedEventArgs) Handles DisarmedStatusAll.Click
        ' A SecurityException shows a permission message titled with the action name, and any
        ' other failure shows the generic Toggle text.
        Try
            ' sender is late-bound, so the clicked element's DataContext must be the ACU whose
            ' inputs all change; False sets every input disarmed.
            DirectCast(sender.datacontext, ACU).InputArmedStatusAll(False)
        Catch exSecut As System.Security.SecurityException
            Dim title As String = GetResource("DisarmedStatusAll", Nothing)
            MessageBox.Show(String.Format(GetResource("NoPermission", Nothing), title), title, MessageBoxButton.OK, MessageBoxImage.Error)
        Catch ex As Exception
            MessageBox.Show(GetResource("Toggle", Nothing), GetResource("DisarmedStatusAll", Nothing), MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub

    Private Sub NormalStatusAll_Click(sender As Object, e As RoutedEventArgs) Handles NormalStatusAll.Click
        Try
            ' Same flow as the disarm handler, with True returning every input to normal.
            DirectCast(sender.datacontext, ACU).InputArmedStatusAll(True)
        Catch exSecut As System.Security.SecurityException
            Dim title As String = GetResource("NormalStatusAll", Nothing)
            MessageBox.Show(String.Format(GetResource("NoPermission", Nothing), title), title, MessageBoxButton.OK, MessageBoxImage.Error)
        Catch ex As Exception
            MessageBox.Show(GetResource("Toggle", Nothing), GetResource("NormalStatusAll", Nothing), MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub


#Region "Commands"
    Private Sub ToggleDevice(sender As Object, e As RoutedEventArgs)
        Try
            ' OriginalSource is the element that raised the command, so its DataContext must be
            ' the TogglableDevice acted on.
            CType(e.OriginalSource.DataContext, TogglableDevice).ToggleArmedStatus()
        Catch exSecut As System.Security.SecurityException
            ' Unlike the other handlers, this title appends the exception message, so the
            ' permission text names both the action and the reason.
            Dim title As String = String.Format("{0} - {1}", GetResource("ToggleDevice", Nothing), exSecut.Message)
            MessageBox.Show(String.Format(GetResource("NoPermission", Nothing), title), title, MessageBoxButton.OK, MessageBoxImage.Error)
        Catch ex As Exception
            MessageBox.Show(GetResource("CannotToggle", Nothing), GetResource("ToggleDevice", Nothing), MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub


    Private Sub RevertDevice(sender As Object, e As RoutedEventArgs)
        Try
            CType(e.OriginalSource.DataContext, TogglableDevice).RevertToTimeZoneAssignedStatus()
        Catch exSecut As System.Security.SecurityException
            Dim title As String = GetResource("Toggle", Nothing)
            MessageBox.Show(String.Format(GetResource("NoPermission", Nothing), title), title, MessageBoxButton.OK, MessageBoxImage.Error)
        Catch ex As Exception
            MessageBox.Show(GetResource("CannotRevert", Nothing), GetResource("Toggle", Nothing), MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Arm and Disarm both call the same toggle, so the device's current state decides the
    ''' direction; CanExecute allows Arm only while the input is not armed and Disarm only while it is.
    ''' </summary>
    Private Sub ArmCommand_Executed(sender As Object, e As ExecutedRoutedEventArgs)
        ToggleDevice(sender, e)
    End Sub

    Private Sub ArmCommand_CanExecute(sender As Object, e As CanExecuteRoutedEventArgs)
        ' Enabled only for users in the CanArm role, and never while the input is Secure or Armed. The
        ' command source's DataContext must be a TogglableDevice.
        If Thread.CurrentPrincipal.IsInRole("CanArm") AndAlso Not Object.Equals(CType(e.OriginalSource.DataContext, TogglableDevice).ArmedStatus, Enums.ArmedStatus.Secure) AndAlso Not Object.Equals(CType(e.OriginalSource.DataContext, TogglableDevice).ArmedStatus, Enums.ArmedStatus.Armed) Then
            e.CanExecute = True
        Else
            e.CanExecute = False
        End If
    End Sub

    Private Sub DisarmCommand_Executed(sender As Object, e As ExecutedRoutedEventArgs)
        ToggleDevice(sender, e)
    End Sub

    Private Sub DisarmCommand_CanExecute(sender As Object, e As CanExecuteRoutedEventArgs)
        ' AndAlso short-circuits, so without the CanDisarm role the DataContext is never cast. For
        ' an Armed input, Disarm is enabled and Arm is disabled; for an input that is neither
        ' Armed nor Secure, the reverse holds.
        If Thread.CurrentPrincipal.IsInRole("CanDisarm") AndAlso Object.Equals(CType(e.OriginalSource.DataContext, TogglableDevice).ArmedStatus, Enums.ArmedStatus.Armed) Then
            e.CanExecute = True
        Else
            e.CanExecute = False
        End If
    End Sub

    Private Sub RevertCommand_Executed(sender As Object, e As ExecutedRoutedEventArgs)
        RevertDevice(sender, e)
    End Sub

    Private Sub RevertCommand_CanExecute(sender As Object, e As CanExecuteRoutedEventArgs)
        ' Revert is allowed for every status except Secure, so a Secure input has all three
        ' commands disabled.
        If Thread.CurrentPrincipal.IsInRole("CanRevertToSchedule") AndAlso Not Object.Equals(CType(e.OriginalSource.DataContext, TogglableDevice).ArmedStatus, Enums.ArmedStatus.Secure) Then
            e.CanExecute = True
        Else
            e.CanExecute = False
        End If
    End Sub
#End Region

    Private Sub TextMode_Unchecked(sender As Object, e As RoutedEventArgs)
        RefreshTimer.Stop()
    End Sub

    Private Sub TextMode_Checked(sender As Object, e As RoutedEventArgs)
        ' The first check creates and starts the timer through the property, and Start on a
        ' running timer leaves it running.
        RefreshTimer.Start()
    End Sub

    Private Sub InputStatusContent_Unloaded(sender As Object, e As RoutedEventArgs) Handles Me.Unloaded
        ' Stopping before Dispose means no later tick reads a disposed view model; Dispose runs
        ' only when the DataContext is an InputStatusViewModel.
        RefreshTimer.Stop()

        Dim viewModel = TryCast(DataContext, InputStatusViewModel)
        If viewModel IsNot Nothing Then
            viewModel.Dispose()
        End If
    End Sub

End Class
