' Code-behind for a WPF view of the IOCB inputs on the selected ACU panel. A one-second
' DispatcherTimer refreshes each input's status, and text mode starts or stops it. Two buttons
' apply IOCBToggleAll to the whole panel. The Arm and Disarm commands toggle one input, and their
' CanExecute handlers check the current principal's roles and the input's armed status. A
' SecurityException brings up a permission message, and any other failure brings up a generic one.
' On unload the timer is stopped and the view model is disposed.
Imports System.Windows
Imports System.Windows.Input
Imports System.Windows.Threading
Imports System.Security
Imports Valvivio.ResourceTools

Partial Public Class IOCBInputStatusContent

    Private _refreshTimer As DispatcherTimer

    Public Shared ArmCommand As New RoutedCommand()
    Public Shared DisarmCommand As New RoutedCommand()

    Public Sub New()
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' The timer is created, wired and started on first access, so even a call that only stops it,
    ''' as in TextMode_Unchecked or Unloaded, first creates and starts it.
    ''' </summary>
    Private ReadOnly Property RefreshTimer As DispatcherTimer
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

    ''' <summary>
    ''' Runs on the UI thread on each tick. It does nothing until the DataContext is an
    ''' IOCBInputStatusViewModel with a panel selected.
    ''' </summary>
    Private Sub RefreshDeviceStatus(sender As Object, e As EventArgs)
        Dim vm = TryCast(DataContext, IOCBInputStatusViewModel)
        If vm IsNot Nothing AndAlso vm.SelectedPanel IsNot Nothing Then
            ' The selected panel must be an ACU, or the cast throws inside the tick handler.
            For Each iocbInput In CType(vm.SelectedPanel, ACU).IOCBInputs
                iocbInput.RefreshStatus()
            Next
        End If
    End Sub

    Private Sub DisarmedStatusAll_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles DisarmedStatusAll.Click
        Try
            ' Late-bound member access. The button's DataContext must be an ACU, and any other
            ' value fails and is reported by the general Catch.
            Dim thePanel As ACU = sender.datacontext
            thePanel.IOCBToggleAll(False, False)
        Catch ex As SecurityException
            ' The resource for the button's own name serves as the caption, and it also fills the
            ' NoPermission format string.
            Dim caption As String = GetResource("DisarmedStatusAll", Nothing)
            Dim message As String = String.Format(GetResource("NoPermission", Nothing), caption)
            MessageBox.Show(message, caption, MessageBoxButton.OK, MessageBoxImage.Error)
        Catch ex As Exception
            MessageBox.Show(GetResource("Toggle", Nothing), GetResource("DisarmedStatusAll", Nothing), MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub

    Private Sub NormalStatusAll_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles NormalStatusAll.Click
        Try
            Dim thePanel As ACU = sender.datacontext
            ' This call differs from DisarmedStatusAll_Click only in the second argument, True
            ' instead of False.
            thePanel.IOCBToggleAll(False, True)
        Catch ex As SecurityException
            Dim caption As String = GetResource("NormalStatusAll", Nothing)
            Dim message As String = String.Format(GetResource("NoPermission", Nothing), caption)
            MessageBox.Show(message, caption, MessageBoxButton.OK, MessageBoxImage.Error)
        Catch ex As Exception
            MessageBox.Show(GetResource("Toggle", Nothing), GetResource("NormalStatusAll", Nothing), MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Shared by both command handlers. The device is taken from the DataContext of the element
    ''' that raised the event, not from the sender.
    ''' </summary>
    Private Sub ToggleDevice(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Try
            Dim td As TogglableDevice = e.OriginalSource.DataContext
            td.ToggleArmedStatus()
        Catch ex As SecurityException
            ' Unlike the panel-wide handlers, the caption also carries the exception text, and
            ' that caption is then put into the NoPermission message as well.
            Dim caption = String.Format("{0} - {1}", GetResource("ToggleDevice", Nothing), ex.Message)
            Dim message As String = String.Format(GetResource("NoPermission", Nothing), caption)
            MessageBox.Show(message, caption, MessageBoxButton.OK, MessageBoxImage.Error)
        Catch ex As Exception
            MessageBox.Show(GetResource("CannotToggle", Nothing), GetResource("ToggleDevice", Nothing), MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub

#Region "Commands"
    ''' <summary>
    ''' Arm and Disarm both toggle the current state; which command was used is not passed on, so
    ''' CanExecute allows Arm only while the input is not armed and Disarm only while it is.
    ''' </summary>
    Private Sub ArmCommand_Executed(ByVal sender As Object, ByVal e As System.Windows.Input.ExecutedRoutedEventArgs)
        ToggleDevice(sender, e)
    End Sub
    Private Sub ArmCommand_CanExecute(ByVal sender As Object, ByVal e As System.Windows.Input.CanExecuteRoutedEventArgs)
        ' The role comes from the thread's CurrentPrincipal, so without a "CanArm" role the
        ' command stays disabled whatever the device state is.
        If Not System.Threading.Thread.CurrentPrincipal.IsInRole("CanArm") Then
            e.CanExecute = False
            Return
        End If

        Dim td As TogglableDevice = e.OriginalSource.DataContext
        ' Inputs whose status is NA can be neither armed nor disarmed, and an armed input is not armed again.
        If Not object.Equals(td.ArmedStatus, Enums.ArmedStatus.Unknown) AndAlso Not object.Equals(td.ArmedStatus, Enums.ArmedStatus.Armed) Then
            e.CanExecute = True
        Else
            e.CanExecute = False
        End If
    End Sub
    Private Sub DisarmCommand_Executed(ByVal sender As Object, ByVal e As System.Windows.Input.ExecutedRoutedEventArgs)
        ToggleDevice(sender, e)
    End Sub
    Private Sub DisarmCommand_CanExecute(ByVal sender As Object, ByVal e As System.Windows.Input.CanExecuteRoutedEventArgs)
        If Not System.Threading.Thread.CurrentPrincipal.IsInRole("CanDisarm") Then
            e.CanExecute = False
            Return
        End If

        Dim td As TogglableDevice = e.OriginalSource.DataContext
        ' Disarm is enabled only for an Armed input, so Unknown and every other status leave it
        ' disabled.
        If object.Equals(td.ArmedStatus, Enums.ArmedStatus.Armed) Then
            e.CanExecute = True
        Else
            e.CanExecute = False
        End If
    End Sub
    Private Sub TextMode_Unchecked(sender As Object, e As RoutedEventArgs)
        RefreshTimer.Stop()

    End Sub

    Private Sub TextMode_Checked(sender As Object, e As RoutedEventArgs)
        RefreshTimer.Start()

    End Sub

    ''' <summary>
    ''' The timer is stopped before the view model is disposed, so no tick can reach a disposed view
    ''' model afterwards.
    ''' </summary>
    Private Sub IOCBInputStatusContent_Unloaded(sender As Object, e As RoutedEventArgs) Handles Me.Unloaded
        RefreshTimer.Stop()
        Dim vm = TryCast(DataContext, IOCBInputStatusViewModel)
        If vm IsNot Nothing Then
            vm.Dispose()
        End If
    End Sub
#End Region


End Class
