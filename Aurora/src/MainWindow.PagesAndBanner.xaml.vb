' Builds, on first use, each page the main window can show, and caches it in a backing field so
' later reads return the same instance. A few pages get window handlers at creation, so the page
' itself decides which toolbar controls are visible as it moves between views. The code also
' builds the banner that lists the signed-in user's working sites, runs the forced-working-site
' flow, and performs startup in the constructor: startup checks, background worker wiring and
' first navigation to the main page. A timer built on first read runs a system health check every
' 30 seconds while the database can connect. Most of this code reads the current ValvivioPrincipal
' from Thread.CurrentPrincipal for site state.
Imports Telerik.Windows.Controls
Imports System.Windows.Threading
Imports System.ComponentModel
Imports Valvivio.BaseClassLibrary
Imports System.Security.Principal
Imports Valvivio.Reports
Imports System.Data.Linq
Imports System.Windows.Controls.Primitives
Imports System.Linq
Imports System.Reflection
Imports System.Threading
Imports System.Windows
Imports System.Windows.Markup
Imports System.Windows.Controls
Imports System.Windows.Data
Imports KS = Valvivio.Settings
Imports System.Resources
Imports System.Text

Partial Public Class MainWindow
    Inherits Window

    Private ReadOnly Property personSearchPage() As PersonSearch
        Get
            ' The constructor receives the personPage property, so the first read of this property
            ' also creates the shared PersonPage if no code has read it yet.
            If _personSearchPage Is Nothing Then _personSearchPage = New PersonSearch(personPage)
            Return _personSearchPage
        End Get
    End Property

    ''' <summary>
    ''' One PersonPage instance serves both the person search and the room availability search, so a
    ''' person opened from either search lands on the same page object and its state.
    ''' </summary>
    Private ReadOnly Property personPage() As PersonPage
        Get
            ' Create-on-first-read: the page is built once and the same instance is returned on
            ' every later read, so its state survives navigating away and back. Nothing here
            ' resets the field, so the instance lives as long as the window.
            If _personPage Is Nothing Then _personPage = New PersonPage
            Return _personPage
        End Get
    End Property

    Private ReadOnly Property roomAvailablilitySearch() As RoomAvailablilitySearch
        Get
            ' Gets the same PersonPage instance as personSearchPage, not a separate copy.
            If _roomAvailablilitySearch Is Nothing Then _roomAvailablilitySearch = New RoomAvailablilitySearch(personPage)
            Return _roomAvailablilitySearch
        End Get
    End Property

    Private ReadOnly Property siteSearchPage() As SiteSearchPage
        Get
            If _siteSearchPage Is Nothing Then _siteSearchPage = New SiteSearchPage
            Return _siteSearchPage
        End Get
    End Property

    Private ReadOnly Property userSearchPage() As UserSearch
        Get
            ' The user search is bound to the cached userPage, so reading it creates the UserPage
            ' and attaches its Loaded handler if neither exists yet.
            If _userSearchPage Is Nothing Then _userSearchPage = New UserSearch(userPage)
            Return _userSearchPage
        End Get
    End Property

    Private ReadOnly Property userPage() As UserPage
        Get
            If _userPage Is Nothing Then
                _userPage = New UserPage
                ' The handler is attached inside the creation branch, so it is added once. Loaded
                ' can fire each time the page enters the visual tree, so the update controls are
                ' shown on every navigation to the page, not only the first.
                AddHandler _userPage.Loaded, AddressOf ShowUpdateControls
            End If
            Return _userPage
        End Get
    End Property

    Private ReadOnly Property mainPage() As MainPage
        Get
            If _mainPage Is Nothing Then _mainPage = New MainPage
            Return _mainPage
        End Get
    End Property

    Private ReadOnly Property optionalFieldSetup() As OptionalFieldSetup
        Get
            ' The backing field is named _commonOptionalFieldSetup rather than following the
            ' property name. Any code that reads that field directly sees Nothing until this
            ' property has been read once.
            If _commonOptionalFieldSetup Is Nothing Then _commonOptionalFieldSetup = New OptionalFieldSetup
            Return _commonOptionalFieldSetup
        End Get
    End Property

    Private ReadOnly Property masterHolidaySetup() As MasterHolidaySetup
        Get
            If _masterHolidaySetup Is Nothing Then _masterHolidaySetup = New MasterHolidaySetup
            Return _masterHolidaySetup
        End Get
    End Property

    Private ReadOnly Property globalCardTemplateSetup() As CardTemplateEditor
        Get
            If _globalCardTemplateSetup Is Nothing Then _globalCardTemplateSetup = New CardTemplateEditor
            Return _globalCardTemplateSetup
        End Get
    End Property

    Private ReadOnly Property hardwareSetup() As HardwareSetup
        Get
            ' The page raises its own events as it switches views: its search view leaves only the
            ' refresh control on the toolbar, and its details view shows the update controls. The
            ' handlers are added only when the page is created, so they are never duplicated.
            If _hardwareSetup Is Nothing Then
                _hardwareSetup = New HardwareSetup
                AddHandler _hardwareSetup.SearchDisplayed, AddressOf ShowRefreshControlOnly
                AddHandler _hardwareSetup.DetailsDisplayed, AddressOf ShowUpdateControls
            End If
            Return _hardwareSetup
        End Get
    End Property

    Private ReadOnly Property siteInformation() As SiteInformation
        Get
            If _siteInformation Is Nothing Then _siteInformation = New SiteInformation
            Return _siteInformation
        End Get
    End Property

    ''' <summary>
    ''' Gives code elsewhere in the assembly the same cached SiteInformation instance the window
    ''' uses, creating it on the first call if needed.
    ''' </summary>
    Friend Function GetSiteInformationPage() As SiteInformation
        Return siteInformation
    End Function

    Private ReadOnly Property groupSetup() As GroupSetup
        Get
            If _groupSetup Is Nothing Then _groupSetup = New GroupSetup
            Return _groupSetup
        End Get
    End Property

    Private ReadOnly Property assignSiteOptionalField() As SiteOptionalFieldAssignment
        Get
            If _assignSiteOptionalField Is Nothing Then _assignSiteOptionalField = New SiteOptionalFieldAssignment
            Return _assignSiteOptionalField
        End Get
    End Property

    Private ReadOnly Property timeZoneSetup() As TimeZoneSetup
        Get
            ' Same view-driven toolbar wiring as hardwareSetup: refresh only for the search view,
            ' update controls for the details view.
            If _timeZoneSetup Is Nothing Then
                _timeZoneSetup = New TimeZoneSetup
                AddHandler _timeZoneSetup.SearchDisplayed, AddressOf ShowRefreshControlOnly
                AddHandler _timeZoneSetup.DetailsDisplayed, AddressOf ShowUpdateControls
            End If
            Return _timeZoneSetup
        End Get
    End Property

    Private ReadOnly Property siteHolidaySetup() As SiteHolidaySetup
        Get
            If _siteHolidaySetup Is Nothing Then _siteHolidaySetup = New SiteHolidaySetup
            Return _siteHolidaySetup
        End Get
    End Property

    Private ReadOnly Property soundSetup() As SoundSetup
        Get
            If _soundSetup Is Nothing Then _soundSetup = New SoundSetup
            Return _soundSetup
        End Get
    End Property

    Private ReadOnly Property prioritySetup() As PrioritySetup
        Get
            If _prioritySetup Is Nothing Then _prioritySetup = New PrioritySetup
            Return _prioritySetup
        End Get
    End Property

    Private ReadOnly Property deviceImageSetup() As DeviceImageSetup
        Get
            If _deviceImageSetup Is Nothing Then _deviceImageSetup = New DeviceImageSetup
            Return _deviceImageSetup
        End Get
    End Property

    Private ReadOnly Property assignTimeZones() As AssignTimeZones
        Get
            If _assignTimeZones Is Nothing Then _assignTimeZones = New AssignTimeZones
            Return _assignTimeZones
        End Get
    End Property

    Private ReadOnly Property activeMapSetup() As ActiveMapTemplateEditor
        Get
            If _activeMapSetup Is Nothing Then _activeMapSetup = New ActiveMapTemplateEditor
            Return _activeMapSetup
        End Get
    End Property

    Private ReadOnly Property transactionSetup() As TransactionSetup
        Get
            ' Same search and details toolbar wiring as hardwareSetup and timeZoneSetup.
            If _transactionSetup Is Nothing Then
                _transactionSetup = New TransactionSetup
                AddHandler _transactionSetup.SearchDisplayed, AddressOf ShowRefreshControlOnly
                AddHandler _transactionSetup.DetailsDisplayed, AddressOf ShowUpdateControls
            End If
            Return _transactionSetup
        End Get
    End Property

    Private ReadOnly Property groupStatusReportPage() As GroupStatusReportPage
        Get
            If _groupStatusReportPage Is Nothing Then _groupStatusReportPage = New GroupStatusReportPage
            Return _groupStatusReportPage
        End Get
    End Property

    Private ReadOnly Property groupAccessReport() As GroupAccessReport
        Get
            If _groupAccessReport Is Nothing Then _groupAccessReport = New GroupAccessReport
            Return _groupAccessReport
        End Get
    End Property

    Private ReadOnly Property deletedPeopleReportPage() As DeletedPeopleReportPage
        Get
            If _deletedPeopleReportPage Is Nothing Then _deletedPeopleReportPage = New DeletedPeopleReportPage
            Return _deletedPeopleReportPage
        End Get
    End Property

    Private ReadOnly Property peopleInformationReport() As PeopleInformationReport
        Get
            If _peopleInformationReport Is Nothing Then _peopleInformationReport = New PeopleInformationReport
            Return _peopleInformationReport
        End Get
    End Property

    Private ReadOnly Property visitorInformationReport() As VisitorInformationReport
        Get
            If _visitorInformationReport Is Nothing Then _visitorInformationReport = New VisitorInformationReport
            Return _visitorInformationReport
        End Get
    End Property

    Private ReadOnly Property visitReport() As VisitReport
        Get
            If _visitReport Is Nothing Then _visitReport = New VisitReport
            Return _visitReport
        End Get
    End Property

    Private ReadOnly Property personReaderAccessReport() As PersonReaderAccessReport
        Get
            If _personReaderAccessReport Is Nothing Then _personReaderAccessReport = New PersonReaderAccessReport
            Return _personReaderAccessReport
        End Get
    End Property

    Private ReadOnly Property timeZoneAssignmentReport() As TimeZoneAssignmentReport
        Get
            If _timeZoneAssignmentReport Is Nothing Then _timeZoneAssignmentReport = New TimeZoneAssignmentReport
            Return _timeZoneAssignmentReport
        End Get
    End Property

    Private ReadOnly Property transactionReportPage() As TransactionReportPage
        Get
            If _transactionReportPage Is Nothing Then _transactionReportPage = New TransactionReportPage
            Return _transactionReportPage
        End Get
    End Property

    Private ReadOnly Property readerAccessReport() As ReaderAccessReport
        Get
            If _readerAccessReport Is Nothing Then _readerAccessReport = New ReaderAccessReport
            Return _readerAccessReport
        End Get
    End Property

    Private ReadOnly Property applicationUtilities() As ApplicationUtilities
        Get
            If _applicationUtilities Is Nothing Then _applicationUtilities = New ApplicationUtilities
            Return _applicationUtilities
        End Get
    End Property

    Private ReadOnly Property importPeopleSetup() As ImportPeopleSetup
        Get
            If _importPeopleSetup Is Nothing Then _importPeopleSetup = New ImportPeopleSetup
            Return _importPeopleSetup
        End Get
    End Property

    Private ReadOnly Property exportPeopleSetup() As ExportPeopleSetup
        Get
            If _exportPeopleSetup Is Nothing Then _exportPeopleSetup = New ExportPeopleSetup
            Return _exportPeopleSetup
        End Get
    End Property

    Private ReadOnly Property holidayReports() As HolidayReports
        Get
            If _holidayReports Is Nothing Then _holidayReports = New HolidayReports
            Return _holidayReports
        End Get
    End Property

    Private ReadOnly Property peopleInOutReport() As PeopleInOutReport
        Get
            If _peopleInOutReport Is Nothing Then _peopleInOutReport = New PeopleInOutReport
            Return _peopleInOutReport
        End Get
    End Property

    Private ReadOnly Property cumulativeHoursReport() As CumulativeHoursReport
        Get
            If _cumulativeHoursReport Is Nothing Then _cumulativeHoursReport = New CumulativeHoursReport
            Return _cumulativeHoursReport
        End Get
    End Property

    Private ReadOnly Property customTransactionNameSetup() As CustomTransactionNameSetup
        Get
            If _customTransactionNameSetup Is Nothing Then _customTransactionNameSetup = New CustomTransactionNameSetup
            Return _customTransactionNameSetup
        End Get
    End Property

    Private ReadOnly Property defaultDeviceImagesSetup() As DefaultDeviceImagesSetup
        Get
            If _defaultDeviceImagesSetup Is Nothing Then _defaultDeviceImagesSetup = New DefaultDeviceImagesSetup
            Return _defaultDeviceImagesSetup
        End Get
    End Property

    Private ReadOnly Property deviceStatusImagesSetup() As DeviceStatusImagesSetup
        Get
            If _deviceStatusImagesSetup Is Nothing Then _deviceStatusImagesSetup = New DeviceStatusImagesSetup
            Return _deviceStatusImagesSetup
        End Get
    End Property

    Private ReadOnly Property present3Setup() As Present3Setup
        Get
            If _present3Setup Is Nothing Then _present3Setup = New Present3Setup
            Return _present3Setup
        End Get
    End Property

    Private ReadOnly Property lockdownPage() As LockdownPage
        Get
            If _lockdownPage Is Nothing Then _lockdownPage = New LockdownPage
            Return _lockdownPage
        End Get
    End Property

    Private ReadOnly Property groupAccessSetup() As GroupAccessLevelsSetup
        Get
            If _groupAccessSetup Is Nothing Then
                _groupAccessSetup = New GroupAccessLevelsSetup
                ' The advanced-view preference is read only when the page is created. A later
                ' change to the preference does not reach the existing instance. The cast throws
                ' if the current principal is not a ValvivioPrincipal.
                _groupAccessSetup.AdvancedView = DirectCast(Thread.CurrentPrincipal, ValvivioPrincipal).Preferences.UseAdvancedSearch
            End If
            Return _groupAccessSetup
        End Get
    End Property

    Private ReadOnly Property databaseMaintenanceSetup() As DatabaseMaintenanceSetup
        Get
            ' The update controls follow the tab in view: the backup schedule tab shows them and
            ' any other tab hides them, so save actions appear only where the page raises
            ' BackupScheduleDisplayed.
            If _databaseMaintenanceSetup Is Nothing Then
                _databaseMaintenanceSetup = New DatabaseMaintenanceSetup
                AddHandler _databaseMaintenanceSetup.BackupScheduleDisplayed, AddressOf ShowUpdateControls
                AddHandler _databaseMaintenanceSetup.OtherTabsDisplayed, AddressOf HideUpdateControls
            End If
            Return _databaseMaintenanceSetup
        End Get
    End Property

    Private ReadOnly Property scheduledTaskSetup() As ScheduledTaskSetup
        Get
            ' Same search and details toolbar wiring as the other setup pages that raise
            ' SearchDisplayed and DetailsDisplayed.
            If _scheduledTaskSetup Is Nothing Then
                _scheduledTaskSetup = New ScheduledTaskSetup
                AddHandler _scheduledTaskSetup.SearchDisplayed, AddressOf ShowRefreshControlOnly
                AddHandler _scheduledTaskSetup.DetailsDisplayed, AddressOf ShowUpdateControls
            End If
            Return _scheduledTaskSetup
        End Get
    End Property

    Private ReadOnly Property siteSetupReport() As SiteSetupReport
        Get
            If _siteSetupReport Is Nothing Then _siteSetupReport = New SiteSetupReport
            Return _siteSetupReport
        End Get
    End Property

    Private ReadOnly Property systemLogReportPage() As SystemLogReportPage
        Get
            If _systemLogReportPage Is Nothing Then _systemLogReportPage = New SystemLogReportPage
            Return _systemLogReportPage
        End Get
    End Property

    Private ReadOnly Property credentialActiveOrExpiredReportPage() As CredentialActiveOrExpiredReportPage
        Get
            If _credentialActiveOrExpiredReportPage Is Nothing Then _credentialActiveOrExpiredReportPage = New CredentialActiveOrExpiredReportPage
            Return _credentialActiveOrExpiredReportPage
        End Get
    End Property

    Private ReadOnly Property credentialUnusedSinceReportPage() As CredentialUnusedSinceReportPage
        Get
            If _credentialUnusedSinceReportPage Is Nothing Then _credentialUnusedSinceReportPage = New CredentialUnusedSinceReportPage
            Return _credentialUnusedSinceReportPage
        End Get
    End Property

    Private ReadOnly Property doorAccessGrantedReportPage() As DoorAccessGrantedReportPage
        Get
            If _doorAccessGrantedReportPage Is Nothing Then _doorAccessGrantedReportPage = New DoorAccessGrantedReportPage
            Return _doorAccessGrantedReportPage
        End Get
    End Property

    Private ReadOnly Property doorInOutSummaryReport() As DoorInOutSummaryReport
        Get
            If _doorInOutSummaryReport Is Nothing Then _doorInOutSummaryReport = New DoorInOutSummaryReport
            Return _doorInOutSummaryReport
        End Get
    End Property

    Private ReadOnly Property doorAccessSummaryReport() As DoorAccessSummaryReport
        Get
            If _doorAccessSummaryReport Is Nothing Then _doorAccessSummaryReport = New DoorAccessSummaryReport
            Return _doorAccessSummaryReport
        End Get
    End Property

    Private ReadOnly Property totalPeopleByHourReportPage() As TotalPeopleByHourReportPage
        Get
            If _totalPeopleByHourReportPage Is Nothing Then _totalPeopleByHourReportPage = New TotalPeopleByHourReportPage
            Return _totalPeopleByHourReportPage
        End Get
    End Property

    Private ReadOnly Property softwareRegistrationPage() As SoftwareRegistrationPage
        Get
            If _softwareRegistrationPage Is Nothing Then
                _softwareRegistrationPage = New SoftwareRegistrationPage
                ' Registration success is routed to the window's SoftwareWasRegistered handler,
                ' attached once when the page is first built.
                AddHandler _softwareRegistrationPage.SoftwareRegistered, AddressOf SoftwareWasRegistered
            End If
            Return _softwareRegistrationPage
        End Get
    End Property

    Private ReadOnly Property bulkUpdatePage() As BulkUpdatePage
        Get
            If _bulkUpdatePage Is Nothing Then _bulkUpdatePage = New BulkUpdatePage
            Return _bulkUpdatePage
        End Get
    End Property

    Private ReadOnly Property bulkUpdateCredentialsPage() As BulkUpdateCredentialsPage
        Get
            If _bulkUpdateCredentialsPage Is Nothing Then _bulkUpdateCredentialsPage = New BulkUpdateCredentialsPage
            Return _bulkUpdateCredentialsPage
        End Get
    End Property

    Private ReadOnly Property bulkPrintCardsPage() As BulkPrintCardsPage
        Get
            If _bulkPrintCardsPage Is Nothing Then _bulkPrintCardsPage = New BulkPrintCardsPage
            Return _bulkPrintCardsPage
        End Get
    End Property

    Private ReadOnly Property transactionResponsePage() As TransactionResponsePage
        Get
            If _transactionResponsePage Is Nothing Then _transactionResponsePage = New TransactionResponsePage
            Return _transactionResponsePage
        End Get
    End Property

    Private ReadOnly Property alarmWatchSetup() As AlarmWatchSetup
        Get
            If _alarmWatchSetup Is Nothing Then _alarmWatchSetup = New AlarmWatchSetup
            Return _alarmWatchSetup
        End Get
    End Property

    Private ReadOnly Property MemoryViewer() As MemView
        Get
            If _memoryViewer Is Nothing Then _memoryViewer = New MemView
            Return _memoryViewer
        End Get
    End Property

    Private ReadOnly Property blockLoadPage() As BlockLoadPage
        Get
            If _blockLoadPage Is Nothing Then _blockLoadPage = New BlockLoadPage
            Return _blockLoadPage
        End Get
    End Property

    Private ReadOnly Property gatewayInformationReportPage() As GatewayInformationReportPage
        Get
            If _gatewayInformationReportPage Is Nothing Then _gatewayInformationReportPage = New GatewayInformationReportPage
            Return _gatewayInformationReportPage
        End Get
    End Property

    Private ReadOnly Property userPreferencePage() As UserPreferencesSetup
        Get
            If _userPreferencePage Is Nothing Then _userPreferencePage = New UserPreferencesSetup
            Return _userPreferencePage
        End Get
    End Property

    Private ReadOnly Property cardFormatSetupPage() As CardFormatSetupPage
        Get
            If _cardFormatSetupPage Is Nothing Then _cardFormatSetupPage = New CardFormatSetupPage
            Return _cardFormatSetupPage
        End Get
    End Property

    Private ReadOnly Property EPlexDoorAccessReport() As EPlexDoorAccessReport
        Get
            If _ePlexDoorAccessReport Is Nothing Then _ePlexDoorAccessReport = New EPlexDoorAccessReport
            Return _ePlexDoorAccessReport
        End Get
    End Property

    Private ReadOnly Property EPlexBatteryLevelReport() As EPlexBatteryLevelReport
        Get
            If _ePlexBatteryLevelReport Is Nothing Then _ePlexBatteryLevelReport = New EPlexBatteryLevelReport
            Return _ePlexBatteryLevelReport
        End Get
    End Property

    Private ReadOnly Property BestAvailableGuestCredentialsReport() As BestAvailableGuestCredentialsReport
        Get
            If _bestAvailableGuestCredentialsReport Is Nothing Then _bestAvailableGuestCredentialsReport = New BestAvailableGuestCredentialsReport
            Return _bestAvailableGuestCredentialsReport
        End Get
    End Property

    Private ReadOnly Property BestAvailableGuestRangesReport() As BestAvailableGuestRangesReport
        Get
            If _bestAvailableGuestRangesReport Is Nothing Then _bestAvailableGuestRangesReport = New BestAvailableGuestRangesReport
            Return _bestAvailableGuestRangesReport
        End Get
    End Property

    Private ReadOnly Property BestUsedGuestRangesReport() As BestUsedGuestRangesReport
        Get
            If _bestUsedGuestRangesReport Is Nothing Then _bestUsedGuestRangesReport = New BestUsedGuestRangesReport
            Return _bestUsedGuestRangesReport
        End Get
    End Property

    Private ReadOnly Property BestDoorAccessReport() As BestDoorAccessReport
        Get
            If _bestDoorAccessReport Is Nothing Then _bestDoorAccessReport = New BestDoorAccessReport
            Return _bestDoorAccessReport
        End Get
    End Property

    Private ReadOnly Property BestGuestDoorAccessReport() As BestGuestDoorAccessReport
        Get
            If _bestGuestDoorAccessReport Is Nothing Then _bestGuestDoorAccessReport = New BestGuestDoorAccessReport
            Return _bestGuestDoorAccessReport
        End Get
    End Property

    Private ReadOnly Property BestDoorCredentialAssignmentReport() As BestDoorCredentialAssignmentReport
        Get
            If _bestDoorCredentialAssignmentReport Is Nothing Then _bestDoorCredentialAssignmentReport = New BestDoorCredentialAssignmentReport
            Return _bestDoorCredentialAssignmentReport
        End Get
    End Property

    Private ReadOnly Property BestCredentialHistoryReport() As BestCredentialHistoryReport
        Get
            If _bestCredentialHistoryReport Is Nothing Then _bestCredentialHistoryReport = New BestCredentialHistoryReport
            Return _bestCredentialHistoryReport
        End Get
    End Property

    Private ReadOnly Property koneGlobalMaskSetup() As KONEGlobalMaskSetup
        Get
            If _koneGlobalMaskSetup Is Nothing Then _koneGlobalMaskSetup = New KONEGlobalMaskSetup
            Return _koneGlobalMaskSetup
        End Get
    End Property

    Private ReadOnly Property lockdownSetup() As LockdownSetup
        Get
            If _lockdownSetup Is Nothing Then _lockdownSetup = New LockdownSetup
            Return _lockdownSetup
        End Get
    End Property

    Private ReadOnly Property firstUsageReport() As FirstUsageReport
        Get
            If _firstUsageReport Is Nothing Then _firstUsageReport = New FirstUsageReport
            Return _firstUsageReport
        End Get
    End Property

    ''' <summary>
    ''' Unlike the other page properties, creation is delegated to SetupForceWorkingSites, so the
    ''' first read also runs the page's logged-in check.
    ''' </summary>
    Private ReadOnly Property forceWorkingSites() As ForcedWorkingSites
        Get
            SetupForceWorkingSites()
            Return _forceWorkingSites
        End Get
    End Property

    Private ReadOnly Property JalvaroSettings() As JalvaroSettingsPage
        Get
            If _jalvaroSettingsPage Is Nothing Then _jalvaroSettingsPage = New JalvaroSettingsPage
            Return _jalvaroSettingsPage
        End Get
    End Property

#Region "  Page Initialization  "
    ''' <summary>
    ''' Runs the setup only on the first call and does nothing after that. The window reference is
    ''' assigned before CheckUserLoggedIn, so the page already holds the window when that call runs.
    ''' </summary>
    Private Sub SetupForceWorkingSites()
        If _forceWorkingSites Is Nothing Then
            _forceWorkingSites = New ForcedWorkingSites
            _forceWorkingSites.MainWindowReference = Me
            _forceWorkingSites.CheckUserLoggedIn()
        End If
    End Sub

    ''' <summary>
    ''' Resets navigation after a new forced site selection. History is cleared before going home,
    ''' so back navigation cannot return to pages that were opened under the previous selection. The
    ''' banner and the working-sites view are then rebuilt from the principal's new sites.
    ''' </summary>
    Private Sub ForcedWorkingSitesSelected()
        Me.ClearHistory()

        Me.NavigateHome()

        RefreshBannerText()

        CurrentWorkingSitesManager.ResetWorkingOptions()
        CurrentWorkingSitesManager.RefreshView()
    End Sub

    ''' <summary>
    ''' Repeats only the working-sites reset and refresh from ForcedWorkingSitesSelected. It leaves
    ''' history, the current page and the banner unchanged.
    ''' </summary>
    Private Sub RefreshViewManageWorkingSitesSelected()
        CurrentWorkingSitesManager.ResetWorkingOptions()
        CurrentWorkingSitesManager.RefreshView()
    End Sub

    ''' <summary>
    ''' Builds the site banner from the principal's current sites. Each site is written as two
    ''' spaces, its text, two spaces and a bar, and the trailing three characters are then removed.
    ''' For sites A and B the builder holds "  A  |  B  |", which becomes "  A  |  B". If the
    ''' builder stays empty, the banner area is collapsed and its list cleared.
    ''' </summary>
    Private Sub RefreshBannerText()
        Dim currentSites As New StringBuilder

        ' Every condition must hold: settings loaded, CMAC features and forced working sites
        ' enabled, and a user who can work with several sites but is not using all of them. The
        ' TypeOf test comes first and AndAlso short-circuits, so the DirectCast calls later in the
        ' same condition are reached only for a ValvivioPrincipal.
        If Not ApplicationSettings.AppSettings Is Nothing AndAlso TypeOf Thread.CurrentPrincipal Is ValvivioPrincipal AndAlso
            ApplicationSettings.AppSettings.CMACFeaturesEnabled AndAlso
            ApplicationSettings.AppSettings.ForcedWorkingSites AndAlso DirectCast(Thread.CurrentPrincipal, ValvivioPrincipal).Sites.CanWorkWithMultipleSites AndAlso
            Not DirectCast(Thread.CurrentPrincipal, ValvivioPrincipal).Sites.IsWorkingWithAllSites Then
            ' The site list is filled only under a CYVORIA license. Under any other license the
            ' builder stays empty and the banner collapses, even when all the conditions above
            ' hold.
            If SoftwareRegistration.IsCYVORIALicense Then
                For Each iSite In DirectCast(Thread.CurrentPrincipal, ValvivioPrincipal).Sites
                    currentSites.Append("  ")
                    currentSites.Append(iSite.ToString)
                    currentSites.Append("  |")
                Next
            End If
        End If

        ' Length is above zero only when at least one site was appended. Each site adds at least
        ' five characters, so removing the last three stays in range and drops only the final "
        ' |".
        If currentSites.Length > 0 Then
            currentSites.Remove(currentSites.Length - 3, 3)
            CurrentSitesInfo.Visibility = Windows.Visibility.Visible
            ' The detail list binds to the principal's Sites collection itself, not to the joined
            ' string, so it shows the site objects as the list's templates render them.
            CurrentSiteDetails.ItemsSource = DirectCast(Thread.CurrentPrincipal, ValvivioPrincipal).Sites
        Else
            CurrentSitesInfo.Visibility = Windows.Visibility.Collapsed
            CurrentSiteDetails.ItemsSource = Nothing
        End If

        ' The text and the tooltip get the same string. When the banner is collapsed, both are
        ' empty.
        CurrentSitesText.Text = currentSites.ToString
        CurrentSitesText.ToolTip = currentSites.ToString
    End Sub

#End Region

#Region "  Banner Actions  "

    ''' <summary>
    ''' Runs startup in a fixed order. Dispatcher helper and worker wiring come first. Then the
    ''' command-line, single-instance, OS and screen checks run, and any failed check shows a
    ''' message and ends the process. The title, XAML components and data context are set up next,
    ''' then the first navigation, and only after that the database update worker is started.
    ''' </summary>
    Public Sub New()
        ' Done first, so the helper already has the window's Dispatcher before any worker or page
        ' created below can use it.
        MTDispatchHelper.Initialize(Me.Dispatcher)

        _languageSwitchBGWorker = New BackgroundWorker
        ' Only wires the language switch worker. Nothing in this constructor starts it.
        AddHandler _languageSwitchBGWorker.DoWork, AddressOf BeginLanguageSwitch
        AddHandler _languageSwitchBGWorker.RunWorkerCompleted, AddressOf LanguageSwitchCleanup

        ' Create the BackgroundWorker to get the systems health info
        _systemHealthBGWorker = New BackgroundWorker
        AddHandler _systemHealthBGWorker.DoWork, AddressOf CheckSystemHealth
        ' CheckSystemHealth runs as the worker's DoWork. The worker is started from
        ' CheckHealthProblems, not here.
        AddHandler _systemHealthBGWorker.RunWorkerCompleted, AddressOf CheckSystemHealthComplete

        ' Create the Database Update BackgroundWorker and add the event handlers for it here
        _databaseUpdateBGWorker = DatabaseMaintenance.DatabaseUpdateBGWorker
        ' The update worker comes from DatabaseMaintenance and can be Nothing. In that case no
        ' progress or completion handlers are attached and no update check is started below.
        If _databaseUpdateBGWorker IsNot Nothing Then
            AddHandler _databaseUpdateBGWorker.ProgressChanged, AddressOf DBUpdateProgressChanged
            AddHandler _databaseUpdateBGWorker.RunWorkerCompleted, AddressOf DBUpdateComplete
        End If

        ' Check if the command line argument "Citrix" is present and if so don't recycle user logins.
        If Environment.GetCommandLineArgs().Contains("Citrix") Then
            ' With the Citrix argument, login recycling is turned off and the single-instance
            ' check in the Else branch is skipped, so several copies may run side by side.
            ' Contains on the argument array compares exactly and is case-sensitive.
            ApplicationSettings.RecycleLogins = False
        Else
            ' Check that application is not already running to avoid CT memory issues
            Dim overlappingProcesses = Process.GetProcessesByName(Process.GetCurrentProcess.ProcessName)
            ' GetProcessesByName includes the current process, so a count above one means at least
            ' one other process with the same name is running. End stops the application at once,
            ' before the window is shown.
            If overlappingProcesses.Length > 1 Then
                MessageBox.Show(ResourceTools.GetResource("AuroraIsAlreadyRunning") & Environment.NewLine & ResourceTools.GetResource("OnlyOneInstanceIsAllowed"), FileAttributes.AssemblyTitle, MessageBoxButton.OK, MessageBoxImage.Error)
                End
            End If
        End If

        ' Check if the command line argument "SaveSearchCriteria" is present
        If Environment.GetCommandLineArgs().Contains("SaveSearchCriteria") Then
            ' Only sets the flag to True. Without the argument, the flag keeps whatever value
            ' ApplicationSettings already holds.
            ApplicationSettings.SaveSearchCriteria = True
        End If

        ' check the OS version is at least windows 7.
        If Environment.OSVersion.Version < New Version("6.1") Then
            ' Version compares major, then minor. A reported 6.0 is below 6.1 and exits, while
            ' 6.1, 6.2 or 10.0 pass.
            MessageBox.Show(String.Format(ResourceTools.GetResource("OSVersionMessage"), FileAttributes.AssemblyTitle), FileAttributes.AssemblyTitle, MessageBoxButton.OK, MessageBoxImage.Error)
            End
        End If

        ' check that the minimum resolution is met - either the height or width is enough
        If SystemParameters.PrimaryScreenHeight < AURORAMINHEIGHT AndAlso SystemParameters.PrimaryScreenWidth < AURORAMINWIDTH Then
            ' Exits only when both dimensions are under their minimums, because AndAlso requires
            ' both comparisons to be true. The message receives the width minimum before the
            ' height minimum, as its {1} and {2} arguments.
            MessageBox.Show(String.Format(ResourceTools.GetResource("ResolutionMessage"), FileAttributes.AssemblyTitle, AURORAMINWIDTH, AURORAMINHEIGHT), FileAttributes.AssemblyTitle, MessageBoxButton.OK, MessageBoxImage.Error)
            End
        End If

        ' The title is the ValvivioAurora resource, a dash, then the Version resource formatted
        ' with the assembly version.
        Me.Title = String.Format("{0} - {1}", ResourceTools.GetResource("ValvivioAurora"), String.Format(ResourceTools.GetResource("Version"), FileAttributes.AssemblyVersion))
        InitializeComponent()

        'set the datacontext to the application state here.
        Me.DataContext = New ApplicationState

        ' Runs after InitializeComponent, because ContentFrame exists only once the XAML is
        ' loaded. The DataContext is already set, so the main page inherits the ApplicationState
        ' from its first render.
        ContentFrame.Navigate(mainPage)

        ' Start the Database Version Check Background worker here, once the window has been initialized.
        If _databaseUpdateBGWorker IsNot Nothing Then
            ' RunWorkerAsync throws if the worker is already running. The worker is shared through
            ' DatabaseMaintenance, so the IsBusy check skips the start when an update check is
            ' already in progress.
            If Not _databaseUpdateBGWorker.IsBusy Then
                _databaseUpdateBGWorker.RunWorkerAsync()
            End If
        End If

    End Sub

    ''' <summary>
    ''' Called after the working sites change. The count image's binding is re-read first, so the
    ''' image matches the new sites even without a change notification. Under forced working sites,
    ''' the banner is rebuilt. A switch to all sites also clears history and returns home, as
    ''' ForcedWorkingSitesSelected does.
    ''' </summary>
    Public Sub UpdateWorkingSites()

        Dim MultipleSitesBinding As BindingExpression = WorkingSitesCountImage.GetBindingExpression(Image.SourceProperty)
        ' UpdateTarget pushes the current source value into Image.Source at once, instead of
        ' waiting for the source to raise a change.
        MultipleSitesBinding.UpdateTarget()

        If ApplicationSettings.AppSettings.CMACFeaturesEnabled AndAlso ApplicationSettings.AppSettings.ForcedWorkingSites Then
            RefreshBannerText()
            Dim userPrincipal = DirectCast(Thread.CurrentPrincipal, ValvivioPrincipal)
            ' Home navigation happens only when the user is now working with all sites. A change
            ' to a smaller set of sites only refreshes the banner.
            If userPrincipal.Sites.CanWorkWithMultipleSites AndAlso userPrincipal.Sites.IsWorkingWithAllSites Then
                Me.ClearHistory()
                Me.NavigateHome()
            End If
        End If

    End Sub

    ''' <summary>
    ''' Signs in again with the given site placed first, keeping the sites already in use when the
    ''' user is limited to a subset. With current sites B and C, a new site A gives A, B, C, and a
    ''' new site B gives B, C. If the user works with all sites or cannot use several, the list
    ''' holds only the new site. Nothing happens unless CMAC features and forced working sites are
    ''' enabled.
    ''' </summary>
    Public Sub SetNewSiteAsWorkingSite(site As Site)
        If ApplicationSettings.AppSettings.CMACFeaturesEnabled AndAlso ApplicationSettings.AppSettings.ForcedWorkingSites Then
            Dim userPrincipal = DirectCast(Thread.CurrentPrincipal, ValvivioPrincipal)
            Dim newSites As New List(Of Site)
            newSites.Add(site)
            If userPrincipal.Sites.CanWorkWithMultipleSites AndAlso Not userPrincipal.Sites.IsWorkingWithAllSites Then
                For Each iSite In userPrincipal.Sites
                    ' Contains uses Site's equality, so a current site equal to the new one is not
                    ' added a second time.
                    If Not newSites.Contains(iSite) Then
                        newSites.Add(iSite)
                    End If
                Next
            End If

            ' Reading forceWorkingSites may create the page and run its logged-in check before
            ' SignIn receives the new list.
            forceWorkingSites.SignIn(newSites, False)
        End If
    End Sub

#End Region

    Private _registrationWasDisplayed As Boolean = False

    ''' <summary>
    ''' The culture-change handler is attached only while no user is set. The username box then
    ''' receives focus, and the update controls start hidden until a page's event shows them.
    ''' </summary>
    Private Sub Window_Loaded(sender As Object, e As RoutedEventArgs) Handles MyBase.Loaded
        Dim CarryOn As Boolean = _user Is Nothing
        If CarryOn Then
            ' The view model is looked up by its resource key in the window's resource scope and
            ' is the object whose PropertyChanged drives CurrentCultureChanged.
            Dim VM = TryCast(FindResource("MainWindowVM"), MainWindowVM)
            AddHandler VM.PropertyChanged, AddressOf CurrentCultureChanged
        End If
        UserName.Focus()

        HideUpdateControls()
    End Sub


#Region "  SystemHealth  "

    ''' <summary>
    ''' The timer starts only on the first read of this property. That read runs one health check at
    ''' once, then sets a 30 second interval and starts the timer, so the first result does not wait
    ''' a full interval. DispatcherTimer ticks on the UI thread.
    ''' </summary>
    Private ReadOnly Property HealthProblemsTimer As DispatcherTimer
        Get
            If _healthProblemsTimer Is Nothing Then
                _healthProblemsTimer = New DispatcherTimer
                AddHandler _healthProblemsTimer.Tick, AddressOf CheckHealthProblems
                ' Called directly with the window as sender and no event data, because the handler
                ' uses neither.
                CheckHealthProblems(Me, Nothing)
                _healthProblemsTimer.Interval = New TimeSpan(0, 0, 30)
                _healthProblemsTimer.Start()
            End If
            Return _healthProblemsTimer
        End Get
    End Property

    Private Sub CheckHealthProblems(ByVal sender As Object, ByVal e As EventArgs)
        ' No work is started while the database cannot connect, and the next tick tries again. The
        ' IsBusy check lets a tick pass silently while a previous check is still running, so a new
        ' check is never queued behind one in progress.
        If Valvivio.DAL.DbExtensions.DatabaseState.CanConnect Then
            If Not _systemHealthBGWorker.IsBusy Then
                _systemHealthBGWorker.RunWorkerAsync()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Runs as the health worker's DoWork, on a background thread. FindResource belongs to the
    ''' window, so the lookup is sent to the UI thread through Dispatcher.Invoke. Refresh is then
    ''' called on the worker thread. When the resource comes back as Nothing, no refresh runs.
    ''' </summary>
    Friend Sub CheckSystemHealth()
        Dim problems As HealthProblems = DirectCast(Dispatcher.Invoke(New Func(Of Object)(Function() FindResource("HealthProblems"))), HealthProblems)
        If problems IsNot Nothing Then problems.Refresh()
    End Sub
#End Region

End Class
