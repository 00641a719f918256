' Provides the WPF page that puts the panels and wireless doors of a chosen site into lockdown or
' takes them out of it. Choosing a site fills the panel list, leaving out ICU panels, and the door
' list, keeping only wireless doors that have a gateway. While the page is loaded, two dispatcher
' timers run: one refreshes device status every 2 seconds and one refreshes panel lockdown status
' every 10 seconds, and each skips a tick while its previous run is still busy. The enable and
' disable buttons send the new state to each selected panel one at a time and to all selected
' doors in one batch. Navigation away from the page is cancelled while the database cannot be
' reached.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Threading
Imports System.Windows.Navigation
Imports Telerik.Windows.Controls.Data.PropertyGrid
Imports Telerik.Windows.Controls.GridView
Imports Telerik.Windows.Controls
Imports Valvivio.DAL
Imports Valvivio.ResourceTools

''' <summary>
''' Serves as a setup page through IAuroraSetupControl, but it only sends commands, so its save and
''' exit checks always succeed.
''' </summary>
Public Class LockdownPage
    Implements IAuroraSetupControl
    Public Sub New()
        Me.InitializeComponent()
    End Sub

    ''' <summary>
    ''' Both timers are created lazily by their properties below, so the fields stay Nothing until
    ''' first use.
    ''' </summary>
    Private _refreshLockdownPackageTimer As DispatcherTimer
    Private _refreshTimer As DispatcherTimer
    ''' <summary>
    ''' The first read creates the timer, hooks RefreshDevices, sets a 2 second interval and starts
    ''' it. This means any access, even the Stop in Unloaded, makes a running timer first if none
    ''' exists yet.
    ''' </summary>
    Private ReadOnly Property RefreshTimer As DispatcherTimer
        Get
            If _refreshTimer Is Nothing Then
                _refreshTimer = New DispatcherTimer()
                AddHandler _refreshTimer.Tick, New EventHandler(AddressOf RefreshDevices)
                _refreshTimer.Interval = New TimeSpan(0, 0, 2)
                _refreshTimer.Start()
            End If
            Return _refreshTimer
        End Get
    End Property

    ''' <summary>
    ''' Same lazy pattern as RefreshTimer, but it fires SendRefreshLockdownPackage every 10 seconds.
    ''' </summary>
    Private ReadOnly Property RefreshLockdownPackageTimer As DispatcherTimer
        Get
            If _refreshLockdownPackageTimer Is Nothing Then
                _refreshLockdownPackageTimer = New DispatcherTimer()
                AddHandler _refreshLockdownPackageTimer.Tick, New EventHandler(AddressOf SendRefreshLockdownPackage)
                _refreshLockdownPackageTimer.Interval = New TimeSpan(0, 0, 10)
                _refreshLockdownPackageTimer.Start()
            End If
            Return _refreshLockdownPackageTimer
        End Get
    End Property

    ''' <summary>
    ''' Busy flags that drop a tick, or a call from Refresh, that arrives while the matching loop is
    ''' still running. Finally blocks reset them, so an exception does not leave them stuck at True.
    ''' </summary>
    Private _isRefreshing As Boolean
    Private _isSendingRefreshPackage As Boolean

    Private Sub RefreshDevices(sender As Object, e As EventArgs)
        If Not Me._isRefreshing Then
            Me._isRefreshing = True
            Try
            ' Every item in Panels is cast to Panel and every item in EPlexDoors to Device. A
            ' mismatched item type would throw here.
            For Each itm As Panel In Panels.Items
                itm.RefreshStatus()
            Next
            For Each itm In EPlexDoors.Items
                DirectCast(itm, Device).RefreshStatus()
            Next
            Finally
                Me._isRefreshing = False
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Only panels are asked for their lockdown status. The wireless doors are refreshed solely
    ''' through RefreshDevices.
    ''' </summary>
    Private Sub SendRefreshLockdownPackage(sender As Object, e As EventArgs)
        If Not Me._isSendingRefreshPackage Then
            Me._isSendingRefreshPackage = True
            Try

            For Each itm As Panel In Panels.Items
                itm.RefreshLockDownStatus()
            Next

            Finally
                Me._isSendingRefreshPackage = False
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Owner is set when the page is constructed, so PageManager always refers back to this page.
    ''' </summary>
    Private _pageManager As New AuroraSetupPageManager With {.Owner = Me}

    Private Sub LockdownPage_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        Me.UpdatePermissionBindings()
        ' The handler removes itself once a navigation is allowed. Loaded adds it again each time
        ' the page comes back.
        AddHandler Me.NavigationService.Navigating, AddressOf Me.NavigationService_Navigating
        Me.Panels.Focus()
        ' Start also runs the getter, which creates and starts the timer on first load. On later
        ' loads it restarts the stopped timer.
        RefreshTimer.Start()
        RefreshLockdownPackageTimer.Start()


        ' The page still loads when the database is unreachable. The user only sees an error box,
        ' and NavigationService_Navigating will then block leaving.
        If Not DbExtensions.DatabaseState.CanConnect Then
            MessageBox.Show(Utils.GetResource("DatabaseNotFoundMessage"), FileAttributes.AssemblyTitle, MessageBoxButton.OK, MessageBoxImage.Error)
        End If
    End Sub

    ''' <summary>
    ''' Stopping both timers keeps them from polling devices while the page is off screen.
    ''' </summary>
    Private Sub LockdownPage_Unloaded(sender As Object, e As RoutedEventArgs) Handles Me.Unloaded
        RefreshTimer.Stop()
        RefreshLockdownPackageTimer.Stop()
    End Sub

    ''' <summary>
    ''' Forces the Visibility bindings of the buttons and panel list to be read again so they
    ''' reflect the current user's permissions.
    ''' </summary>
    Private Sub UpdatePermissionBindings()
        Me.LockdownButtons.GetBindingExpression(UIElement.VisibilityProperty).UpdateTarget()
        Me.Panels.GetBindingExpression(UIElement.VisibilityProperty).UpdateTarget()
    End Sub

    Private Sub Sites_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        Try
            If Me.SitePanels IsNot Nothing Then
                ' A selection that is empty or not a Site clears both lists instead of leaving the
                ' previous site's devices shown.
                If Me.Sites.SelectedItem IsNot Nothing AndAlso TypeOf Me.Sites.SelectedItem Is Site Then
                    With DirectCast(Me.Sites.SelectedItem, Site)

                        ' The LINQ query is deferred, so it is evaluated again whenever the bound
                        ' list enumerates it rather than once here.
                        Dim p = From p1 In .Panels
                                Where Not TypeOf p1 Is ICU
                                Select p1
                        Me.SitePanels.DataContext = p

                        ' Doors from all door groups are flattened into one sequence. Example:
                        ' group 1 holds A (wireless, gateway) and B (wired), group 2 holds C
                        ' (wireless, no gateway); only A is listed.
                        Dim doors = .DoorGroups.SelectMany(Function(dg) From epd In dg.AssignedDoors
                                                                        Where epd.Gateway IsNot Nothing AndAlso epd.IsWireless)

                        EPlexDoors.DataContext = doors

                        ' Each door group's assigned doors are refreshed right after binding, so
                        ' the list does not wait for the next 2 second tick.
                        For Each dg In DirectCast(Me.Sites.SelectedItem, Site).DoorGroups
                            dg.RefreshAssignedDoorsStatus()
                        Next
                    End With
                Else
                    Me.SitePanels.DataContext = Nothing
                    EPlexDoors.DataContext = Nothing
                End If
            End If
        Catch secEx As System.Security.SecurityException
            MessageBox.Show(String.Format(LocalizationExtension.GetResource("NoPermission", Nothing), LocalizationExtension.GetResource("Lockdown", Nothing)), LocalizationExtension.GetResource("Lockdown", Nothing), MessageBoxButton.OK, MessageBoxImage.Error)
        Catch ex As Exception
            ' The generic prompt is replaced by the inner exception's message when there is one.
            ' The full exception is always logged.
            Dim msg = CType(LocalizationExtension.GetResource("ErrorPrompt", Nothing), String)
            If ex.InnerException IsNot Nothing Then msg = ex.InnerException.Message
            ErrorManagement.LogError($"Lockdown Site Selection Error{Environment.NewLine}{ex.ToString}{Environment.NewLine}{ex.StackTrace}")
            MessageBox.Show(msg, LocalizationExtension.GetResource("Lockdown", Nothing), MessageBoxButton.OK, MessageBoxImage.Error)
        End Try

    End Sub

    ''' <summary>
    ''' Repeats the door binding from Sites_SelectionChanged for when the door list loads. Errors
    ''' show a message only if an inner exception carries one; otherwise they are swallowed
    ''' silently.
    ''' </summary>
    Private Sub SiteEPlexDoors_Loaded(sender As Object, e As RoutedEventArgs)
        Try
            If Me.Sites.SelectedItem IsNot Nothing AndAlso TypeOf Me.Sites.SelectedItem Is Site Then

                Dim doors = DirectCast(Me.Sites.SelectedItem, Site).DoorGroups.SelectMany(Function(dg) From epd In dg.AssignedDoors
                                                                                                      Where epd.Gateway IsNot Nothing AndAlso epd.IsWireless)

                EPlexDoors.DataContext = doors

                For Each dg In DirectCast(Me.Sites.SelectedItem, Site).DoorGroups
                    dg.RefreshAssignedDoorsStatus()
                Next
            Else
                EPlexDoors.DataContext = Nothing
            End If
        Catch ex As Exception
            If ex.InnerException IsNot Nothing AndAlso ex.InnerException.Message IsNot Nothing Then
                MessageBox.Show(ex.InnerException.Message, LocalizationExtension.GetResource("EPlex", Nothing), MessageBoxButton.OK, MessageBoxImage.Information)
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Panel counterpart of SiteEPlexDoors_Loaded with the same ICU filter, but it has no exception
    ''' handling.
    ''' </summary>
    Private Sub SitePanels_Loaded(sender As Object, e As RoutedEventArgs)
        If Me.Sites.SelectedItem IsNot Nothing AndAlso TypeOf Me.Sites.SelectedItem Is Site Then
            Dim p = From p1 In DirectCast(Me.Sites.SelectedItem, Site).Panels
                    Where Not TypeOf p1 Is ICU
                    Select p1
            Me.SitePanels.DataContext = p
        Else
            Me.SitePanels.DataContext = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Panels are handled one by one inside their own Try, so a failure on one panel is reported
    ''' and the loop goes on to the rest.
    ''' </summary>
    Private Sub EnableLockdown_Click(sender As Object, e As RoutedEventArgs) Handles EnableLockdown.Click

        For Each d As Panel In Me.Panels.SelectedItems
            Try
                ' A lost database connection is swallowed without a message. The page load check
                ' and navigation guard already deal with an unreachable database.
                d.ChangeLockDownState(Enums.LockDownStatus.Active)
            Catch secEx As System.Security.SecurityException
                MessageBox.Show(String.Format(LocalizationExtension.GetResource("NoPermission", Nothing), LocalizationExtension.GetResource("Lockdown", Nothing)), LocalizationExtension.GetResource("Lockdown", Nothing), MessageBoxButton.OK, MessageBoxImage.Error)
            Catch dbEx As ValvivioDatabaseConnectionLostException
                'Do Nothing

            Catch ex As Exception
                Dim msg As String = String.Format(LocalizationExtension.GetResource("LockdownEnableFailed", Nothing), d.Name)
                ErrorManagement.LogError($"Lockdown Enable Error{Environment.NewLine}{ex.ToString}{Environment.NewLine}{ex.StackTrace}")
                MessageBox.Show(msg, LocalizationExtension.GetResource("Lockdown", Nothing), MessageBoxButton.OK, MessageBoxImage.Error)
            End Try
        Next

        ' Selected doors are gathered into an array so they can be sent in a single call with the
        ' current thread principal, instead of one call per door.
        Dim doors As EPlexDoor() = (From dr In Me.EPlexDoors.SelectedItems _
                                Select DirectCast(dr, EPlexDoor)).ToArray

        Try
            ' When no doors are selected, the batch call is skipped entirely.
            If doors.Count > 0 Then
                EPlexDoor.ChangeLockDownState(System.Threading.Thread.CurrentPrincipal, doors, Enums.LockDownStatus.Active)
            End If

        Catch secEx As System.Security.SecurityException
            MessageBox.Show(String.Format(LocalizationExtension.GetResource("NoPermission", Nothing), LocalizationExtension.GetResource("Lockdown", Nothing)), LocalizationExtension.GetResource("Lockdown", Nothing), MessageBoxButton.OK, MessageBoxImage.Error)
        Catch ex As Exception
            ' The failure message is formatted with an empty name because the batch covers many
            ' doors, and no single door can be named.
            Dim msg As String = String.Format(LocalizationExtension.GetResource("LockdownEnableFailed", Nothing), String.Empty)
            ErrorManagement.LogError($"Lockdown Enable Error{Environment.NewLine}{ex.ToString}{Environment.NewLine}{ex.StackTrace}")
            MessageBox.Show(msg, LocalizationExtension.GetResource("Lockdown", Nothing), MessageBoxButton.OK, MessageBoxImage.Error)
        End Try

    End Sub

    ''' <summary>
    ''' Mirrors EnableLockdown_Click with Inactive in place of Active and the matching disable
    ''' messages.
    ''' </summary>
    Private Sub DisableLockdown_Click(sender As Object, e As RoutedEventArgs) Handles DisableLockdown.Click
        For Each d As Panel In Me.Panels.SelectedItems
            Try
                d.ChangeLockDownState(Enums.LockDownStatus.Inactive)
            Catch secEx As System.Security.SecurityException
                MessageBox.Show(String.Format(LocalizationExtension.GetResource("NoPermission", Nothing), LocalizationExtension.GetResource("Lockdown", Nothing)), LocalizationExtension.GetResource("Lockdown", Nothing), MessageBoxButton.OK, MessageBoxImage.Error)
            Catch dbEx As ValvivioDatabaseConnectionLostException
                'Do Nothing

            Catch ex As Exception
                Dim msg As String = String.Format(LocalizationExtension.GetResource("LockdownDisableFailed", Nothing), d.Name)
                ErrorManagement.LogError($"Lockdown Disable Error{Environment.NewLine}{ex.ToString}{Environment.NewLine}{ex.StackTrace}")
                MessageBox.Show(msg, LocalizationExtension.GetResource("Lockdown", Nothing), MessageBoxButton.OK, MessageBoxImage.Error)
            End Try
        Next

        Dim doors As EPlexDoor() = (From dr In Me.EPlexDoors.SelectedItems _
                                Select DirectCast(dr, EPlexDoor)).ToArray

        Try
            If doors.Count > 0 Then
                EPlexDoor.ChangeLockDownState(System.Threading.Thread.CurrentPrincipal, doors, Enums.LockDownStatus.Inactive)
            End If

        Catch secEx As System.Security.SecurityException
            MessageBox.Show(String.Format(LocalizationExtension.GetResource("NoPermission", Nothing), LocalizationExtension.GetResource("Lockdown", Nothing)), LocalizationExtension.GetResource("Lockdown", Nothing), MessageBoxButton.OK, MessageBoxImage.Error)
        Catch ex As Exception
            Dim msg As String = String.Format(LocalizationExtension.GetResource("LockdownDisableFailed", Nothing), String.Empty)
            ErrorManagement.LogError($"Lockdown Disable Error{Environment.NewLine}{ex.ToString}{Environment.NewLine}{ex.StackTrace}")
            MessageBox.Show(msg, LocalizationExtension.GetResource("Lockdown", Nothing), MessageBoxButton.OK, MessageBoxImage.Error)
        End Try

    End Sub

#Region "IAuroraSetupControl"

    ''' <summary>
    ''' Always allows leaving, so the navigation guard depends only on whether the database can be
    ''' reached.
    ''' </summary>
    Public Function ConfirmExit() As Boolean Implements IAuroraSetupControl.ConfirmExit
        Return True
    End Function

    ''' <summary>
    ''' The page only sends lockdown commands, so there is nothing to save.
    ''' </summary>
    Public Function Save() As Boolean Implements IAuroraSetupControl.Save
        Return True
    End Function

    ''' <summary>
    ''' Reuses the timer handler directly, so it is skipped if a timed refresh is already running.
    ''' It does not refresh lockdown status.
    ''' </summary>
    Public Sub Refresh() Implements IAuroraSetupControl.Refresh
        RefreshDevices(Me, EventArgs.Empty)
    End Sub

    ''' <summary>
    ''' The SiteViewModel is assigned before the site is selected, so the selection is applied after
    ''' the page's new data context is in place.
    ''' </summary>
    Public Sub Initialize(site As Site) Implements IAuroraSetupControl.Initialize
        Me.DataContext = New Valvivio.SiteViewModel(site)
        Me.Sites.SelectedItem = site
    End Sub
    Public ReadOnly Property PageManager As AuroraSetupPageManager Implements IAuroraSetupControl.PageManager
        Get
            Return Me._pageManager
        End Get
    End Property
    ''' <summary>
    ''' Cancels any navigation while the database is unreachable, so the user stays on this page
    ''' until the connection returns.
    ''' </summary>
    Private Sub NavigationService_Navigating(sender As Object, e As NavigatingCancelEventArgs)
        If DbExtensions.DatabaseState.CanConnect AndAlso Me.ConfirmExit Then
            RemoveHandler Me.NavigationService.Navigating, AddressOf Me.NavigationService_Navigating
        Else
            e.Cancel = True
        End If
    End Sub

#End Region

End Class
