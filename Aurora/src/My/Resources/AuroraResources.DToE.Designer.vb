Namespace My.Resources

    Partial Public Class AuroraResources

        Public Shared ReadOnly Property DisableLockDownFailed() As String
            Get
                Return ResourceManager.GetString("DisableLockDownFailed", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property DisablingExtendedPIN() As String
            Get
                Return ResourceManager.GetString("DisablingExtendedPIN", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property Disarmed() As String
            Get
                Return ResourceManager.GetString("Disarmed", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Public Shared ReadOnly Property DisarmedImage() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("DisarmedImage", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        Public Shared ReadOnly Property DisarmedStatusAll() As String
            Get
                Return ResourceManager.GetString("DisarmedStatusAll", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property DisarmStatus() As String
            Get
                Return ResourceManager.GetString("DisarmStatus", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property DisasterRecovery() As String
            Get
                Return ResourceManager.GetString("DisasterRecovery", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property DisasterRecoveryFailed() As String
            Get
                Return ResourceManager.GetString("DisasterRecoveryFailed", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property DisasterRecoveryQuestion() As String
            Get
                Return ResourceManager.GetString("DisasterRecoveryQuestion", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property DisconnectedMask() As String
            Get
                Return ResourceManager.GetString("DisconnectedMask", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property DisconnectedMaskAddError() As String
            Get
                Return ResourceManager.GetString("DisconnectedMaskAddError", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property DisconnectedMaskDeleted() As String
            Get
                Return ResourceManager.GetString("DisconnectedMaskDeleted", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property DisconnectedState() As String
            Get
                Return ResourceManager.GetString("DisconnectedState", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property DisplayChecksum() As String
            Get
                Return ResourceManager.GetString("DisplayChecksum", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property DisplayCustomIDInName() As String
            Get
                Return ResourceManager.GetString("DisplayCustomIDInName", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property DisplayFullScreen() As String
            Get
                Return ResourceManager.GetString("DisplayFullScreen", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property Displaying() As String
            Get
                Return ResourceManager.GetString("Displaying", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property DisplayName() As String
            Get
                Return ResourceManager.GetString("DisplayName", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property DNSServer() As String
            Get
                Return ResourceManager.GetString("DNSServer", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property DocumentMapToolTip() As String
            Get
                Return ResourceManager.GetString("DocumentMapToolTip", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property DoesNotRecur() As String
            Get
                Return ResourceManager.GetString("DoesNotRecur", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property Domain() As String
            Get
                Return ResourceManager.GetString("Domain", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property DomainSettings() As String
            Get
                Return ResourceManager.GetString("DomainSettings", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property Door() As String
            Get
                Return ResourceManager.GetString("Door", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property DoorAccessGrantedInOutSummaryReport() As String
            Get
                Return ResourceManager.GetString("DoorAccessGrantedInOutSummaryReport", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property DoorAccessGrantedSummaryReport() As String
            Get
                Return ResourceManager.GetString("DoorAccessGrantedSummaryReport", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property DoorAccessSummaryReport() As String
            Get
                Return ResourceManager.GetString("DoorAccessSummaryReport", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Public Shared ReadOnly Property DoorArmedImage() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("DoorArmedImage", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        Public Shared ReadOnly Property DoorDetails() As String
            Get
                Return ResourceManager.GetString("DoorDetails", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Public Shared ReadOnly Property DoorDisarmedImage() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("DoorDisarmedImage", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        Public Shared ReadOnly Property DoorGroupAccess() As String
            Get
                Return ResourceManager.GetString("DoorGroupAccess", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property DoorGroupAccessLevels() As String
            Get
                Return ResourceManager.GetString("DoorGroupAccessLevels", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property DoorGroups() As String
            Get
                Return ResourceManager.GetString("DoorGroups", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property DoorHeldOpen() As String
            Get
                Return ResourceManager.GetString("DoorHeldOpen", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property DoorHeldOpenDelay() As String
            Get
                Return ResourceManager.GetString("DoorHeldOpenDelay", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Public Shared ReadOnly Property DoorImage() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("DoorImage", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        Public Shared ReadOnly Property DoorInOutSummaryReport() As String
            Get
                Return ResourceManager.GetString("DoorInOutSummaryReport", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property DoorLock() As System.IO.UnmanagedMemoryStream
            Get
                Return ResourceManager.GetStream("DoorLock", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property DoorReaderAssignment() As String
            Get
                Return ResourceManager.GetString("DoorReaderAssignment", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property DoorRelated() As String
            Get
                Return ResourceManager.GetString("DoorRelated", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property DoorRelayFollower() As String
            Get
                Return ResourceManager.GetString("DoorRelayFollower", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property Doors() As String
            Get
                Return ResourceManager.GetString("Doors", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property DoorSchedules() As String
            Get
                Return ResourceManager.GetString("DoorSchedules", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property DoorSetup() As String
            Get
                Return ResourceManager.GetString("DoorSetup", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property DoorsNotJoined() As String
            Get
                Return ResourceManager.GetString("DoorsNotJoined", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property DoorsOverMaxCredential() As String
            Get
                Return ResourceManager.GetString("DoorsOverMaxCredential", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property DoorStatus() As String
            Get
                Return ResourceManager.GetString("DoorStatus", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property DoorTimerSettings() As String
            Get
                Return ResourceManager.GetString("DoorTimerSettings", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property DoorUnlock() As System.IO.UnmanagedMemoryStream
            Get
                Return ResourceManager.GetStream("DoorUnlock", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property DOP() As String
            Get
                Return ResourceManager.GetString("DOP", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property DRAgentNotRunning() As String
            Get
                Return ResourceManager.GetString("DRAgentNotRunning", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property Dragging() As String
            Get
                Return ResourceManager.GetString("Dragging", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property DrawingTools() As String
            Get
                Return ResourceManager.GetString("DrawingTools", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property DualCustodyEnabled() As String
            Get
                Return ResourceManager.GetString("DualCustodyEnabled", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property DualCustodySetup() As String
            Get
                Return ResourceManager.GetString("DualCustodySetup", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Public Shared ReadOnly Property DuplicateDoors() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("DuplicateDoors", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        Public Shared ReadOnly Property DuplicatePINS() As String
            Get
                Return ResourceManager.GetString("DuplicatePINS", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property DVR() As String
            Get
                Return ResourceManager.GetString("DVR", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ECU() As String
            Get
                Return ResourceManager.GetString("ECU", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ECUBankAssignment() As String
            Get
                Return ResourceManager.GetString("ECUBankAssignment", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ECUChangeBankSelection() As String
            Get
                Return ResourceManager.GetString("ECUChangeBankSelection", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ECUChangeBankWarning() As String
            Get
                Return ResourceManager.GetString("ECUChangeBankWarning", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ECUs() As String
            Get
                Return ResourceManager.GetString("ECUs", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property Edit() As String
            Get
                Return ResourceManager.GetString("Edit", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property EditAlarmWatch() As String
            Get
                Return ResourceManager.GetString("EditAlarmWatch", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property EditAuxiliaryInputs() As String
            Get
                Return ResourceManager.GetString("EditAuxiliaryInputs", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property EditAuxiliaryOutputs() As String
            Get
                Return ResourceManager.GetString("EditAuxiliaryOutputs", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property EditCameras() As String
            Get
                Return ResourceManager.GetString("EditCameras", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property EditCardTemplates() As String
            Get
                Return ResourceManager.GetString("EditCardTemplates", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property EditCredentials() As String
            Get
                Return ResourceManager.GetString("EditCredentials", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property EditDoors() As String
            Get
                Return ResourceManager.GetString("EditDoors", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property EditEventSettings() As String
            Get
                Return ResourceManager.GetString("EditEventSettings", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property EditFloors() As String
            Get
                Return ResourceManager.GetString("EditFloors", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property EditGateways() As String
            Get
                Return ResourceManager.GetString("EditGateways", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property EditGlobalIOs() As String
            Get
                Return ResourceManager.GetString("EditGlobalIOs", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property EditGroupAccessLevels() As String
            Get
                Return ResourceManager.GetString("EditGroupAccessLevels", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property EditGroups() As String
            Get
                Return ResourceManager.GetString("EditGroups", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property EditHardware() As String
            Get
                Return ResourceManager.GetString("EditHardware", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property EditHolidays() As String
            Get
                Return ResourceManager.GetString("EditHolidays", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Public Shared ReadOnly Property EditImage() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("EditImage", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        Public Shared ReadOnly Property EditInputs() As String
            Get
                Return ResourceManager.GetString("EditInputs", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property EditIntrusionAreas() As String
            Get
                Return ResourceManager.GetString("EditIntrusionAreas", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property EditIntrusionPartitions() As String
            Get
                Return ResourceManager.GetString("EditIntrusionPartitions", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property EditIntrusionUsers() As String
            Get
                Return ResourceManager.GetString("EditIntrusionUsers", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property EditIntrusionZones() As String
            Get
                Return ResourceManager.GetString("EditIntrusionZones", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property EditIOCBs() As String
            Get
                Return ResourceManager.GetString("EditIOCBs", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property EditMaps() As String
            Get
                Return ResourceManager.GetString("EditMaps", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property EditOptionalFields() As String
            Get
                Return ResourceManager.GetString("EditOptionalFields", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property EditOptionalFieldValues() As String
            Get
                Return ResourceManager.GetString("EditOptionalFieldValues", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property EditOptions() As String
            Get
                Return ResourceManager.GetString("EditOptions", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property EditPeople() As String
            Get
                Return ResourceManager.GetString("EditPeople", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property EditPersonPhotos() As String
            Get
                Return ResourceManager.GetString("EditPersonPhotos", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property EditPhoto() As String
            Get
                Return ResourceManager.GetString("EditPhoto", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property EditPresent3() As String
            Get
                Return ResourceManager.GetString("EditPresent3", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property EditPriorities() As String
            Get
                Return ResourceManager.GetString("EditPriorities", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property EditSiteInformation() As String
            Get
                Return ResourceManager.GetString("EditSiteInformation", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property EditSounds() As String
            Get
                Return ResourceManager.GetString("EditSounds", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property EditTimeZones() As String
            Get
                Return ResourceManager.GetString("EditTimeZones", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property EditTransactionResponse() As String
            Get
                Return ResourceManager.GetString("EditTransactionResponse", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property EditUsers() As String
            Get
                Return ResourceManager.GetString("EditUsers", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property EditVisitorsOnly() As String
            Get
                Return ResourceManager.GetString("EditVisitorsOnly", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property EditVisits() As String
            Get
                Return ResourceManager.GetString("EditVisits", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ElevatorBank() As String
            Get
                Return ResourceManager.GetString("ElevatorBank", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ElevatorBankName() As String
            Get
                Return ResourceManager.GetString("ElevatorBankName", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ElevatorBanks() As String
            Get
                Return ResourceManager.GetString("ElevatorBanks", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ElevatorCabs() As String
            Get
                Return ResourceManager.GetString("ElevatorCabs", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property elevatording() As System.IO.UnmanagedMemoryStream
            Get
                Return ResourceManager.GetStream("elevatording", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ElevatorFloorTimers() As String
            Get
                Return ResourceManager.GetString("ElevatorFloorTimers", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ElevatorGroupAccess() As String
            Get
                Return ResourceManager.GetString("ElevatorGroupAccess", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ElevatorGroupAccessLevels() As String
            Get
                Return ResourceManager.GetString("ElevatorGroupAccessLevels", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ElevatorRelated() As String
            Get
                Return ResourceManager.GetString("ElevatorRelated", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property Elevators() As String
            Get
                Return ResourceManager.GetString("Elevators", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property EliteEdition() As String
            Get
                Return ResourceManager.GetString("EliteEdition", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property EliteEditionBranding() As String
            Get
                Return ResourceManager.GetString("EliteEditionBranding", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property EliteEditionDealerWebsiteInfoMissing() As String
            Get
                Return ResourceManager.GetString("EliteEditionDealerWebsiteInfoMissing", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property EliteEditionImage() As String
            Get
                Return ResourceManager.GetString("EliteEditionImage", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property Email() As String
            Get
                Return ResourceManager.GetString("Email", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property EmailAction() As String
            Get
                Return ResourceManager.GetString("EmailAction", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property EmailActionMaxPeopleError() As String
            Get
                Return ResourceManager.GetString("EmailActionMaxPeopleError", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property EmailAddresses() As String
            Get
                Return ResourceManager.GetString("EmailAddresses", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property EmailFrom() As String
            Get
                Return ResourceManager.GetString("EmailFrom", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property EmailTime() As String
            Get
                Return ResourceManager.GetString("EmailTime", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property EmailTo() As String
            Get
                Return ResourceManager.GetString("EmailTo", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property EmberVersion() As String
            Get
                Return ResourceManager.GetString("EmberVersion", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property EmergencyContact() As String
            Get
                Return ResourceManager.GetString("EmergencyContact", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property EmergencyContactDetails() As String
            Get
                Return ResourceManager.GetString("EmergencyContactDetails", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property EmergencyContacts() As String
            Get
                Return ResourceManager.GetString("EmergencyContacts", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property EmptyTimeBlock() As String
            Get
                Return ResourceManager.GetString("EmptyTimeBlock", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property en() As String
            Get
                Return ResourceManager.GetString("en", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property Enable90000CredentialSupport() As String
            Get
                Return ResourceManager.GetString("Enable90000CredentialSupport", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property EnableCMACFeatures() As String
            Get
                Return ResourceManager.GetString("EnableCMACFeatures", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property EnableComplexPasswords() As String
            Get
                Return ResourceManager.GetString("EnableComplexPasswords", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property EnableEliteEditionBranding() As String
            Get
                Return ResourceManager.GetString("EnableEliteEditionBranding", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property EnableEnterpriseBranding() As String
            Get
                Return ResourceManager.GetString("EnableEnterpriseBranding", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property EnableLockDown() As String
            Get
                Return ResourceManager.GetString("EnableLockDown", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property EnableMiddleName() As String
            Get
                Return ResourceManager.GetString("EnableMiddleName", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property EnableSecurityLevels() As String
            Get
                Return ResourceManager.GetString("EnableSecurityLevels", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property EnableSMTP() As String
            Get
                Return ResourceManager.GetString("EnableSMTP", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property Encode() As String
            Get
                Return ResourceManager.GetString("Encode", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Public Shared ReadOnly Property EncodeCredentialImage() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("EncodeCredentialImage", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        Public Shared ReadOnly Property EncodingError() As String
            Get
                Return ResourceManager.GetString("EncodingError", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property EncryptionKey() As String
            Get
                Return ResourceManager.GetString("EncryptionKey", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property EncryptionLength() As String
            Get
                Return ResourceManager.GetString("EncryptionLength", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property EndingDate() As String
            Get
                Return ResourceManager.GetString("EndingDate", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property EndTime() As String
            Get
                Return ResourceManager.GetString("EndTime", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property EndTimeShort() As String
            Get
                Return ResourceManager.GetString("EndTimeShort", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property EnforcePeopleSiteEnrollment() As String
            Get
                Return ResourceManager.GetString("EnforcePeopleSiteEnrollment", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property EnrollNewPeopleInAllSites() As String
            Get
                Return ResourceManager.GetString("EnrollNewPeopleInAllSites", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property EnterAName() As String
            Get
                Return ResourceManager.GetString("EnterAName", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property EnterDate() As String
            Get
                Return ResourceManager.GetString("EnterDate", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property EnterpriseBranding() As String
            Get
                Return ResourceManager.GetString("EnterpriseBranding", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property EnterpriseEdition() As String
            Get
                Return ResourceManager.GetString("EnterpriseEdition", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property EnterpriseImage() As String
            Get
                Return ResourceManager.GetString("EnterpriseImage", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property EnterServerIP() As String
            Get
                Return ResourceManager.GetString("EnterServerIP", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property EntrpriseDealerWebsiteInfoMissing() As String
            Get
                Return ResourceManager.GetString("EntrpriseDealerWebsiteInfoMissing", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property EntryDelay() As String
            Get
                Return ResourceManager.GetString("EntryDelay", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property EPlex() As String
            Get
                Return ResourceManager.GetString("EPlex", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property EPlexAndGatewaySetup() As String
            Get
                Return ResourceManager.GetString("EPlexAndGatewaySetup", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property EPlexBatteryLevelReport() As String
            Get
                Return ResourceManager.GetString("EPlexBatteryLevelReport", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property EPlexCustomerID() As String
            Get
                Return ResourceManager.GetString("EPlexCustomerID", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property EPlexDoor() As String
            Get
                Return ResourceManager.GetString("EPlexDoor", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property EPlexDoorAccessReport() As String
            Get
                Return ResourceManager.GetString("EPlexDoorAccessReport", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property EPlexDoorDetails() As String
            Get
                Return ResourceManager.GetString("EPlexDoorDetails", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property EPlexDoorGroup() As String
            Get
                Return ResourceManager.GetString("EPlexDoorGroup", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property EPlexDoorGroupAccess() As String
            Get
                Return ResourceManager.GetString("EPlexDoorGroupAccess", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property EPlexDoorGroups() As String
            Get
                Return ResourceManager.GetString("EPlexDoorGroups", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property EPlexDoorGroupSchedules() As String
            Get
                Return ResourceManager.GetString("EPlexDoorGroupSchedules", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property EPlexDoors() As String
            Get
                Return ResourceManager.GetString("EPlexDoors", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property EPlexDoorStatus() As String
            Get
                Return ResourceManager.GetString("EPlexDoorStatus", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property EPlexFirmwareSelection() As String
            Get
                Return ResourceManager.GetString("EPlexFirmwareSelection", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property EPlexGroup() As String
            Get
                Return ResourceManager.GetString("EPlexGroup", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property EPlexGroupAccess() As String
            Get
                Return ResourceManager.GetString("EPlexGroupAccess", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property EPlexGroupAccessLevels() As String
            Get
                Return ResourceManager.GetString("EPlexGroupAccessLevels", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property EPlexMasterCredential() As String
            Get
                Return ResourceManager.GetString("EPlexMasterCredential", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property EPlexMasterPIN() As String
            Get
                Return ResourceManager.GetString("EPlexMasterPIN", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property EPlexMultiSyncWarning() As String
            Get
                Return ResourceManager.GetString("EPlexMultiSyncWarning", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property EPlexOperations() As String
            Get
                Return ResourceManager.GetString("EPlexOperations", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property EPlexProgramFileError() As String
            Get
                Return ResourceManager.GetString("EPlexProgramFileError", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property EPlexProgramFilePath() As String
            Get
                Return ResourceManager.GetString("EPlexProgramFilePath", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property EPlexType() As String
            Get
                Return ResourceManager.GetString("EPlexType", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property EPlexUtilities() As String
            Get
                Return ResourceManager.GetString("EPlexUtilities", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ErrorAddingPhotoTo() As String
            Get
                Return ResourceManager.GetString("ErrorAddingPhotoTo", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ErrorAssigningSchedule() As String
            Get
                Return ResourceManager.GetString("ErrorAssigningSchedule", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ErrorBuildingImportTable() As String
            Get
                Return ResourceManager.GetString("ErrorBuildingImportTable", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ErrorDeletingPhoto() As String
            Get
                Return ResourceManager.GetString("ErrorDeletingPhoto", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ErrorDuringReportExport() As String
            Get
                Return ResourceManager.GetString("ErrorDuringReportExport", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ErrorEditingPhoto() As String
            Get
                Return ResourceManager.GetString("ErrorEditingPhoto", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ErrorExportingPeople() As String
            Get
                Return ResourceManager.GetString("ErrorExportingPeople", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ErrorImportFirmware() As String
            Get
                Return ResourceManager.GetString("ErrorImportFirmware", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ErrorImportingFile() As String
            Get
                Return ResourceManager.GetString("ErrorImportingFile", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ErrorOpening() As String
            Get
                Return ResourceManager.GetString("ErrorOpening", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ErrorOpeningTool() As String
            Get
                Return ResourceManager.GetString("ErrorOpeningTool", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ErrorPrompt() As String
            Get
                Return ResourceManager.GetString("ErrorPrompt", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property es() As String
            Get
                Return ResourceManager.GetString("es", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property Escalation() As String
            Get
                Return ResourceManager.GetString("Escalation", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Public Shared ReadOnly Property EscalationImage() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("EscalationImage", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        Public Shared ReadOnly Property Escalations() As String
            Get
                Return ResourceManager.GetString("Escalations", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property Event1() As String
            Get
                Return ResourceManager.GetString("Event1", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property EventAction() As String
            Get
                Return ResourceManager.GetString("EventAction", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property EventDate() As String
            Get
                Return ResourceManager.GetString("EventDate", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property EventFilters() As String
            Get
                Return ResourceManager.GetString("EventFilters", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property EventPrioritySetup() As String
            Get
                Return ResourceManager.GetString("EventPrioritySetup", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property EventSettingHasEscalationDuring() As String
            Get
                Return ResourceManager.GetString("EventSettingHasEscalationDuring", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property EventSettingHasEscalationOutside() As String
            Get
                Return ResourceManager.GetString("EventSettingHasEscalationOutside", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property EventSettings() As String
            Get
                Return ResourceManager.GetString("EventSettings", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property EventSetup() As String
            Get
                Return ResourceManager.GetString("EventSetup", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ExecutiveAccessGroupRange() As String
            Get
                Return ResourceManager.GetString("ExecutiveAccessGroupRange", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ExecutiveAccessGroups() As String
            Get
                Return ResourceManager.GetString("ExecutiveAccessGroups", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ExitDelay() As String
            Get
                Return ResourceManager.GetString("ExitDelay", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ExitPrompt() As String
            Get
                Return ResourceManager.GetString("ExitPrompt", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ExpectNewVisitor() As String
            Get
                Return ResourceManager.GetString("ExpectNewVisitor", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ExpiresBetween() As String
            Get
                Return ResourceManager.GetString("ExpiresBetween", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property Export() As String
            Get
                Return ResourceManager.GetString("Export", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ExportCancelled() As String
            Get
                Return ResourceManager.GetString("ExportCancelled", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ExportComplete() As String
            Get
                Return ResourceManager.GetString("ExportComplete", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ExportDailyCounts() As String
            Get
                Return ResourceManager.GetString("ExportDailyCounts", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ExportFile() As String
            Get
                Return ResourceManager.GetString("ExportFile", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ExportIsNotSaved() As String
            Get
                Return ResourceManager.GetString("ExportIsNotSaved", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ExportPeople() As String
            Get
                Return ResourceManager.GetString("ExportPeople", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ExportPKCS() As String
            Get
                Return ResourceManager.GetString("ExportPKCS", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ExportToCsv() As String
            Get
                Return ResourceManager.GetString("ExportToCsv", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ExportX509() As String
            Get
                Return ResourceManager.GetString("ExportX509", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ExtendedEntry() As String
            Get
                Return ResourceManager.GetString("ExtendedEntry", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ExtendedEntryAllCards() As String
            Get
                Return ResourceManager.GetString("ExtendedEntryAllCards", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ExtendedEntryDoorHeldOpen() As String
            Get
                Return ResourceManager.GetString("ExtendedEntryDoorHeldOpen", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ExtendedEntryTimer() As String
            Get
                Return ResourceManager.GetString("ExtendedEntryTimer", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ExtendedMemoryQuestion() As String
            Get
                Return ResourceManager.GetString("ExtendedMemoryQuestion", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ExtendedMemoryTitle() As String
            Get
                Return ResourceManager.GetString("ExtendedMemoryTitle", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ExtendedPin() As String
            Get
                Return ResourceManager.GetString("ExtendedPin", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ExtenedMemoryRequires() As String
            Get
                Return ResourceManager.GetString("ExtenedMemoryRequires", resourceCulture)
            End Get
        End Property
    End Class
End Namespace
