' Drives the main window's page navigation and application-level state. NavigateHome chooses the
' forced working-sites page, the main page or the software registration page from the settings and
' from the ValvivioPrincipal on the current thread, and the health-problem click handlers route to
' transaction, hardware and report views. The cached page fields are discarded together by
' ClearAllPages. Database and session events either toggle the connection banner through the
' dispatcher or stop the principal's heartbeat, show a message and end the process. Background
' database update progress and completion drive the busy state of the ApplicationState held in
' DataContext.
Imports System.Windows.Input

Partial Public Class MainWindow
    Inherits Window

    ''' <summary>
    ''' Chooses the home page for the current principal. When both settings flags are on and the
    ''' user may use several sites but currently works with all of them, the user is sent to the
    ''' working-site picker. Otherwise the main page is shown, the registration check runs, and the
    ''' single site's notes may be shown. The banner is refreshed in both branches.
    ''' </summary>
    Public Sub NavigateHome(ByVal clearForcedWorkingSiteSelection As Boolean)
        Dim mustShowSitesForWorking As Boolean =
                ApplicationSettings.AppSettings.CMACFeaturesEnabled AndAlso ApplicationSettings.AppSettings.ForcedWorkingSites
        Dim current As ValvivioPrincipal = TryCast(Threading.Thread.CurrentPrincipal, ValvivioPrincipal)
        ' With no ValvivioPrincipal there is nothing to show, and the banner text is not refreshed
        ' either.
        If current Is Nothing Then Exit Sub
        ' This condition is the counterpart of the one in UpdateUIToWorkingSites. "All sites" here
        ' means no working subset has been picked yet.
        If mustShowSitesForWorking AndAlso
                current.Sites.CanWorkWithMultipleSites AndAlso current.Sites.IsWorkingWithAllSites Then
            ' If the picker is already displayed, nothing is navigated, so repeated calls do not
            ' stack picker entries in the journal or reset a selection in progress.
            If Not TypeOf (ContentFrame.Content) Is ForcedWorkingSites Then
                If clearForcedWorkingSiteSelection Then
                    forceWorkingSites.ClearCurrentSelection()
                End If
                ContentFrame.Navigate(forceWorkingSites)
            End If
        Else
            ContentFrame.Navigate(mainPage)
            ' Invoke blocks until the delegate has run at Input priority. Any navigation it makes
            ' is issued after the main page navigation and replaces it.
            Me.Dispatcher.Invoke(Windows.Threading.DispatcherPriority.Input,
            Sub()
                ' Two cases lead to the registration page. In the first, TrialTimeLeft is 0 and
                ' the basic software is unregistered. In the second, the page has not been shown
                ' yet and either the database type is invalid or the basic software is
                ' unregistered. For example, with 10 trial days left, no registration and
                ' _registrationWasDisplayed False, the second case applies. This block does not
                ' set _registrationWasDisplayed.
                If Not (SoftwareRegistration.TrialTimeLeft <> 0 OrElse SoftwareRegistration.BasicSoftwareIsRegistered) OrElse
               (Not _registrationWasDisplayed AndAlso (Not SoftwareRegistration.DatabaseTypeIsValid OrElse
                Not SoftwareRegistration.BasicSoftwareIsRegistered)) Then
                    ContentFrame.Navigate(softwareRegistrationPage)
                End If
            End Sub)
            'Show the notes for the site if there is only one site.
            If ApplicationSettings.AppSettings.CMACFeaturesEnabled AndAlso
                ApplicationSettings.AppSettings.SiteNotesEnabled AndAlso
                current.Sites.Count = 1 AndAlso
                Not String.IsNullOrEmpty(current.Sites(0).SiteNotes) Then
                ' The message body is the site's text, a blank line, then the notes. The site's
                ' text is also used as the dialog title.
                Dim messageText As String = current.Sites(0).ToString() & Environment.NewLine & Environment.NewLine &
                    current.Sites(0).SiteNotes
                MessageBox.Show(messageText, current.Sites(0).ToString(), MessageBoxButton.OK, MessageBoxImage.Information)
            End If
        End If
        RefreshBannerText()
    End Sub

    ''' <summary>
    ''' Makes the bubble bar menu visible once a user in forced working-sites mode has narrowed work
    ''' to a subset of sites. This method only ever sets it Visible, never hides it.
    ''' </summary>
    Friend Sub UpdateUIToWorkingSites()
        Dim mustShowSitesForWorking As Boolean =
                    ApplicationSettings.AppSettings.CMACFeaturesEnabled AndAlso ApplicationSettings.AppSettings.ForcedWorkingSites
        Dim current As ValvivioPrincipal = TryCast(Threading.Thread.CurrentPrincipal, ValvivioPrincipal)

        If mustShowSitesForWorking AndAlso current.Sites.CanWorkWithMultipleSites AndAlso Not current.Sites.IsWorkingWithAllSites Then
            BubbleBarMenu.Visibility = Windows.Visibility.Visible
        End If
    End Sub

    Private Sub ClearHistory()
        ' Removes every back-journal entry one by one, so the Back button cannot return to pages
        ' shown before this call.
        If ContentFrame.CanGoBack Then
            While ContentFrame.CanGoBack
                ContentFrame.RemoveBackEntry()
            End While
        End If
    End Sub

    ''' <summary>
    ''' Drops every cached page reference so that later use starts from fresh instances.
    ''' </summary>
    Private Sub ClearAllPages()
        _personSearchPage = Nothing
        _personPage = Nothing
        _siteSearchPage = Nothing
        _userSearchPage = Nothing
        _userPage = Nothing
        _statusPage = Nothing
        _mainPage = Nothing
        _commonOptionalFieldSetup = Nothing
        _masterHolidaySetup = Nothing
        _globalCardTemplateSetup = Nothing
        _hardwareSetup = Nothing
        _siteInformation = Nothing
        _groupSetup = Nothing
        _assignSiteOptionalField = Nothing
        _siteHolidaySetup = Nothing
        _soundSetup = Nothing
        _prioritySetup = Nothing
        _deviceImageSetup = Nothing
        _timeZoneSetup = Nothing
        _assignTimeZones = Nothing
        _activeMapSetup = Nothing
        _transactionSetup = Nothing
        _groupStatusReportPage = Nothing
        _groupAccessReport = Nothing
        _deletedPeopleReportPage = Nothing
        _peopleInformationReport = Nothing
        _visitorInformationReport = Nothing
        _visitReport = Nothing
        _personReaderAccessReport = Nothing
        _timeZoneAssignmentReport = Nothing
        _transactionReportPage = Nothing
        _readerAccessReport = Nothing
        _present3Setup = Nothing
        _applicationUtilities = Nothing
        _importPeopleSetup = Nothing
        _exportPeopleSetup = Nothing
        _holidayReports = Nothing
        _peopleInOutReport = Nothing
        _cumulativeHoursReport = Nothing
        _customTransactionNameSetup = Nothing
        _defaultDeviceImagesSetup = Nothing
        _deviceStatusImagesSetup = Nothing
        _lockdownPage = Nothing
        _groupAccessSetup = Nothing
        _databaseMaintenanceSetup = Nothing
        _scheduledTaskSetup = Nothing
        _siteSetupReport = Nothing
        _systemLogReportPage = Nothing
        _credentialActiveOrExpiredReportPage = Nothing
        _credentialUnusedSinceReportPage = Nothing
        _doorAccessGrantedReportPage = Nothing
        _doorInOutSummaryReport = Nothing
        _doorAccessSummaryReport = Nothing
        _totalPeopleByHourReportPage = Nothing
        _transactionResponsePage = Nothing
        ' The registration page is the one page whose event handler is detached. This runs before
        ' the field is cleared so the discarded page no longer calls SoftwareWasRegistered on this
        ' window.
        If _softwareRegistrationPage IsNot Nothing Then
            RemoveHandler _softwareRegistrationPage.SoftwareRegistered, AddressOf SoftwareWasRegistered
        End If
        _softwareRegistrationPage = Nothing
        _bulkUpdatePage = Nothing
        _bulkUpdateCredentialsPage = Nothing
        _bulkPrintCardsPage = Nothing
        _alarmWatchSetup = Nothing
        _memoryViewer = Nothing
        _lockdownSetup = Nothing
        _blockLoadPage = Nothing
        _ePlexDoorAccessReport = Nothing
        _bestAvailableGuestCredentialsReport = Nothing
        _bestAvailableGuestRangesReport = Nothing
        _bestUsedGuestRangesReport = Nothing
        _bestDoorAccessReport = Nothing
        _bestGuestDoorAccessReport = Nothing
        _bestDoorCredentialAssignmentReport = Nothing
        _bestCredentialHistoryReport = Nothing
        _userPreferencePage = Nothing
        _koneGlobalMaskSetup = Nothing
        _forceWorkingSites = Nothing
        _gatewayInformationReportPage = Nothing
        _cardFormatSetupPage = Nothing
        _roomAvailablilitySearch = Nothing
        _firstUsageReport = Nothing
    End Sub

    ''' <summary>
    ''' Reapplies localized text to the window's fixed controls from ResourceTools, then refreshes
    ''' the login message in the same culture.
    ''' </summary>
    Private Sub ChangeCultureForMainWindowItems()
        SaveButton.Content = ResourceTools.GetResource("Save")
        BackButton.Content = ResourceTools.GetResource("Back")
        RefreshButton.Content = ResourceTools.GetResource("Refresh")
        UserNamelbl.Content = ResourceTools.GetResource("UserName")
        Passwordlbl.Content = ResourceTools.GetResource("Password")
        NewPasswordlbl.Content = ResourceTools.GetResource("NewPassword")
        ReenterPasswordlbl.Content = ResourceTools.GetResource("ReenterPassword")
        HelpItem.Header = ResourceTools.GetResource("Help")
        AuroraHelpItem.Header = ResourceTools.GetResource("AuroraHelp")
        DemonstrationItem.Header = ResourceTools.GetResource("Demonstration")
        AboutItem.Header = ResourceTools.GetResource("About")
        ResetStatusWindowItem.Header = ResourceTools.GetResource("ResetStatusWindowPosition")
        UserPreferencesItem.Header = ResourceTools.GetResource("UserPreferences")
        LanguageOpts.Header = ResourceTools.GetResource("SwitchLanguage")
        ToolsItem.Header = ResourceTools.GetResource("Tools")
        ToolsNetworkConnItem.Header = ResourceTools.GetResource("NetworkConnections")
        ToolsWindowServicesItem.Header = ResourceTools.GetResource("WindowServices")
        ToolsDeviceManagerItem.Header = ResourceTools.GetResource("DeviceManager")
        ToolsEventViewerItem.Header = ResourceTools.GetResource("WindowsEventViewer")
        ToolsWindowsFirewallItem.Header = ResourceTools.GetResource("WindowsFirewall")
        ToolsWindowsSysInfoItem.Header = ResourceTools.GetResource("WindowsSystemInformation")
        QuitItem.Header = ResourceTools.GetResource("Quit")
        HealthProblemsSoftwareRegistrationText.Text = ResourceTools.GetResource("SoftwareIsUnregistered")
        ' For example, with 14 trial days left, this produces the unregistered text, a space, 14,
        ' a space, then the days-left text.
        IsRegisteredInfo.Text = String.Format("{0} {1} {2}", ResourceTools.GetResource("SoftwareIsUnregistered"), SoftwareRegistration.TrialTimeLeft, ResourceTools.GetResource("DaysLeft"))

        UpdateFailedLoginText()

    End Sub

    ''' <summary>
    ''' The order of the checks matters. An authenticated ValvivioPrincipal clears the message. Next
    ''' comes the "FailedLogin" authentication type, then the password-reset case. If no branch
    ''' matches, the previous text stays.
    ''' </summary>
    Private Sub UpdateFailedLoginText()
        If TypeOf Threading.Thread.CurrentPrincipal Is ValvivioPrincipal AndAlso
                Threading.Thread.CurrentPrincipal.Identity.IsAuthenticated Then
            LoginMessage.Text = String.Empty
        ElseIf Threading.Thread.CurrentPrincipal.Identity.AuthenticationType = "FailedLogin" Then
            LoginMessage.Text = ResourceTools.GetResource("UserNameOrPasswordIncorrect")
        ElseIf TypeOf Threading.Thread.CurrentPrincipal.Identity Is ValvivioInvalidIdentity OrElse
                TypeOf Threading.Thread.CurrentPrincipal.Identity Is ValvivioIdentity AndAlso
                CType(Threading.Thread.CurrentPrincipal.Identity, ValvivioIdentity).RequiresPasswordReset Then

            LoginMessage.Text = ResourceTools.GetResource("NewPasswordRequired")
        End If
    End Sub

    Private Sub ValvivioWindowClosed(ByVal sender As Object, ByVal e As EventArgs)
        ' Clearing Content detaches the hosted page from the closed window, so the same page
        ' instance can be placed in another parent later. The implicit conversion requires sender
        ' to be a ValvivioDialogWindow.
        Dim win As ValvivioDialogWindow = sender
        win.Content = Nothing
    End Sub

    ''' <summary>
    ''' When software is registered update the menu bar if necessary and remove the registration info
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub SoftwareWasRegistered(ByVal fullSQLRegistered As Boolean)
        IsRegisteredInfo.Visibility = Visibility.Collapsed
        ' The custom logo is enabled only when the license covers it. Registration alone does not
        ' enable it.
        If SoftwareRegistration.IsLicensedFor(Enums.LicenseType.CustomLogo) Then
            mainPage.ShowCustomLogo = True
        End If
        ' The menu bar is rebuilt only for a full SQL registration. Other registrations just hide
        ' the trial notice.
        If fullSQLRegistered Then
            RebuildMenuBar()
        End If
    End Sub

    Private Sub ConnectionMessageVisibility(ByVal connectionLost As Boolean)
        If connectionLost Then
            DatabaseConnection.Visibility = Visibility.Visible
        Else
            DatabaseConnection.Visibility = Visibility.Collapsed
        End If
    End Sub

    ''' <summary>
    ''' Handles a lost database connection. The heartbeat stops before the blocking message box, so
    ''' no further heartbeats run while the user reads the message. The principal is then disposed
    ''' and the process ended.
    ''' </summary>
    Public Sub DatabaseConnectionLost()

        If TypeOf Threading.Thread.CurrentPrincipal Is ValvivioPrincipal Then
            CType(Threading.Thread.CurrentPrincipal, ValvivioPrincipal).SoftwareConnection.StopHeartBeat()
        End If
        MessageBox.Show(ResourceTools.GetResource("DatabaseConnectionLostAppEnd"), ResourceTools.GetResource("SessionNoLongerValidPrompt"),
                    MessageBoxButton.OK, MessageBoxImage.Exclamation)
        If TypeOf Threading.Thread.CurrentPrincipal Is ValvivioPrincipal Then
            ' End terminates the process at once without raising window closing events. It is
            ' reached only when a ValvivioPrincipal is current; otherwise the method returns and
            ' the application keeps running.
            CType(Threading.Thread.CurrentPrincipal, ValvivioPrincipal).Dispose()
            End
        End If

    End Sub

    ''' <summary>
    ''' Can be called from any thread. Both actions are queued on the window's dispatcher at Normal
    ''' priority and run in order: the connection banner is hidden first, then RefreshContent runs.
    ''' </summary>
    Public Sub DatabaseConnectionRestored()
        Dim action As New Action(Sub() ConnectionMessageVisibility(False))
        Me.Dispatcher.BeginInvoke(Threading.DispatcherPriority.Normal, action)
        Dim act As New Action(AddressOf RefreshContent)
        Me.Dispatcher.BeginInvoke(Threading.DispatcherPriority.Normal, act)


    End Sub

    ''' <summary>
    ''' When raised off the UI thread, the handler re-posts itself to the banner's dispatcher with
    ''' the same sender and arguments and returns. The state change is therefore applied only on the
    ''' UI thread.
    ''' </summary>
    Private Sub DatabaseStateChangedHandler(ByVal sender As Object, ByVal e As DAL.DatabaseStateChangedEventArgs)
        'are we in this changing state in the UI thread
        If Not DatabaseConnection.Dispatcher.CheckAccess() Then
            DatabaseConnection.Dispatcher.BeginInvoke(New DatabaseStateChangedHandlerDelegate(AddressOf DatabaseStateChangedHandler), New Object() {sender, e})
            Exit Sub

        End If

        ' States other than the two listed leave the banner's visibility unchanged.
        Select Case e.CurrentState
            Case DAL.DatabaseStateChangedEventArgs.DatabaseState.Unavailable
                DatabaseConnection.Visibility = Visibility.Collapsed
            Case DAL.DatabaseStateChangedEventArgs.DatabaseState.Available
                DatabaseConnection.Visibility = Visibility.Visible
        End Select
    End Sub

    ''' <summary>
    ''' Same sequence as DatabaseConnectionLost, with a session-invalid message: stop the heartbeat,
    ''' inform the user, then dispose and end.
    ''' </summary>
    Public Sub SoftwareConnectionNoLongerValid()
        If TypeOf Threading.Thread.CurrentPrincipal Is ValvivioPrincipal Then
            CType(Threading.Thread.CurrentPrincipal, ValvivioPrincipal).SoftwareConnection.StopHeartBeat()
        End If
        MessageBox.Show(ResourceTools.GetResource("SessionNoLongerValid"), ResourceTools.GetResource("SessionNoLongerValidPrompt"),
                    MessageBoxButton.OK, MessageBoxImage.Exclamation)
        If TypeOf Threading.Thread.CurrentPrincipal Is ValvivioPrincipal Then
            ' End terminates the process at once. It is reached only when a ValvivioPrincipal is
            ' current.
            CType(Threading.Thread.CurrentPrincipal, ValvivioPrincipal).Dispose()
            End
        End If

    End Sub

    Private Sub RefreshContent()


    End Sub

    ''' <summary>
    ''' The popup toggles only when at least one health check fails or the basic software is
    ''' unregistered. Otherwise it is forced closed. For example, a DatabaseSizeHealthProblem of 8
    ''' fails the below-7.5 check, so a click toggles the popup.
    ''' </summary>
    Private Sub ClickableGlobe_Click(sender As System.Object, e As System.Windows.RoutedEventArgs)
        Dim problems As HealthProblems = CType(Me.FindResource("HealthProblems"), HealthProblems)
        If Not (problems.TransactionsHealthProblem <= 0 AndAlso problems.DatabaseBackupExists AndAlso
            Not problems.BackupIsOld AndAlso problems.NumberOfInactivePanels <= 0 AndAlso
            problems.NumberOfLowBatteries <= 0 AndAlso
            problems.PanelConnectionLimit <= 0 AndAlso problems.DatabaseSizeHealthProblem < 7.5) OrElse
            (Not SoftwareRegistration.BasicSoftwareIsRegistered) Then

            Popup.IsOpen = Not Popup.IsOpen
        Else
            Popup.IsOpen = False
        End If

    End Sub

    Private Sub HealthProblemsTransactionsStackPanel_MouseLeftButtonUp(sender As System.Object, e As System.Windows.Input.MouseButtonEventArgs)
        ' Navigation to the transaction response page is gated by the "View-TransactionResponse"
        ' role. Without it, an error naming the page is shown instead.
        If Threading.Thread.CurrentPrincipal.IsInRole("View-TransactionResponse") Then
            ContentFrame.Navigate(transactionResponsePage)
        Else
            Dim title As String = ResourceTools.GetResource("TransactionResponse")
            Dim message As String = String.Format(ResourceTools.GetResource("NoPermissionToView"), title)
            MessageBox.Show(message, title, MessageBoxButton.OK, MessageBoxImage.Error)
        End If
    End Sub

    Private Sub HealthProblemsInactivePanelsStackPanel_MouseLeftButtonUp(sender As System.Object, e As System.Windows.Input.MouseButtonEventArgs)
        If Threading.Thread.CurrentPrincipal.IsInRole("View-Hardware") Then
            ' The search is limited to inactive panels before Initialize is called. Initialize is
            ' given the hardware setup page and the content frame to work with.
            siteSearchPage.InactivePanelsOnly = True
            siteSearchPage.Initialize(hardwareSetup, ContentFrame)
        Else
            Dim title As String = ResourceTools.GetResource("HardwareSetup")
            HelperFunctions.DisplayErrorMessage(String.Format(ResourceTools.GetResource("NoPermissionToView"), title), title)
        End If
    End Sub

    Private Sub NumberOfLowBatteries_MouseLeftButtonUp(sender As Object, e As System.Windows.Input.MouseButtonEventArgs)
        ' Opens the report viewer as a maximized modal dialog. A SecurityException is reported as
        ' a lack of permission, and any other failure as a generic report error.
        Try
            Dim view As New ValvivioDialogWindow
            view.Title = ResourceTools.GetResource("ValvivioAuroraReportViewer")
            view.Content = New ReportViewerPage
            view.WindowStartupLocation = WindowStartupLocation.CenterOwner
            view.WindowState = WindowState.Maximized
            view.ShowDialog()
        Catch ex As Security.SecurityException
            Dim title As String = ResourceTools.GetResource("LowBatteryStatusReport")
            HelperFunctions.DisplayErrorMessage(String.Format(ResourceTools.GetResource("NoPermission"), title), title)
        Catch ex As Exception
            HelperFunctions.DisplayErrorMessage(ResourceTools.GetResource("LowBatteryStatusReportError"), ResourceTools.GetResource("LowBatteryStatusReport"))
        End Try
    End Sub

    Private Sub HealthProblemsSoftwareRegistrationStackPanel_MouseLeftButtonUp(sender As System.Object, e As System.Windows.Input.MouseButtonEventArgs)
        ContentFrame.Navigate(softwareRegistrationPage)
        ' Navigation is asynchronous, so the update controls are hidden right after the
        ' registration page navigation has been requested.
        HideUpdateControls()
    End Sub

    Private Sub ContentFrame_Navigating(sender As Object, e As System.Windows.Navigation.NavigatingCancelEventArgs) Handles ContentFrame.Navigating
        ' Every frame navigation is cancelled while the database cannot be reached. This includes
        ' those made by NavigateHome and the health-problem handlers.
        If Not DAL.DbExtensions.DatabaseState.CanConnect Then
            e.Cancel = True
        End If


    End Sub

    Private Sub ResetStatusWindowItem_Click(sender As Object, e As RoutedEventArgs)
        Dim statusWindow As ValvivioDialogWindow = Nothing
        ' Finds the open dialog window that hosts the StatusDock. If several match, the last one
        ' in the enumeration is used.
        For Each openWindow As Object In Application.Current.Windows
            If TypeOf openWindow Is ValvivioDialogWindow Then
                If TypeOf openWindow.Content Is StatusDock Then
                    statusWindow = openWindow
                End If
            End If
        Next
        If statusWindow Is Nothing Then
            Dim current As ValvivioPrincipal = TryCast(Threading.Thread.CurrentPrincipal, ValvivioPrincipal)
            If current IsNot Nothing Then
                If current.Preferences.SerializedStatusLayout IsNot Nothing Then
                    ' The regex rewrites only the first two numbers after RestoreBounds. For
                    ' example, RestoreBounds="120,340,800,600" becomes
                    ' RestoreBounds="0,0,800,600". The saved size is kept and the position is
                    ' moved to the top left.
                    Dim searchString As String = "RestoreBounds=""\d*,\d*"
                    Dim replaceString As String = "RestoreBounds=""0,0"
                    Dim rxBounds As New Text.RegularExpressions.Regex(searchString)

                    ' The same Text.Encoding.Default is used to decode and re-encode, so the bytes
                    ' outside the replaced numbers round-trip unchanged.
                    Dim oldPreferences As String = Text.Encoding.Default.GetString(current.Preferences.SerializedStatusLayout)
                    Dim newPreferences As String = rxBounds.Replace(oldPreferences, replaceString)
                    current.Preferences.SerializedStatusLayout = Text.Encoding.Default.GetBytes(newPreferences)
                    current.Preferences.SaveStatusLayout()
                End If
            End If
        Else
            ' An open status window is moved to the screen's top left, restored if minimized, and
            ' brought to the front. The saved layout is left untouched in this case.
            statusWindow.Left = 0
            statusWindow.Top = 0
            If statusWindow.WindowState = WindowState.Minimized Then
                statusWindow.WindowState = WindowState.Normal
            End If
            statusWindow.Activate()
        End If
    End Sub

    ''' <summary>
    ''' Only a report of 0% switches to busy mode and the wait cursor. Every report, including 0%,
    ''' updates the message. For example, a report of 40 yields the "UpdatingDatabase" text followed
    ''' by "... 40%".
    ''' </summary>
    Private Sub DBUpdateProgressChanged(ByVal sender As Object, ByVal args As System.ComponentModel.ProgressChangedEventArgs)
        Dim appState As ApplicationState = TryCast(Me.DataContext, ApplicationState)
        If appState Is Nothing Then Exit Sub
        If args.ProgressPercentage = 0 Then
            appState.IsBusy = True
            Mouse.OverrideCursor = Cursors.Wait
        End If
        appState.BusyMessage = String.Format("{0}... {1}%", ResourceTools.GetResource("UpdatingDatabase"), args.ProgressPercentage)
    End Sub

    ''' <summary>
    ''' The busy state and the cursor override are cleared first, whether or not the update failed.
    ''' The cursor is reset even when DataContext is not an ApplicationState.
    ''' </summary>
    Private Sub DBUpdateComplete(ByVal sender As Object, ByVal args As System.ComponentModel.RunWorkerCompletedEventArgs)
        Dim appState As ApplicationState = TryCast(Me.DataContext, ApplicationState)
        If appState IsNot Nothing Then
            appState.IsBusy = False
            appState.BusyMessage = String.Empty
        End If
        Mouse.OverrideCursor = Nothing

        ' A failed update shows the version error, but DatabaseCheckCompleted is still called in
        ' every case.
        If args.Error IsNot Nothing Then
            MessageBox.Show(Utils.GetResource("DatabaseVersionIncorrect"), FileAttributes.AssemblyTitle, MessageBoxButton.OK, MessageBoxImage.Error)
        End If
        DatabaseCheckCompleted()
    End Sub

End Class
