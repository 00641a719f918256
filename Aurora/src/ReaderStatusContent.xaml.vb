Imports System.Security
Imports System.Threading
Imports System.Windows.Threading
Imports Valvivio.ResourceTools

Partial Public Class ReaderStatusContent

    Public Shared ChangeModeCommand As New RoutedCommand
    Public Shared RevertCommand As New RoutedCommand

    ''' <summary>
    ''' SendPackageTimer asks the panel for reader status every 10 seconds. RefreshTimer refreshes
    ''' each reader every second while text mode is on. Both are created on first read.
    ''' </summary>
    Private _sendPackageTimer As DispatcherTimer
    Private _refreshTimer As DispatcherTimer

    Public Sub New()
        InitializeComponent()
    End Sub

    Private ReadOnly Property RefreshTimer As DispatcherTimer
        Get
            ' The first read creates, wires and starts the timer, even when the caller only means
            ' to stop it.
            If _refreshTimer Is Nothing Then
                _refreshTimer = New DispatcherTimer
                AddHandler _refreshTimer.Tick, AddressOf RefreshDeviceStatus
                _refreshTimer.Interval = New TimeSpan(0, 0, 1)
                _refreshTimer.Start()
            End If
            Return _refreshTimer
        End Get
    End Property

    Private Sub RefreshDeviceStatus(sender As Object, e As EventArgs)
        Dim vm As ReaderStatusViewModel = TryCast(DataContext, ReaderStatusViewModel)
        If vm IsNot Nothing Then
            If vm.SelectedPanel IsNot Nothing Then
                ' Select Case True runs the first branch whose TypeOf test holds. ACU and ECU each
                ' expose Readers; any other panel type is skipped.
                Select Case True
                    Case TypeOf (vm.SelectedPanel) Is ACU
                        For Each currentReader In CType(vm.SelectedPanel, ACU).Readers
                            currentReader.RefreshStatus()
                        Next
                    Case TypeOf (vm.SelectedPanel) Is ECU
                        For Each currentReader In CType(vm.SelectedPanel, ECU).Readers
                            currentReader.RefreshStatus()
                        Next
                End Select
            End If
        End If
    End Sub

    Private ReadOnly Property SendPackageTimer As DispatcherTimer
        Get
            If _sendPackageTimer Is Nothing Then
                _sendPackageTimer = New DispatcherTimer
                AddHandler _sendPackageTimer.Tick, AddressOf SendPackage
                ' Requests are sent every ten seconds, ten times the refresh interval.
                _sendPackageTimer.Interval = New TimeSpan(0, 0, 10)
                _sendPackageTimer.Start()
            End If
            Return _sendPackageTimer
        End Get
    End Property

    Private Sub SendPackage(sender As Object, e As EventArgs)
        ' DataContext is accessed late bound, so selectedPanel resolves at run time despite the
        ' case difference. The panel must be a Panel, or the cast throws.
        If DataContext.selectedPanel IsNot Nothing Then
            CType(DataContext.SelectedPanel, Panel).RefreshReaderStatus()
        End If
    End Sub

    Private Sub ReaderStatusContent_Loaded(sender As Object, e As RoutedEventArgs) Handles MyBase.Loaded
        ' On first load, this read already starts the timer. Start also resumes it when the
        ' control is loaded again after Unloaded stopped it.
        SendPackageTimer.Start()
    End Sub

    Private Sub ReaderStatusContent_Unloaded(sender As Object, e As RoutedEventArgs) Handles MyBase.Unloaded
        ' Both timers stop before Dispose, so no tick uses the disposed view model. Reading either
        ' property here creates the timer if it was never used.
        SendPackageTimer.Stop()
        RefreshTimer.Stop()
        Dim vm As ReaderStatusViewModel = TryCast(DataContext, ReaderStatusViewModel)
        If vm IsNot Nothing Then
            vm.Dispose()
        End If
    End Sub

    Private Sub ChangeModeCommand_Executed(sender As Object, e As ExecutedRoutedEventArgs)
        Try
            ' e.Parameter is the command parameter set in the markup and is passed to ChangeMode
            ' unchanged.
            CType(e.OriginalSource.DataContext, Reader).ChangeMode(e.Parameter)
        Catch ex As SecurityException
            Dim title As String = $"{GetResource("ToggleDevice", Nothing)} - {ex.Message}"
            Dim message As String = String.Format(GetResource("NoPermission", Nothing), title)
            MessageBox.Show(message, title, MessageBoxButton.OK, MessageBoxImage.Error)
        Catch ex As Exception
            MessageBox.Show(GetResource("CannotToggle", Nothing), GetResource("ToggleDevice", Nothing), MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub

    Private Sub ChangeModeCommand_CanExecute(sender As Object, e As CanExecuteRoutedEventArgs)
        ' Only the Edit-Doors role is checked. Unlike the partition commands, there is no data
        ' context or number test.
        If Thread.CurrentPrincipal.IsInRole("Edit-Doors") Then
            e.CanExecute = True
        Else
            e.CanExecute = False
        End If
    End Sub

    Private Sub RevertCommand_Executed(sender As Object, e As ExecutedRoutedEventArgs)
        Try
            ' The data context only needs to be a TogglableDevice, not a Reader. Errors use the
            ' Toggle title, and a permission failure leaves out the exception message.
            CType(e.OriginalSource.DataContext, TogglableDevice).RevertToTimeZoneAssignedStatus()
        Catch ex As SecurityException
            Dim title As String = GetResource("Toggle", Nothing)
            Dim message As String = String.Format(GetResource("NoPermission", Nothing), title)
            MessageBox.Show(message, title, MessageBoxButton.OK, MessageBoxImage.Error)
        Catch ex As Exception
            MessageBox.Show(GetResource("CannotRevert", Nothing), GetResource("Toggle", Nothing), MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub

    Private Sub RevertCommand_CanExecute(sender As Object, e As CanExecuteRoutedEventArgs)
        ' Enablement depends only on the CanRevertToSchedule role.
        If Thread.CurrentPrincipal.IsInRole("CanRevertToSchedule") Then
            e.CanExecute = True
        Else
            e.CanExecute = False
        End If
    End Sub

    Private Sub TextMode_Unchecked(sender As Object, e As RoutedEventArgs)
        ' Reading RefreshTimer creates and starts it if it does not exist yet, so Stop follows to
        ' leave polling off.
        RefreshTimer.Stop()
    End Sub

    Private Sub TextMode_Checked(sender As Object, e As RoutedEventArgs)
        ' Resumes one-second reader refresh while text mode is on.
        RefreshTimer.Start()
    End Sub

End Class
