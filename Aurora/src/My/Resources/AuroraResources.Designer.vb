Namespace My.Resources
    
    '''<summary>
    '''  A strongly-typed resource class, for looking up localized strings, etc.
    '''</summary>
    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "17.0.0.0"),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
    Public Partial Class AuroraResources
        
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
        Public Shared ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    Dim temp As Global.System.Resources.ResourceManager = New Global.System.Resources.ResourceManager("Valvivio.AuroraResources", GetType(AuroraResources).Assembly)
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
        Public Shared Property Culture() As Global.System.Globalization.CultureInfo
            Get
                Return resourceCulture
            End Get
            Set
                resourceCulture = value
            End Set
        End Property
        
        Public Shared ReadOnly Property _Error() As String
            Get
                Return ResourceManager.GetString("Error", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property _To() As String
            Get
                Return ResourceManager.GetString("To", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property About() As String
            Get
                Return ResourceManager.GetString("About", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property AboutWarning() As String
            Get
                Return ResourceManager.GetString("AboutWarning", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property AccessControlUnit() As String
            Get
                Return ResourceManager.GetString("AccessControlUnit", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property AccessControlUnitOrBank() As String
            Get
                Return ResourceManager.GetString("AccessControlUnitOrBank", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property AccessControlUnits() As String
            Get
                Return ResourceManager.GetString("AccessControlUnits", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property AccessForGroup() As String
            Get
                Return ResourceManager.GetString("AccessForGroup", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property AccountNumber() As String
            Get
                Return ResourceManager.GetString("AccountNumber", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property AcrobatFile() As String
            Get
                Return ResourceManager.GetString("AcrobatFile", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property Action() As String
            Get
                Return ResourceManager.GetString("Action", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property ActionDetails() As String
            Get
                Return ResourceManager.GetString("ActionDetails", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Public Shared ReadOnly Property ActionImage() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("ActionImage", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Public Shared ReadOnly Property Actions() As String
            Get
                Return ResourceManager.GetString("Actions", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property Activate() As String
            Get
                Return ResourceManager.GetString("Activate", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property ActivateDeactivateDelete() As String
            Get
                Return ResourceManager.GetString("ActivateDeactivateDelete", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property Active() As String
            Get
                Return ResourceManager.GetString("Active", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property ActiveCardsInPanel() As String
            Get
                Return ResourceManager.GetString("ActiveCardsInPanel", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property ActiveCardsInSite() As String
            Get
                Return ResourceManager.GetString("ActiveCardsInSite", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property ActiveCredentialsOnly() As String
            Get
                Return ResourceManager.GetString("ActiveCredentialsOnly", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property ActiveDirectoryAgentSetup() As String
            Get
                Return ResourceManager.GetString("ActiveDirectoryAgentSetup", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property ActiveDirectorySearch() As String
            Get
                Return ResourceManager.GetString("ActiveDirectorySearch", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property ActiveGroups() As String
            Get
                Return ResourceManager.GetString("ActiveGroups", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property ActiveMap() As String
            Get
                Return ResourceManager.GetString("ActiveMap", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property ActiveMaps() As String
            Get
                Return ResourceManager.GetString("ActiveMaps", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property ActiveMapTemplateEditor() As String
            Get
                Return ResourceManager.GetString("ActiveMapTemplateEditor", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property ACU() As String
            Get
                Return ResourceManager.GetString("ACU", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property ACUStatusRightClickCommands() As String
            Get
                Return ResourceManager.GetString("ACUStatusRightClickCommands", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property ADAgent() As String
            Get
                Return ResourceManager.GetString("ADAgent", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property ADAgentSettings() As String
            Get
                Return ResourceManager.GetString("ADAgentSettings", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property Add() As String
            Get
                Return ResourceManager.GetString("Add", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property AddAction() As String
            Get
                Return ResourceManager.GetString("AddAction", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property AddAuxiliaryOutputs() As String
            Get
                Return ResourceManager.GetString("AddAuxiliaryOutputs", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property AddBanks() As String
            Get
                Return ResourceManager.GetString("AddBanks", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property AddCardTemplates() As String
            Get
                Return ResourceManager.GetString("AddCardTemplates", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property AddCredential() As String
            Get
                Return ResourceManager.GetString("AddCredential", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property AddCredentialFailed() As String
            Get
                Return ResourceManager.GetString("AddCredentialFailed", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property AddCredentials() As String
            Get
                Return ResourceManager.GetString("AddCredentials", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property AddCredentialWithParameter() As String
            Get
                Return ResourceManager.GetString("AddCredentialWithParameter", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property AddCustomTransactionNameError() As String
            Get
                Return ResourceManager.GetString("AddCustomTransactionNameError", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property AddDeviceImages() As String
            Get
                Return ResourceManager.GetString("AddDeviceImages", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property AddError() As String
            Get
                Return ResourceManager.GetString("AddError", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property AddEventAction() As String
            Get
                Return ResourceManager.GetString("AddEventAction", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property AddEventSettings() As String
            Get
                Return ResourceManager.GetString("AddEventSettings", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property AddHardware() As String
            Get
                Return ResourceManager.GetString("AddHardware", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property AddHoliday() As String
            Get
                Return ResourceManager.GetString("AddHoliday", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property AddHolidays() As String
            Get
                Return ResourceManager.GetString("AddHolidays", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Public Shared ReadOnly Property AddImage() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("AddImage", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Public Shared ReadOnly Property AdditionalACUSettings() As String
            Get
                Return ResourceManager.GetString("AdditionalACUSettings", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property AdditionalSettings() As String
            Get
                Return ResourceManager.GetString("AdditionalSettings", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property AddMaps() As String
            Get
                Return ResourceManager.GetString("AddMaps", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property AddOffTimes() As String
            Get
                Return ResourceManager.GetString("AddOffTimes", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property AddOptionalFields() As String
            Get
                Return ResourceManager.GetString("AddOptionalFields", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property AddOrStartComms() As String
            Get
                Return ResourceManager.GetString("AddOrStartComms", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property AddPeople() As String
            Get
                Return ResourceManager.GetString("AddPeople", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property AddPerson() As String
            Get
                Return ResourceManager.GetString("AddPerson", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property AddPersonPhotos() As String
            Get
                Return ResourceManager.GetString("AddPersonPhotos", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property AddPersonType() As String
            Get
                Return ResourceManager.GetString("AddPersonType", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property AddPhoto() As String
            Get
                Return ResourceManager.GetString("AddPhoto", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property AddPriorities() As String
            Get
                Return ResourceManager.GetString("AddPriorities", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property AddReport() As String
            Get
                Return ResourceManager.GetString("AddReport", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property AddScheduledTask() As String
            Get
                Return ResourceManager.GetString("AddScheduledTask", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property AddScheduleWithParameter() As String
            Get
                Return ResourceManager.GetString("AddScheduleWithParameter", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property AddSite() As String
            Get
                Return ResourceManager.GetString("AddSite", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property AddSounds() As String
            Get
                Return ResourceManager.GetString("AddSounds", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property AddTimeZone() As String
            Get
                Return ResourceManager.GetString("AddTimeZone", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property AddTimeZones() As String
            Get
                Return ResourceManager.GetString("AddTimeZones", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property AddUser() As String
            Get
                Return ResourceManager.GetString("AddUser", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property AddUsers() As String
            Get
                Return ResourceManager.GetString("AddUsers", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property AddVisit() As String
            Get
                Return ResourceManager.GetString("AddVisit", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property AddVisits() As String
            Get
                Return ResourceManager.GetString("AddVisits", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property AddWithParameter() As String
            Get
                Return ResourceManager.GetString("AddWithParameter", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property ADLinked() As String
            Get
                Return ResourceManager.GetString("ADLinked", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property ADUser() As String
            Get
                Return ResourceManager.GetString("ADUser", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property Advanced() As String
            Get
                Return ResourceManager.GetString("Advanced", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property AdvancedFilter() As String
            Get
                Return ResourceManager.GetString("AdvancedFilter", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property AgentNotRunningMessage() As String
            Get
                Return ResourceManager.GetString("AgentNotRunningMessage", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.IO.UnmanagedMemoryStream.
        '''</summary>
        Public Shared ReadOnly Property alarm() As System.IO.UnmanagedMemoryStream
            Get
                Return ResourceManager.GetStream("alarm", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property AlarmForcedEntry() As String
            Get
                Return ResourceManager.GetString("AlarmForcedEntry", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property AlarmHeldOpenTimerOutput() As String
            Get
                Return ResourceManager.GetString("AlarmHeldOpenTimerOutput", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Public Shared ReadOnly Property AlarmImage() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("AlarmImage", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Public Shared ReadOnly Property AlarmLogType() As String
            Get
                Return ResourceManager.GetString("AlarmLogType", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property AlarmOnForcedEntryOutput() As String
            Get
                Return ResourceManager.GetString("AlarmOnForcedEntryOutput", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property AlarmResponse() As String
            Get
                Return ResourceManager.GetString("AlarmResponse", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property Alarms() As String
            Get
                Return ResourceManager.GetString("Alarms", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property All() As String
            Get
                Return ResourceManager.GetString("All", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property AllCredentialsUpload() As String
            Get
                Return ResourceManager.GetString("AllCredentialsUpload", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property AllDates() As String
            Get
                Return ResourceManager.GetString("AllDates", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property AllEPlexDoors() As String
            Get
                Return ResourceManager.GetString("AllEPlexDoors", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property AllGateways() As String
            Get
                Return ResourceManager.GetString("AllGateways", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property AllHardware() As String
            Get
                Return ResourceManager.GetString("AllHardware", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property AllPanels() As String
            Get
                Return ResourceManager.GetString("AllPanels", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property AllPeopleIncluded() As String
            Get
                Return ResourceManager.GetString("AllPeopleIncluded", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property AllSites() As String
            Get
                Return ResourceManager.GetString("AllSites", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property AllTypes() As String
            Get
                Return ResourceManager.GetString("AllTypes", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property AllVisitors() As String
            Get
                Return ResourceManager.GetString("AllVisitors", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property Annually() As String
            Get
                Return ResourceManager.GetString("Annually", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property AnnuallyBasedOnPattern() As String
            Get
                Return ResourceManager.GetString("AnnuallyBasedOnPattern", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property Antipassback() As String
            Get
                Return ResourceManager.GetString("Antipassback", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property AnyCardRange() As String
            Get
                Return ResourceManager.GetString("AnyCardRange", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property AONum() As String
            Get
                Return ResourceManager.GetString("AONum", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property APIUrl() As String
            Get
                Return ResourceManager.GetString("APIUrl", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property Application() As String
            Get
                Return ResourceManager.GetString("Application", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property ApplicationUtilities() As String
            Get
                Return ResourceManager.GetString("ApplicationUtilities", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property Apply() As String
            Get
                Return ResourceManager.GetString("Apply", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property ApplyGroupAccessLevel() As String
            Get
                Return ResourceManager.GetString("ApplyGroupAccessLevel", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property ApplyStyleFormats() As String
            Get
                Return ResourceManager.GetString("ApplyStyleFormats", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property AppSettings() As String
            Get
                Return ResourceManager.GetString("AppSettings", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property AppSettingsDeletePeopleInNoSitesQuestion() As String
            Get
                Return ResourceManager.GetString("AppSettingsDeletePeopleInNoSitesQuestion", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property April() As String
            Get
                Return ResourceManager.GetString("April", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property Archived() As String
            Get
                Return ResourceManager.GetString("Archived", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Public Shared ReadOnly Property AreaImage() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("AreaImage", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Public Shared ReadOnly Property AreYouSureDisableExtendedPIN() As String
            Get
                Return ResourceManager.GetString("AreYouSureDisableExtendedPIN", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property AreYouSureSymelorIntegratedMode() As String
            Get
                Return ResourceManager.GetString("AreYouSureSymelorIntegratedMode", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property ArmAway() As String
            Get
                Return ResourceManager.GetString("ArmAway", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Public Shared ReadOnly Property ArmedImage() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("ArmedImage", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Public Shared ReadOnly Property ArmWithMasterCode() As String
            Get
                Return ResourceManager.GetString("ArmWithMasterCode", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property ArrivalTime() As String
            Get
                Return ResourceManager.GetString("ArrivalTime", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property Ascending() As String
            Get
                Return ResourceManager.GetString("Ascending", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property AssignDevicesAndTransactions() As String
            Get
                Return ResourceManager.GetString("AssignDevicesAndTransactions", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property Assigned() As String
            Get
                Return ResourceManager.GetString("Assigned", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property AssignedCommsServer() As String
            Get
                Return ResourceManager.GetString("AssignedCommsServer", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property AssignedDevicesAndTransactions() As String
            Get
                Return ResourceManager.GetString("AssignedDevicesAndTransactions", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property AssignedDoor() As String
            Get
                Return ResourceManager.GetString("AssignedDoor", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property AssignedGateway() As String
            Get
                Return ResourceManager.GetString("AssignedGateway", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property AssignedPriorityDeleteConfirmation() As String
            Get
                Return ResourceManager.GetString("AssignedPriorityDeleteConfirmation", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property AssignedTimeZones() As String
            Get
                Return ResourceManager.GetString("AssignedTimeZones", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property AssignedToOutput() As String
            Get
                Return ResourceManager.GetString("AssignedToOutput", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Public Shared ReadOnly Property AssignImage() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("AssignImage", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Public Shared ReadOnly Property AssignOptionalFieldsToSites() As String
            Get
                Return ResourceManager.GetString("AssignOptionalFieldsToSites", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property AssignTimeZones() As String
            Get
                Return ResourceManager.GetString("AssignTimeZones", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property AssignTimeZonesToDevices() As String
            Get
                Return ResourceManager.GetString("AssignTimeZonesToDevices", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property AssignToSelectedAuxiliaryOutputs() As String
            Get
                Return ResourceManager.GetString("AssignToSelectedAuxiliaryOutputs", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property AssignToSelectedDoors() As String
            Get
                Return ResourceManager.GetString("AssignToSelectedDoors", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property AssignToSelectedFloors() As String
            Get
                Return ResourceManager.GetString("AssignToSelectedFloors", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property AssignToSelectedInputs() As String
            Get
                Return ResourceManager.GetString("AssignToSelectedInputs", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property AssignToSelectedIOCBDevices() As String
            Get
                Return ResourceManager.GetString("AssignToSelectedIOCBDevices", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property AssignToSelectedReaders() As String
            Get
                Return ResourceManager.GetString("AssignToSelectedReaders", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property Attendees() As String
            Get
                Return ResourceManager.GetString("Attendees", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property August() As String
            Get
                Return ResourceManager.GetString("August", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property AuroraClientVersion() As String
            Get
                Return ResourceManager.GetString("AuroraClientVersion", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property AuroraEventEscalation() As String
            Get
                Return ResourceManager.GetString("AuroraEventEscalation", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property AuroraHelp() As String
            Get
                Return ResourceManager.GetString("AuroraHelp", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property AuroraIsAlreadyRunning() As String
            Get
                Return ResourceManager.GetString("AuroraIsAlreadyRunning", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property AuthenticationType() As String
            Get
                Return ResourceManager.GetString("AuthenticationType", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property AutoClearAlarmsInDays() As String
            Get
                Return ResourceManager.GetString("AutoClearAlarmsInDays", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property AutoClearAllAlarms() As String
            Get
                Return ResourceManager.GetString("AutoClearAllAlarms", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property AutoDeleteOnExpiry() As String
            Get
                Return ResourceManager.GetString("AutoDeleteOnExpiry", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property AutoEnrollCredToAllPersonsSites() As String
            Get
                Return ResourceManager.GetString("AutoEnrollCredToAllPersonsSites", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property AutoGeneratePIN() As String
            Get
                Return ResourceManager.GetString("AutoGeneratePIN", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Public Shared ReadOnly Property AutoImage() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("AutoImage", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Public Shared ReadOnly Property AutoLogoutTime() As String
            Get
                Return ResourceManager.GetString("AutoLogoutTime", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property Automatic() As String
            Get
                Return ResourceManager.GetString("Automatic", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property AutoPurgeSystemLogsOlderThan() As String
            Get
                Return ResourceManager.GetString("AutoPurgeSystemLogsOlderThan", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property AutoPurgeTransactionsOlderThan() As String
            Get
                Return ResourceManager.GetString("AutoPurgeTransactionsOlderThan", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property AutoPurgeVisitsOlderThan() As String
            Get
                Return ResourceManager.GetString("AutoPurgeVisitsOlderThan", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property AutoRefresh() As String
            Get
                Return ResourceManager.GetString("AutoRefresh", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property AutoUpdate() As String
            Get
                Return ResourceManager.GetString("AutoUpdate", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property AuxiliaryInputs() As String
            Get
                Return ResourceManager.GetString("AuxiliaryInputs", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property AuxiliaryOutput() As String
            Get
                Return ResourceManager.GetString("AuxiliaryOutput", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property AuxiliaryOutputNames() As String
            Get
                Return ResourceManager.GetString("AuxiliaryOutputNames", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property AuxiliaryOutputNum() As String
            Get
                Return ResourceManager.GetString("AuxiliaryOutputNum", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property AuxiliaryOutputs() As String
            Get
                Return ResourceManager.GetString("AuxiliaryOutputs", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property AuxiliaryOutputSchedules() As String
            Get
                Return ResourceManager.GetString("AuxiliaryOutputSchedules", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property AuxiliaryOutputStatus() As String
            Get
                Return ResourceManager.GetString("AuxiliaryOutputStatus", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property AuxiliaryOutputTime() As String
            Get
                Return ResourceManager.GetString("AuxiliaryOutputTime", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property AuxOutAlarm() As String
            Get
                Return ResourceManager.GetString("AuxOutAlarm", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property AuxOutputsToTrigger() As String
            Get
                Return ResourceManager.GetString("AuxOutputsToTrigger", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property Availability() As String
            Get
                Return ResourceManager.GetString("Availability", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property AVRBootVersion() As String
            Get
                Return ResourceManager.GetString("AVRBootVersion", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property AVRVersion() As String
            Get
                Return ResourceManager.GetString("AVRVersion", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property Back() As String
            Get
                Return ResourceManager.GetString("Back", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property Background() As String
            Get
                Return ResourceManager.GetString("Background", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property BackgroundFill() As String
            Get
                Return ResourceManager.GetString("BackgroundFill", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Public Shared ReadOnly Property BackgroundFillImage() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("BackgroundFillImage", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Public Shared ReadOnly Property BackgroundImage() As String
            Get
                Return ResourceManager.GetString("BackgroundImage", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Public Shared ReadOnly Property BackgroundPhotoImage() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("BackgroundPhotoImage", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Public Shared ReadOnly Property BackTemplate() As String
            Get
                Return ResourceManager.GetString("BackTemplate", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property BackupBeforeDR() As String
            Get
                Return ResourceManager.GetString("BackupBeforeDR", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property BackupFile() As String
            Get
                Return ResourceManager.GetString("BackupFile", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property BackupNow() As String
            Get
                Return ResourceManager.GetString("BackupNow", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property BackupSchedule() As String
            Get
                Return ResourceManager.GetString("BackupSchedule", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property BadEPlexTransactionRequestValue() As String
            Get
                Return ResourceManager.GetString("BadEPlexTransactionRequestValue", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property BadTimedUnlockValue() As String
            Get
                Return ResourceManager.GetString("BadTimedUnlockValue", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property Bank() As String
            Get
                Return ResourceManager.GetString("Bank", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property BankDeletionWarning() As String
            Get
                Return ResourceManager.GetString("BankDeletionWarning", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property Banks() As String
            Get
                Return ResourceManager.GetString("Banks", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property Barcode() As String
            Get
                Return ResourceManager.GetString("Barcode", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property BarcodeOptionalFieldMissing() As String
            Get
                Return ResourceManager.GetString("BarcodeOptionalFieldMissing", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property BarcodeSetup() As String
            Get
                Return ResourceManager.GetString("BarcodeSetup", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property BarcodeType() As String
            Get
                Return ResourceManager.GetString("BarcodeType", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property BarcodeTypeMissing() As String
            Get
                Return ResourceManager.GetString("BarcodeTypeMissing", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property BasicLicenseRegistered() As String
            Get
                Return ResourceManager.GetString("BasicLicenseRegistered", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property Batch() As String
            Get
                Return ResourceManager.GetString("Batch", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property BatchFC() As String
            Get
                Return ResourceManager.GetString("BatchFC", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property BatchNumber() As String
            Get
                Return ResourceManager.GetString("BatchNumber", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property BatteriesLastChanged() As String
            Get
                Return ResourceManager.GetString("BatteriesLastChanged", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Public Shared ReadOnly Property BatteryDeadImage() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("BatteryDeadImage", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Public Shared ReadOnly Property BatteryLowImage() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("BatteryLowImage", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Public Shared ReadOnly Property BatteryNormalImage() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("BatteryNormalImage", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Public Shared ReadOnly Property BatteryStatus() As String
            Get
                Return ResourceManager.GetString("BatteryStatus", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property BaudRate() As String
            Get
                Return ResourceManager.GetString("BaudRate", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property BestAvailableGuestCredentialsReport() As String
            Get
                Return ResourceManager.GetString("BestAvailableGuestCredentialsReport", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property BestAvailableGuestRangesReport() As String
            Get
                Return ResourceManager.GetString("BestAvailableGuestRangesReport", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property BestCredentialHistoryReport() As String
            Get
                Return ResourceManager.GetString("BestCredentialHistoryReport", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property BestDoorAccessReport() As String
            Get
                Return ResourceManager.GetString("BestDoorAccessReport", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property BestDoorCredentialAssignmentReport() As String
            Get
                Return ResourceManager.GetString("BestDoorCredentialAssignmentReport", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property BestGroup() As String
            Get
                Return ResourceManager.GetString("BestGroup", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property BestGuestDoorAccessReport() As String
            Get
                Return ResourceManager.GetString("BestGuestDoorAccessReport", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property BestUsedGuestRangesReport() As String
            Get
                Return ResourceManager.GetString("BestUsedGuestRangesReport", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property Block() As String
            Get
                Return ResourceManager.GetString("Block", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property BlockLoad() As String
            Get
                Return ResourceManager.GetString("BlockLoad", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property BlockLoadComplete() As String
            Get
                Return ResourceManager.GetString("BlockLoadComplete", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property BlockLoadPage() As String
            Get
                Return ResourceManager.GetString("BlockLoadPage", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Public Shared ReadOnly Property BluetoothImage() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("BluetoothImage", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Public Shared ReadOnly Property BootVersion() As String
            Get
                Return ResourceManager.GetString("BootVersion", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property Both() As String
            Get
                Return ResourceManager.GetString("Both", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Public Shared ReadOnly Property bottomAlign() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("bottomAlign", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Public Shared ReadOnly Property BringForward() As String
            Get
                Return ResourceManager.GetString("BringForward", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property Browse() As String
            Get
                Return ResourceManager.GetString("Browse", resourceCulture)
            End Get
        End Property
    End Class
End Namespace
