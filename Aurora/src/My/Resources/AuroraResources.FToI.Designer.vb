Namespace My.Resources

    Partial Public Class AuroraResources

        Public Shared ReadOnly Property F1() As String
            Get
                Return ResourceManager.GetString("F1", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property FailedLoginAttemptsExceeded() As String
            Get
                Return ResourceManager.GetString("FailedLoginAttemptsExceeded", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property FailedToArm() As String
            Get
                Return ResourceManager.GetString("FailedToArm", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property FailedToChangeStatus() As String
            Get
                Return ResourceManager.GetString("FailedToChangeStatus", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property FailedToChangeZAC() As String
            Get
                Return ResourceManager.GetString("FailedToChangeZAC", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property FailedtoConfigure() As String
            Get
                Return ResourceManager.GetString("FailedtoConfigure", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property FailedToDeleteOperations() As String
            Get
                Return ResourceManager.GetString("FailedToDeleteOperations", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property FailedToImportCertificate() As String
            Get
                Return ResourceManager.GetString("FailedToImportCertificate", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property FailedToPage() As String
            Get
                Return ResourceManager.GetString("FailedToPage", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property FailedToPutOutOfService() As String
            Get
                Return ResourceManager.GetString("FailedToPutOutOfService", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property FailedToRequestTransactions() As String
            Get
                Return ResourceManager.GetString("FailedToRequestTransactions", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property FailedToSync() As String
            Get
                Return ResourceManager.GetString("FailedToSync", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property FailedToSyncClock() As String
            Get
                Return ResourceManager.GetString("FailedToSyncClock", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property FailoverIP() As String
            Get
                Return ResourceManager.GetString("FailoverIP", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property FailureCommsIP() As String
            Get
                Return ResourceManager.GetString("FailureCommsIP", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property February() As String
            Get
                Return ResourceManager.GetString("February", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property FieldOptions() As String
            Get
                Return ResourceManager.GetString("FieldOptions", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property FileAlreadyExistOverwriteIt() As String
            Get
                Return ResourceManager.GetString("FileAlreadyExistOverwriteIt", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property FileOutputPath() As String
            Get
                Return ResourceManager.GetString("FileOutputPath", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property FilterByDate() As String
            Get
                Return ResourceManager.GetString("FilterByDate", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property FilterOptions() As String
            Get
                Return ResourceManager.GetString("FilterOptions", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property Filters() As String
            Get
                Return ResourceManager.GetString("Filters", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property Firmware() As String
            Get
                Return ResourceManager.GetString("Firmware", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property FirmwareReaderSettings() As String
            Get
                Return ResourceManager.GetString("FirmwareReaderSettings", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property FirmwareSystemSettings() As String
            Get
                Return ResourceManager.GetString("FirmwareSystemSettings", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property FirmwareVersion() As String
            Get
                Return ResourceManager.GetString("FirmwareVersion", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property First() As String
            Get
                Return ResourceManager.GetString("First", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property FirstPage() As String
            Get
                Return ResourceManager.GetString("FirstPage", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property FirstPersonIn() As String
            Get
                Return ResourceManager.GetString("FirstPersonIn", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property FirstPersonInSetup() As String
            Get
                Return ResourceManager.GetString("FirstPersonInSetup", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property FirstUsageReport() As String
            Get
                Return ResourceManager.GetString("FirstUsageReport", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property FiveMinutes() As String
            Get
                Return ResourceManager.GetString("FiveMinutes", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property Floor() As String
            Get
                Return ResourceManager.GetString("Floor", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property FloorButtonSelectionTime() As String
            Get
                Return ResourceManager.GetString("FloorButtonSelectionTime", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property FloorGroupAccess() As String
            Get
                Return ResourceManager.GetString("FloorGroupAccess", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property FloorNumber() As String
            Get
                Return ResourceManager.GetString("FloorNumber", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property Floors() As String
            Get
                Return ResourceManager.GetString("Floors", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property FloorsBank() As String
            Get
                Return ResourceManager.GetString("FloorsBank", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property FloorSchedules() As String
            Get
                Return ResourceManager.GetString("FloorSchedules", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property FloorStatus() As String
            Get
                Return ResourceManager.GetString("FloorStatus", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property FontFamily() As String
            Get
                Return ResourceManager.GetString("FontFamily", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property FontSize() As String
            Get
                Return ResourceManager.GetString("FontSize", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property FontStyle() As String
            Get
                Return ResourceManager.GetString("FontStyle", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property FontWeight() As String
            Get
                Return ResourceManager.GetString("FontWeight", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property Found() As String
            Get
                Return ResourceManager.GetString("Found", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property FourMinutes() As String
            Get
                Return ResourceManager.GetString("FourMinutes", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property Fourth() As String
            Get
                Return ResourceManager.GetString("Fourth", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property fr() As String
            Get
                Return ResourceManager.GetString("fr", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property Friday() As String
            Get
                Return ResourceManager.GetString("Friday", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property FridayAbbr() As String
            Get
                Return ResourceManager.GetString("FridayAbbr", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property From() As String
            Get
                Return ResourceManager.GetString("From", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property FromDate() As String
            Get
                Return ResourceManager.GetString("FromDate", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property FullName() As String
            Get
                Return ResourceManager.GetString("FullName", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property FullSync() As String
            Get
                Return ResourceManager.GetString("FullSync", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property FullUpload() As String
            Get
                Return ResourceManager.GetString("FullUpload", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property FunctionType() As String
            Get
                Return ResourceManager.GetString("FunctionType", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property Gateway() As String
            Get
                Return ResourceManager.GetString("Gateway", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property GatewayConfigured() As String
            Get
                Return ResourceManager.GetString("GatewayConfigured", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property GatewayInformationReport() As String
            Get
                Return ResourceManager.GetString("GatewayInformationReport", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property GatewayRelated() As String
            Get
                Return ResourceManager.GetString("GatewayRelated", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property Gateways() As String
            Get
                Return ResourceManager.GetString("Gateways", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property GatewaySetup() As String
            Get
                Return ResourceManager.GetString("GatewaySetup", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property GatewayStatus() As String
            Get
                Return ResourceManager.GetString("GatewayStatus", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property GB() As String
            Get
                Return ResourceManager.GetString("GB", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property GeneralInfo() As String
            Get
                Return ResourceManager.GetString("GeneralInfo", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property GeneralUserPreferences() As String
            Get
                Return ResourceManager.GetString("GeneralUserPreferences", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property Generate() As String
            Get
                Return ResourceManager.GetString("Generate", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property GeneratePIN() As String
            Get
                Return ResourceManager.GetString("GeneratePIN", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property GeneratePINError() As String
            Get
                Return ResourceManager.GetString("GeneratePINError", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property GetAccessObjects() As String
            Get
                Return ResourceManager.GetString("GetAccessObjects", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property GetAccessTemplates() As String
            Get
                Return ResourceManager.GetString("GetAccessTemplates", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property GetFirmwareVersion() As String
            Get
                Return ResourceManager.GetString("GetFirmwareVersion", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property GetInstructions() As String
            Get
                Return ResourceManager.GetString("GetInstructions", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property GetSettings() As String
            Get
                Return ResourceManager.GetString("GetSettings", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property GivenName() As String
            Get
                Return ResourceManager.GetString("GivenName", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property GlobalCardTemplate() As String
            Get
                Return ResourceManager.GetString("GlobalCardTemplate", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property GlobalExecutiveAccess() As String
            Get
                Return ResourceManager.GetString("GlobalExecutiveAccess", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property GlobalImage() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("GlobalImage", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        Public Shared ReadOnly Property GlobalIO() As String
            Get
                Return ResourceManager.GetString("GlobalIO", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property GlobalIODoorAlarmTripped() As String
            Get
                Return ResourceManager.GetString("GlobalIODoorAlarmTripped", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property GlobalIODoorHeldOpen() As String
            Get
                Return ResourceManager.GetString("GlobalIODoorHeldOpen", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property GlobalIOs() As String
            Get
                Return ResourceManager.GetString("GlobalIOs", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property GlobalMessage() As String
            Get
                Return ResourceManager.GetString("GlobalMessage", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property Grid() As String
            Get
                Return ResourceManager.GetString("Grid", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property Group() As String
            Get
                Return ResourceManager.GetString("Group", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property GroupAccess() As String
            Get
                Return ResourceManager.GetString("GroupAccess", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property GroupAccessLevels() As String
            Get
                Return ResourceManager.GetString("GroupAccessLevels", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property GroupAccessReport() As String
            Get
                Return ResourceManager.GetString("GroupAccessReport", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property GroupByGroupName() As String
            Get
                Return ResourceManager.GetString("GroupByGroupName", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property GroupByReaderName() As String
            Get
                Return ResourceManager.GetString("GroupByReaderName", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property GroupName() As String
            Get
                Return ResourceManager.GetString("GroupName", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property GroupRange1() As String
            Get
                Return ResourceManager.GetString("GroupRange1", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property GroupRange2() As String
            Get
                Return ResourceManager.GetString("GroupRange2", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property Groups() As String
            Get
                Return ResourceManager.GetString("Groups", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property GroupsAssignment() As String
            Get
                Return ResourceManager.GetString("GroupsAssignment", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property GroupSetup() As String
            Get
                Return ResourceManager.GetString("GroupSetup", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property GroupsImage() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("GroupsImage", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        Public Shared ReadOnly Property GroupStatusReport() As String
            Get
                Return ResourceManager.GetString("GroupStatusReport", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property GroupWithNumber() As String
            Get
                Return ResourceManager.GetString("GroupWithNumber", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property Hardware() As String
            Get
                Return ResourceManager.GetString("Hardware", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property HardwareImage() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("HardwareImage", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        Public Shared ReadOnly Property HardwareName() As String
            Get
                Return ResourceManager.GetString("HardwareName", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property HardwareNotes() As String
            Get
                Return ResourceManager.GetString("HardwareNotes", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property HardwareNotSupported() As String
            Get
                Return ResourceManager.GetString("HardwareNotSupported", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property HardwareSettings() As String
            Get
                Return ResourceManager.GetString("HardwareSettings", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property HardwareSetup() As String
            Get
                Return ResourceManager.GetString("HardwareSetup", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property HasBeenSaved() As String
            Get
                Return ResourceManager.GetString("HasBeenSaved", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property HasLockdownAccess() As String
            Get
                Return ResourceManager.GetString("HasLockdownAccess", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property HasP3() As String
            Get
                Return ResourceManager.GetString("HasP3", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property Help() As String
            Get
                Return ResourceManager.GetString("Help", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property HelpFileNotFound() As String
            Get
                Return ResourceManager.GetString("HelpFileNotFound", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property HideBarCodeText() As String
            Get
                Return ResourceManager.GetString("HideBarCodeText", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property HideImage() As String
            Get
                Return ResourceManager.GetString("HideImage", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property HidesTheUsersPIN() As String
            Get
                Return ResourceManager.GetString("HidesTheUsersPIN", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property HideWidget() As String
            Get
                Return ResourceManager.GetString("HideWidget", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property Holiday() As String
            Get
                Return ResourceManager.GetString("Holiday", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property Holiday1OffTime() As String
            Get
                Return ResourceManager.GetString("Holiday1OffTime", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property Holiday2OffTime() As String
            Get
                Return ResourceManager.GetString("Holiday2OffTime", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property Holiday3OffTime() As String
            Get
                Return ResourceManager.GetString("Holiday3OffTime", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property HolidayDate() As String
            Get
                Return ResourceManager.GetString("HolidayDate", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property HolidayDetails() As String
            Get
                Return ResourceManager.GetString("HolidayDetails", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property HolidayEndDate() As String
            Get
                Return ResourceManager.GetString("HolidayEndDate", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property HolidayListing() As String
            Get
                Return ResourceManager.GetString("HolidayListing", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property HolidayListingReport() As String
            Get
                Return ResourceManager.GetString("HolidayListingReport", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property HolidayOccursOn() As String
            Get
                Return ResourceManager.GetString("HolidayOccursOn", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property HolidayReports() As String
            Get
                Return ResourceManager.GetString("HolidayReports", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property Holidays() As String
            Get
                Return ResourceManager.GetString("Holidays", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property HolidaySetup() As String
            Get
                Return ResourceManager.GetString("HolidaySetup", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property HolidaysList() As String
            Get
                Return ResourceManager.GetString("HolidaysList", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property HolidayStartDate() As String
            Get
                Return ResourceManager.GetString("HolidayStartDate", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property HolidaySummary() As String
            Get
                Return ResourceManager.GetString("HolidaySummary", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property HolidaySummaryReport() As String
            Get
                Return ResourceManager.GetString("HolidaySummaryReport", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property HorizontalTextAlignment() As String
            Get
                Return ResourceManager.GetString("HorizontalTextAlignment", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property Host() As String
            Get
                Return ResourceManager.GetString("Host", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property HubToLock() As String
            Get
                Return ResourceManager.GetString("HubToLock", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ICU() As String
            Get
                Return ResourceManager.GetString("ICU", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ICUMustDisarmToSave() As String
            Get
                Return ResourceManager.GetString("ICUMustDisarmToSave", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property Identify() As String
            Get
                Return ResourceManager.GetString("Identify", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property Identity() As String
            Get
                Return ResourceManager.GetString("Identity", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property IdentityandStatusofAllDevices() As String
            Get
                Return ResourceManager.GetString("IdentityandStatusofAllDevices", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property IdentityofAllDevices() As String
            Get
                Return ResourceManager.GetString("IdentityofAllDevices", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property IdentityofAllLocks() As String
            Get
                Return ResourceManager.GetString("IdentityofAllLocks", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property IdentityofAllRouters() As String
            Get
                Return ResourceManager.GetString("IdentityofAllRouters", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property IdentityofGateway() As String
            Get
                Return ResourceManager.GetString("IdentityofGateway", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property IfYouSwitchHolidaysYouMayLoseInvalidChanges() As String
            Get
                Return ResourceManager.GetString("IfYouSwitchHolidaysYouMayLoseInvalidChanges", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ImageAndIVRequired() As String
            Get
                Return ResourceManager.GetString("ImageAndIVRequired", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ImageEditor() As String
            Get
                Return ResourceManager.GetString("ImageEditor", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ImageSizeWarning() As String
            Get
                Return ResourceManager.GetString("ImageSizeWarning", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property Import() As String
            Get
                Return ResourceManager.GetString("Import", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ImportComplete() As String
            Get
                Return ResourceManager.GetString("ImportComplete", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ImportCredentials() As String
            Get
                Return ResourceManager.GetString("ImportCredentials", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ImportCredentialTypeError() As String
            Get
                Return ResourceManager.GetString("ImportCredentialTypeError", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ImportError() As String
            Get
                Return ResourceManager.GetString("ImportError", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ImportFile() As String
            Get
                Return ResourceManager.GetString("ImportFile", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ImportFilePreview() As String
            Get
                Return ResourceManager.GetString("ImportFilePreview", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ImportImage() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("ImportImage", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        Public Shared ReadOnly Property ImportingAudits() As String
            Get
                Return ResourceManager.GetString("ImportingAudits", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ImportIntoCertificateStore() As String
            Get
                Return ResourceManager.GetString("ImportIntoCertificateStore", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ImportIntoStore() As String
            Get
                Return ResourceManager.GetString("ImportIntoStore", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ImportOfflineLockAudits() As String
            Get
                Return ResourceManager.GetString("ImportOfflineLockAudits", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ImportPeople() As String
            Get
                Return ResourceManager.GetString("ImportPeople", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ImportPersonTypeError() As String
            Get
                Return ResourceManager.GetString("ImportPersonTypeError", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property In1() As String
            Get
                Return ResourceManager.GetString("In1", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property Inactive() As String
            Get
                Return ResourceManager.GetString("Inactive", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property InactiveCardClaimedBy() As String
            Get
                Return ResourceManager.GetString("InactiveCardClaimedBy", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property InactiveCardsInPanel() As String
            Get
                Return ResourceManager.GetString("InactiveCardsInPanel", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property InactiveCardsInSite() As String
            Get
                Return ResourceManager.GetString("InactiveCardsInSite", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property InactiveCardUsedBy() As String
            Get
                Return ResourceManager.GetString("InactiveCardUsedBy", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property InactiveGroup() As String
            Get
                Return ResourceManager.GetString("InactiveGroup", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property InactiveGroups() As String
            Get
                Return ResourceManager.GetString("InactiveGroups", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property InactiveOnly() As String
            Get
                Return ResourceManager.GetString("InactiveOnly", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property Include() As String
            Get
                Return ResourceManager.GetString("Include", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property IncludeAllCredentials() As String
            Get
                Return ResourceManager.GetString("IncludeAllCredentials", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property IncludeAllDevices() As String
            Get
                Return ResourceManager.GetString("IncludeAllDevices", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property IncludeAllPeople() As String
            Get
                Return ResourceManager.GetString("IncludeAllPeople", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property IncludeAllPeopleAndCredentials() As String
            Get
                Return ResourceManager.GetString("IncludeAllPeopleAndCredentials", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property IncludeAllSchedules() As String
            Get
                Return ResourceManager.GetString("IncludeAllSchedules", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property IncludeAllTransactions() As String
            Get
                Return ResourceManager.GetString("IncludeAllTransactions", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property IncludeAsBESTHoliday() As String
            Get
                Return ResourceManager.GetString("IncludeAsBESTHoliday", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property IncludeAsEPlexHoliday() As String
            Get
                Return ResourceManager.GetString("IncludeAsEPlexHoliday", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property IncludeChecksum() As String
            Get
                Return ResourceManager.GetString("IncludeChecksum", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property IncludeComments() As String
            Get
                Return ResourceManager.GetString("IncludeComments", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property IncludeCredentials() As String
            Get
                Return ResourceManager.GetString("IncludeCredentials", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property IncludedAsEPlexHoliday() As String
            Get
                Return ResourceManager.GetString("IncludedAsEPlexHoliday", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property IncludeDeletedCredentials() As String
            Get
                Return ResourceManager.GetString("IncludeDeletedCredentials", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property IncludeDeletedPeople() As String
            Get
                Return ResourceManager.GetString("IncludeDeletedPeople", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property IncludeGraph() As String
            Get
                Return ResourceManager.GetString("IncludeGraph", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property IncludeGroupsWithNoAccess() As String
            Get
                Return ResourceManager.GetString("IncludeGroupsWithNoAccess", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property IncludeNotAssignedDoorSchedules() As String
            Get
                Return ResourceManager.GetString("IncludeNotAssignedDoorSchedules", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property IncludeOnlyCredentialsThatMatchSearch() As String
            Get
                Return ResourceManager.GetString("IncludeOnlyCredentialsThatMatchSearch", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property IncludeOpt() As String
            Get
                Return ResourceManager.GetString("IncludeOpt", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property IncludeOptionalField() As String
            Get
                Return ResourceManager.GetString("IncludeOptionalField", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property IncludePastHolidays() As String
            Get
                Return ResourceManager.GetString("IncludePastHolidays", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property IncludePeopleWithActiveCredentials() As String
            Get
                Return ResourceManager.GetString("IncludePeopleWithActiveCredentials", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property IncludePeopleWithoutSite() As String
            Get
                Return ResourceManager.GetString("IncludePeopleWithoutSite", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property IncludePhotoInEmail() As String
            Get
                Return ResourceManager.GetString("IncludePhotoInEmail", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property IncludePicture() As String
            Get
                Return ResourceManager.GetString("IncludePicture", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property IncludePictures() As String
            Get
                Return ResourceManager.GetString("IncludePictures", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property IncludeReadersFloors() As String
            Get
                Return ResourceManager.GetString("IncludeReadersFloors", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property IncludeScheduleDetails() As String
            Get
                Return ResourceManager.GetString("IncludeScheduleDetails", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property IncludeSimilarTransactions() As String
            Get
                Return ResourceManager.GetString("IncludeSimilarTransactions", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property IncludeSystemLogsAcrossAllSites() As String
            Get
                Return ResourceManager.GetString("IncludeSystemLogsAcrossAllSites", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property IncorrectCSVFileFormat() As String
            Get
                Return ResourceManager.GetString("IncorrectCSVFileFormat", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property InfoImage() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("InfoImage", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        Public Shared ReadOnly Property Information() As String
            Get
                Return ResourceManager.GetString("Information", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property InImage() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("InImage", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        Public Shared ReadOnly Property InImportFile() As String
            Get
                Return ResourceManager.GetString("InImportFile", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property InitializationString() As String
            Get
                Return ResourceManager.GetString("InitializationString", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property InOutImage() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("InOutImage", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        Public Shared ReadOnly Property Input() As String
            Get
                Return ResourceManager.GetString("Input", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property InputAccessDenied() As String
            Get
                Return ResourceManager.GetString("InputAccessDenied", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property InputNamesAlarmResponses() As String
            Get
                Return ResourceManager.GetString("InputNamesAlarmResponses", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property InputNum() As String
            Get
                Return ResourceManager.GetString("InputNum", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property Inputs() As String
            Get
                Return ResourceManager.GetString("Inputs", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property InputSchedules() As String
            Get
                Return ResourceManager.GetString("InputSchedules", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property InputStatus() As String
            Get
                Return ResourceManager.GetString("InputStatus", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property InputTrigger() As String
            Get
                Return ResourceManager.GetString("InputTrigger", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property InsertNew() As String
            Get
                Return ResourceManager.GetString("InsertNew", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property Instructions() As String
            Get
                Return ResourceManager.GetString("Instructions", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property InsufficientPermissions() As String
            Get
                Return ResourceManager.GetString("InsufficientPermissions", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property IntegerPrompt() As String
            Get
                Return ResourceManager.GetString("IntegerPrompt", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property Intrusion() As String
            Get
                Return ResourceManager.GetString("Intrusion", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property IntrusionAreas() As String
            Get
                Return ResourceManager.GetString("IntrusionAreas", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property IntrusionAreaStatus() As String
            Get
                Return ResourceManager.GetString("IntrusionAreaStatus", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property IntrusionPartition() As String
            Get
                Return ResourceManager.GetString("IntrusionPartition", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property IntrusionPartitions() As String
            Get
                Return ResourceManager.GetString("IntrusionPartitions", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property IntrusionPartitionStatus() As String
            Get
                Return ResourceManager.GetString("IntrusionPartitionStatus", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property IntrusionRelated() As String
            Get
                Return ResourceManager.GetString("IntrusionRelated", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property IntrusionUser() As String
            Get
                Return ResourceManager.GetString("IntrusionUser", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property IntrusionUsers() As String
            Get
                Return ResourceManager.GetString("IntrusionUsers", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property IntrusionZone() As String
            Get
                Return ResourceManager.GetString("IntrusionZone", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property IntrusionZones() As String
            Get
                Return ResourceManager.GetString("IntrusionZones", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property IntrusionZoneStatus() As String
            Get
                Return ResourceManager.GetString("IntrusionZoneStatus", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property InvalidCertificateFoundInStore() As String
            Get
                Return ResourceManager.GetString("InvalidCertificateFoundInStore", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property InvalidLoginMessage() As String
            Get
                Return ResourceManager.GetString("InvalidLoginMessage", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property InvalidStatusLayoutMessage() As String
            Get
                Return ResourceManager.GetString("InvalidStatusLayoutMessage", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property IOCB() As String
            Get
                Return ResourceManager.GetString("IOCB", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property IOCB1616() As String
            Get
                Return ResourceManager.GetString("IOCB1616", resourceCulture)
            End Get
        End Property
    End Class
End Namespace
