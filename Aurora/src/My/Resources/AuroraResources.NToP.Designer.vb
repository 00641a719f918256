Namespace My.Resources

    Public Partial Class AuroraResources

        Public Shared ReadOnly Property NoScheduledDatabaseBackup() As String
            Get
                Return ResourceManager.GetString("NoScheduledDatabaseBackup", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property NoSchedules() As String
            Get
                Return ResourceManager.GetString("NoSchedules", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property NoSite() As String
            Get
                Return ResourceManager.GetString("NoSite", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property NoSiteHolidays() As String
            Get
                Return ResourceManager.GetString("NoSiteHolidays", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property NoSiteOptionalFields() As String
            Get
                Return ResourceManager.GetString("NoSiteOptionalFields", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property NoStartTimeTimeBlock() As String
            Get
                Return ResourceManager.GetString("NoStartTimeTimeBlock", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property NotAssigned() As String
            Get
                Return ResourceManager.GetString("NotAssigned", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property NoTemplateBeingEdited() As String
            Get
                Return ResourceManager.GetString("NoTemplateBeingEdited", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property NotEPlexPeople() As String
            Get
                Return ResourceManager.GetString("NotEPlexPeople", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property NotEPlexPersonType() As String
            Get
                Return ResourceManager.GetString("NotEPlexPersonType", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property NotFoundTransactions() As String
            Get
                Return ResourceManager.GetString("NotFoundTransactions", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property Nothing1() As String
            Get
                Return ResourceManager.GetString("Nothing1", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property NoTimeZoneOffMode() As String
            Get
                Return ResourceManager.GetString("NoTimeZoneOffMode", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property NoTodaysVisitors() As String
            Get
                Return ResourceManager.GetString("NoTodaysVisitors", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property NoTransactionsFoundWithSearchCriteria() As String
            Get
                Return ResourceManager.GetString("NoTransactionsFoundWithSearchCriteria", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property NotReady() As String
            Get
                Return ResourceManager.GetString("NotReady", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property NotSet() As String
            Get
                Return ResourceManager.GetString("NotSet", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property NotSetup() As String
            Get
                Return ResourceManager.GetString("NotSetup", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property NotUsed() As String
            Get
                Return ResourceManager.GetString("NotUsed", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property NoUsersFound() As String
            Get
                Return ResourceManager.GetString("NoUsersFound", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property November() As String
            Get
                Return ResourceManager.GetString("November", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property NoVideoDevicesOnSite() As String
            Get
                Return ResourceManager.GetString("NoVideoDevicesOnSite", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property NoViewFilters() As String
            Get
                Return ResourceManager.GetString("NoViewFilters", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property NoViewFilterUsers() As String
            Get
                Return ResourceManager.GetString("NoViewFilterUsers", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property NoVisitorsFound() As String
            Get
                Return ResourceManager.GetString("NoVisitorsFound", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property NoVisitorsFoundWithinSelectedDates() As String
            Get
                Return ResourceManager.GetString("NoVisitorsFoundWithinSelectedDates", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property NoZonesAssigned() As String
            Get
                Return ResourceManager.GetString("NoZonesAssigned", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property Null() As String
            Get
                Return ResourceManager.GetString("Null", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property Number() As String
            Get
                Return ResourceManager.GetString("Number", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property NumberOfDoors() As String
            Get
                Return ResourceManager.GetString("NumberOfDoors", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property NumberOfFloors() As String
            Get
                Return ResourceManager.GetString("NumberOfFloors", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property NumberOfGroups() As String
            Get
                Return ResourceManager.GetString("NumberOfGroups", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property NumberOfRouters() As String
            Get
                Return ResourceManager.GetString("NumberOfRouters", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property Occupancy() As String
            Get
                Return ResourceManager.GetString("Occupancy", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property Occurs() As String
            Get
                Return ResourceManager.GetString("Occurs", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property October() As String
            Get
                Return ResourceManager.GetString("October", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property of1() As String
            Get
                Return ResourceManager.GetString("of1", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property OfflineAuditsImport() As String
            Get
                Return ResourceManager.GetString("OfflineAuditsImport", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property OfflineAuditsImportComplete() As String
            Get
                Return ResourceManager.GetString("OfflineAuditsImportComplete", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property OfflineAuditsImportError() As String
            Get
                Return ResourceManager.GetString("OfflineAuditsImportError", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property OfflineLocks() As String
            Get
                Return ResourceManager.GetString("OfflineLocks", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property OffMode() As String
            Get
                Return ResourceManager.GetString("OffMode", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property OffName() As String
            Get
                Return ResourceManager.GetString("OffName", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property OffTimeAll() As String
            Get
                Return ResourceManager.GetString("OffTimeAll", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property OffTimeMonToFri() As String
            Get
                Return ResourceManager.GetString("OffTimeMonToFri", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property OffTimeMonToSun() As String
            Get
                Return ResourceManager.GetString("OffTimeMonToSun", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property OK() As String
            Get
                Return ResourceManager.GetString("OK", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property OldFirmware() As String
            Get
                Return ResourceManager.GetString("OldFirmware", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property OldFirmwareWarning() As String
            Get
                Return ResourceManager.GetString("OldFirmwareWarning", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property Once() As String
            Get
                Return ResourceManager.GetString("Once", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property OnceSymelorIntegratedMode() As String
            Get
                Return ResourceManager.GetString("OnceSymelorIntegratedMode", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property OnCredentialChange() As String
            Get
                Return ResourceManager.GetString("OnCredentialChange", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property OneDay() As String
            Get
                Return ResourceManager.GetString("OneDay", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property OneMinute() As String
            Get
                Return ResourceManager.GetString("OneMinute", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property OnlineTransactions() As String
            Get
                Return ResourceManager.GetString("OnlineTransactions", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property OnlyOneInstanceIsAllowed() As String
            Get
                Return ResourceManager.GetString("OnlyOneInstanceIsAllowed", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property OnlyOneScheduledDatabaseBackupIsAllowed() As String
            Get
                Return ResourceManager.GetString("OnlyOneScheduledDatabaseBackupIsAllowed", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property OnMode() As String
            Get
                Return ResourceManager.GetString("OnMode", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property OnName() As String
            Get
                Return ResourceManager.GetString("OnName", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property OpenCardTemplate() As String
            Get
                Return ResourceManager.GetString("OpenCardTemplate", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property OpenEyeCompanyID() As String
            Get
                Return ResourceManager.GetString("OpenEyeCompanyID", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Public Shared ReadOnly Property OpenImage() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("OpenImage", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        Public Shared ReadOnly Property OpenMap() As String
            Get
                Return ResourceManager.GetString("OpenMap", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property OperatesWhenTZIsActive() As String
            Get
                Return ResourceManager.GetString("OperatesWhenTZIsActive", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property Operation() As String
            Get
                Return ResourceManager.GetString("Operation", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property OperationMode() As String
            Get
                Return ResourceManager.GetString("OperationMode", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property OperatorPrompt() As String
            Get
                Return ResourceManager.GetString("OperatorPrompt", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property OptionalField() As String
            Get
                Return ResourceManager.GetString("OptionalField", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property OptionalFields() As String
            Get
                Return ResourceManager.GetString("OptionalFields", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property OptionalFieldsManagement() As String
            Get
                Return ResourceManager.GetString("OptionalFieldsManagement", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property OptionalFieldsMatchColumns() As String
            Get
                Return ResourceManager.GetString("OptionalFieldsMatchColumns", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property OptionalFieldValues() As String
            Get
                Return ResourceManager.GetString("OptionalFieldValues", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property OptionalInformation() As String
            Get
                Return ResourceManager.GetString("OptionalInformation", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property OptionalInput() As String
            Get
                Return ResourceManager.GetString("OptionalInput", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property OptionalOutputPoint() As String
            Get
                Return ResourceManager.GetString("OptionalOutputPoint", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property Or1() As String
            Get
                Return ResourceManager.GetString("Or1", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Public Shared ReadOnly Property OrangeMenuImage() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("OrangeMenuImage", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        Public Shared ReadOnly Property Orientation() As String
            Get
                Return ResourceManager.GetString("Orientation", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property OSVersionMessage() As String
            Get
                Return ResourceManager.GetString("OSVersionMessage", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property OtherEtc() As String
            Get
                Return ResourceManager.GetString("OtherEtc", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property Out() As String
            Get
                Return ResourceManager.GetString("Out", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Public Shared ReadOnly Property OutImage() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("OutImage", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        Public Shared ReadOnly Property OutOfService() As String
            Get
                Return ResourceManager.GetString("OutOfService", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property Output() As String
            Get
                Return ResourceManager.GetString("Output", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property OutputACU() As String
            Get
                Return ResourceManager.GetString("OutputACU", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property OutputFilePath() As String
            Get
                Return ResourceManager.GetString("OutputFilePath", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property OutputForInvalidCard() As String
            Get
                Return ResourceManager.GetString("OutputForInvalidCard", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property OutputForKeypadDuress() As String
            Get
                Return ResourceManager.GetString("OutputForKeypadDuress", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property OutputForPowerFailure() As String
            Get
                Return ResourceManager.GetString("OutputForPowerFailure", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property OutputForTamper() As String
            Get
                Return ResourceManager.GetString("OutputForTamper", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property OutputModule() As String
            Get
                Return ResourceManager.GetString("OutputModule", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property OverlapDetected() As String
            Get
                Return ResourceManager.GetString("OverlapDetected", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property Overlapping() As String
            Get
                Return ResourceManager.GetString("Overlapping", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property Page() As String
            Get
                Return ResourceManager.GetString("Page", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property PageSetup() As String
            Get
                Return ResourceManager.GetString("PageSetup", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property Panel() As String
            Get
                Return ResourceManager.GetString("Panel", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property PanelCardCount() As String
            Get
                Return ResourceManager.GetString("PanelCardCount", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property Panels() As String
            Get
                Return ResourceManager.GetString("Panels", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property PanelSetup() As String
            Get
                Return ResourceManager.GetString("PanelSetup", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property PanelStatus() As String
            Get
                Return ResourceManager.GetString("PanelStatus", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property PanelTime() As String
            Get
                Return ResourceManager.GetString("PanelTime", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property PanelTimeUTC() As String
            Get
                Return ResourceManager.GetString("PanelTimeUTC", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property PanelType() As String
            Get
                Return ResourceManager.GetString("PanelType", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property PannelConnectionsHealthToolTip() As String
            Get
                Return ResourceManager.GetString("PannelConnectionsHealthToolTip", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ParametersToolTip() As String
            Get
                Return ResourceManager.GetString("ParametersToolTip", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property Parent() As String
            Get
                Return ResourceManager.GetString("Parent", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property Parking() As String
            Get
                Return ResourceManager.GetString("Parking", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Public Shared ReadOnly Property PartitionImage() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("PartitionImage", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        Public Shared ReadOnly Property PassageMode() As String
            Get
                Return ResourceManager.GetString("PassageMode", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property Password() As String
            Get
                Return ResourceManager.GetString("Password", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property PasswordExpirationTime() As String
            Get
                Return ResourceManager.GetString("PasswordExpirationTime", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property PasswordRequired() As String
            Get
                Return ResourceManager.GetString("PasswordRequired", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property Paste() As String
            Get
                Return ResourceManager.GetString("Paste", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property PCPhoneNumber() As String
            Get
                Return ResourceManager.GetString("PCPhoneNumber", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property Pencil() As String
            Get
                Return ResourceManager.GetString("Pencil", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Public Shared ReadOnly Property PencilImage() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("PencilImage", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        Public Shared ReadOnly Property PendingPackages() As String
            Get
                Return ResourceManager.GetString("PendingPackages", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property PendingVisitsOnly() As String
            Get
                Return ResourceManager.GetString("PendingVisitsOnly", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property People() As String
            Get
                Return ResourceManager.GetString("People", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property people1() As String
            Get
                Return ResourceManager.GetString("people1", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property PeopleCredentialsInSiteNotSeen() As String
            Get
                Return ResourceManager.GetString("PeopleCredentialsInSiteNotSeen", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property PeopleDupPIN() As String
            Get
                Return ResourceManager.GetString("PeopleDupPIN", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property PeopleExportColumns() As String
            Get
                Return ResourceManager.GetString("PeopleExportColumns", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property PeopleFilters() As String
            Get
                Return ResourceManager.GetString("PeopleFilters", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property PeopleImportError() As String
            Get
                Return ResourceManager.GetString("PeopleImportError", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property PeopleImportIsCanceled() As String
            Get
                Return ResourceManager.GetString("PeopleImportIsCanceled", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property PeopleIncluded() As String
            Get
                Return ResourceManager.GetString("PeopleIncluded", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property PeopleInformationReport() As String
            Get
                Return ResourceManager.GetString("PeopleInformationReport", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property PeopleInOutReport() As String
            Get
                Return ResourceManager.GetString("PeopleInOutReport", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property PeopleInReport() As String
            Get
                Return ResourceManager.GetString("PeopleInReport", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property PeopleInSelectedGroups() As String
            Get
                Return ResourceManager.GetString("PeopleInSelectedGroups", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property PeopleLastSeenStatus() As String
            Get
                Return ResourceManager.GetString("PeopleLastSeenStatus", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property PeopleListing() As String
            Get
                Return ResourceManager.GetString("PeopleListing", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property PeopleMatchColumns() As String
            Get
                Return ResourceManager.GetString("PeopleMatchColumns", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property PeopleReportParametersWarning() As String
            Get
                Return ResourceManager.GetString("PeopleReportParametersWarning", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property PeopleReportWarning() As String
            Get
                Return ResourceManager.GetString("PeopleReportWarning", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property PeopleRequirePINEPlexAccess() As String
            Get
                Return ResourceManager.GetString("PeopleRequirePINEPlexAccess", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property PeopleSelection() As String
            Get
                Return ResourceManager.GetString("PeopleSelection", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property PeopleSmall() As String
            Get
                Return ResourceManager.GetString("PeopleSmall", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property Permission() As String
            Get
                Return ResourceManager.GetString("Permission", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property Permissions() As String
            Get
                Return ResourceManager.GetString("Permissions", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property Person() As String
            Get
                Return ResourceManager.GetString("Person", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property PersonActive() As String
            Get
                Return ResourceManager.GetString("PersonActive", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property PersonBeingModified() As String
            Get
                Return ResourceManager.GetString("PersonBeingModified", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property PersonFields() As String
            Get
                Return ResourceManager.GetString("PersonFields", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property PersonID() As String
            Get
                Return ResourceManager.GetString("PersonID", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property PersonInactive() As String
            Get
                Return ResourceManager.GetString("PersonInactive", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property PersonInformation() As String
            Get
                Return ResourceManager.GetString("PersonInformation", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property PersonLabels() As String
            Get
                Return ResourceManager.GetString("PersonLabels", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property PersonLoadRequiredBeforePrint() As String
            Get
                Return ResourceManager.GetString("PersonLoadRequiredBeforePrint", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property PersonName() As String
            Get
                Return ResourceManager.GetString("PersonName", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property PersonPage() As String
            Get
                Return ResourceManager.GetString("PersonPage", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property PersonPhotoPlaceholderDescription() As String
            Get
                Return ResourceManager.GetString("PersonPhotoPlaceholderDescription", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property PersonPhotos() As String
            Get
                Return ResourceManager.GetString("PersonPhotos", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property PersonReaderAccess() As String
            Get
                Return ResourceManager.GetString("PersonReaderAccess", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property PersonReaderAccessReport() As String
            Get
                Return ResourceManager.GetString("PersonReaderAccessReport", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property PersonSearch() As String
            Get
                Return ResourceManager.GetString("PersonSearch", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property PersonSearchDefaults() As String
            Get
                Return ResourceManager.GetString("PersonSearchDefaults", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property PersonSearchPage() As String
            Get
                Return ResourceManager.GetString("PersonSearchPage", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property PersonSettings() As String
            Get
                Return ResourceManager.GetString("PersonSettings", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property PersonSiteSync() As String
            Get
                Return ResourceManager.GetString("PersonSiteSync", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property PersonType() As String
            Get
                Return ResourceManager.GetString("PersonType", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property PersonTypes() As String
            Get
                Return ResourceManager.GetString("PersonTypes", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property PhotoAddedTo() As String
            Get
                Return ResourceManager.GetString("PhotoAddedTo", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property PhotoName() As String
            Get
                Return ResourceManager.GetString("PhotoName", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property PhotoPath() As String
            Get
                Return ResourceManager.GetString("PhotoPath", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property PhotoSettings() As String
            Get
                Return ResourceManager.GetString("PhotoSettings", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property PickEnterpriseImageFile() As String
            Get
                Return ResourceManager.GetString("PickEnterpriseImageFile", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property PickEPlexFirmwareFile() As String
            Get
                Return ResourceManager.GetString("PickEPlexFirmwareFile", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property PickIVFile() As String
            Get
                Return ResourceManager.GetString("PickIVFile", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property PIN() As String
            Get
                Return ResourceManager.GetString("PIN", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property Ping() As String
            Get
                Return ResourceManager.GetString("Ping", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property PingFailed() As String
            Get
                Return ResourceManager.GetString("PingFailed", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property PingSuccess() As String
            Get
                Return ResourceManager.GetString("PingSuccess", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property PlaySound() As String
            Get
                Return ResourceManager.GetString("PlaySound", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property PleaseSearchForSystemLogEntries() As String
            Get
                Return ResourceManager.GetString("PleaseSearchForSystemLogEntries", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property PleaseSelectABestDoor() As String
            Get
                Return ResourceManager.GetString("PleaseSelectABestDoor", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property PleaseSelectACU() As String
            Get
                Return ResourceManager.GetString("PleaseSelectACU", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property PleaseSelectADAgent() As String
            Get
                Return ResourceManager.GetString("PleaseSelectADAgent", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property PleaseSelectAP3Mode() As String
            Get
                Return ResourceManager.GetString("PleaseSelectAP3Mode", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property PleaseSelectASite() As String
            Get
                Return ResourceManager.GetString("PleaseSelectASite", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property PleaseSelectBank() As String
            Get
                Return ResourceManager.GetString("PleaseSelectBank", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property PleaseSelectCommunicationServer() As String
            Get
                Return ResourceManager.GetString("PleaseSelectCommunicationServer", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property PleaseSelectCredential() As String
            Get
                Return ResourceManager.GetString("PleaseSelectCredential", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property PleaseSelectCredentialType() As String
            Get
                Return ResourceManager.GetString("PleaseSelectCredentialType", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property PleaseSelectDateRangeReport() As String
            Get
                Return ResourceManager.GetString("PleaseSelectDateRangeReport", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property PleaseSelectedAnUpcomingHoliday() As String
            Get
                Return ResourceManager.GetString("PleaseSelectedAnUpcomingHoliday", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property PleaseSelectEPlexDoor() As String
            Get
                Return ResourceManager.GetString("PleaseSelectEPlexDoor", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property PleaseSelectEPlexDoorGroup() As String
            Get
                Return ResourceManager.GetString("PleaseSelectEPlexDoorGroup", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property PleaseSelectEventSetting() As String
            Get
                Return ResourceManager.GetString("PleaseSelectEventSetting", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property PleaseSelectGateway() As String
            Get
                Return ResourceManager.GetString("PleaseSelectGateway", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property PleaseSelectGroup() As String
            Get
                Return ResourceManager.GetString("PleaseSelectGroup", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property PleaseSelectHoliday() As String
            Get
                Return ResourceManager.GetString("PleaseSelectHoliday", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property PleaseSelectImportFile() As String
            Get
                Return ResourceManager.GetString("PleaseSelectImportFile", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property PleaseSelectInAndOutReader() As String
            Get
                Return ResourceManager.GetString("PleaseSelectInAndOutReader", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property PleaseSelectOptionalField() As String
            Get
                Return ResourceManager.GetString("PleaseSelectOptionalField", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property PleaseSelectPanel() As String
            Get
                Return ResourceManager.GetString("PleaseSelectPanel", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property PleaseSelectPersonOrCredential() As String
            Get
                Return ResourceManager.GetString("PleaseSelectPersonOrCredential", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property PleaseSelectPhotoFolder() As String
            Get
                Return ResourceManager.GetString("PleaseSelectPhotoFolder", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property PleaseSelectReport() As String
            Get
                Return ResourceManager.GetString("PleaseSelectReport", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property PleaseSelectReportCriteria() As String
            Get
                Return ResourceManager.GetString("PleaseSelectReportCriteria", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property PleaseSelectReportPeriod() As String
            Get
                Return ResourceManager.GetString("PleaseSelectReportPeriod", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property PleaseSelectScheduledTask() As String
            Get
                Return ResourceManager.GetString("PleaseSelectScheduledTask", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property PleaseSelectUser() As String
            Get
                Return ResourceManager.GetString("PleaseSelectUser", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property PleaseSelectVideoDevice() As String
            Get
                Return ResourceManager.GetString("PleaseSelectVideoDevice", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property PMSServiceURL() As String
            Get
                Return ResourceManager.GetString("PMSServiceURL", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property PollingSuspended() As String
            Get
                Return ResourceManager.GetString("PollingSuspended", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property Port() As String
            Get
                Return ResourceManager.GetString("Port", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property PoweredBy() As String
            Get
                Return ResourceManager.GetString("PoweredBy", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property PowerFailureDelay() As String
            Get
                Return ResourceManager.GetString("PowerFailureDelay", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property PreferredLanguage() As String
            Get
                Return ResourceManager.GetString("PreferredLanguage", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property PreferredSitesPreSelected() As String
            Get
                Return ResourceManager.GetString("PreferredSitesPreSelected", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property Present3() As String
            Get
                Return ResourceManager.GetString("Present3", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property Present3Mode() As String
            Get
                Return ResourceManager.GetString("Present3Mode", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property Present3Setup() As String
            Get
                Return ResourceManager.GetString("Present3Setup", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property PreStart() As String
            Get
                Return ResourceManager.GetString("PreStart", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property Preview() As String
            Get
                Return ResourceManager.GetString("Preview", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property PreviewOptionalField() As String
            Get
                Return ResourceManager.GetString("PreviewOptionalField", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property PreviousCredential() As String
            Get
                Return ResourceManager.GetString("PreviousCredential", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Public Shared ReadOnly Property PreviousImage() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("PreviousImage", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        Public Shared ReadOnly Property PreviousPage() As String
            Get
                Return ResourceManager.GetString("PreviousPage", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property PreviousTransactions() As String
            Get
                Return ResourceManager.GetString("PreviousTransactions", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property PrimaryInput() As String
            Get
                Return ResourceManager.GetString("PrimaryInput", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property PrincipalServerNotConnected() As String
            Get
                Return ResourceManager.GetString("PrincipalServerNotConnected", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property Print() As String
            Get
                Return ResourceManager.GetString("Print", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property PrintBatchInfo() As String
            Get
                Return ResourceManager.GetString("PrintBatchInfo", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property PrintBatchSize() As String
            Get
                Return ResourceManager.GetString("PrintBatchSize", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property PrintCredential() As String
            Get
                Return ResourceManager.GetString("PrintCredential", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Public Shared ReadOnly Property PrinterImage() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("PrinterImage", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        Public Shared ReadOnly Property PrintError() As String
            Get
                Return ResourceManager.GetString("PrintError", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property PrintList() As String
            Get
                Return ResourceManager.GetString("PrintList", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property PrintMemoryGrid() As String
            Get
                Return ResourceManager.GetString("PrintMemoryGrid", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property PrintOnlyVisitorsWithScheduledVisits() As String
            Get
                Return ResourceManager.GetString("PrintOnlyVisitorsWithScheduledVisits", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property PrintOptions() As String
            Get
                Return ResourceManager.GetString("PrintOptions", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property PrintOrder() As String
            Get
                Return ResourceManager.GetString("PrintOrder", resourceCulture)
            End Get
        End Property

    End Class
End Namespace
