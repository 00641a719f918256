Option Strict On
Option Explicit On

Imports System

Namespace My.Resources
    
    '''<summary>
    '''  A strongly-typed resource class, for looking up localized strings, etc.
    '''</summary>
    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "16.0.0.0"),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Runtime.CompilerServices.CompilerGeneratedAttribute(),  _
     Global.Microsoft.VisualBasic.HideModuleNameAttribute()>  _
    Friend Module Resources
        
        Private resourceMan As Global.System.Resources.ResourceManager
        
        Private resourceCulture As Global.System.Globalization.CultureInfo
        
        '''<summary>
        '''  Returns the cached ResourceManager instance used by this class.
        '''</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    Dim temp As Global.System.Resources.ResourceManager = New Global.System.Resources.ResourceManager("Valvivio.Resources", GetType(Resources).Assembly)
                    resourceMan = temp
                End If
                Return resourceMan
            End Get
        End Property
        
        '''<summary>
        '''  Overrides the current thread's CurrentUICulture property for all
        '''  resource lookups using this strongly typed resource class.
        '''</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Friend Property Culture() As Global.System.Globalization.CultureInfo
            Get
                Return resourceCulture
            End Get
            Set
                resourceCulture = value
            End Set
        End Property
    End Module

    '''<summary>
    '''  A strongly-typed resource class, for looking up localized strings, etc.
    '''</summary>
    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "17.0.0.0"),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Runtime.CompilerServices.CompilerGeneratedAttribute()>  _
    Friend Class BubbleBarResources
        
        Private Shared resourceMan As Global.System.Resources.ResourceManager
        
        Private Shared resourceCulture As Global.System.Globalization.CultureInfo
        
        <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")>  _
        Friend Sub New()
            MyBase.New
        End Sub
        
        '''<summary>
        '''  Returns the cached ResourceManager instance used by this class.
        '''</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Friend Shared ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    Dim temp As Global.System.Resources.ResourceManager = New Global.System.Resources.ResourceManager("Valvivio.BubbleBarResources", GetType(BubbleBarResources).Assembly)
                    resourceMan = temp
                End If
                Return resourceMan
            End Get
        End Property
        
        '''<summary>
        '''  Overrides the current thread's CurrentUICulture property for all
        '''  resource lookups using this strongly typed resource class.
        '''</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Friend Shared Property Culture() As Global.System.Globalization.CultureInfo
            Get
                Return resourceCulture
            End Get
            Set
                resourceCulture = value
            End Set
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Active Directory Agent Setup.
        '''</summary>
        Friend Shared ReadOnly Property ActiveDirectoryAgentSetup() As String
            Get
                Return ResourceManager.GetString("ActiveDirectoryAgentSetup", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Active Map Template Editor.
        '''</summary>
        Friend Shared ReadOnly Property ActiveMapTemplateEditor() As String
            Get
                Return ResourceManager.GetString("ActiveMapTemplateEditor", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Add Person.
        '''</summary>
        Friend Shared ReadOnly Property AddPerson() As String
            Get
                Return ResourceManager.GetString("AddPerson", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Alarm Watch Setup.
        '''</summary>
        Friend Shared ReadOnly Property AlarmWatchSetup() As String
            Get
                Return ResourceManager.GetString("AlarmWatchSetup", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Application Settings.
        '''</summary>
        Friend Shared ReadOnly Property ApplicationSettings() As String
            Get
                Return ResourceManager.GetString("ApplicationSettings", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Application behavior options..
        '''</summary>
        Friend Shared ReadOnly Property ApplicationSettingsInfo() As String
            Get
                Return ResourceManager.GetString("ApplicationSettingsInfo", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to App. Utilties.
        '''</summary>
        Friend Shared ReadOnly Property AppUtilities() As String
            Get
                Return ResourceManager.GetString("AppUtilities", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Assign Time Zones.
        '''</summary>
        Friend Shared ReadOnly Property AssignTimeZones() As String
            Get
                Return ResourceManager.GetString("AssignTimeZones", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to BEST Guest Credentials Report.
        '''</summary>
        Friend Shared ReadOnly Property BestAvailableGuestCredentialsReport() As String
            Get
                Return ResourceManager.GetString("BestAvailableGuestCredentialsReport", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to BEST Available Guest Ranges Report.
        '''</summary>
        Friend Shared ReadOnly Property BestAvailableGuestRangesReport() As String
            Get
                Return ResourceManager.GetString("BestAvailableGuestRangesReport", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to BEST Credential History Report.
        '''</summary>
        Friend Shared ReadOnly Property BestCredentialHistoryReport() As String
            Get
                Return ResourceManager.GetString("BestCredentialHistoryReport", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to BEST Door Access Report.
        '''</summary>
        Friend Shared ReadOnly Property BestDoorAccessReport() As String
            Get
                Return ResourceManager.GetString("BestDoorAccessReport", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to BEST Door Credential Assignment Report.
        '''</summary>
        Friend Shared ReadOnly Property BestDoorCredentialAssignmentReport() As String
            Get
                Return ResourceManager.GetString("BestDoorCredentialAssignmentReport", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to BEST Guest Door Access Report.
        '''</summary>
        Friend Shared ReadOnly Property BestGuestDoorAccessReport() As String
            Get
                Return ResourceManager.GetString("BestGuestDoorAccessReport", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to BEST Reports.
        '''</summary>
        Friend Shared ReadOnly Property BESTReports() As String
            Get
                Return ResourceManager.GetString("BESTReports", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Best Used Guest Ranges Report.
        '''</summary>
        Friend Shared ReadOnly Property BestUsedGuestRangesReport() As String
            Get
                Return ResourceManager.GetString("BestUsedGuestRangesReport", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Block Load Page.
        '''</summary>
        Friend Shared ReadOnly Property BlockLoadPage() As String
            Get
                Return ResourceManager.GetString("BlockLoadPage", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Bulk Print Cards.
        '''</summary>
        Friend Shared ReadOnly Property BulkPrintCards() As String
            Get
                Return ResourceManager.GetString("BulkPrintCards", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Bulk Update.
        '''</summary>
        Friend Shared ReadOnly Property BulkUpdate() As String
            Get
                Return ResourceManager.GetString("BulkUpdate", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Bulk Update Credentials.
        '''</summary>
        Friend Shared ReadOnly Property BulkUpdateCredentials() As String
            Get
                Return ResourceManager.GetString("BulkUpdateCredentials", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Bulk Update People.
        '''</summary>
        Friend Shared ReadOnly Property BulkUpdatePeople() As String
            Get
                Return ResourceManager.GetString("BulkUpdatePeople", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Card Format Setup.
        '''</summary>
        Friend Shared ReadOnly Property CardFormatSetup() As String
            Get
                Return ResourceManager.GetString("CardFormatSetup", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Use this page to maintain you site&apos;s credential card formats..
        '''</summary>
        Friend Shared ReadOnly Property CardFormatSetupInfo() As String
            Get
                Return ResourceManager.GetString("CardFormatSetupInfo", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Common Optional Fields.
        '''</summary>
        Friend Shared ReadOnly Property CommonOptionalFields() As String
            Get
                Return ResourceManager.GetString("CommonOptionalFields", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Credential Activate or Expire Report.
        '''</summary>
        Friend Shared ReadOnly Property CredentialActiveOrExpiredReport() As String
            Get
                Return ResourceManager.GetString("CredentialActiveOrExpiredReport", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Credential Unused Since Report.
        '''</summary>
        Friend Shared ReadOnly Property CredentialUnusedSinceReport() As String
            Get
                Return ResourceManager.GetString("CredentialUnusedSinceReport", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Cumulative Hours Worked Report.
        '''</summary>
        Friend Shared ReadOnly Property CumulativeHoursReport() As String
            Get
                Return ResourceManager.GetString("CumulativeHoursReport", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Custom Transaction Name.
        '''</summary>
        Friend Shared ReadOnly Property CustomTransactionName() As String
            Get
                Return ResourceManager.GetString("CustomTransactionName", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Database Maintenance.
        '''</summary>
        Friend Shared ReadOnly Property DatabaseMaintenance() As String
            Get
                Return ResourceManager.GetString("DatabaseMaintenance", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Default Device Images.
        '''</summary>
        Friend Shared ReadOnly Property DefaultDeviceImages() As String
            Get
                Return ResourceManager.GetString("DefaultDeviceImages", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Deleted People Report.
        '''</summary>
        Friend Shared ReadOnly Property DeletedPeopleReport() As String
            Get
                Return ResourceManager.GetString("DeletedPeopleReport", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Device Image Setup.
        '''</summary>
        Friend Shared ReadOnly Property DeviceImageSetup() As String
            Get
                Return ResourceManager.GetString("DeviceImageSetup", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Device Status Images.
        '''</summary>
        Friend Shared ReadOnly Property DeviceStatusImages() As String
            Get
                Return ResourceManager.GetString("DeviceStatusImages", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Door Access Granted Summary Report.
        '''</summary>
        Friend Shared ReadOnly Property DoorAccessGrantedSummaryReport() As String
            Get
                Return ResourceManager.GetString("DoorAccessGrantedSummaryReport", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Door Access Summary Report.
        '''</summary>
        Friend Shared ReadOnly Property DoorAccessSummaryReport() As String
            Get
                Return ResourceManager.GetString("DoorAccessSummaryReport", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Door In/Out Summary Report.
        '''</summary>
        Friend Shared ReadOnly Property DoorInOutSummaryReport() As String
            Get
                Return ResourceManager.GetString("DoorInOutSummaryReport", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Door Reports.
        '''</summary>
        Friend Shared ReadOnly Property DoorReports() As String
            Get
                Return ResourceManager.GetString("DoorReports", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to DVR.
        '''</summary>
        Friend Shared ReadOnly Property DVR() As String
            Get
                Return ResourceManager.GetString("DVR", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to DVR Integration Setup.
        '''</summary>
        Friend Shared ReadOnly Property DVRInfo() As String
            Get
                Return ResourceManager.GetString("DVRInfo", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to EPlex Battery Level Report.
        '''</summary>
        Friend Shared ReadOnly Property EPlexBatteryLevelReport() As String
            Get
                Return ResourceManager.GetString("EPlexBatteryLevelReport", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to EPlex Door Access Report.
        '''</summary>
        Friend Shared ReadOnly Property EPlexDoorAccessReport() As String
            Get
                Return ResourceManager.GetString("EPlexDoorAccessReport", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to EPlex Reports.
        '''</summary>
        Friend Shared ReadOnly Property EPlexReports() As String
            Get
                Return ResourceManager.GetString("EPlexReports", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Export People.
        '''</summary>
        Friend Shared ReadOnly Property ExportPeople() As String
            Get
                Return ResourceManager.GetString("ExportPeople", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to First Usage Report.
        '''</summary>
        Friend Shared ReadOnly Property FirstUsageReport() As String
            Get
                Return ResourceManager.GetString("FirstUsageReport", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Gateway Information Report.
        '''</summary>
        Friend Shared ReadOnly Property GatewayInformationReport() As String
            Get
                Return ResourceManager.GetString("GatewayInformationReport", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Global Card Template Setup.
        '''</summary>
        Friend Shared ReadOnly Property GlobalCardTemplateSetup() As String
            Get
                Return ResourceManager.GetString("GlobalCardTemplateSetup", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Group Access Levels.
        '''</summary>
        Friend Shared ReadOnly Property GroupAccessLevelsSetup() As String
            Get
                Return ResourceManager.GetString("GroupAccessLevelsSetup", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Group Access Report.
        '''</summary>
        Friend Shared ReadOnly Property GroupAccessReport() As String
            Get
                Return ResourceManager.GetString("GroupAccessReport", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Group Setup.
        '''</summary>
        Friend Shared ReadOnly Property GroupSetup() As String
            Get
                Return ResourceManager.GetString("GroupSetup", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Group Status Report.
        '''</summary>
        Friend Shared ReadOnly Property GroupStatusReport() As String
            Get
                Return ResourceManager.GetString("GroupStatusReport", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Hardware Setup.
        '''</summary>
        Friend Shared ReadOnly Property HardwareSetup() As String
            Get
                Return ResourceManager.GetString("HardwareSetup", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Holiday Reports.
        '''</summary>
        Friend Shared ReadOnly Property HolidayReports() As String
            Get
                Return ResourceManager.GetString("HolidayReports", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Import People.
        '''</summary>
        Friend Shared ReadOnly Property ImportPeople() As String
            Get
                Return ResourceManager.GetString("ImportPeople", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Global KONE Floor Mask Setup.
        '''</summary>
        Friend Shared ReadOnly Property KONEGlobalMaskSetup() As String
            Get
                Return ResourceManager.GetString("KONEGlobalMaskSetup", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Lockdown.
        '''</summary>
        Friend Shared ReadOnly Property Lockdown() As String
            Get
                Return ResourceManager.GetString("Lockdown", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Site Lockdown Setup.
        '''</summary>
        Friend Shared ReadOnly Property LockdownSetup() As String
            Get
                Return ResourceManager.GetString("LockdownSetup", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Manage People.
        '''</summary>
        Friend Shared ReadOnly Property ManagePeople() As String
            Get
                Return ResourceManager.GetString("ManagePeople", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Master Holidays.
        '''</summary>
        Friend Shared ReadOnly Property MasterHolidays() As String
            Get
                Return ResourceManager.GetString("MasterHolidays", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Memory Viewer.
        '''</summary>
        Friend Shared ReadOnly Property MemoryViewer() As String
            Get
                Return ResourceManager.GetString("MemoryViewer", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to MemView.
        '''</summary>
        Friend Shared ReadOnly Property MemView() As String
            Get
                Return ResourceManager.GetString("MemView", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property MenuApplication() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("MenuApplication", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend Shared ReadOnly Property MenuDVR() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("MenuDVR", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to .
        '''</summary>
        Friend Shared ReadOnly Property MenuEnterpriseInfo() As String
            Get
                Return ResourceManager.GetString("MenuEnterpriseInfo", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property MenuMap() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("MenuMap", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend Shared ReadOnly Property MenuPeople() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("MenuPeople", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend Shared ReadOnly Property MenuReports() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("MenuReports", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend Shared ReadOnly Property MenuSiteSetup() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("MenuSiteSetup", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend Shared ReadOnly Property MenuStatus() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("MenuStatus", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Personnel.
        '''</summary>
        Friend Shared ReadOnly Property People() As String
            Get
                Return ResourceManager.GetString("People", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Manage Personal Information.
        '''</summary>
        Friend Shared ReadOnly Property PeopleInfo() As String
            Get
                Return ResourceManager.GetString("PeopleInfo", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to People Information Report.
        '''</summary>
        Friend Shared ReadOnly Property PeopleInformationReport() As String
            Get
                Return ResourceManager.GetString("PeopleInformationReport", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to People In/Out Report.
        '''</summary>
        Friend Shared ReadOnly Property PeopleInOutReport() As String
            Get
                Return ResourceManager.GetString("PeopleInOutReport", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to People Reports.
        '''</summary>
        Friend Shared ReadOnly Property PeopleReports() As String
            Get
                Return ResourceManager.GetString("PeopleReports", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Person Reader Access Report.
        '''</summary>
        Friend Shared ReadOnly Property PersonReaderAccessReport() As String
            Get
                Return ResourceManager.GetString("PersonReaderAccessReport", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Schlage Present3 Setup.
        '''</summary>
        Friend Shared ReadOnly Property Present3Setup() As String
            Get
                Return ResourceManager.GetString("Present3Setup", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Priority Setup.
        '''</summary>
        Friend Shared ReadOnly Property PrioritySetup() As String
            Get
                Return ResourceManager.GetString("PrioritySetup", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Reader Access Report.
        '''</summary>
        Friend Shared ReadOnly Property ReaderAccessReport() As String
            Get
                Return ResourceManager.GetString("ReaderAccessReport", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Reports.
        '''</summary>
        Friend Shared ReadOnly Property Reports() As String
            Get
                Return ResourceManager.GetString("Reports", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to View reports, generate an audit trail, or create your own reports..
        '''</summary>
        Friend Shared ReadOnly Property ReportsInfo() As String
            Get
                Return ResourceManager.GetString("ReportsInfo", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Room Availablility.
        '''</summary>
        Friend Shared ReadOnly Property RoomAvailablilitySearch() As String
            Get
                Return ResourceManager.GetString("RoomAvailablilitySearch", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Schedule Assignment Report.
        '''</summary>
        Friend Shared ReadOnly Property ScheduleAssignmentReport() As String
            Get
                Return ResourceManager.GetString("ScheduleAssignmentReport", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Add/Edit Scheduled Tasks.
        '''</summary>
        Friend Shared ReadOnly Property ScheduledTask() As String
            Get
                Return ResourceManager.GetString("ScheduledTask", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Jalvaro Settings Page.
        '''</summary>
        Friend Shared ReadOnly Property JalvaroSettingsPage() As String
            Get
                Return ResourceManager.GetString("JalvaroSettingsPage", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Site Holiday Setup.
        '''</summary>
        Friend Shared ReadOnly Property SiteHolidaySetup() As String
            Get
                Return ResourceManager.GetString("SiteHolidaySetup", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Site Information.
        '''</summary>
        Friend Shared ReadOnly Property SiteInformation() As String
            Get
                Return ResourceManager.GetString("SiteInformation", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Site Information Report.
        '''</summary>
        Friend Shared ReadOnly Property SiteInformationReport() As String
            Get
                Return ResourceManager.GetString("SiteInformationReport", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Site Information Setup.
        '''</summary>
        Friend Shared ReadOnly Property SiteInformationSetup() As String
            Get
                Return ResourceManager.GetString("SiteInformationSetup", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Site Optional Field Assignment.
        '''</summary>
        Friend Shared ReadOnly Property SiteOptionalFieldAssignment() As String
            Get
                Return ResourceManager.GetString("SiteOptionalFieldAssignment", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Site Setup.
        '''</summary>
        Friend Shared ReadOnly Property SiteSetup() As String
            Get
                Return ResourceManager.GetString("SiteSetup", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Setup groups and access privileges..
        '''</summary>
        Friend Shared ReadOnly Property SiteSetupInfo() As String
            Get
                Return ResourceManager.GetString("SiteSetupInfo", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Software Registration.
        '''</summary>
        Friend Shared ReadOnly Property SoftwareRegistration() As String
            Get
                Return ResourceManager.GetString("SoftwareRegistration", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Sound Setup.
        '''</summary>
        Friend Shared ReadOnly Property SoundSetup() As String
            Get
                Return ResourceManager.GetString("SoundSetup", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Status.
        '''</summary>
        Friend Shared ReadOnly Property Status() As String
            Get
                Return ResourceManager.GetString("Status", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Site&apos;s real-time status..
        '''</summary>
        Friend Shared ReadOnly Property StatusInfo() As String
            Get
                Return ResourceManager.GetString("StatusInfo", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to System Log Report.
        '''</summary>
        Friend Shared ReadOnly Property SystemLogReport() As String
            Get
                Return ResourceManager.GetString("SystemLogReport", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Time Zone Setup.
        '''</summary>
        Friend Shared ReadOnly Property TimeZoneSetup() As String
            Get
                Return ResourceManager.GetString("TimeZoneSetup", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Total People By Hour Report.
        '''</summary>
        Friend Shared ReadOnly Property TotalPeopleByHourReport() As String
            Get
                Return ResourceManager.GetString("TotalPeopleByHourReport", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Transaction Report.
        '''</summary>
        Friend Shared ReadOnly Property TransactionReport() As String
            Get
                Return ResourceManager.GetString("TransactionReport", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Transaction Response Guidance.
        '''</summary>
        Friend Shared ReadOnly Property TransactionResponse() As String
            Get
                Return ResourceManager.GetString("TransactionResponse", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Transaction Setup.
        '''</summary>
        Friend Shared ReadOnly Property TransactionSetup() As String
            Get
                Return ResourceManager.GetString("TransactionSetup", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to User Setup.
        '''</summary>
        Friend Shared ReadOnly Property UserSetup() As String
            Get
                Return ResourceManager.GetString("UserSetup", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to View Active Maps.
        '''</summary>
        Friend Shared ReadOnly Property ViewActiveMap() As String
            Get
                Return ResourceManager.GetString("ViewActiveMap", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to View your active maps for visual system status..
        '''</summary>
        Friend Shared ReadOnly Property ViewActiveMapInfo() As String
            Get
                Return ResourceManager.GetString("ViewActiveMapInfo", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Visitor Information Report.
        '''</summary>
        Friend Shared ReadOnly Property VisitorInformationReport() As String
            Get
                Return ResourceManager.GetString("VisitorInformationReport", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Visit Report.
        '''</summary>
        Friend Shared ReadOnly Property VisitReport() As String
            Get
                Return ResourceManager.GetString("VisitReport", resourceCulture)
            End Get
        End Property
    End Class

    '''<summary>
    '''  A strongly-typed resource class, for looking up localized strings, etc.
    '''</summary>
    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "16.0.0.0"),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
    Friend Class RadImageEditor
        
        Private Shared resourceMan As Global.System.Resources.ResourceManager
        
        Private Shared resourceCulture As Global.System.Globalization.CultureInfo
        
        Friend Sub New()
            MyBase.New
        End Sub
        
        '''<summary>
        '''  Returns the cached ResourceManager instance used by this class.
        '''</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Friend Shared ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    Dim temp As Global.System.Resources.ResourceManager = New Global.System.Resources.ResourceManager("Valvivio.RadImageEditor", GetType(RadImageEditor).Assembly)
                    resourceMan = temp
                End If
                Return resourceMan
            End Get
        End Property
        
        '''<summary>
        '''  Overrides the current thread's CurrentUICulture property for all
        '''  resource lookups using this strongly typed resource class.
        '''</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Friend Shared Property Culture() As Global.System.Globalization.CultureInfo
            Get
                Return resourceCulture
            End Get
            Set
                resourceCulture = value
            End Set
        End Property
        
        Friend Shared ReadOnly Property Cancel() As String
            Get
                Return ResourceManager.GetString("Cancel", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Close() As String
            Get
                Return ResourceManager.GetString("Close", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property ImageEditor_Adjust() As String
            Get
                Return ResourceManager.GetString("ImageEditor_Adjust", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property ImageEditor_Amount() As String
            Get
                Return ResourceManager.GetString("ImageEditor_Amount", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property ImageEditor_Background() As String
            Get
                Return ResourceManager.GetString("ImageEditor_Background", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property ImageEditor_BorderColor() As String
            Get
                Return ResourceManager.GetString("ImageEditor_BorderColor", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property ImageEditor_BorderThickness() As String
            Get
                Return ResourceManager.GetString("ImageEditor_BorderThickness", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property ImageEditor_CanvasResize() As String
            Get
                Return ResourceManager.GetString("ImageEditor_CanvasResize", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property ImageEditor_CanvasSize() As String
            Get
                Return ResourceManager.GetString("ImageEditor_CanvasSize", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property ImageEditor_Crop() As String
            Get
                Return ResourceManager.GetString("ImageEditor_Crop", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property ImageEditor_DrawText() As String
            Get
                Return ResourceManager.GetString("ImageEditor_DrawText", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property ImageEditor_DrawText_YourTextHere() As String
            Get
                Return ResourceManager.GetString("ImageEditor_DrawText_YourTextHere", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property ImageEditor_Effect_Blur() As String
            Get
                Return ResourceManager.GetString("ImageEditor_Effect_Blur", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property ImageEditor_Effect_Brightness() As String
            Get
                Return ResourceManager.GetString("ImageEditor_Effect_Brightness", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property ImageEditor_Effect_ContrastAdjust() As String
            Get
                Return ResourceManager.GetString("ImageEditor_Effect_ContrastAdjust", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property ImageEditor_Effect_HueShift() As String
            Get
                Return ResourceManager.GetString("ImageEditor_Effect_HueShift", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property ImageEditor_Effect_InvertColors() As String
            Get
                Return ResourceManager.GetString("ImageEditor_Effect_InvertColors", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property ImageEditor_Effect_Saturation() As String
            Get
                Return ResourceManager.GetString("ImageEditor_Effect_Saturation", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property ImageEditor_Effect_Sharpen() As String
            Get
                Return ResourceManager.GetString("ImageEditor_Effect_Sharpen", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property ImageEditor_Effects() As String
            Get
                Return ResourceManager.GetString("ImageEditor_Effects", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property ImageEditor_FlipHorizontal() As String
            Get
                Return ResourceManager.GetString("ImageEditor_FlipHorizontal", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property ImageEditor_FlipVertical() As String
            Get
                Return ResourceManager.GetString("ImageEditor_FlipVertical", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property ImageEditor_FontSize() As String
            Get
                Return ResourceManager.GetString("ImageEditor_FontSize", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property ImageEditor_Height() As String
            Get
                Return ResourceManager.GetString("ImageEditor_Height", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property ImageEditor_HorizontalPosition() As String
            Get
                Return ResourceManager.GetString("ImageEditor_HorizontalPosition", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property ImageEditor_ImageAlignment() As String
            Get
                Return ResourceManager.GetString("ImageEditor_ImageAlignment", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property ImageEditor_ImagePreview() As String
            Get
                Return ResourceManager.GetString("ImageEditor_ImagePreview", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property ImageEditor_ImageSize() As String
            Get
                Return ResourceManager.GetString("ImageEditor_ImageSize", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property ImageEditor_Open() As String
            Get
                Return ResourceManager.GetString("ImageEditor_Open", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property ImageEditor_Options() As String
            Get
                Return ResourceManager.GetString("ImageEditor_Options", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property ImageEditor_PreserveAspectRatio() As String
            Get
                Return ResourceManager.GetString("ImageEditor_PreserveAspectRatio", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property ImageEditor_Radius() As String
            Get
                Return ResourceManager.GetString("ImageEditor_Radius", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property ImageEditor_Redo() As String
            Get
                Return ResourceManager.GetString("ImageEditor_Redo", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property ImageEditor_RelativeSize() As String
            Get
                Return ResourceManager.GetString("ImageEditor_RelativeSize", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property ImageEditor_Resize() As String
            Get
                Return ResourceManager.GetString("ImageEditor_Resize", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property ImageEditor_Rotate180() As String
            Get
                Return ResourceManager.GetString("ImageEditor_Rotate180", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property ImageEditor_Rotate270() As String
            Get
                Return ResourceManager.GetString("ImageEditor_Rotate270", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property ImageEditor_Rotate90() As String
            Get
                Return ResourceManager.GetString("ImageEditor_Rotate90", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property ImageEditor_Rotation() As String
            Get
                Return ResourceManager.GetString("ImageEditor_Rotation", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property ImageEditor_RoundCorners() As String
            Get
                Return ResourceManager.GetString("ImageEditor_RoundCorners", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property ImageEditor_Save() As String
            Get
                Return ResourceManager.GetString("ImageEditor_Save", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property ImageEditor_Text() As String
            Get
                Return ResourceManager.GetString("ImageEditor_Text", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property ImageEditor_TextColor() As String
            Get
                Return ResourceManager.GetString("ImageEditor_TextColor", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property ImageEditor_TheFileCannotBeOpened() As String
            Get
                Return ResourceManager.GetString("ImageEditor_TheFileCannotBeOpened", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property ImageEditor_TheFileIsLocked() As String
            Get
                Return ResourceManager.GetString("ImageEditor_TheFileIsLocked", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property ImageEditor_Transform() As String
            Get
                Return ResourceManager.GetString("ImageEditor_Transform", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property ImageEditor_UnableToSaveFile() As String
            Get
                Return ResourceManager.GetString("ImageEditor_UnableToSaveFile", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property ImageEditor_Undo() As String
            Get
                Return ResourceManager.GetString("ImageEditor_Undo", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property ImageEditor_UnsupportedFileFormat() As String
            Get
                Return ResourceManager.GetString("ImageEditor_UnsupportedFileFormat", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property ImageEditor_VerticalPosition() As String
            Get
                Return ResourceManager.GetString("ImageEditor_VerticalPosition", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property ImageEditor_Width() As String
            Get
                Return ResourceManager.GetString("ImageEditor_Width", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Ok() As String
            Get
                Return ResourceManager.GetString("Ok", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Reset() As String
            Get
                Return ResourceManager.GetString("Reset", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property ResetAll() As String
            Get
                Return ResourceManager.GetString("ResetAll", resourceCulture)
            End Get
        End Property
    End Class
End Namespace
