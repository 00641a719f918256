' Takes the main window from the end of the database check into a signed-in session, and handles
' the status-bar panels, the tools menu, the panel-status command and closing.
' DatabaseCheckCompleted logs the user in and puts the principal on the thread and app domain. It
' then starts the connection heartbeat and a one-second idle timer, applies the user's culture,
' and sets up working sites and the registration notice. The click handlers and the command check
' roles on Thread.CurrentPrincipal, so they rely on that principal being in place. Window_Closing,
' reached on quit or idle logout, disposes the principal.
Imports System.ComponentModel
Imports System.Data.Common
Imports System.DirectoryServices.AccountManagement
Imports System.Drawing
Imports System.Runtime.CompilerServices
Imports System.Threading
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Markup
Imports System.Windows.Threading
Imports Valvivio.DAL
Imports Valvivio.ResourceTools
Imports Microsoft.Win32
Imports Telerik.Windows.Controls
Imports Telerik.Windows.Controls.Docking

Partial Public Class MainWindow
    Inherits Window

    ''' <summary>
    ''' Runs once the database check finishes. Every login failure below shows a message and then
    ''' ends the whole process with End, so nothing after a failed login runs. With the
    ''' "valvivioAccountsOnly" argument, login and all per-user setup are skipped.
    ''' </summary>
    Private Sub DatabaseCheckCompleted()
        ' This subscription runs on every call, including the accounts-only path and before any
        ' login, so permission changes from the user page are always routed to
        ' UserPermissionsChangedHandler.
        AddHandler UserPage.UserPermissionsChanged, AddressOf UserPermissionsChangedHandler

        If Environment.GetCommandLineArgs.Contains("valvivioAccountsOnly") = False Then
            Try
                ' Login can return Nothing without throwing. In that case the per-user block below
                ' is skipped, and the working-sites check in the final Else branch runs instead.
                _user = ValvivioPrincipal.Login()
                ' Even a login that succeeds is rejected when the database can no longer be
                ' reached, with the same message as a DbException.
                If DatabaseState.CanConnect = False Then
                    MessageBox.Show(Utils.GetResource("DatabaseNotFoundMessage"), FileAttributes.AssemblyTitle, MessageBoxButton.OK, MessageBoxImage.Error)
                    End
                End If
            Catch ex As DbException
                MessageBox.Show(Utils.GetResource("DatabaseNotFoundMessage"), FileAttributes.AssemblyTitle, MessageBoxButton.OK, MessageBoxImage.Error)
                End
            Catch ex As NoLicensesAvailableException
                MessageBox.Show(ex.Message, FileAttributes.AssemblyTitle, MessageBoxButton.OK, MessageBoxImage.Error)
                End
            Catch ex As ValvivioDatabaseVersionException
                MessageBox.Show(Utils.GetResource("DatabaseVersionIncorrect"), FileAttributes.AssemblyTitle, MessageBoxButton.OK, MessageBoxImage.Error)
                End
            End Try

            If _user IsNot Nothing Then
                ' Setting the app domain's thread principal as well means threads created later
                ' also see the signed-in user. SetThreadPrincipal throws if the domain's default
                ' principal was already set.
                Thread.CurrentPrincipal = _user
                AppDomain.CurrentDomain.SetThreadPrincipal(Thread.CurrentPrincipal)
                DirectCast(_user, ValvivioPrincipal).SoftwareConnection.StartHeartBeat()
                AddHandler DirectCast(_user, ValvivioPrincipal).SoftwareConnection.ConnectionNoLongerValid, AddressOf SoftwareConnectionNoLongerValid

                ' An empty property name tells WPF bindings that every property of this window may
                ' have changed, so all of them refresh for the new user before the menu bar is
                ' rebuilt.
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(String.Empty))
                RebuildMenuBar()

                ' Clears the login and password boxes, so typed credentials do not remain in the
                ' window after sign-in.
                UserName.Clear()
                UserPassword.Clear()
                NewPassword.Clear()

                ' Setting Nothing first forces a DataContext change even when the same principal
                ' instance is assigned again, so the bindings under MainDockPanel re-evaluate.
                MainDockPanel.DataContext = Nothing
                MainDockPanel.DataContext = Thread.CurrentPrincipal

                UpdateWorkingSites()

                ' Each one-second tick compares system idle time with AutoLogoutTime in
                ' AutoLogoutTimer_Tick.
                _autoLogoutTimer = New DispatcherTimer
                _autoLogoutTimer.Interval = New TimeSpan(0, 0, 1)
                AddHandler _autoLogoutTimer.Tick, AddressOf AutoLogoutTimer_Tick
                _autoLogoutTimer.IsEnabled = True

                ' Applying the culture, the health-problems timer and the firmware check all need
                ' a valid database type. Apart from this, the signed-in setup above has already
                ' been completed.
                If SoftwareRegistration.DatabaseTypeIsValid Then
                    If DirectCast(Thread.CurrentPrincipal, ValvivioPrincipal).Preferences IsNot Nothing Then
                        Dim vm As MainWindowVM = TryCast(FindResource("MainWindowVM"), MainWindowVM)

                        If vm IsNot Nothing Then
                            ' The handler is attached before CurrentCulture is assigned, so it
                            ' sees this first change. Window_Loaded may already have attached it;
                            ' it is attached once, so one change starts one language switch.
                            RemoveHandler vm.PropertyChanged, AddressOf CurrentCultureChanged
                            AddHandler vm.PropertyChanged, AddressOf CurrentCultureChanged
                            vm.CurrentCulture = DirectCast(Thread.CurrentPrincipal, ValvivioPrincipal).Preferences.PreferredCulture
                        End If
                    End If

                    ' HealthProblemsTimer is started only here. Accounts-only runs, logins that
                    ' return Nothing and an invalid database type therefore never start it.
                    HealthProblemsTimer.Start()

                    CheckFirmware()

                End If
            End If
        End If

        AddHandler DatabaseState.DatabaseStateChanged, AddressOf DatabaseStateChangedHandler

        ' Both CheckUserLoggedIn calls run whether or not a login happened. They see the principal
        ' set above, or whatever principal the thread already had when login was skipped.
        DirectCast(FindResource("MainWindowVM"), MainWindowVM).CheckUserLoggedIn()

        CurrentWorkingSitesManager.CheckUserLoggedIn()
        CurrentWorkingSitesManager.MainWindowReference = Me

        ' The TypeOf test guards the DirectCast to ValvivioPrincipal inside this branch.
        If _user IsNot Nothing AndAlso TypeOf _user Is ValvivioPrincipal AndAlso _user.Identity.IsAuthenticated Then
            ' With forced working sites, the user's site list is replaced by an empty list after
            ' SetupForceWorkingSites, and the navigation history is cleared before going home.
            If ApplicationSettings.AppSettings IsNot Nothing AndAlso ApplicationSettings.AppSettings.CMACFeaturesEnabled AndAlso ApplicationSettings.AppSettings.ForcedWorkingSites Then
                SetupForceWorkingSites()
                DirectCast(_user, ValvivioPrincipal).Sites.Reset(New List(Of Site))
                ClearHistory()
                NavigateHome(False)
            End If
            DisplayHealthWarning()
        Else
            CurrentWorkingSitesManager.CheckWorkingSites()
        End If

        ' The window's own captions, the login labels and the registration notice text, in the
        ' current language.
        ChangeCultureForMainWindowItems()

        ' The registration notice is visible only when the database has connected at least once
        ' and the basic software is unregistered. In every other case it is collapsed.
        If Not DatabaseState.HasEverConnected Then
            IsRegisteredInfo.Visibility = Visibility.Collapsed
        Else
            If SoftwareRegistration.BasicSoftwareIsRegistered Then
                IsRegisteredInfo.Visibility = Visibility.Collapsed
            Else
                IsRegisteredInfo.Visibility = Visibility.Visible
            End If
        End If

        DisplayDVRHelper.CleanUpOldXMLFiles()
    End Sub

    ''' <summary>
    ''' The timer keeps ticking for the whole session. A missing settings object or an
    ''' AutoLogoutTime of 0 turns each tick into a no-op, so idle logout can be switched off without
    ''' stopping the timer.
    ''' </summary>
    Private Sub AutoLogoutTimer_Tick(sender As Object, e As EventArgs)
        If ApplicationSettings.AppSettings Is Nothing OrElse ApplicationSettings.AppSettings.AutoLogoutTime = 0 Then Exit Sub
        Dim idleTimeInfo As IdleTimeDetector.IdleTimeInfo = IdleTimeDetector.GetIdleTimeInfo()
        ' AutoLogoutTime is in minutes. For example, with 15, an idle time of 14.99 minutes leaves
        ' the window open. The first tick at or after 15.0 minutes closes it, which runs
        ' Window_Closing and logs the user out.
        If idleTimeInfo.IdleTime.TotalMinutes >= ApplicationSettings.AppSettings.AutoLogoutTime Then
            Close()
        End If
    End Sub

    ''' <summary>
    ''' Only the View-Hardware role opens the report viewer, as a maximized modal dialog. Any other
    ''' user gets an error message naming the missing permission.
    ''' </summary>
    Private Sub PanelConnectionCount_MouseDown(sender As Object, e As MouseButtonEventArgs) Handles PanelConnectionCount.MouseDown
        If Thread.CurrentPrincipal.IsInRole("View-Hardware") Then
            Dim hardwareStatusWindow As New ValvivioDialogWindow With {
                .Title = CStr(LocalizationExtension.GetResource("ValvivioAuroraReportViewer", Nothing)),
                .Content = New ReportViewerPage(False),
                .WindowStartupLocation = WindowStartupLocation.CenterOwner,
                .WindowState = WindowState.Maximized
            }
            hardwareStatusWindow.ShowDialog()
        Else
            HelperFunctions.DisplayErrorMessage(String.Format(Utils.GetResource("NoSpecificPermission"),
                                              LocalizationExtension.GetResource("ViewHardware", Nothing)), CStr(LocalizationExtension.GetResource("HealthProblemCommsService", Nothing)))
        End If
    End Sub

    ''' <summary>
    ''' Both database status panels lead to the same maintenance page and both require the Master
    ''' role.
    ''' </summary>
    Private Sub HealthProblemsDatabaseSizeStackPanel_MouseLeftButtonUp(sender As Object, e As MouseButtonEventArgs)
        If Thread.CurrentPrincipal.IsInRole("Master") Then
            ContentFrame.Navigate(databaseMaintenanceSetup)
        Else
            Dim title As String = CStr(LocalizationExtension.GetResource("DatabaseMaintenance", Nothing))
            MessageBox.Show(String.Format(LocalizationExtension.GetResource("InsufficientPermissions", Nothing), title), title, MessageBoxButton.OK, MessageBoxImage.Error)
        End If
    End Sub

    ''' <summary>
    ''' Behaves exactly like the database-size panel: Master navigates to databaseMaintenanceSetup,
    ''' and anyone else gets the insufficient-permissions message.
    ''' </summary>
    Private Sub OldDatabaseBackupStackPanel_MouseLeftButtonUp(sender As Object, e As MouseButtonEventArgs)
        If Thread.CurrentPrincipal.IsInRole("Master") Then
            ContentFrame.Navigate(databaseMaintenanceSetup)
        Else
            Dim title As String = CStr(LocalizationExtension.GetResource("DatabaseMaintenance", Nothing))
            MessageBox.Show(String.Format(LocalizationExtension.GetResource("InsufficientPermissions", Nothing), title), title, MessageBoxButton.OK, MessageBoxImage.Error)
        End If
    End Sub

    Private Sub NewPassword_IsVisibleChanged(sender As Object, e As DependencyPropertyChangedEventArgs) Handles NewPassword.IsVisibleChanged
        ' e.NewValue holds the new IsVisible value. Focus moves only when the box becomes visible,
        ' not when it hides.
        If CBool(e.NewValue) Then
            NewPassword.Focus()
        End If
    End Sub

    Private Sub BackButton_PreviewMouseUp(sender As Object, e As MouseButtonEventArgs)
        ' On the registration page only the flag is recorded. The event is left unhandled, so the
        ' back action goes ahead.
        If TypeOf ContentFrame.Content Is SoftwareRegistrationPage Then
            _registrationWasDisplayed = True

        ElseIf TypeOf ContentFrame.Content Is UserPage Then
            Dim confirmDialogOpen As Boolean
            ' A refusal from ConfirmExit marks the event handled. When a confirmation dialog was
            ' shown and the exit was accepted, navigation goes back explicitly here.
            If Not DirectCast(ContentFrame.Content, UserPage).ConfirmExit(confirmDialogOpen) Then
                e.Handled = True
            Else
                e.Handled = False
                If confirmDialogOpen Then
                    ContentFrame.NavigationService.GoBack()
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Each tools item launches a Windows administration tool. Control-panel applets go through
    ''' control.exe via WinExec, and the .msc consoles go through Process.Start. Any exception is
    ''' logged with the localized message followed by its stack trace, and then shown to the user.
    ''' </summary>
    Private Sub ToolsNetworkConnItem_Click(sender As Object, e As RoutedEventArgs)
        Try
            'Opens network connections tool
            WinExec("control.exe ncpa.cpl", &H5)
        Catch ex As Exception
            ErrorManagement.LogError($"{CStr(LocalizationExtension.GetResource("ErrorOpeningTool", Nothing))}{Environment.NewLine}{Environment.NewLine}{ex.StackTrace}")
            MessageBox.Show(CStr(LocalizationExtension.GetResource("ErrorOpeningTool", Nothing)), CStr(LocalizationExtension.GetResource("Tools", Nothing)), MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub

    Private Sub ToolsWindowServicesItem_Click(sender As Object, e As RoutedEventArgs)
        Try
            'Opens services tool
            Process.Start("services.msc")
        Catch ex As Exception
            ErrorManagement.LogError($"{CStr(LocalizationExtension.GetResource("ErrorOpeningTool", Nothing))}{Environment.NewLine}{Environment.NewLine}{ex.StackTrace}")
            MessageBox.Show(CStr(LocalizationExtension.GetResource("ErrorOpeningTool", Nothing)), CStr(LocalizationExtension.GetResource("Tools", Nothing)), MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub

    Private Sub ToolsDeviceManagerItem_Click(sender As Object, e As RoutedEventArgs)
        Try
            'Opens device manager
            Process.Start("devmgmt.msc")
        Catch ex As Exception
            ErrorManagement.LogError($"{CStr(LocalizationExtension.GetResource("ErrorOpeningTool", Nothing))}{Environment.NewLine}{Environment.NewLine}{ex.StackTrace}")
            MessageBox.Show(CStr(LocalizationExtension.GetResource("ErrorOpeningTool", Nothing)), CStr(LocalizationExtension.GetResource("Tools", Nothing)), MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub

    Private Sub ToolsEventViewerItem_Click(sender As Object, e As RoutedEventArgs)
        Try
            'Opens event viewer
            Process.Start("eventvwr.msc")
        Catch ex As Exception
            ErrorManagement.LogError($"{CStr(LocalizationExtension.GetResource("ErrorOpeningTool", Nothing))}{Environment.NewLine}{Environment.NewLine}{ex.StackTrace}")
            MessageBox.Show(CStr(LocalizationExtension.GetResource("ErrorOpeningTool", Nothing)), CStr(LocalizationExtension.GetResource("Tools", Nothing)), MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub

    Private Sub ToolsWindowsFirewallItem_Click(sender As Object, e As RoutedEventArgs)
        Try
            'Opens firewall manager
            WinExec("control.exe firewall.cpl", &H5)
        Catch ex As Exception
            ErrorManagement.LogError($"{CStr(LocalizationExtension.GetResource("ErrorOpeningTool", Nothing))}{Environment.NewLine}{Environment.NewLine}{ex.StackTrace}")
            MessageBox.Show(CStr(LocalizationExtension.GetResource("ErrorOpeningTool", Nothing)), CStr(LocalizationExtension.GetResource("Tools", Nothing)), MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub

    Private Sub ToolsWindowsSysInfoItem_Click(sender As Object, e As RoutedEventArgs)
        Try
            'Open system information
            WinExec("msinfo32", &H5)
        Catch ex As Exception
            ErrorManagement.LogError($"{CStr(LocalizationExtension.GetResource("ErrorOpeningTool", Nothing))}{Environment.NewLine}{Environment.NewLine}{ex.StackTrace}")
            MessageBox.Show(CStr(LocalizationExtension.GetResource("ErrorOpeningTool", Nothing)), CStr(LocalizationExtension.GetResource("Tools", Nothing)), MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub

    Private Sub PanelStatusCommand_Executed(sender As Object, e As ExecutedRoutedEventArgs)
        Try
            ' A new dialog and view model are built on every execution. SizeToContent is Manual,
            ' so the size comes from the applied style rather than from the content.
            Dim PanelStatusWindow As New ValvivioDialogWindow With {
                .Title = CStr(LocalizationExtension.GetResource("PanelStatus", Nothing)),
                .WindowStartupLocation = WindowStartupLocation.CenterScreen,
                .WindowState = WindowState.Normal,
                .SizeToContent = SizeToContent.Manual}

            ' The style dictionary is loaded from its pack URI on each call. A load failure lands
            ' in the Catch and is shown as an error opening panel status.
            Dim res As New ResourceDictionary With {
                .Source = New Uri("pack://application:,,,/Resources/ValvivioDialogStyles.xaml")}
            PanelStatusWindow.Style = DirectCast(res.Item("PanelStatusStyle"), Style)
            PanelStatusWindow.DataContext = New PanelStatusViewModel With {
                .Title = LocalizationExtension.GetResource("PanelStatus", Nothing)}
            ' ShowDialog blocks this handler until the panel-status window is closed.
            PanelStatusWindow.ShowDialog()
        Catch ex As Exception
            MessageBox.Show(String.Format(LocalizationExtension.GetResource("ErrorOpening", Nothing),
                                          LocalizationExtension.GetResource("PanelStatus", Nothing)),
                            CStr(LocalizationExtension.GetResource("PanelStatus", Nothing)),
                            MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub

    ''' <summary>
    ''' TryCast makes any principal that is not a ValvivioPrincipal disable the command. The
    ''' View-PanelStatus role and a CYVORIA licence are both required.
    ''' </summary>
    Private Sub PanelStatusCommand_CanExecute(sender As Object, e As CanExecuteRoutedEventArgs)
        ' This check runs whenever WPF re-queries the command, so the command's enabled state
        ' follows the current principal and licence.
        Dim ks = TryCast(Thread.CurrentPrincipal, ValvivioPrincipal)
        If ks IsNot Nothing AndAlso ks.IsInRole("View-PanelStatus") AndAlso SoftwareRegistration.IsCYVORIALicense Then
            e.CanExecute = True
        Else
            e.CanExecute = False
        End If
    End Sub

    Private Sub Window_Closing(sender As Object, e As CancelEventArgs)
        ' XML files are cleaned up before the principal is disposed. The startup path clears old
        ' files through CleanUpOldXMLFiles.
        DisplayDVRHelper.CleanUpXMLFiles()
        ' Quit and the idle logout both close the window: disposing the signed-in principal logs
        ' it out, writing the logout record and releasing its connection and licence.
        If TypeOf Thread.CurrentPrincipal Is ValvivioPrincipal Then CType(Thread.CurrentPrincipal, ValvivioPrincipal).Dispose()
    End Sub

End Class
