' Holds the state behind the application's main WPF window: three background workers, the
' signed-in principal, a popup reference, one field per page or report the window can show, two
' dispatcher timers and the named controls of its bars. Only declarations appear here: fields, the
' Windows API import and the size constants. The page and control fields are WithEvents, so any
' Handles clause in the class binds to whatever instance each field currently holds.
Imports System.ComponentModel
Imports System.Security.Principal
Imports System.Windows
Imports System.Windows.Controls
Imports System.Runtime.InteropServices

Partial Public Class MainWindow
    Inherits Window

    ''' <summary>
    ''' These are declared with Dim, not WithEvents, so their handlers must be attached with
    ''' AddHandler. DoWork runs on a thread-pool thread. When a worker is started from the UI
    ''' thread, ProgressChanged and RunWorkerCompleted are raised back on that thread, so only those
    ''' handlers may touch window controls.
    ''' </summary>
    Dim _languageSwitchBGWorker As BackgroundWorker
    Dim _systemHealthBGWorker As BackgroundWorker
    Dim _databaseUpdateBGWorker As BackgroundWorker
    ''' <summary>
    ''' IPrincipal exposes Identity and IsInRole, so role checks do not depend on the concrete
    ''' principal type.
    ''' </summary>
    Private _user As IPrincipal ' Current User
    Private _clickSenderPopup As Primitives.Popup ' Handles opening popups from the bubble bar

    ' Pages for the main bubble bar items
    Private WithEvents _personSearchPage As PersonSearch
    Private WithEvents _personPage As PersonPage
    Private WithEvents _siteSearchPage As SiteSearchPage
    Private WithEvents _userSearchPage As UserSearch
    Private WithEvents _userPage As UserPage
    Private WithEvents _statusPage As StatusDock
    Private WithEvents _mainPage As MainPage


    ''' <summary>
    ''' Assigning a new instance to a WithEvents field moves its Handles subscriptions to that
    ''' instance. Setting the field to Nothing detaches them, so the old page no longer raises
    ''' events into this window.
    ''' </summary>
    Private WithEvents _commonOptionalFieldSetup As OptionalFieldSetup
    Private WithEvents _masterHolidaySetup As MasterHolidaySetup
    Private WithEvents _globalCardTemplateSetup As CardTemplateEditor
    Private WithEvents _hardwareSetup As HardwareSetup
    Private WithEvents _siteInformation As SiteInformation
    Private WithEvents _groupSetup As GroupSetup
    Private WithEvents _assignSiteOptionalField As SiteOptionalFieldAssignment
    Private WithEvents _siteHolidaySetup As SiteHolidaySetup
    Private WithEvents _soundSetup As SoundSetup
    Private WithEvents _prioritySetup As PrioritySetup
    Private WithEvents _deviceImageSetup As DeviceImageSetup
    Private WithEvents _timeZoneSetup As TimeZoneSetup
    Private WithEvents _assignTimeZones As AssignTimeZones
    Private WithEvents _activeMapSetup As ActiveMapTemplateEditor
    Private WithEvents _transactionSetup As TransactionSetup
    Private WithEvents _groupStatusReportPage As GroupStatusReportPage
    Private WithEvents _groupAccessReport As GroupAccessReport
    Private WithEvents _deletedPeopleReportPage As DeletedPeopleReportPage
    Private WithEvents _peopleInformationReport As PeopleInformationReport
    Private WithEvents _visitorInformationReport As VisitorInformationReport
    Private WithEvents _visitReport As VisitReport
    Private WithEvents _personReaderAccessReport As PersonReaderAccessReport
    Private WithEvents _timeZoneAssignmentReport As TimeZoneAssignmentReport
    Private WithEvents _transactionReportPage As TransactionReportPage
    Private WithEvents _readerAccessReport As ReaderAccessReport
    Private WithEvents _present3Setup As Present3Setup ' Reader setup...
    Private WithEvents _applicationUtilities As ApplicationUtilities
    Private WithEvents _importPeopleSetup As ImportPeopleSetup
    Private WithEvents _exportPeopleSetup As ExportPeopleSetup
    Private WithEvents _holidayReports As HolidayReports
    Private WithEvents _peopleInOutReport As PeopleInOutReport
    Private WithEvents _cumulativeHoursReport As CumulativeHoursReport
    Private WithEvents _customTransactionNameSetup As CustomTransactionNameSetup
    Private WithEvents _defaultDeviceImagesSetup As DefaultDeviceImagesSetup
    Private WithEvents _deviceStatusImagesSetup As DeviceStatusImagesSetup
    Private WithEvents _lockdownPage As LockdownPage
    Private WithEvents _groupAccessSetup As GroupAccessLevelsSetup
    Private WithEvents _databaseMaintenanceSetup As DatabaseMaintenanceSetup
    Private WithEvents _scheduledTaskSetup As ScheduledTaskSetup
    Private WithEvents _siteSetupReport As SiteSetupReport
    Private WithEvents _systemLogReportPage As SystemLogReportPage
    Private WithEvents _credentialActiveOrExpiredReportPage As CredentialActiveOrExpiredReportPage
    Private WithEvents _credentialUnusedSinceReportPage As CredentialUnusedSinceReportPage
    Private WithEvents _doorAccessGrantedReportPage As DoorAccessGrantedReportPage
    Private WithEvents _doorInOutSummaryReport As DoorInOutSummaryReport
    Private WithEvents _doorAccessSummaryReport As DoorAccessSummaryReport
    Private WithEvents _totalPeopleByHourReportPage As TotalPeopleByHourReportPage
    Private WithEvents _transactionResponsePage As TransactionResponsePage
    Private WithEvents _softwareRegistrationPage As SoftwareRegistrationPage
    Private WithEvents _bulkUpdatePage As BulkUpdatePage
    Private WithEvents _bulkUpdateCredentialsPage As BulkUpdateCredentialsPage
    Private WithEvents _bulkPrintCardsPage As BulkPrintCardsPage
    Private WithEvents _alarmWatchSetup As AlarmWatchSetup
    Private WithEvents _memoryViewer As MemView
    Private WithEvents _blockLoadPage As BlockLoadPage

    Private WithEvents _ePlexDoorAccessReport As EPlexDoorAccessReport
    Private WithEvents _ePlexBatteryLevelReport As EPlexBatteryLevelReport
    Private WithEvents _bestAvailableGuestCredentialsReport As BestAvailableGuestCredentialsReport
    Private WithEvents _bestAvailableGuestRangesReport As BestAvailableGuestRangesReport
    Private WithEvents _bestUsedGuestRangesReport As BestUsedGuestRangesReport
    Private WithEvents _bestDoorAccessReport As BestDoorAccessReport
    Private WithEvents _bestGuestDoorAccessReport As BestGuestDoorAccessReport
    Private WithEvents _bestDoorCredentialAssignmentReport As BestDoorCredentialAssignmentReport
    Private WithEvents _bestCredentialHistoryReport As BestCredentialHistoryReport


    Private WithEvents _userPreferencePage As UserPreferencesSetup
    Private WithEvents _koneGlobalMaskSetup As KONEGlobalMaskSetup

    Private WithEvents _forceWorkingSites As ForcedWorkingSites

    Private WithEvents _gatewayInformationReportPage As GatewayInformationReportPage

    Private WithEvents _cardFormatSetupPage As CardFormatSetupPage
    Private WithEvents _lockdownSetup As LockdownSetup
    Private WithEvents _roomAvailablilitySearch As RoomAvailablilitySearch

    Private WithEvents _firstUsageReport As FirstUsageReport

    Private WithEvents _jalvaroSettingsPage As JalvaroSettingsPage


    ''' <summary>
    ''' WinExec starts the program named in lpCmdLine, and uCmdShow takes a Win32 show-window value
    ''' such as 1 for a normal window. It is Public Shared, so a process can be launched without a
    ''' window instance. Results above 31 mean the program started.
    ''' </summary>
    <DllImport("kernel32.dll")>
    Public Shared Function WinExec(lpCmdLine As String, uCmdShow As UInt32) As UInt32
    End Function


    ' Minimum height and width of main window
    Public Const AURORAMINHEIGHT As Double = 768
    ''' <summary>
    ''' VB constants are implicitly Shared and are compiled into each use, so changing them requires
    ''' rebuilding the code that reads them. WPF measures them in device-independent pixels, so 1024
    ''' by 768 is exact at 96 DPI and scales up on denser screens.
    ''' </summary>
    Public Const AURORAMINWIDTH As Double = 1024

    ''' <summary>
    ''' DispatcherTimer raises Tick on the window's UI thread, so tick handlers may update the
    ''' health text blocks directly, but input waits until each tick returns.
    ''' </summary>
    Private _healthProblemsTimer As Windows.Threading.DispatcherTimer
    Private _autoLogoutTimer As Windows.Threading.DispatcherTimer

    ''' <summary>
    ''' Handlers receive the sender and a PropertyChangedEventArgs naming the changed property;
    ''' RaiseEvent does nothing while no handler is attached.
    ''' </summary>
    Public Event PropertyChanged As PropertyChangedEventHandler

    ''' <summary>
    ''' Friend lets other code in the same assembly reach these controls, and WithEvents lets
    ''' Handles clauses bind to their events.
    ''' </summary>
    Friend WithEvents TopBar As Grid
    Friend WithEvents GlobeImage As Image
    Friend WithEvents SubmenuBorder As Border
    Friend WithEvents HealthProblemsItemsControl As ItemsControl
    Friend WithEvents NewTransactions As TextBlock
    Friend WithEvents OldDbHealthProblem As TextBlock
    Friend WithEvents NumberOfInactivePanelsText As TextBlock
    Friend WithEvents NumberOfLowBatteriesText As TextBlock
    Friend WithEvents DatabaseSizeTextBlock As TextBlock
    Friend WithEvents NoBackupHealthProblem As TextBlock
    ''' <summary>
    ''' A WPF Popup renders in its own window above the main one, so its content can overlap the
    ''' page area. It shares its type with _clickSenderPopup, so that field can hold this popup.
    ''' </summary>
    Friend WithEvents CurrentSitesPopup As Primitives.Popup
    Friend WithEvents CurrentSitesPopupContent As Border
    Friend WithEvents BottomBar As Grid
    Friend WithEvents RefreshAndLastUpdateDetails As StackPanel
    Friend WithEvents SaveExitButtons As StackPanel
    Friend WithEvents LoginControls As Grid
    Friend WithEvents LoginSection As Grid

End Class
