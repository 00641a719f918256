Namespace My.Resources

    Partial Public Class AuroraResources

        Public Shared ReadOnly Property CopyToAll() As String
            Get
                Return ResourceManager.GetString("CopyToAll", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property CorporateID() As String
            Get
                Return ResourceManager.GetString("CorporateID", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property CouldNotGetDatabaseSize() As String
            Get
                Return ResourceManager.GetString("CouldNotGetDatabaseSize", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property CouldNotGetDatabaseVersion() As String
            Get
                Return ResourceManager.GetString("CouldNotGetDatabaseVersion", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property CreateMUnitFiles() As String
            Get
                Return ResourceManager.GetString("CreateMUnitFiles", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property CreateNewBank() As String
            Get
                Return ResourceManager.GetString("CreateNewBank", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property CreateNewCertificate() As String
            Get
                Return ResourceManager.GetString("CreateNewCertificate", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property CreateOffTimes() As String
            Get
                Return ResourceManager.GetString("CreateOffTimes", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property CreddentialFieldValues() As String
            Get
                Return ResourceManager.GetString("CreddentialFieldValues", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property Credential() As String
            Get
                Return ResourceManager.GetString("Credential", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property CredentialActive() As String
            Get
                Return ResourceManager.GetString("CredentialActive", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property CredentialActiveOrExpiredReport() As String
            Get
                Return ResourceManager.GetString("CredentialActiveOrExpiredReport", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property CredentialDeletedByAnotherUser() As String
            Get
                Return ResourceManager.GetString("CredentialDeletedByAnotherUser", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property CredentialExportColumns() As String
            Get
                Return ResourceManager.GetString("CredentialExportColumns", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property CredentialFilters() As String
            Get
                Return ResourceManager.GetString("CredentialFilters", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property CredentialIdentity() As String
            Get
                Return ResourceManager.GetString("CredentialIdentity", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property CredentialImage() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("CredentialImage", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        Public Shared ReadOnly Property CredentialInactive() As String
            Get
                Return ResourceManager.GetString("CredentialInactive", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property CredentialInformation() As String
            Get
                Return ResourceManager.GetString("CredentialInformation", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property CredentialLabels() As String
            Get
                Return ResourceManager.GetString("CredentialLabels", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property CredentialMatchColumns() As String
            Get
                Return ResourceManager.GetString("CredentialMatchColumns", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property CredentialName() As String
            Get
                Return ResourceManager.GetString("CredentialName", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property CredentialNumber() As String
            Get
                Return ResourceManager.GetString("CredentialNumber", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property CredentialProperty() As String
            Get
                Return ResourceManager.GetString("CredentialProperty", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property Credentials() As String
            Get
                Return ResourceManager.GetString("Credentials", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property CredentialsAffectedByOldFirmware() As String
            Get
                Return ResourceManager.GetString("CredentialsAffectedByOldFirmware", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property CredentialsL() As String
            Get
                Return ResourceManager.GetString("CredentialsL", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property CredentialsToPrint() As String
            Get
                Return ResourceManager.GetString("CredentialsToPrint", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property CredentialTransactionPhotos() As String
            Get
                Return ResourceManager.GetString("CredentialTransactionPhotos", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property CredentialType() As String
            Get
                Return ResourceManager.GetString("CredentialType", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property CredentialUnusedSinceReport() As String
            Get
                Return ResourceManager.GetString("CredentialUnusedSinceReport", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property CumulativeHoursReport() As String
            Get
                Return ResourceManager.GetString("CumulativeHoursReport", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property Current() As String
            Get
                Return ResourceManager.GetString("Current", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property CurrentCardUsedBy() As String
            Get
                Return ResourceManager.GetString("CurrentCardUsedBy", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property CurrentLayer() As String
            Get
                Return ResourceManager.GetString("CurrentLayer", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property CurrentMode() As String
            Get
                Return ResourceManager.GetString("CurrentMode", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property CurrentPage() As String
            Get
                Return ResourceManager.GetString("CurrentPage", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property CurrentTimeZone() As String
            Get
                Return ResourceManager.GetString("CurrentTimeZone", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property CurrentTimeZoneSettingsWillNotBeSaved() As String
            Get
                Return ResourceManager.GetString("CurrentTimeZoneSettingsWillNotBeSaved", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property CustomIdentifierSetup() As String
            Get
                Return ResourceManager.GetString("CustomIdentifierSetup", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property CustomPersonIdentifierNamePrompt() As String
            Get
                Return ResourceManager.GetString("CustomPersonIdentifierNamePrompt", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property CustomPersonIdentifierPrompt() As String
            Get
                Return ResourceManager.GetString("CustomPersonIdentifierPrompt", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property CustomSiteIdentifierNamePrompt() As String
            Get
                Return ResourceManager.GetString("CustomSiteIdentifierNamePrompt", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property CustomSiteIdentifierPrompt() As String
            Get
                Return ResourceManager.GetString("CustomSiteIdentifierPrompt", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property CustomTransactionName() As String
            Get
                Return ResourceManager.GetString("CustomTransactionName", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property CVSDataTableBuildError() As String
            Get
                Return ResourceManager.GetString("CVSDataTableBuildError", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property DailyCount() As String
            Get
                Return ResourceManager.GetString("DailyCount", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property DailyCountError() As String
            Get
                Return ResourceManager.GetString("DailyCountError", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property DatabaseBackup() As String
            Get
                Return ResourceManager.GetString("DatabaseBackup", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property DatabaseBackupWaitQuestion() As String
            Get
                Return ResourceManager.GetString("DatabaseBackupWaitQuestion", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property DatabaseBackupWarning() As String
            Get
                Return ResourceManager.GetString("DatabaseBackupWarning", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property DatabaseConnectionAddFail() As String
            Get
                Return ResourceManager.GetString("DatabaseConnectionAddFail", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property DatabaseConnectionDeleteFail() As String
            Get
                Return ResourceManager.GetString("DatabaseConnectionDeleteFail", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property DatabaseConnectionLost() As String
            Get
                Return ResourceManager.GetString("DatabaseConnectionLost", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property DatabaseConnectionLostAppEnd() As String
            Get
                Return ResourceManager.GetString("DatabaseConnectionLostAppEnd", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property DatabaseConnectionRefreshFail() As String
            Get
                Return ResourceManager.GetString("DatabaseConnectionRefreshFail", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property DatabaseConnectionRunFail() As String
            Get
                Return ResourceManager.GetString("DatabaseConnectionRunFail", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property DatabaseConnectionSaveFail() As String
            Get
                Return ResourceManager.GetString("DatabaseConnectionSaveFail", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property DatabaseDisconnected() As String
            Get
                Return ResourceManager.GetString("DatabaseDisconnected", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property DatabaseMaintenance() As String
            Get
                Return ResourceManager.GetString("DatabaseMaintenance", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property DatabasePurgeInfo() As String
            Get
                Return ResourceManager.GetString("DatabasePurgeInfo", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property DatabaseReindexCompleted() As String
            Get
                Return ResourceManager.GetString("DatabaseReindexCompleted", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property DatabaseReindexFailed() As String
            Get
                Return ResourceManager.GetString("DatabaseReindexFailed", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property DatabaseRestore() As String
            Get
                Return ResourceManager.GetString("DatabaseRestore", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property DatabaseRestoreInstructions() As String
            Get
                Return ResourceManager.GetString("DatabaseRestoreInstructions", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property DatabaseSize() As String
            Get
                Return ResourceManager.GetString("DatabaseSize", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property DatabaseSizeMessage() As String
            Get
                Return ResourceManager.GetString("DatabaseSizeMessage", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property DatabaseVersion() As String
            Get
                Return ResourceManager.GetString("DatabaseVersion", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property Date1() As String
            Get
                Return ResourceManager.GetString("Date1", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property DateCreated() As String
            Get
                Return ResourceManager.GetString("DateCreated", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property DateOptions() As String
            Get
                Return ResourceManager.GetString("DateOptions", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property DateOptSettings() As String
            Get
                Return ResourceManager.GetString("DateOptSettings", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property DatePrompt() As String
            Get
                Return ResourceManager.GetString("DatePrompt", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property DateRange() As String
            Get
                Return ResourceManager.GetString("DateRange", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property DateSettings() As String
            Get
                Return ResourceManager.GetString("DateSettings", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property DaylightSavings() As String
            Get
                Return ResourceManager.GetString("DaylightSavings", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property DayObserved() As String
            Get
                Return ResourceManager.GetString("DayObserved", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property Days14() As String
            Get
                Return ResourceManager.GetString("Days14", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property Days180() As String
            Get
                Return ResourceManager.GetString("Days180", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property Days30() As String
            Get
                Return ResourceManager.GetString("Days30", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property Days60() As String
            Get
                Return ResourceManager.GetString("Days60", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property Days7() As String
            Get
                Return ResourceManager.GetString("Days7", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property Days90() As String
            Get
                Return ResourceManager.GetString("Days90", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property DaysLeft() As String
            Get
                Return ResourceManager.GetString("DaysLeft", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property DaysNo() As String
            Get
                Return ResourceManager.GetString("DaysNo", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property DbBackupImage() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("DbBackupImage", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        Public Shared ReadOnly Property DbCompressImage() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("DbCompressImage", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        Public Shared ReadOnly Property DbReindexImage() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("DbReindexImage", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        Public Shared ReadOnly Property DbRestoreImage() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("DbRestoreImage", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        Public Shared ReadOnly Property DbSizeImage() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("DbSizeImage", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        Public Shared ReadOnly Property Deactivate() As String
            Get
                Return ResourceManager.GetString("Deactivate", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property DealerEvaluationSoftware() As String
            Get
                Return ResourceManager.GetString("DealerEvaluationSoftware", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property December() As String
            Get
                Return ResourceManager.GetString("December", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property DefaultAreaImage() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("DefaultAreaImage", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        Public Shared ReadOnly Property DefaultCameraImage() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("DefaultCameraImage", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        Public Shared ReadOnly Property DefaultCredentialType() As String
            Get
                Return ResourceManager.GetString("DefaultCredentialType", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property DefaultDeviceImage() As String
            Get
                Return ResourceManager.GetString("DefaultDeviceImage", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property DefaultDeviceImages() As String
            Get
                Return ResourceManager.GetString("DefaultDeviceImages", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property DefaultDoorImage() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("DefaultDoorImage", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        Public Shared ReadOnly Property DefaultFloorImage() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("DefaultFloorImage", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        Public Shared ReadOnly Property DefaultGateway() As String
            Get
                Return ResourceManager.GetString("DefaultGateway", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property DefaultGatewayImage() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("DefaultGatewayImage", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        Public Shared ReadOnly Property DefaultGroupAccess() As String
            Get
                Return ResourceManager.GetString("DefaultGroupAccess", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property DefaultImage() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("DefaultImage", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        Public Shared ReadOnly Property DefaultInputImage() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("DefaultInputImage", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        Public Shared ReadOnly Property DefaultIOCBInputImage() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("DefaultIOCBInputImage", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        Public Shared ReadOnly Property DefaultIOCBOutputImage() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("DefaultIOCBOutputImage", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        Public Shared ReadOnly Property DefaultOffTimesSetup() As String
            Get
                Return ResourceManager.GetString("DefaultOffTimesSetup", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property DefaultOutputImage() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("DefaultOutputImage", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        Public Shared ReadOnly Property DefaultPartitionImage() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("DefaultPartitionImage", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        Public Shared ReadOnly Property DefaultPersonImage() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("DefaultPersonImage", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        Public Shared ReadOnly Property DefaultPersonType() As String
            Get
                Return ResourceManager.GetString("DefaultPersonType", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property DefaultPrintCardTemplates() As String
            Get
                Return ResourceManager.GetString("DefaultPrintCardTemplates", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property DefaultPrintCredentialTemplates() As String
            Get
                Return ResourceManager.GetString("DefaultPrintCredentialTemplates", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property DefaultPrintVisitTemplates() As String
            Get
                Return ResourceManager.GetString("DefaultPrintVisitTemplates", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property DefaultReaderImage() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("DefaultReaderImage", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        Public Shared ReadOnly Property DefaultSiteImage() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("DefaultSiteImage", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        Public Shared ReadOnly Property DefaultTimeZone() As String
            Get
                Return ResourceManager.GetString("DefaultTimeZone", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property DefaultTimeZonesCannotBeDeleted() As String
            Get
                Return ResourceManager.GetString("DefaultTimeZonesCannotBeDeleted", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property DefaultType() As String
            Get
                Return ResourceManager.GetString("DefaultType", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property DefaultUsersAddedToNewSites() As String
            Get
                Return ResourceManager.GetString("DefaultUsersAddedToNewSites", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property DefaultWorkingSites() As String
            Get
                Return ResourceManager.GetString("DefaultWorkingSites", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property DefaultZAC() As String
            Get
                Return ResourceManager.GetString("DefaultZAC", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property DefaultZoneImage() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("DefaultZoneImage", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        Public Shared ReadOnly Property Delay() As String
            Get
                Return ResourceManager.GetString("Delay", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property Delete() As String
            Get
                Return ResourceManager.GetString("Delete", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property DeleteBackupOlderThan() As String
            Get
                Return ResourceManager.GetString("DeleteBackupOlderThan", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property DeleteBank() As String
            Get
                Return ResourceManager.GetString("DeleteBank", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property DeleteBanks() As String
            Get
                Return ResourceManager.GetString("DeleteBanks", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property DeleteBestTimeZoneWarning() As String
            Get
                Return ResourceManager.GetString("DeleteBestTimeZoneWarning", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property DeleteCardTemplates() As String
            Get
                Return ResourceManager.GetString("DeleteCardTemplates", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property DeleteCredentials() As String
            Get
                Return ResourceManager.GetString("DeleteCredentials", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property Deleted() As String
            Get
                Return ResourceManager.GetString("Deleted", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property DeleteDeviceImages() As String
            Get
                Return ResourceManager.GetString("DeleteDeviceImages", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property DeletedOn() As String
            Get
                Return ResourceManager.GetString("DeletedOn", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property DeletedPeopleReport() As String
            Get
                Return ResourceManager.GetString("DeletedPeopleReport", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property DeletedSitesAreInRed() As String
            Get
                Return ResourceManager.GetString("DeletedSitesAreInRed", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property DeleteError() As String
            Get
                Return ResourceManager.GetString("DeleteError", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property DeleteEventSettings() As String
            Get
                Return ResourceManager.GetString("DeleteEventSettings", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property DeleteHardware() As String
            Get
                Return ResourceManager.GetString("DeleteHardware", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property DeleteHolidays() As String
            Get
                Return ResourceManager.GetString("DeleteHolidays", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property DeleteImage() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("DeleteImage", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property

        Public Shared ReadOnly Property DeleteLoggingReason() As String
            Get
                Return ResourceManager.GetString("DeleteLoggingReason", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property DeleteMaps() As String
            Get
                Return ResourceManager.GetString("DeleteMaps", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property DeleteMasterHoliday() As String
            Get
                Return ResourceManager.GetString("DeleteMasterHoliday", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property DeleteMasterPanel() As String
            Get
                Return ResourceManager.GetString("DeleteMasterPanel", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property DeleteOperations() As String
            Get
                Return ResourceManager.GetString("DeleteOperations", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property DeleteOptionalFields() As String
            Get
                Return ResourceManager.GetString("DeleteOptionalFields", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property DeletePanel() As String
            Get
                Return ResourceManager.GetString("DeletePanel", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property DeletePendingPackages() As String
            Get
                Return ResourceManager.GetString("DeletePendingPackages", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property DeletePeople() As String
            Get
                Return ResourceManager.GetString("DeletePeople", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property DeletePerson() As String
            Get
                Return ResourceManager.GetString("DeletePerson", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property DeletePersonOrCredential() As String
            Get
                Return ResourceManager.GetString("DeletePersonOrCredential", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property DeletePersonPhotos() As String
            Get
                Return ResourceManager.GetString("DeletePersonPhotos", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property DeletePersonType() As String
            Get
                Return ResourceManager.GetString("DeletePersonType", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property DeletePhoto() As String
            Get
                Return ResourceManager.GetString("DeletePhoto", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property DeletePriorities() As String
            Get
                Return ResourceManager.GetString("DeletePriorities", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property DeletePriority() As String
            Get
                Return ResourceManager.GetString("DeletePriority", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property DeleteReport() As String
            Get
                Return ResourceManager.GetString("DeleteReport", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property DeleteServerPackagesFailed() As String
            Get
                Return ResourceManager.GetString("DeleteServerPackagesFailed", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property DeleteServerPackagesMsg() As String
            Get
                Return ResourceManager.GetString("DeleteServerPackagesMsg", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property DeleteServerPackagesTitle() As String
            Get
                Return ResourceManager.GetString("DeleteServerPackagesTitle", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property DeleteSite() As String
            Get
                Return ResourceManager.GetString("DeleteSite", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property DeleteSound() As String
            Get
                Return ResourceManager.GetString("DeleteSound", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property DeleteSounds() As String
            Get
                Return ResourceManager.GetString("DeleteSounds", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property DeleteTimePeriodConfirmation() As String
            Get
                Return ResourceManager.GetString("DeleteTimePeriodConfirmation", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property DeleteTimeZone() As String
            Get
                Return ResourceManager.GetString("DeleteTimeZone", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property DeleteTimeZones() As String
            Get
                Return ResourceManager.GetString("DeleteTimeZones", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property DeleteTimeZoneWarning() As String
            Get
                Return ResourceManager.GetString("DeleteTimeZoneWarning", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property DeleteTransactionsFromPanel() As String
            Get
                Return ResourceManager.GetString("DeleteTransactionsFromPanel", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property DeleteUser() As String
            Get
                Return ResourceManager.GetString("DeleteUser", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property DeleteUsers() As String
            Get
                Return ResourceManager.GetString("DeleteUsers", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property DeleteVideoDevice() As String
            Get
                Return ResourceManager.GetString("DeleteVideoDevice", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property Demonstration() As String
            Get
                Return ResourceManager.GetString("Demonstration", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property DepartureTime() As String
            Get
                Return ResourceManager.GetString("DepartureTime", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property Descending() As String
            Get
                Return ResourceManager.GetString("Descending", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property Description() As String
            Get
                Return ResourceManager.GetString("Description", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property DeselectAll() As String
            Get
                Return ResourceManager.GetString("DeselectAll", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property DestinationFront() As String
            Get
                Return ResourceManager.GetString("DestinationFront", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property DestinationFrontOffMode() As String
            Get
                Return ResourceManager.GetString("DestinationFrontOffMode", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property DestinationFrontOnMode() As String
            Get
                Return ResourceManager.GetString("DestinationFrontOnMode", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property DestinationRear() As String
            Get
                Return ResourceManager.GetString("DestinationRear", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property DestinationRearOffMode() As String
            Get
                Return ResourceManager.GetString("DestinationRearOffMode", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property DestinationRearOnMode() As String
            Get
                Return ResourceManager.GetString("DestinationRearOnMode", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property DetailedReport() As String
            Get
                Return ResourceManager.GetString("DetailedReport", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property Details() As String
            Get
                Return ResourceManager.GetString("Details", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property Device() As String
            Get
                Return ResourceManager.GetString("Device", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property DeviceAndTransaction() As String
            Get
                Return ResourceManager.GetString("DeviceAndTransaction", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property DeviceFilters() As String
            Get
                Return ResourceManager.GetString("DeviceFilters", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property DeviceID() As String
            Get
                Return ResourceManager.GetString("DeviceID", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property DeviceImage() As String
            Get
                Return ResourceManager.GetString("DeviceImage", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property DeviceImages() As String
            Get
                Return ResourceManager.GetString("DeviceImages", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property DeviceImageSetup() As String
            Get
                Return ResourceManager.GetString("DeviceImageSetup", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property DeviceIsComponentOf() As String
            Get
                Return ResourceManager.GetString("DeviceIsComponentOf", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property DeviceManager() As String
            Get
                Return ResourceManager.GetString("DeviceManager", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property DeviceName() As String
            Get
                Return ResourceManager.GetString("DeviceName", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property Devices() As String
            Get
                Return ResourceManager.GetString("Devices", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property DevicesDeleted() As String
            Get
                Return ResourceManager.GetString("DevicesDeleted", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property DeviceStatus() As String
            Get
                Return ResourceManager.GetString("DeviceStatus", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property DeviceStatusImage() As String
            Get
                Return ResourceManager.GetString("DeviceStatusImage", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property DeviceStatusImages() As String
            Get
                Return ResourceManager.GetString("DeviceStatusImages", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property DeviceTransaction() As String
            Get
                Return ResourceManager.GetString("DeviceTransaction", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property DeviceType() As String
            Get
                Return ResourceManager.GetString("DeviceType", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property DHCP() As String
            Get
                Return ResourceManager.GetString("DHCP", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property DifferentialSync() As String
            Get
                Return ResourceManager.GetString("DifferentialSync", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property DIPSwitchSetting() As String
            Get
                Return ResourceManager.GetString("DIPSwitchSetting", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property DIPSwitchSettingToolTip() As String
            Get
                Return ResourceManager.GetString("DIPSwitchSettingToolTip", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property Direction() As String
            Get
                Return ResourceManager.GetString("Direction", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property DirectionIn() As String
            Get
                Return ResourceManager.GetString("DirectionIn", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property DirectionOut() As String
            Get
                Return ResourceManager.GetString("DirectionOut", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property Disabled() As String
            Get
                Return ResourceManager.GetString("Disabled", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property DisabledReason() As String
            Get
                Return ResourceManager.GetString("DisabledReason", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property DisableLockDown() As String
            Get
                Return ResourceManager.GetString("DisableLockDown", resourceCulture)
            End Get
        End Property
    End Class
End Namespace
