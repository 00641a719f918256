Imports System

Namespace My.Resources

    '''<summary>
    '''  A strongly-typed resource class, for looking up localized strings, etc.
    '''</summary>
    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "17.0.0.0"), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute()> _
    Public Class EnumResource

        Private Shared resourceMan As Global.System.Resources.ResourceManager

        Private Shared resourceCulture As Global.System.Globalization.CultureInfo

        <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")> _
        Friend Sub New()
            MyBase.New
        End Sub

        '''<summary>
        '''  Returns the cached ResourceManager instance used by this class.
        '''</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)> _
        Public Shared ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    Dim temp As Global.System.Resources.ResourceManager = New Global.System.Resources.ResourceManager("Valvivio.EnumResource", GetType(EnumResource).Assembly) With {.IgnoreCase = True}
                    resourceMan = temp
                End If
                Return resourceMan
            End Get
        End Property

        '''<summary>
        '''  Overrides the current thread's CurrentUICulture property for all
        '''  resource lookups using this strongly typed resource class.
        '''</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)> _
        Public Shared Property Culture() As Global.System.Globalization.CultureInfo
            Get
                Return resourceCulture
            End Get
            Set
                resourceCulture = value
            End Set
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property AccessDenied() As String
            Get
                Return ResourceManager.GetString("AccessDenied", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property AccessDeniedAntipassback() As String
            Get
                Return ResourceManager.GetString("AccessDeniedAntipassback", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property AccessDeniedCardArchived() As String
            Get
                Return ResourceManager.GetString("AccessDeniedCardArchived", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property AccessDeniedCardDisabled() As String
            Get
                Return ResourceManager.GetString("AccessDeniedCardDisabled", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property AccessDeniedCardInactive() As String
            Get
                Return ResourceManager.GetString("AccessDeniedCardInactive", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property AccessDeniedCardNotInACU() As String
            Get
                Return ResourceManager.GetString("AccessDeniedCardNotInACU", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property AccessDeniedCountExceeded() As String
            Get
                Return ResourceManager.GetString("AccessDeniedCountExceeded", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property AccessDeniedDoorViolation() As String
            Get
                Return ResourceManager.GetString("AccessDeniedDoorViolation", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property AccessDeniedDualCustodyInvalid() As String
            Get
                Return ResourceManager.GetString("AccessDeniedDualCustodyInvalid", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property AccessDeniedDualCustodyMismatch() As String
            Get
                Return ResourceManager.GetString("AccessDeniedDualCustodyMismatch", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property AccessDeniedDualCustodyTimeout() As String
            Get
                Return ResourceManager.GetString("AccessDeniedDualCustodyTimeout", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property AccessDeniedIncorrectCredential() As String
            Get
                Return ResourceManager.GetString("AccessDeniedIncorrectCredential", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property AccessDeniedInvalidCard() As String
            Get
                Return ResourceManager.GetString("AccessDeniedInvalidCard", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property AccessDeniedInvalidCardFormat() As String
            Get
                Return ResourceManager.GetString("AccessDeniedInvalidCardFormat", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property AccessDeniedInvalidFacilityCode() As String
            Get
                Return ResourceManager.GetString("AccessDeniedInvalidFacilityCode", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property AccessDeniedInvalidIssueCode() As String
            Get
                Return ResourceManager.GetString("AccessDeniedInvalidIssueCode", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property AccessDeniedInvalidPIN() As String
            Get
                Return ResourceManager.GetString("AccessDeniedInvalidPIN", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property AccessDeniedLockdownOverride() As String
            Get
                Return ResourceManager.GetString("AccessDeniedLockdownOverride", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property AccessDeniedLowBattery() As String
            Get
                Return ResourceManager.GetString("AccessDeniedLowBattery", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property AccessDeniedPINCardOnlyMode() As String
            Get
                Return ResourceManager.GetString("AccessDeniedPINCardOnlyMode", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property AccessDeniedPINNotInACU() As String
            Get
                Return ResourceManager.GetString("AccessDeniedPINNotInACU", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property AccessDeniedTimeoutExceededNoSecondCard() As String
            Get
                Return ResourceManager.GetString("AccessDeniedTimeoutExceededNoSecondCard", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property AccessDeniedTimeZoneViolation() As String
            Get
                Return ResourceManager.GetString("AccessDeniedTimeZoneViolation", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property AccessDeniedUseLimitExceeded() As String
            Get
                Return ResourceManager.GetString("AccessDeniedUseLimitExceeded", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property AccessGranted() As String
            Get
                Return ResourceManager.GetString("AccessGranted", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property AccessGrantedDualCustody() As String
            Get
                Return ResourceManager.GetString("AccessGrantedDualCustody", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property AccessGrantedDualCustodyWaiting() As String
            Get
                Return ResourceManager.GetString("AccessGrantedDualCustodyWaiting", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property AccessGrantedOnFacilityCode() As String
            Get
                Return ResourceManager.GetString("AccessGrantedOnFacilityCode", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property AccessGrantedwithAntipassbackViolation() As String
            Get
                Return ResourceManager.GetString("AccessGrantedwithAntipassbackViolation", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property AccessGrantedwithIOSecured() As String
            Get
                Return ResourceManager.GetString("AccessGrantedwithIOSecured", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property AccessGrantedwithIOUnsecured() As String
            Get
                Return ResourceManager.GetString("AccessGrantedwithIOUnsecured", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property ACUCoverFAILED() As String
            Get
                Return ResourceManager.GetString("ACUCoverFAILED", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property ACUCoverOK() As String
            Get
                Return ResourceManager.GetString("ACUCoverOK", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property ACUMasterCommsFailure() As String
            Get
                Return ResourceManager.GetString("ACUMasterCommsFailure", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property ACUMasterCommsRestore() As String
            Get
                Return ResourceManager.GetString("ACUMasterCommsRestore", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property ACUTamperAlarmCleared() As String
            Get
                Return ResourceManager.GetString("ACUTamperAlarmCleared", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property ACUTamperAlarmTripped() As String
            Get
                Return ResourceManager.GetString("ACUTamperAlarmTripped", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property AlarmCleared() As String
            Get
                Return ResourceManager.GetString("AlarmCleared", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property AlarmDuress() As String
            Get
                Return ResourceManager.GetString("AlarmDuress", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property AlarmTripped() As String
            Get
                Return ResourceManager.GetString("AlarmTripped", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property AreaArmed() As String
            Get
                Return ResourceManager.GetString("AreaArmed", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property AreaDisarmed() As String
            Get
                Return ResourceManager.GetString("AreaDisarmed", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property AuditDownload() As String
            Get
                Return ResourceManager.GetString("AuditDownload", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property AudituserhasnoProxCard() As String
            Get
                Return ResourceManager.GetString("AudituserhasnoProxCard", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property AutoCharge() As String
            Get
                Return ResourceManager.GetString("AutoCharge", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property AuxiliaryInputArmedAuto() As String
            Get
                Return ResourceManager.GetString("AuxiliaryInputArmedAuto", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property AuxiliaryInputArmedManual() As String
            Get
                Return ResourceManager.GetString("AuxiliaryInputArmedManual", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property AuxiliaryInputDisarmedAuto() As String
            Get
                Return ResourceManager.GetString("AuxiliaryInputDisarmedAuto", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property AuxiliaryInputDisarmedManual() As String
            Get
                Return ResourceManager.GetString("AuxiliaryInputDisarmedManual", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property AuxiliaryKeyAlarm() As String
            Get
                Return ResourceManager.GetString("AuxiliaryKeyAlarm", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property AuxiliaryKeyAlarmRestored() As String
            Get
                Return ResourceManager.GetString("AuxiliaryKeyAlarmRestored", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property AuxiliaryOutputOffAuto() As String
            Get
                Return ResourceManager.GetString("AuxiliaryOutputOffAuto", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property AuxiliaryOutputOffManual() As String
            Get
                Return ResourceManager.GetString("AuxiliaryOutputOffManual", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property AuxiliaryOutputOnAuto() As String
            Get
                Return ResourceManager.GetString("AuxiliaryOutputOnAuto", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property AuxiliaryOutputOnManual() As String
            Get
                Return ResourceManager.GetString("AuxiliaryOutputOnManual", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property BatteryLowCritical() As String
            Get
                Return ResourceManager.GetString("BatteryLowCritical", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property BatteryOK() As String
            Get
                Return ResourceManager.GetString("BatteryOK", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property BootloaderEntry() As String
            Get
                Return ResourceManager.GetString("BootloaderEntry", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property CancelEmergency() As String
            Get
                Return ResourceManager.GetString("CancelEmergency", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property CancelIndividualCommand() As String
            Get
                Return ResourceManager.GetString("CancelIndividualCommand", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property CardandPINDoNotMatch() As String
            Get
                Return ResourceManager.GetString("CardandPINDoNotMatch", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property CardDeviceError() As String
            Get
                Return ResourceManager.GetString("CardDeviceError", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property ClockDeviceError() As String
            Get
                Return ResourceManager.GetString("ClockDeviceError", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property ClockPowerFailure() As String
            Get
                Return ResourceManager.GetString("ClockPowerFailure", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property ClockUpdated() As String
            Get
                Return ResourceManager.GetString("ClockUpdated", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property CodeExpired() As String
            Get
                Return ResourceManager.GetString("CodeExpired", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property CommsErrorPreWarning() As String
            Get
                Return ResourceManager.GetString("CommsErrorPreWarning", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property CommsFailure() As String
            Get
                Return ResourceManager.GetString("CommsFailure", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property CommsRestored() As String
            Get
                Return ResourceManager.GetString("CommsRestored", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property ConnectedtoNetwork() As String
            Get
                Return ResourceManager.GetString("ConnectedtoNetwork", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property ControlState() As String
            Get
                Return ResourceManager.GetString("ControlState", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property DeadboltProjected() As String
            Get
                Return ResourceManager.GetString("DeadboltProjected", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property DeadboltRetracted() As String
            Get
                Return ResourceManager.GetString("DeadboltRetracted", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property DeleteAllUsers() As String
            Get
                Return ResourceManager.GetString("DeleteAllUsers", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property DisableAccessUser() As String
            Get
                Return ResourceManager.GetString("DisableAccessUser", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property DisableAllUsers() As String
            Get
                Return ResourceManager.GetString("DisableAllUsers", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property DisableGuest() As String
            Get
                Return ResourceManager.GetString("DisableGuest", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property DisableLockoutMode() As String
            Get
                Return ResourceManager.GetString("DisableLockoutMode", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property DisableManager() As String
            Get
                Return ResourceManager.GetString("DisableManager", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property DisableMUnitUser() As String
            Get
                Return ResourceManager.GetString("DisableMUnitUser", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property DisableRemoteUnlock() As String
            Get
                Return ResourceManager.GetString("DisableRemoteUnlock", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property DisableServiceUser() As String
            Get
                Return ResourceManager.GetString("DisableServiceUser", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property DisableState() As String
            Get
                Return ResourceManager.GetString("DisableState", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property DoorClosed() As String
            Get
                Return ResourceManager.GetString("DoorClosed", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property DoorHeldOpen() As String
            Get
                Return ResourceManager.GetString("DoorHeldOpen", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property DoorLockedAuto() As String
            Get
                Return ResourceManager.GetString("DoorLockedAuto", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property DoorLockedManual() As String
            Get
                Return ResourceManager.GetString("DoorLockedManual", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property DoorOpen() As String
            Get
                Return ResourceManager.GetString("DoorOpen", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property DoorUnlockedAuto() As String
            Get
                Return ResourceManager.GetString("DoorUnlockedAuto", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property DoorUnlockedManual() As String
            Get
                Return ResourceManager.GetString("DoorUnlockedManual", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property DSTEnd() As String
            Get
                Return ResourceManager.GetString("DSTEnd", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property DSTStart() As String
            Get
                Return ResourceManager.GetString("DSTStart", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property DuressAlarm() As String
            Get
                Return ResourceManager.GetString("DuressAlarm", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property EarlyPowerFailureAlarmCleared() As String
            Get
                Return ResourceManager.GetString("EarlyPowerFailureAlarmCleared", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property EarlyPowerFailureAlarmTripped() As String
            Get
                Return ResourceManager.GetString("EarlyPowerFailureAlarmTripped", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property ECM_GCMMessageTrouble() As String
            Get
                Return ResourceManager.GetString("ECM_GCMMessageTrouble", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property ECM_GCMTrouble() As String
            Get
                Return ResourceManager.GetString("ECM_GCMTrouble", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property EmergencyLockdown() As String
            Get
                Return ResourceManager.GetString("EmergencyLockdown", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property EmergencyPassage() As String
            Get
                Return ResourceManager.GetString("EmergencyPassage", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property EnableAccessUser() As String
            Get
                Return ResourceManager.GetString("EnableAccessUser", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property EnableAllUSers() As String
            Get
                Return ResourceManager.GetString("EnableAllUSers", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property EnableGuest() As String
            Get
                Return ResourceManager.GetString("EnableGuest", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property EnableLockoutMode() As String
            Get
                Return ResourceManager.GetString("EnableLockoutMode", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property EnableManager() As String
            Get
                Return ResourceManager.GetString("EnableManager", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property EnableMUnitUser() As String
            Get
                Return ResourceManager.GetString("EnableMUnitUser", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property EnableRemoteUnlock() As String
            Get
                Return ResourceManager.GetString("EnableRemoteUnlock", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property EnableServiceUser() As String
            Get
                Return ResourceManager.GetString("EnableServiceUser", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property EndCommunications() As String
            Get
                Return ResourceManager.GetString("EndCommunications", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property EndManualProgrammingMode() As String
            Get
                Return ResourceManager.GetString("EndManualProgrammingMode", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property FailedAttemptPenalty() As String
            Get
                Return ResourceManager.GetString("FailedAttemptPenalty", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property FailedToArm() As String
            Get
                Return ResourceManager.GetString("FailedToArm", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property FileAddUserFail() As String
            Get
                Return ResourceManager.GetString("FileAddUserFail", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property FileCloseFail() As String
            Get
                Return ResourceManager.GetString("FileCloseFail", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property FileDeleteUserFail() As String
            Get
                Return ResourceManager.GetString("FileDeleteUserFail", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property FileHeaderWriteFail() As String
            Get
                Return ResourceManager.GetString("FileHeaderWriteFail", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property FileOpenFail() As String
            Get
                Return ResourceManager.GetString("FileOpenFail", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property FileRecordWriteFail() As String
            Get
                Return ResourceManager.GetString("FileRecordWriteFail", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property FireAlarm() As String
            Get
                Return ResourceManager.GetString("FireAlarm", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property FireKeyAlarm() As String
            Get
                Return ResourceManager.GetString("FireKeyAlarm", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property FireKeyAlarmRestored() As String
            Get
                Return ResourceManager.GetString("FireKeyAlarmRestored", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property FireTroubleAlarm() As String
            Get
                Return ResourceManager.GetString("FireTroubleAlarm", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property FireTroubleAlarmRestored() As String
            Get
                Return ResourceManager.GetString("FireTroubleAlarmRestored", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property FloorSecuredAuto() As String
            Get
                Return ResourceManager.GetString("FloorSecuredAuto", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property FloorSecuredManual() As String
            Get
                Return ResourceManager.GetString("FloorSecuredManual", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property FloorUnsecuredAuto() As String
            Get
                Return ResourceManager.GetString("FloorUnsecuredAuto", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property FloorUnsecuredManual() As String
            Get
                Return ResourceManager.GetString("FloorUnsecuredManual", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property FTCTrouble() As String
            Get
                Return ResourceManager.GetString("FTCTrouble", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property GeneralDeviceLowBattery() As String
            Get
                Return ResourceManager.GetString("GeneralDeviceLowBattery", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property GeneralDeviceLowBatteryRestored() As String
            Get
                Return ResourceManager.GetString("GeneralDeviceLowBatteryRestored", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property GeneralSystemTamper() As String
            Get
                Return ResourceManager.GetString("GeneralSystemTamper", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property GeneralSystemTamperRestored() As String
            Get
                Return ResourceManager.GetString("GeneralSystemTamperRestored", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property HandheldKeypadLowBatteryTrouble() As String
            Get
                Return ResourceManager.GetString("HandheldKeypadLowBatteryTrouble", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property HandheldKeypadLowBatteryTroubleRestored() As String
            Get
                Return ResourceManager.GetString("HandheldKeypadLowBatteryTroubleRestored", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property HolidayActivated() As String
            Get
                Return ResourceManager.GetString("HolidayActivated", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property HolidayDeactivated() As String
            Get
                Return ResourceManager.GetString("HolidayDeactivated", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property HomeAutomationTrouble() As String
            Get
                Return ResourceManager.GetString("HomeAutomationTrouble", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property HomeAutomationTroubleRestored() As String
            Get
                Return ResourceManager.GetString("HomeAutomationTroubleRestored", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property HTTPSettingsChanged() As String
            Get
                Return ResourceManager.GetString("HTTPSettingsChanged", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property IndividualLockdown() As String
            Get
                Return ResourceManager.GetString("IndividualLockdown", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property InvalidCardKeypadCode() As String
            Get
                Return ResourceManager.GetString("InvalidCardKeypadCode", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property InvalidLRC() As String
            Get
                Return ResourceManager.GetString("InvalidLRC", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property IOCommCardFailure() As String
            Get
                Return ResourceManager.GetString("IOCommCardFailure", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property IOCommCardRestore() As String
            Get
                Return ResourceManager.GetString("IOCommCardRestore", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property KeyOverride() As String
            Get
                Return ResourceManager.GetString("KeyOverride", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property KeyOverrideDetected() As String
            Get
                Return ResourceManager.GetString("KeyOverrideDetected", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property KeypadEmergencyCancel() As String
            Get
                Return ResourceManager.GetString("KeypadEmergencyCancel", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property KeypadEmergencyLockdown() As String
            Get
                Return ResourceManager.GetString("KeypadEmergencyLockdown", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property KeypadEmergencyPassage() As String
            Get
                Return ResourceManager.GetString("KeypadEmergencyPassage", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property LatchHoldbackDisabled() As String
            Get
                Return ResourceManager.GetString("LatchHoldbackDisabled", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property LatchHoldbackDisengaged() As String
            Get
                Return ResourceManager.GetString("LatchHoldbackDisengaged", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property LatchHoldbackEnabled() As String
            Get
                Return ResourceManager.GetString("LatchHoldbackEnabled", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property LatchHoldbackEngaged() As String
            Get
                Return ResourceManager.GetString("LatchHoldbackEngaged", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property LatchHoldbackEngageDisengageTimeout() As String
            Get
                Return ResourceManager.GetString("LatchHoldbackEngageDisengageTimeout", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property LatchHoldbackOffwithKey() As String
            Get
                Return ResourceManager.GetString("LatchHoldbackOffwithKey", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property LatchHoldbackwithKey() As String
            Get
                Return ResourceManager.GetString("LatchHoldbackwithKey", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property LockAudit() As String
            Get
                Return ResourceManager.GetString("LockAudit", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property LockDiagnostics() As String
            Get
                Return ResourceManager.GetString("LockDiagnostics", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property LockedbyUser() As String
            Get
                Return ResourceManager.GetString("LockedbyUser", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property LockEventUnknown() As String
            Get
                Return ResourceManager.GetString("LockEventUnknown", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property LockFunctionApartmentCorridorLock() As String
            Get
                Return ResourceManager.GetString("LockFunctionApartmentCorridorLock", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property LockFunctionEntryLock() As String
            Get
                Return ResourceManager.GetString("LockFunctionEntryLock", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property LockFunctionFrontDoorLock() As String
            Get
                Return ResourceManager.GetString("LockFunctionFrontDoorLock", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property LockFunctionPrivacyLock() As String
            Get
                Return ResourceManager.GetString("LockFunctionPrivacyLock", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property LockPaged() As String
            Get
                Return ResourceManager.GetString("LockPaged", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property LockProgramming() As String
            Get
                Return ResourceManager.GetString("LockProgramming", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property Lockreprogramming() As String
            Get
                Return ResourceManager.GetString("Lockreprogramming", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property LocksettoLatchHoldbackfunction() As String
            Get
                Return ResourceManager.GetString("LocksettoLatchHoldbackfunction", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property LocksettoSwingboltfunction() As String
            Get
                Return ResourceManager.GetString("LocksettoSwingboltfunction", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property LockStatus() As String
            Get
                Return ResourceManager.GetString("LockStatus", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property LowVoltageShutdown() As String
            Get
                Return ResourceManager.GetString("LowVoltageShutdown", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property ManualDiagnostic() As String
            Get
                Return ResourceManager.GetString("ManualDiagnostic", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property MasterComboChange() As String
            Get
                Return ResourceManager.GetString("MasterComboChange", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property ModeCardAndPIN() As String
            Get
                Return ResourceManager.GetString("ModeCardAndPIN", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property ModeCardOnly() As String
            Get
                Return ResourceManager.GetString("ModeCardOnly", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property ModeCardOrPIN() As String
            Get
                Return ResourceManager.GetString("ModeCardOrPIN", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property ModeFacilityCode() As String
            Get
                Return ResourceManager.GetString("ModeFacilityCode", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property ModeFirstCardUnlocked() As String
            Get
                Return ResourceManager.GetString("ModeFirstCardUnlocked", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property ModeLocked() As String
            Get
                Return ResourceManager.GetString("ModeLocked", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property ModeUnlocked() As String
            Get
                Return ResourceManager.GetString("ModeUnlocked", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property OpenedfromInside() As String
            Get
                Return ResourceManager.GetString("OpenedfromInside", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property OTAUnknownCommand() As String
            Get
                Return ResourceManager.GetString("OTAUnknownCommand", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property PanelACRestored() As String
            Get
                Return ResourceManager.GetString("PanelACRestored", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property PanelACTrouble() As String
            Get
                Return ResourceManager.GetString("PanelACTrouble", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property PanelBatteryTrouble() As String
            Get
                Return ResourceManager.GetString("PanelBatteryTrouble", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property PanelBatteryTroubleRestored() As String
            Get
                Return ResourceManager.GetString("PanelBatteryTroubleRestored", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property PanelClearMemory() As String
            Get
                Return ResourceManager.GetString("PanelClearMemory", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property PanelReset() As String
            Get
                Return ResourceManager.GetString("PanelReset", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property PanicKeyAlarm() As String
            Get
                Return ResourceManager.GetString("PanicKeyAlarm", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property PanicKeyAlarmRestored() As String
            Get
                Return ResourceManager.GetString("PanicKeyAlarmRestored", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property PartitionArmed() As String
            Get
                Return ResourceManager.GetString("PartitionArmed", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property PartitionDisarmed() As String
            Get
                Return ResourceManager.GetString("PartitionDisarmed", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property PartitionInAlarm() As String
            Get
                Return ResourceManager.GetString("PartitionInAlarm", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property PartitionInReadyToForceArm() As String
            Get
                Return ResourceManager.GetString("PartitionInReadyToForceArm", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property PartitionNotReady() As String
            Get
                Return ResourceManager.GetString("PartitionNotReady", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property PartitionReady() As String
            Get
                Return ResourceManager.GetString("PartitionReady", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property PIMCommsFail() As String
            Get
                Return ResourceManager.GetString("PIMCommsFail", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property PIMCommsRestored() As String
            Get
                Return ResourceManager.GetString("PIMCommsRestored", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property PIMTamperCleared() As String
            Get
                Return ResourceManager.GetString("PIMTamperCleared", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property PIMTamperTripped() As String
            Get
                Return ResourceManager.GetString("PIMTamperTripped", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property PowerFail() As String
            Get
                Return ResourceManager.GetString("PowerFail", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property Present3TriggeredByCard() As String
            Get
                Return ResourceManager.GetString("Present3TriggeredByCard", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property Priority2Alarm() As String
            Get
                Return ResourceManager.GetString("Priority2Alarm", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property PrivacyDisabled() As String
            Get
                Return ResourceManager.GetString("PrivacyDisabled", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property PrivacyEnabled() As String
            Get
                Return ResourceManager.GetString("PrivacyEnabled", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property PrivilegedUserPassageMode() As String
            Get
                Return ResourceManager.GetString("PrivilegedUserPassageMode", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property ProgrammingDone() As String
            Get
                Return ResourceManager.GetString("ProgrammingDone", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property ProgrammingFailed() As String
            Get
                Return ResourceManager.GetString("ProgrammingFailed", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property Pulse() As String
            Get
                Return ResourceManager.GetString("Pulse", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property ReaderCommunicationFailure() As String
            Get
                Return ResourceManager.GetString("ReaderCommunicationFailure", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property ReaderPowerFailBatteryFault() As String
            Get
                Return ResourceManager.GetString("ReaderPowerFailBatteryFault", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property ReaderReset() As String
            Get
                Return ResourceManager.GetString("ReaderReset", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property ReaderRestored() As String
            Get
                Return ResourceManager.GetString("ReaderRestored", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property ReaderTamperAlarm() As String
            Get
                Return ResourceManager.GetString("ReaderTamperAlarm", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property ReaderTamperCleared() As String
            Get
                Return ResourceManager.GetString("ReaderTamperCleared", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property RemoteCommandfailed() As String
            Get
                Return ResourceManager.GetString("RemoteCommandfailed", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property ResetDefaults() As String
            Get
                Return ResourceManager.GetString("ResetDefaults", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property ResidentLockoutModeDisabled() As String
            Get
                Return ResourceManager.GetString("ResidentLockoutModeDisabled", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property ResidentLockoutModeEnabled() As String
            Get
                Return ResourceManager.GetString("ResidentLockoutModeEnabled", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property RFBoarddetected() As String
            Get
                Return ResourceManager.GetString("RFBoarddetected", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property RFBoardnotdetected() As String
            Get
                Return ResourceManager.GetString("RFBoardnotdetected", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property RTC_SRAMBatteryFAILED() As String
            Get
                Return ResourceManager.GetString("RTC_SRAMBatteryFAILED", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property RTC_SRAMBatteryOK() As String
            Get
                Return ResourceManager.GetString("RTC_SRAMBatteryOK", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property RTEDoorOpen() As String
            Get
                Return ResourceManager.GetString("RTEDoorOpen", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property SelectedDestination() As String
            Get
                Return ResourceManager.GetString("SelectedDestination", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property SetBuzzerVolume() As String
            Get
                Return ResourceManager.GetString("SetBuzzerVolume", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property SetDate() As String
            Get
                Return ResourceManager.GetString("SetDate", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property SetPassageModeDuration() As String
            Get
                Return ResourceManager.GetString("SetPassageModeDuration", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property SetTamperLimit() As String
            Get
                Return ResourceManager.GetString("SetTamperLimit", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property SetTamperPenalty() As String
            Get
                Return ResourceManager.GetString("SetTamperPenalty", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property SetTime() As String
            Get
                Return ResourceManager.GetString("SetTime", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property SetUnlockTime() As String
            Get
                Return ResourceManager.GetString("SetUnlockTime", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property StartCommunications() As String
            Get
                Return ResourceManager.GetString("StartCommunications", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property StartManualProgrammingMode() As String
            Get
                Return ResourceManager.GetString("StartManualProgrammingMode", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property SupervisedInputArmedAuto() As String
            Get
                Return ResourceManager.GetString("SupervisedInputArmedAuto", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property SupervisedInputArmedManual() As String
            Get
                Return ResourceManager.GetString("SupervisedInputArmedManual", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property SupervisedInputDisarmedAuto() As String
            Get
                Return ResourceManager.GetString("SupervisedInputDisarmedAuto", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property SupervisedInputDisarmedManual() As String
            Get
                Return ResourceManager.GetString("SupervisedInputDisarmedManual", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property SupervisoryAlarm() As String
            Get
                Return ResourceManager.GetString("SupervisoryAlarm", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property SwingboltEngageRetractTimeout() As String
            Get
                Return ResourceManager.GetString("SwingboltEngageRetractTimeout", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property SwingboltMoved() As String
            Get
                Return ResourceManager.GetString("SwingboltMoved", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property SwingboltmovedwithKey() As String
            Get
                Return ResourceManager.GetString("SwingboltmovedwithKey", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property SystemBellTrouble() As String
            Get
                Return ResourceManager.GetString("SystemBellTrouble", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property SystemBellTroubleRestored() As String
            Get
                Return ResourceManager.GetString("SystemBellTroubleRestored", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property TempCardActivated() As String
            Get
                Return ResourceManager.GetString("TempCardActivated", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property TempCardDeactivated() As String
            Get
                Return ResourceManager.GetString("TempCardDeactivated", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property TemporaryCardCancelFailed() As String
            Get
                Return ResourceManager.GetString("TemporaryCardCancelFailed", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property TemporaryCardCancelled() As String
            Get
                Return ResourceManager.GetString("TemporaryCardCancelled", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property ThumbturnNotPresent() As String
            Get
                Return ResourceManager.GetString("ThumbturnNotPresent", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property ThumbturnPresent() As String
            Get
                Return ResourceManager.GetString("ThumbturnPresent", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property TimedPassageModeEnd() As String
            Get
                Return ResourceManager.GetString("TimedPassageModeEnd", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property TimedUnlockOff() As String
            Get
                Return ResourceManager.GetString("TimedUnlockOff", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property TimedUnlockOn() As String
            Get
                Return ResourceManager.GetString("TimedUnlockOn", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property TimeZoneOff() As String
            Get
                Return ResourceManager.GetString("TimeZoneOff", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property TimeZoneOffManual() As String
            Get
                Return ResourceManager.GetString("TimeZoneOffManual", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property TimeZoneOn() As String
            Get
                Return ResourceManager.GetString("TimeZoneOn", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property TimeZoneOnFPI() As String
            Get
                Return ResourceManager.GetString("TimeZoneOnFPI", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property TimeZoneOnManual() As String
            Get
                Return ResourceManager.GetString("TimeZoneOnManual", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property TimeZoneTriggeredByAuxiliaryInput() As String
            Get
                Return ResourceManager.GetString("TimeZoneTriggeredByAuxiliaryInput", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property TimeZoneWaitingForFPI() As String
            Get
                Return ResourceManager.GetString("TimeZoneWaitingForFPI", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property TLMLine1Trouble() As String
            Get
                Return ResourceManager.GetString("TLMLine1Trouble", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property TLMLine1TroubleRestored() As String
            Get
                Return ResourceManager.GetString("TLMLine1TroubleRestored", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property TLMLine2Trouble() As String
            Get
                Return ResourceManager.GetString("TLMLine2Trouble", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property TLMLine2TroubleRestored() As String
            Get
                Return ResourceManager.GetString("TLMLine2TroubleRestored", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property TransactionBufferOverflow() As String
            Get
                Return ResourceManager.GetString("TransactionBufferOverflow", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property TransferDiagnostics() As String
            Get
                Return ResourceManager.GetString("TransferDiagnostics", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property TransferHistory() As String
            Get
                Return ResourceManager.GetString("TransferHistory", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property TransferPDAToLock() As String
            Get
                Return ResourceManager.GetString("TransferPDAToLock", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property Trouble() As String
            Get
                Return ResourceManager.GetString("Trouble", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property TroubleOpen() As String
            Get
                Return ResourceManager.GetString("TroubleOpen", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property TroubleShort() As String
            Get
                Return ResourceManager.GetString("TroubleShort", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property TroubleStatusLEDOff() As String
            Get
                Return ResourceManager.GetString("TroubleStatusLEDOff", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property TroubleStatusLEDOn() As String
            Get
                Return ResourceManager.GetString("TroubleStatusLEDOn", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property Unknown() As String
            Get
                Return ResourceManager.GetString("Unknown", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property UtilityStatus() As String
            Get
                Return ResourceManager.GetString("UtilityStatus", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property WirelessEmergencynotSupported() As String
            Get
                Return ResourceManager.GetString("WirelessEmergencynotSupported", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property WirelessKeyLowBattery() As String
            Get
                Return ResourceManager.GetString("WirelessKeyLowBattery", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property WirelessKeyLowBatteryRestored() As String
            Get
                Return ResourceManager.GetString("WirelessKeyLowBatteryRestored", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property ZACAccepted() As String
            Get
                Return ResourceManager.GetString("ZACAccepted", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property ZACEntered() As String
            Get
                Return ResourceManager.GetString("ZACEntered", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property ZACRejected() As String
            Get
                Return ResourceManager.GetString("ZACRejected", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property ZoneAlarm() As String
            Get
                Return ResourceManager.GetString("ZoneAlarm", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property ZoneAlarmRestored() As String
            Get
                Return ResourceManager.GetString("ZoneAlarmRestored", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property ZoneBypass() As String
            Get
                Return ResourceManager.GetString("ZoneBypass", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property ZoneFail() As String
            Get
                Return ResourceManager.GetString("ZoneFail", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property ZoneFault() As String
            Get
                Return ResourceManager.GetString("ZoneFault", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property ZoneFaultRestored() As String
            Get
                Return ResourceManager.GetString("ZoneFaultRestored", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property ZoneForce() As String
            Get
                Return ResourceManager.GetString("ZoneForce", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property ZoneLowBattery() As String
            Get
                Return ResourceManager.GetString("ZoneLowBattery", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property ZoneMissing() As String
            Get
                Return ResourceManager.GetString("ZoneMissing", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property ZoneOpen() As String
            Get
                Return ResourceManager.GetString("ZoneOpen", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property ZoneRestored() As String
            Get
                Return ResourceManager.GetString("ZoneRestored", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property ZoneTamper() As String
            Get
                Return ResourceManager.GetString("ZoneTamper", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property ZoneTamperRestored() As String
            Get
                Return ResourceManager.GetString("ZoneTamperRestored", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property ZoneTrouble() As String
            Get
                Return ResourceManager.GetString("ZoneTrouble", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property ZoneUnbypass() As String
            Get
                Return ResourceManager.GetString("ZoneUnbypass", resourceCulture)
            End Get
        End Property
        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property Avigilon() As String
            Get
                Return ResourceManager.GetString("Avigilon", resourceCulture)
            End Get
        End Property
        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property Hikvision() As String
            Get
                Return ResourceManager.GetString("Hikvision", resourceCulture)
            End Get
        End Property
        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property MarchNetworks() As String
            Get
                Return ResourceManager.GetString("MarchNetworks", resourceCulture)
            End Get
        End Property
        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property ONSSI() As String
            Get
                Return ResourceManager.GetString("ONSSI", resourceCulture)
            End Get
        End Property
        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property Salient() As String
            Get
                Return ResourceManager.GetString("Salient", resourceCulture)
            End Get
        End Property
        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property Vivotek() As String
            Get
                Return ResourceManager.GetString("Vivotek", resourceCulture)
            End Get
        End Property
    End Class
End Namespace
