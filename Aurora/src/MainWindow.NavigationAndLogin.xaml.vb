Imports Telerik.Windows.Controls
Imports System.ComponentModel
Imports Telerik.Windows
Imports System.DirectoryServices.AccountManagement
Imports System.DirectoryServices
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media.Animation
Imports Valvivio.ResourceTools
Imports System.Threading
Imports System.Dynamic
Imports Valvivio.Enums
Imports Valvivio.DAL
Imports System.ComponentModel.DataAnnotations
Imports SolusCommunicationLibrary
Imports Valvivio.DAL.Linq

Partial Public Class MainWindow
    Inherits System.Windows.Window

#Region "System Health"

    Private Sub CheckSystemHealthComplete()

        If TypeOf Thread.CurrentPrincipal Is ValvivioPrincipal Then

            Dim problems As HealthProblems = Me.FindResource("HealthProblems")
            If problems IsNot Nothing Then
                ' The alarm needs a logged-in ValvivioPrincipal, at least one transaction health
                ' problem, and the operator not having muted it. Background mode returns
                ' immediately so the UI thread is not blocked while it plays.
                If problems.TransactionsHealthProblem > 0 AndAlso Not CType(Thread.CurrentPrincipal, ValvivioPrincipal).Preferences.HealthProblemsMuteAlarmSound Then
                    My.Computer.Audio.Play(My.Resources.AuroraResources.alarm, AudioPlayMode.Background)
                End If
            End If
        End If

    End Sub

#End Region

#Region "Old Firmware Check"

    Private Sub CheckFirmware()

        ' The flag lives under HKEY_CURRENT_USER, so the firmware check runs once per Windows
        ' user. After that it is skipped for every later login, whichever operator signs in.
        If My.Computer.Registry.GetValue("HKEY_CURRENT_USER\Valvivio Aurora", "OldFirmwareCheck", Nothing) Is Nothing Then
            Dim warningText As New Text.StringBuilder()
            ' This cast assumes an authenticated ValvivioPrincipal. The only caller invokes it
            ' after that test has passed.
            For Each currentSite In CType(Thread.CurrentPrincipal, ValvivioPrincipal).Sites
                Dim affectedCredentials As Integer = currentSite.CredentialsAffectedByOldFirmware()
                If affectedCredentials > 0 Then warningText.AppendLine(String.Format(GetResource("CredentialsAffectedByOldFirmware"), currentSite.Name, affectedCredentials))
            Next

            If warningText.ToString.Length > 0 Then
                ' Format argument 0 is the per-site list and argument 1 is a line break for the
                ' resource text.
                MessageBox.Show(String.Format(GetResource("OldFirmwareWarning"), warningText.ToString, Environment.NewLine), GetResource("OldFirmware"), MessageBoxButton.OK, MessageBoxImage.Information)
            End If

            ' The flag is written even when no site had affected credentials, so a clean result
            ' also suppresses future checks.
            My.Computer.Registry.CurrentUser.CreateSubKey("Valvivio Aurora")
            My.Computer.Registry.SetValue("HKEY_CURRENT_USER\Valvivio Aurora", "OldFirmwareCheck", "1")

        End If

    End Sub

#End Region

#Region "Manage Working Sites Icon"

#End Region

#Region "Bubble Bar Menu"

    Private Sub BubbleBarMenu_PreviewMouseDown(ByVal sender As Object, ByVal e As MouseButtonEventArgs) Handles BubbleBarMenu.PreviewMouseDown

        'First check if we are clicking from the submenu itself
        HighlightedItemFeature.Text = ""
        HighlightedItemDetails.Text = ""

        'Make sure the menu item clicked has a handler
        If e.OriginalSource.datacontext.GetType Is GetType(BubbleBarMenuItem) Then

            ' Only the "EliteEdition" item has an action here; it opens the dealer website in the
            ' system's default handler.
            Select Case e.OriginalSource.datacontext.Details
                Case "EliteEdition"
                    Try
                        If Not String.IsNullOrEmpty(CType(SoftwareRegistration.DealerContact, ApplicationContact).WebSite) Then
                            System.Diagnostics.Process.Start(CType(SoftwareRegistration.DealerContact, ApplicationContact).WebSite)
                        Else
                            DisplayErrorMessage(GetResource("EliteEditionDealerWebsiteInfoMissing"), AssemblyTitle)
                        End If
                    Catch ex As Exception
                        DisplayErrorMessage(ex.Message, AssemblyTitle)
                    End Try
            End Select
        End If
    End Sub

    Private Sub theIcon_MouseEnter(ByVal sender As Object, ByVal e As MouseEventArgs)

        ' Feature details are shown only on the home page and only while the hovered item's
        ' submenu is closed, so they don't overlap an open submenu.
        If Object.Equals(ContentFrame.NavigationService.Content, mainPage) AndAlso Not CType(sender, MenuItem).IsSubmenuOpen Then

            'Populate the bubble bar items
            HighlightedItemFeature.Text = CType(sender.Datacontext, BubbleBarMenuItem).Details
            HighlightedItemDetails.Text = CType(sender.Datacontext, BubbleBarMenuItem).MoreDetails

        Else

            HighlightedItemFeature.Text = ""
            HighlightedItemDetails.Text = ""

        End If
    End Sub
    Private Sub MenuItemRoot_MouseLeave(ByVal sender As Object, ByVal e As MouseEventArgs)

        HighlightedItemFeature.Text = ""
        HighlightedItemDetails.Text = ""

    End Sub

#End Region

#Region "Update button"

    ''' <summary>
    ''' Hidden rather than Collapsed keeps each button's layout space, so the toolbar does not shift
    ''' when pages change.
    ''' </summary>
    Private Sub ShowUpdateControls()

        SaveButton.Visibility = Windows.Visibility.Visible
        RefreshButton.Visibility = Windows.Visibility.Visible

    End Sub
    Private Sub HideUpdateControls()

        SaveButton.Visibility = Windows.Visibility.Hidden
        RefreshButton.Visibility = Windows.Visibility.Hidden

    End Sub

    Private Sub ShowRefreshControlOnly()

        SaveButton.Visibility = Windows.Visibility.Hidden
        RefreshButton.Visibility = Windows.Visibility.Visible

    End Sub
    Private Sub ShowSaveControlOnly()

        SaveButton.Visibility = Windows.Visibility.Visible
        RefreshButton.Visibility = Windows.Visibility.Hidden

    End Sub

#End Region

#Region "Navigation Frame Logic"

    ''' <summary>
    ''' Current page for the frame control
    ''' </summary>
    Public ReadOnly Property CurrentPage() As System.Windows.Controls.Page
        Get
            Return TryCast(ContentFrame.NavigationService.Content, Page)
        End Get
    End Property

    ''' <summary>
    ''' The working-site check runs before the per-page settings, so pages see the current site
    ''' selection and the cases below can still override the menu and buttons.
    ''' </summary>
    Private Sub ContentFrame_NavigatedHandler(ByVal sender As Object, ByVal e As System.Windows.Navigation.NavigationEventArgs) Handles ContentFrame.Navigated

        'Check if working sites is enabled
        Dim cmacFeaturesEnabled As Boolean = ApplicationSettings.AppSettings.CMACFeaturesEnabled AndAlso ApplicationSettings.AppSettings.ForcedWorkingSites

        ' this ensures that the checks happen even if the page was near full screen
        CurrentWorkingSitesManager.CheckWorkingSites()

        ' if mutli working sites has become available we must update the grid
        ' between screens if working with all sites have to refresh the view/notes/...
        If cmacFeaturesEnabled Then RefreshViewManageWorkingSitesSelected()

        Dim contentPage As Page = TryCast(ContentFrame.NavigationService.Content, Page)
        If contentPage IsNot Nothing Then
            PageTitle.Text = contentPage.Title
        Else
            PageTitle.Text = ""
        End If
        Dim principal = TryCast(Thread.CurrentPrincipal, ValvivioPrincipal)

        'Make sure we always show the bubblebarmenu
        BubbleBarMenu.Visibility = Windows.Visibility.Visible
        BackButton.SetValue(UIElement.IsEnabledProperty, True)

        ' Matching is on the exact page type, so a subclass of a listed page falls through. Pages
        ' with an empty Case or no Case, such as Present3Setup, TransactionSetup and TimeZoneSetup,
        ' keep whatever Save/Refresh visibility the previous page left.
        Select Case e.Content.GetType
            Case GetType(PersonSearch)
                ShowRefreshControlOnly()
            Case GetType(PersonPage)
                ShowUpdateControls()
            Case GetType(SiteSearchPage)

                'Change the activeSite page title to include the site name instead of just the page type
                Dim pageName As String = GetResource(siteSearchPage.SetupControl.GetType().Name, "BubbleBarResources")
                If String.IsNullOrEmpty(pageName) Then
                    PageTitle.Text = String.Format(GetResource("SiteSearch"), siteSearchPage.SetupControl.GetType().Name)
                Else
                    PageTitle.Text = String.Format(GetResource("SiteSearch"), pageName)
                End If

                'Load the new content
                ShowRefreshControlOnly()

            Case GetType(SiteSetup)
                ShowUpdateControls()

                ' principal is only dereferenced when working-site features are on, because
                ' AndAlso stops at the first False.
                If cmacFeaturesEnabled AndAlso principal.Sites.CanWorkWithMultipleSites AndAlso principal.Sites.IsWorkingWithAllSites Then BubbleBarMenu.Visibility = Windows.Visibility.Hidden
            Case GetType(Present3Setup)
            Case GetType(SoundSetup), GetType(LockdownSetup)
                ShowUpdateControls()
            Case GetType(PrioritySetup)
                ShowUpdateControls()
            Case GetType(TransactionSetup)
            Case GetType(SiteOptionalFieldAssignment)
                ShowUpdateControls()
            Case GetType(OptionalFieldSetup)
                ShowUpdateControls()
            Case GetType(GroupSetup)
                ShowUpdateControls()
            Case GetType(GroupAccessLevelsSetup)
                ShowUpdateControls()
            Case GetType(TimeZoneSetup)
            Case GetType(AssignTimeZones)
                ShowUpdateControls()
            Case GetType(SiteHolidaySetup)
                ShowUpdateControls()
            Case GetType(ActiveMapTemplateEditor)
                ShowUpdateControls()
            Case GetType(DeviceImageSetup)
                ShowRefreshControlOnly()
            Case GetType(ActiveMapTemplateEditor)
                ShowUpdateControls()
            Case GetType(UserSearch)
                ShowRefreshControlOnly()
            Case GetType(UserPage)
                ShowUpdateControls()
            Case GetType(SoftwareRegistrationPage)
                ShowUpdateControls()
            Case GetType(ScheduledTaskSetup)
                ShowUpdateControls()
            Case GetType(MainPage)
                HideUpdateControls()
                PageTitle.Text = ""
                ' Invoke at Input priority lets pending dispatcher work of higher priority run
                ' before the navigation history is cleared.
                Dispatcher.Invoke(System.Windows.Threading.DispatcherPriority.Input, New System.Action(Sub() ClearHistory()))

                ' if working with sites and currently only for enabled working with all sites and this is home, hide 
                ' menu to avoid user from wandering off without understanding selection
                If ApplicationSettings.AppSettings IsNot Nothing AndAlso
                   ApplicationSettings.AppSettings.CMACFeaturesEnabled AndAlso ApplicationSettings.AppSettings.ForcedWorkingSites AndAlso
                   TypeOf Thread.CurrentPrincipal Is ValvivioPrincipal AndAlso
                   CType(Thread.CurrentPrincipal, ValvivioPrincipal).Sites.CanWorkWithMultipleSites AndAlso
                   CType(Thread.CurrentPrincipal, ValvivioPrincipal).Sites.IsWorkingWithAllSites Then

                    ' This runs while MainPage is already showing. The page NavigateHome loads
                    ' raises Navigated again, so under these same conditions it must not land back
                    ' on MainPage, or this handler would repeat.
                    NavigateHome()
                End If
            Case GetType(TransactionResponsePage)
                HideUpdateControls()
            Case GetType(MemView)
                HideUpdateControls()
            Case GetType(MasterHolidaySetup)
                ShowUpdateControls()
            Case GetType(CardTemplateEditor)
                ShowUpdateControls()
            Case GetType(ApplicationUtilities)
                ShowUpdateControls()
            Case GetType(DefaultDeviceImagesSetup)
                ShowRefreshControlOnly()
            Case GetType(DeviceStatusImagesSetup)
                ShowRefreshControlOnly()
            Case GetType(CustomTransactionNameSetup)
                ShowUpdateControls()
            Case GetType(ImportPeopleSetup)
                HideUpdateControls()
            Case GetType(ExportPeopleSetup)
                HideUpdateControls()
            Case GetType(LockdownPage)
                HideUpdateControls()
            Case GetType(DatabaseMaintenanceSetup)
                HideUpdateControls()

#Region "Reports"

            ' Every report in this list is read-only from the toolbar, so both Save and Refresh
            ' are hidden.
            Case GetType(PeopleInOutReport), GetType(CumulativeHoursReport), GetType(DeletedPeopleReportPage), GetType(DoorAccessGrantedReportPage), GetType(DoorInOutSummaryReport), GetType(DoorAccessSummaryReport), GetType(CredentialUnusedSinceReportPage), GetType(CredentialActiveOrExpiredReportPage), GetType(GroupStatusReportPage), GetType(GroupAccessReport), GetType(HolidayReports), GetType(PeopleInformationReport), GetType(VisitorInformationReport), GetType(VisitReport), GetType(PersonReaderAccessReport), GetType(ReaderAccessReport), GetType(SiteSetupReport), GetType(SystemLogReportPage), GetType(FirstUsageReport), GetType(TimeZoneAssignmentReport), GetType(EPlexDoorAccessReport), GetType(EPlexBatteryLevelReport), GetType(BestAvailableGuestCredentialsReport), GetType(BestAvailableGuestRangesReport), GetType(BestUsedGuestRangesReport), GetType(BestDoorAccessReport), GetType(BestGuestDoorAccessReport), GetType(BestDoorCredentialAssignmentReport), GetType(BestCredentialHistoryReport), GetType(GatewayInformationReportPage)
                HideUpdateControls()
            Case GetType(TotalPeopleByHourReportPage)
                ShowUpdateControls()
            Case GetType(TransactionReportPage)
                ShowSaveControlOnly()
            Case GetType(BlockLoadPage)
                HideUpdateControls()

#End Region

            Case GetType(UserPreferencesSetup)
                ShowUpdateControls()

                'Special case to set the menu back 
                If cmacFeaturesEnabled AndAlso principal.Sites.CanWorkWithMultipleSites AndAlso principal.Sites.IsWorkingWithAllSites Then BubbleBarMenu.Visibility = Windows.Visibility.Hidden
            Case GetType(KONEGlobalMaskSetup)
                ShowUpdateControls()
            ' This screen sets the working-site selection. Selecting here triggers the view
            ' refresh, which re-enters this page, so Back and the menu are removed to stop the
            ' operator looping out and back in.
            Case GetType(ForcedWorkingSites)

                ' we shouldn't select when working with all sites is the only thing available
                ' selecting updates the view and making a selection (in this screen, it causes an endless loop of callbacks)
                If principal.Sites.CanWorkWithMultipleSites AndAlso principal.Sites.IsWorkingWithAllSites Then

                    HideUpdateControls()

                    ' disable navigation back to the active page (will result in an endless loop)
                    BackButton.SetValue(UIElement.IsEnabledProperty, False)

                    ' hide the menu (so the user does not accidentally end up in strange locations through the menu
                    BubbleBarMenu.Visibility = Windows.Visibility.Hidden

                Else
                    ' go to home page instead
                    NavigateHome()

                End If

            Case GetType(CardFormatSetupPage)
                ShowUpdateControls()

            Case GetType(JalvaroSettingsPage)
                ShowUpdateControls()

        End Select

    End Sub

#End Region

#Region "Login/Logout"

    Private Sub LoginButton_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles LoginButton.Click

        ' The re-entered password is only compared while it is visible, i.e. in password-change
        ' mode. In plain login mode the check always passes.
        If Not ReenterPassword.IsVisible OrElse ReenterPassword.Password.Equals(NewPassword.Password) Then
            Try

                Using New WaitCursor

                    ' A collapsed NewPassword container means plain login mode. When it is
                    ' visible, the click changes the password instead, and _user is not reassigned
                    ' in that branch.
                    If CType(NewPassword.Parent, FrameworkElement).Visibility = Visibility.Collapsed Then

                        ' Login
                        _user = ValvivioPrincipal.Login(UserName.Text, UserPassword.Password)

                    Else
                        ' A rejected password change clears all four fields, so the operator
                        ' starts the change again from scratch.
                        If Not ValvivioPrincipal.ChangeLoggedInUserPassword(UserName.Text, UserPassword.Password, NewPassword.Password) Then
                            UserName.Clear()
                            UserPassword.Clear()
                            NewPassword.Clear()
                            ReenterPassword.Clear()
                        End If
                    End If
                End Using

                ' Check for database access and display a message if necessary
                If Not DatabaseState.CanConnect Then
                    MessageBox.Show(Utils.GetResource("DatabaseNotFoundMessage"), AssemblyTitle, MessageBoxButton.OK, MessageBoxImage.Error)
                    End
                End If

            Catch ex As System.Data.Common.DbException

                ' Show error if database service is not available
                MessageBox.Show(Utils.GetResource("DatabaseNotFoundMessage"), AssemblyTitle, MessageBoxButton.OK, MessageBoxImage.Error)
                End

            Catch ex As FailedLoginAttemptsExceededException

                MessageBox.Show(ex.Message, AssemblyTitle, MessageBoxButton.OK, MessageBoxImage.Error)
                End

            Catch ex As System.ComponentModel.DataAnnotations.ValidationException
                MessageBox.Show(ex.ValidationResult.ErrorMessage, AssemblyTitle, MessageBoxButton.OK, MessageBoxImage.Exclamation)

            Catch ex As NoLicensesAvailableException
                MessageBox.Show(ex.Message, AssemblyTitle, MessageBoxButton.OK, MessageBoxImage.Error)
                End

            Catch ex As PasswordComplexityException
                MessageBox.Show(ex.Message, AssemblyTitle, MessageBoxButton.OK, MessageBoxImage.Error)

            Catch ex As ValvivioDatabaseVersionException
                MessageBox.Show(Utils.GetResource("DatabaseVersionIncorrect"), AssemblyTitle, MessageBoxButton.OK, MessageBoxImage.Error)
                End
            End Try

        Else
            MessageBox.Show(GetResource("PasswordDoesNotMatch"), AssemblyTitle, MessageBoxButton.OK, MessageBoxImage.Exclamation)

        End If

        ' Ensure the target button is updated
        Thread.CurrentPrincipal = _user
        ' An empty property name tells WPF bindings that every property on this object may have
        ' changed.
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(String.Empty))

        ' Connect to the action manager
        If _user IsNot Nothing AndAlso TypeOf _user Is ValvivioPrincipal Then
            If _user.Identity.IsAuthenticated Then
                ' The heartbeat is only started for an authenticated principal. If the connection
                ' is lost, SoftwareConnectionNoLongerValid is raised.
                CType(_user, ValvivioPrincipal).SoftwareConnection.StartHeartBeat()
                AddHandler CType(_user, ValvivioPrincipal).SoftwareConnection.ConnectionNoLongerValid, AddressOf SoftwareConnectionNoLongerValid

                ' re-initialize menu bar (for window size detection
                RebuildMenuBar()

                UserName.Clear()
                UserPassword.Clear()
                NewPassword.Clear()
                ReenterPassword.Clear()

                ' make sure working sites image is updated
                Dim imageBinding As System.Windows.Data.BindingExpression = WorkingSitesCountImage.GetBindingExpression(Image.SourceProperty)
                ' The working-sites image binding does not observe the principal change, so its
                ' target is refreshed by hand after login.
                imageBinding.UpdateTarget()

                ' create auto logout timer
                _autoLogoutTimer = New System.Windows.Threading.DispatcherTimer()
                ' The tick runs every second; AutoLogoutTimer_Tick decides when to log out.
                _autoLogoutTimer.Interval = New TimeSpan(0, 0, 1)
                AddHandler _autoLogoutTimer.Tick, AddressOf AutoLogoutTimer_Tick
                _autoLogoutTimer.IsEnabled = True

            End If
        End If

        ' This is needed to update the datacontext to null and fire the property changed event to get the DP Icon to bind to 'userpicture' property properly.  
        ' If no one logs in and the user clicks the button, the 'user' param is nothing, so the binding 'userpicture' will throw an exception.  This methodology will fill the pic with the default 'no user(null)' graphic.
        MainDockPanel.DataContext = Nothing
        If Not Thread.CurrentPrincipal.Equals(Nothing) Then MainDockPanel.DataContext = Thread.CurrentPrincipal

        ' If no user has an authenticated identity, then we are logged out, so back to the login card and disable the maincommand selector, if not logged out and databasetype is valid, enable the maincommand selector and make the target button checked
        If SoftwareRegistration.DatabaseTypeIsValid AndAlso TypeOf _user Is ValvivioPrincipal AndAlso CType(_user, ValvivioPrincipal).Identity.IsAuthenticated Then
            ' The view model is looked up from the clicked button, so resolution starts at the
            ' button and walks up through its ancestors.
            Dim mwvm = TryCast(sender.FindResource("MainWindowVM"), MainWindowVM)

            ' The operator's preferred culture only overrides the UI language if the language was
            ' not already changed in this session.
            If mwvm IsNot Nothing AndAlso mwvm.LanguageHasBeenChanged = False AndAlso (CType(Thread.CurrentPrincipal, ValvivioPrincipal).Preferences IsNot Nothing) Then
                mwvm.CurrentCulture = CType(Thread.CurrentPrincipal, ValvivioPrincipal).Preferences.PreferredCulture
            End If

            ' start a timer which checks system health every 1 minute
            HealthProblemsTimer.Start()

            ' check & report on possible old firmware issues
            CheckFirmware()
        End If
        CType(Me.FindResource("MainWindowVM"), MainWindowVM).CheckUserLoggedIn()
        CurrentWorkingSitesManager.CheckUserLoggedIn()
        UpdateFailedLoginText()

        'if not logged out and databasetype is valid, set main access control screen settings
        If _user IsNot Nothing AndAlso TypeOf _user Is ValvivioPrincipal AndAlso _user.Identity.IsAuthenticated Then

            ' if working with sites is enabled and a different user logged on, start with all sites and in sites stty for someone else working with all sites
            If ApplicationSettings.AppSettings IsNot Nothing AndAlso
               ApplicationSettings.AppSettings.CMACFeaturesEnabled AndAlso
               ApplicationSettings.AppSettings.ForcedWorkingSites Then
                SetupForceWorkingSites()
                ' With forced working sites, each login starts from an empty site selection rather
                ' than the previous operator's choice.
                CType(_user, ValvivioPrincipal).Sites.Reset(New List(Of Site))

                ' update menu (avoid notes, ...)
                ClearHistory()
            End If

            NavigateHome(False)

            DisplayHealthWarning()
        End If

    End Sub

    Private Sub DisplayHealthWarning()

        ' Installations licensed for daily maintenance on a non-Express server never see the size
        ' warning.
        If SoftwareRegistration.IsLicensedFor(LicenseType.SQLDailyMaintenance) AndAlso Not DatabaseMaintenance.IsSQLServerExpress Then Exit Sub

        Dim problems As HealthProblems = DirectCast(Me.FindResource("HealthProblems"), HealthProblems)
        ' At 7.5 or above a warning is shown, and at 9.5 or above it uses the error icon. For
        ' example, 8.0 gives a warning icon and 9.6 an error icon; below 7.5 nothing is shown.
        If problems.DatabaseSizeHealthProblem >= 7.5 Then

            Dim messageResult = MessageBox.Show($"{problems.DatabaseSizeHealthProblemText}{Environment.NewLine}{Environment.NewLine}{GetResource("DatabaseSizeMessage")}", AssemblyTitle, System.Windows.MessageBoxButton.OKCancel, If(problems.DatabaseSizeHealthProblem >= 9.5, System.Windows.MessageBoxImage.Error, System.Windows.MessageBoxImage.Warning))

            ' OK opens the maintenance help topic; Cancel just dismisses the message.
            If messageResult = System.Windows.MessageBoxResult.OK Then
                HelpProvider.Help.ShowHelp("Database_Management/Database_Maintenance.htm")
            End If
        End If

    End Sub

#End Region

End Class
