' Shows the intrusion areas of the selected panel, refreshes their status every second while text
' mode is on, and runs arm and disarm commands on them. The refresh timer is created, wired to the
' refresh handler and started the first time the RefreshTimer property is read, so any call that
' only means to stop it still creates and starts it first. Command availability follows the roles
' of the current thread's principal. When the control unloads, the timer is stopped and the view
' model is disposed.
Imports System.Windows
Imports System.Windows.Input

''' <summary>
'''     Interaction logic for AreaStatusContent.xaml
''' </summary>
Public Class AreaStatusContent
    Public Shared ArmCommand As New RoutedCommand
    Public Shared DisarmCommand As New RoutedCommand
    ''' <summary>
    ''' Backing field for RefreshTimer; it stays Nothing until the property is first read.
    ''' </summary>
    Private _refreshTimer As System.Windows.Threading.DispatcherTimer
    Public Sub New()
        InitializeComponent()
    End Sub
    Private ReadOnly Property RefreshTimer() As System.Windows.Threading.DispatcherTimer
        Get
            ' Lazy creation: the first read also starts the timer, so Stop callers briefly start
            ' it before stopping it.
            If _refreshTimer Is Nothing Then
                _refreshTimer = New System.Windows.Threading.DispatcherTimer
                AddHandler _refreshTimer.Tick, AddressOf RefreshDeviceStatus
                _refreshTimer.Interval = New TimeSpan(0, 0, 1)
                _refreshTimer.Start()
            End If
            Return _refreshTimer
        End Get
    End Property

    ''' <summary>
    ''' Runs on the UI thread on each tick, so calling RefreshStatus on the devices here cannot
    ''' cross threads.
    ''' </summary>
    Private Sub RefreshDeviceStatus(sender As Object, e As EventArgs)
        Dim vm As AreaStatusViewModel = TryCast(DataContext, AreaStatusViewModel)

        If vm IsNot Nothing AndAlso vm.SelectedPanel IsNot Nothing Then
            ' CType throws rather than skipping when the panel is not an ICU or an area is not a
            ' Device.
            For Each area In CType(vm.SelectedPanel, ICU).Areas
                CType(area, Device).RefreshStatus()
            Next
        End If
    End Sub

    Private Sub ArmCommand_Executed(sender As Object, e As ExecutedRoutedEventArgs)
        Try
            ' The area comes from the data context of the element that raised the command,
            ' resolved late-bound; a context that is not an IntrusionArea lands in the general
            ' Catch.
            CType(e.OriginalSource.DataContext, IntrusionArea).Arm()
        Catch ex As System.Security.SecurityException
            ' The permission dialog uses the text "ToggleDevice - <exception message>" both as the
            ' caption and as the argument of the NoPermission format string.
            Dim msg = String.Format("{0} - {1}", ResourceTools.LocalizationExtension.GetResource("ToggleDevice", Nothing), ex.Message)
            MessageBox.Show(String.Format(ResourceTools.LocalizationExtension.GetResource("NoPermission", Nothing), msg), msg, MessageBoxButton.OK, MessageBoxImage.Error)
        Catch ex As Exception
            MessageBox.Show(CStr(ResourceTools.LocalizationExtension.GetResource("CannotToggle", Nothing)), CStr(ResourceTools.LocalizationExtension.GetResource("ToggleDevice", Nothing)), MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub

    Private Sub ArmCommand_CanExecute(sender As Object, e As CanExecuteRoutedEventArgs)
        ' The command is enabled only for principals in the CanArm role, so Executed normally runs
        ' only for permitted users.
        If System.Threading.Thread.CurrentPrincipal.IsInRole("CanArm") Then

            e.CanExecute = True
        Else
            e.CanExecute = False
        End If
    End Sub

    Private Sub DisarmCommand_Executed(sender As Object, e As ExecutedRoutedEventArgs)
        Try
            CType(e.OriginalSource.DataContext, IntrusionArea).Disarm()
        Catch ex As System.Security.SecurityException
            Dim msg = String.Format("{0} - {1}", ResourceTools.LocalizationExtension.GetResource("ToggleDevice", Nothing), ex.Message)
            MessageBox.Show(String.Format(ResourceTools.LocalizationExtension.GetResource("NoPermission", Nothing), msg), msg, MessageBoxButton.OK, MessageBoxImage.Error)
        Catch ex As Exception
            MessageBox.Show(CStr(ResourceTools.LocalizationExtension.GetResource("CannotToggle", Nothing)), CStr(ResourceTools.LocalizationExtension.GetResource("ToggleDevice", Nothing)), MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub

    Private Sub DisarmCommand_CanExecute(sender As Object, e As CanExecuteRoutedEventArgs)
        If System.Threading.Thread.CurrentPrincipal.IsInRole("CanDisarm") Then

            e.CanExecute = True
        Else
            e.CanExecute = False
        End If
    End Sub

    Private Sub TextMode_Unchecked(sender As Object, e As RoutedEventArgs)
        ' Reading RefreshTimer here creates it if needed, which starts it before this Stop runs.
        RefreshTimer.Stop()
    End Sub

    Private Sub TextMode_Checked(sender As Object, e As RoutedEventArgs)
        RefreshTimer.Start()
    End Sub

    ''' <summary>
    ''' Stops polling before disposing the view model, so no tick can refresh devices through a
    ''' disposed view model.
    ''' </summary>
    Private Sub AreaStatusContent_Unloaded(sender As Object, e As RoutedEventArgs) Handles Me.Unloaded
        RefreshTimer.Stop()

        Dim viewmodel = TryCast(DataContext, AreaStatusViewModel)
        If viewmodel IsNot Nothing Then viewmodel.Dispose()
    End Sub

End Class
