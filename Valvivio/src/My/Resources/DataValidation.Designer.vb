Imports System

Namespace My.Resources

    '''<summary>
    '''  A strongly-typed resource class, for looking up localized strings, etc.
    '''</summary>
    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "17.0.0.0"), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute()> _
    Public Class DataValidation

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
                    Dim temp As Global.System.Resources.ResourceManager = New Global.System.Resources.ResourceManager("Valvivio.DataValidation", GetType(DataValidation).Assembly)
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
        Public Shared ReadOnly Property LengthEmergencyContact() As String
            Get
                Return ResourceManager.GetString("LengthEmergencyContact", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property RequiredEmergencyContact() As String
            Get
                Return ResourceManager.GetString("RequiredEmergencyContact", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property RequiredEmergencyContactNumber() As String
            Get
                Return ResourceManager.GetString("RequiredEmergencyContactNumber", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property ABAIssueCodeLength() As String
            Get
                Return ResourceManager.GetString("ABAIssueCodeLength", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property AccessControlTrackOutOfRange() As String
            Get
                Return ResourceManager.GetString("AccessControlTrackOutOfRange", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property AvigilonChannelRange() As String
            Get
                Return ResourceManager.GetString("AvigilonChannelRange", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property CardNumberOrderOutOfRange() As String
            Get
                Return ResourceManager.GetString("CardNumberOrderOutOfRange", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property CardNumberRange() As String
            Get
                Return ResourceManager.GetString("CardNumberRange", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property DSCRequiredPIN() As String
            Get
                Return ResourceManager.GetString("DSCRequiredPIN", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property DataTypeDate() As String
            Get
                Return ResourceManager.GetString("DataTypeDate", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property DataTypeEmail() As String
            Get
                Return ResourceManager.GetString("DataTypeEmail", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property DeniedAttemptsLimitOutOfRange() As String
            Get
                Return ResourceManager.GetString("DeniedAttemptsLimitOutOfRange", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property DeniedAttemptsTimeoutOutOfRange() As String
            Get
                Return ResourceManager.GetString("DeniedAttemptsTimeoutOutOfRange", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property EnumBaudRate() As String
            Get
                Return ResourceManager.GetString("EnumBaudRate", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property EnumCommsType() As String
            Get
                Return ResourceManager.GetString("EnumCommsType", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property EnumDay() As String
            Get
                Return ResourceManager.GetString("EnumDay", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property EnumDirection() As String
            Get
                Return ResourceManager.GetString("EnumDirection", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property EnumInputOperator() As String
            Get
                Return ResourceManager.GetString("EnumInputOperator", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property EnumVideoDevice() As String
            Get
                Return ResourceManager.GetString("EnumVideoDevice", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property EnumVisitStatus() As String
            Get
                Return ResourceManager.GetString("EnumVisitStatus", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property ExtendedUnlockTimeOutOfRange() As String
            Get
                Return ResourceManager.GetString("ExtendedUnlockTimeOutOfRange", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property FacilityCodeOrderOutOfRange() As String
            Get
                Return ResourceManager.GetString("FacilityCodeOrderOutOfRange", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property GuestCardNumberStartOutOfRange() As String
            Get
                Return ResourceManager.GetString("GuestCardNumberStartOutOfRange", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property GuestCardNumberStopOutOfRange() As String
            Get
                Return ResourceManager.GetString("GuestCardNumberStopOutOfRange", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property InvalidHexValue() As String
            Get
                Return ResourceManager.GetString("InvalidHexValue", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property IssueCodeOrderOutOfRange() As String
            Get
                Return ResourceManager.GetString("IssueCodeOrderOutOfRange", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property IssueCodeOutOfRange() As String
            Get
                Return ResourceManager.GetString("IssueCodeOutOfRange", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property LengthAppContactAddress() As String
            Get
                Return ResourceManager.GetString("LengthAppContactAddress", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property LengthAppContactCity() As String
            Get
                Return ResourceManager.GetString("LengthAppContactCity", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property LengthAppContactClientName() As String
            Get
                Return ResourceManager.GetString("LengthAppContactClientName", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property LengthAppContactContactName() As String
            Get
                Return ResourceManager.GetString("LengthAppContactContactName", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property LengthAppContactCountry() As String
            Get
                Return ResourceManager.GetString("LengthAppContactCountry", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property LengthAppContactPostalCode() As String
            Get
                Return ResourceManager.GetString("LengthAppContactPostalCode", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property LengthAppContactProvince() As String
            Get
                Return ResourceManager.GetString("LengthAppContactProvince", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property LengthBestDoorGroupPassword() As String
            Get
                Return ResourceManager.GetString("LengthBestDoorGroupPassword", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property LengthColor() As String
            Get
                Return ResourceManager.GetString("LengthColor", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property LengthCommand() As String
            Get
                Return ResourceManager.GetString("LengthCommand", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property LengthComment() As String
            Get
                Return ResourceManager.GetString("LengthComment", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property LengthComments() As String
            Get
                Return ResourceManager.GetString("LengthComments", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property LengthCorporateID() As String
            Get
                Return ResourceManager.GetString("LengthCorporateID", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property LengthCustomUniqueIdentifier() As String
            Get
                Return ResourceManager.GetString("LengthCustomUniqueIdentifier", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property LengthDescription() As String
            Get
                Return ResourceManager.GetString("LengthDescription", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property LengthEmails() As String
            Get
                Return ResourceManager.GetString("LengthEmails", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property LengthFaxNumber() As String
            Get
                Return ResourceManager.GetString("LengthFaxNumber", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property LengthFirmwareVersion() As String
            Get
                Return ResourceManager.GetString("LengthFirmwareVersion", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property LengthFrom() As String
            Get
                Return ResourceManager.GetString("LengthFrom", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property LengthGivenName() As String
            Get
                Return ResourceManager.GetString("LengthGivenName", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property LengthHost() As String
            Get
                Return ResourceManager.GetString("LengthHost", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property LengthIPAddress() As String
            Get
                Return ResourceManager.GetString("LengthIPAddress", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property LengthLocation() As String
            Get
                Return ResourceManager.GetString("LengthLocation", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property LengthMiddleName() As String
            Get
                Return ResourceManager.GetString("LengthMiddleName", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property LengthName() As String
            Get
                Return ResourceManager.GetString("LengthName", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property LengthName255() As String
            Get
                Return ResourceManager.GetString("LengthName255", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property LengthOffName() As String
            Get
                Return ResourceManager.GetString("LengthOffName", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property LengthPassword() As String
            Get
                Return ResourceManager.GetString("LengthPassword", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property LengthPhoneNumber() As String
            Get
                Return ResourceManager.GetString("LengthPhoneNumber", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property LengthReason() As String
            Get
                Return ResourceManager.GetString("LengthReason", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property LengthSurname() As String
            Get
                Return ResourceManager.GetString("LengthSurname", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property LengthUser() As String
            Get
                Return ResourceManager.GetString("LengthUser", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property LengthValue() As String
            Get
                Return ResourceManager.GetString("LengthValue", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property LengthWebsite() As String
            Get
                Return ResourceManager.GetString("LengthWebsite", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property LookAheadOffsetOutOfRange() As String
            Get
                Return ResourceManager.GetString("LookAheadOffsetOutOfRange", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property LookAheadRangeOutOfRange() As String
            Get
                Return ResourceManager.GetString("LookAheadRangeOutOfRange", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property PhoneInvalid() As String
            Get
                Return ResourceManager.GetString("PhoneInvalid", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property PriorityNumberRange() As String
            Get
                Return ResourceManager.GetString("PriorityNumberRange", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property RangeAllowedLoginAttempts() As String
            Get
                Return ResourceManager.GetString("RangeAllowedLoginAttempts", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property RangeAntiPassbackTimedMinutes() As String
            Get
                Return ResourceManager.GetString("RangeAntiPassbackTimedMinutes", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property RangeAuxiliaryOutputTime() As String
            Get
                Return ResourceManager.GetString("RangeAuxiliaryOutputTime", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property RangeDeleteDays() As String
            Get
                Return ResourceManager.GetString("RangeDeleteDays", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property RangeEmailTime() As String
            Get
                Return ResourceManager.GetString("RangeEmailTime", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property RangeLimitedUses() As String
            Get
                Return ResourceManager.GetString("RangeLimitedUses", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property RangeMonth() As String
            Get
                Return ResourceManager.GetString("RangeMonth", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property RangePowerFailureDelay() As String
            Get
                Return ResourceManager.GetString("RangePowerFailureDelay", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property RangeTimeOut() As String
            Get
                Return ResourceManager.GetString("RangeTimeOut", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property RangeWeek() As String
            Get
                Return ResourceManager.GetString("RangeWeek", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property RefreshTime() As String
            Get
                Return ResourceManager.GetString("RefreshTime", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property RequiredAccessDoorHeldOpenTime() As String
            Get
                Return ResourceManager.GetString("RequiredAccessDoorHeldOpenTime", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property RequiredAccessRelayUnlockTime() As String
            Get
                Return ResourceManager.GetString("RequiredAccessRelayUnlockTime", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property RequiredAccessibility() As String
            Get
                Return ResourceManager.GetString("RequiredAccessibility", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property RequiredActive() As String
            Get
                Return ResourceManager.GetString("RequiredActive", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property RequiredAntiPassback() As String
            Get
                Return ResourceManager.GetString("RequiredAntiPassback", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property RequiredAntiPassbackMode() As String
            Get
                Return ResourceManager.GetString("RequiredAntiPassbackMode", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property RequiredAppContactAddress() As String
            Get
                Return ResourceManager.GetString("RequiredAppContactAddress", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property RequiredAppContactCity() As String
            Get
                Return ResourceManager.GetString("RequiredAppContactCity", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property RequiredAppContactClientName() As String
            Get
                Return ResourceManager.GetString("RequiredAppContactClientName", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property RequiredAppContactCountry() As String
            Get
                Return ResourceManager.GetString("RequiredAppContactCountry", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property RequiredAppContactPhone() As String
            Get
                Return ResourceManager.GetString("RequiredAppContactPhone", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property RequiredAppContactPostalCode() As String
            Get
                Return ResourceManager.GetString("RequiredAppContactPostalCode", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property RequiredAppContactProvince() As String
            Get
                Return ResourceManager.GetString("RequiredAppContactProvince", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property RequiredArrival() As String
            Get
                Return ResourceManager.GetString("RequiredArrival", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property RequiredAuthenticationType() As String
            Get
                Return ResourceManager.GetString("RequiredAuthenticationType", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property RequiredBackupTime() As String
            Get
                Return ResourceManager.GetString("RequiredBackupTime", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property RequiredBulkClearing() As String
            Get
                Return ResourceManager.GetString("RequiredBulkClearing", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property RequiredBuzzerVolume() As String
            Get
                Return ResourceManager.GetString("RequiredBuzzerVolume", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property RequiredCallbackTime() As String
            Get
                Return ResourceManager.GetString("RequiredCallbackTime", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property RequiredCamera() As String
            Get
                Return ResourceManager.GetString("RequiredCamera", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property RequiredCameraType() As String
            Get
                Return ResourceManager.GetString("RequiredCameraType", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property RequiredCardNumber() As String
            Get
                Return ResourceManager.GetString("RequiredCardNumber", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property RequiredChassisType() As String
            Get
                Return ResourceManager.GetString("RequiredChassisType", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property RequiredColor() As String
            Get
                Return ResourceManager.GetString("RequiredColor", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property RequiredCommand() As String
            Get
                Return ResourceManager.GetString("RequiredCommand", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property RequiredCommsLocation() As String
            Get
                Return ResourceManager.GetString("RequiredCommsLocation", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property RequiredCommsPort() As String
            Get
                Return ResourceManager.GetString("RequiredCommsPort", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property RequiredContactPerson() As String
            Get
                Return ResourceManager.GetString("RequiredContactPerson", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property RequiredDefaultDoorMode() As String
            Get
                Return ResourceManager.GetString("RequiredDefaultDoorMode", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property RequiredDelay() As String
            Get
                Return ResourceManager.GetString("RequiredDelay", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property RequiredDescription() As String
            Get
                Return ResourceManager.GetString("RequiredDescription", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property RequiredDevicePassword() As String
            Get
                Return ResourceManager.GetString("RequiredDevicePassword", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property RequiredDirection() As String
            Get
                Return ResourceManager.GetString("RequiredDirection", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property RequiredDoorHeldOpenTime() As String
            Get
                Return ResourceManager.GetString("RequiredDoorHeldOpenTime", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property RequiredDoorOperationMode() As String
            Get
                Return ResourceManager.GetString("RequiredDoorOperationMode", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property RequiredDuringTimeZone() As String
            Get
                Return ResourceManager.GetString("RequiredDuringTimeZone", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property RequiredEPlexDoorHeldOpenTime() As String
            Get
                Return ResourceManager.GetString("RequiredEPlexDoorHeldOpenTime", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property RequiredEmail() As String
            Get
                Return ResourceManager.GetString("RequiredEmail", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property RequiredEnableSSL() As String
            Get
                Return ResourceManager.GetString("RequiredEnableSSL", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property RequiredFloorSelectionTime() As String
            Get
                Return ResourceManager.GetString("RequiredFloorSelectionTime", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property RequiredFunctionType() As String
            Get
                Return ResourceManager.GetString("RequiredFunctionType", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property RequiredGivenName() As String
            Get
                Return ResourceManager.GetString("RequiredGivenName", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property RequiredGlobalIODoorAlarmTripped() As String
            Get
                Return ResourceManager.GetString("RequiredGlobalIODoorAlarmTripped", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property RequiredGlobalIODoorHeldOpen() As String
            Get
                Return ResourceManager.GetString("RequiredGlobalIODoorHeldOpen", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property RequiredGlobalMessage() As String
            Get
                Return ResourceManager.GetString("RequiredGlobalMessage", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property RequiredGroupActive() As String
            Get
                Return ResourceManager.GetString("RequiredGroupActive", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property RequiredGroupNumber() As String
            Get
                Return ResourceManager.GetString("RequiredGroupNumber", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property RequiredHeight() As String
            Get
                Return ResourceManager.GetString("RequiredHeight", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property RequiredHolidayType() As String
            Get
                Return ResourceManager.GetString("RequiredHolidayType", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property RequiredHost() As String
            Get
                Return ResourceManager.GetString("RequiredHost", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property RequiredIOCBRuleMode() As String
            Get
                Return ResourceManager.GetString("RequiredIOCBRuleMode", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property RequiredIORuleInput() As String
            Get
                Return ResourceManager.GetString("RequiredIORuleInput", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property RequiredIORuleOutput() As String
            Get
                Return ResourceManager.GetString("RequiredIORuleOutput", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property RequiredIORuleOutputPanel() As String
            Get
                Return ResourceManager.GetString("RequiredIORuleOutputPanel", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property RequiredImage() As String
            Get
                Return ResourceManager.GetString("RequiredImage", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property RequiredImageExtension() As String
            Get
                Return ResourceManager.GetString("RequiredImageExtension", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property RequiredImageType() As String
            Get
                Return ResourceManager.GetString("RequiredImageType", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property RequiredInput() As String
            Get
                Return ResourceManager.GetString("RequiredInput", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property RequiredIntrusionDelay() As String
            Get
                Return ResourceManager.GetString("RequiredIntrusionDelay", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property RequiredIntrusionUserPIN() As String
            Get
                Return ResourceManager.GetString("RequiredIntrusionUserPIN", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property RequiredIsActive() As String
            Get
                Return ResourceManager.GetString("RequiredIsActive", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property RequiredIsEPlexGroup() As String
            Get
                Return ResourceManager.GetString("RequiredIsEPlexGroup", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property RequiredIsMaster() As String
            Get
                Return ResourceManager.GetString("RequiredIsMaster", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property RequiredIsVisitor() As String
            Get
                Return ResourceManager.GetString("RequiredIsVisitor", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property RequiredIsVisitorGroup() As String
            Get
                Return ResourceManager.GetString("RequiredIsVisitorGroup", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property RequiredLockModel() As String
            Get
                Return ResourceManager.GetString("RequiredLockModel", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property RequiredLoggingLevel() As String
            Get
                Return ResourceManager.GetString("RequiredLoggingLevel", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property RequiredManualPassageDuration() As String
            Get
                Return ResourceManager.GetString("RequiredManualPassageDuration", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property RequiredMap() As String
            Get
                Return ResourceManager.GetString("RequiredMap", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property RequiredMemoryValue() As String
            Get
                Return ResourceManager.GetString("RequiredMemoryValue", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property RequiredName() As String
            Get
                Return ResourceManager.GetString("RequiredName", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property RequiredNumber() As String
            Get
                Return ResourceManager.GetString("RequiredNumber", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property RequiredOffName() As String
            Get
                Return ResourceManager.GetString("RequiredOffName", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property RequiredOutput() As String
            Get
                Return ResourceManager.GetString("RequiredOutput", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property RequiredPassageMode() As String
            Get
                Return ResourceManager.GetString("RequiredPassageMode", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property RequiredPassword() As String
            Get
                Return ResourceManager.GetString("RequiredPassword", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property RequiredPersonIsActive() As String
            Get
                Return ResourceManager.GetString("RequiredPersonIsActive", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property RequiredPhotoResize() As String
            Get
                Return ResourceManager.GetString("RequiredPhotoResize", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property RequiredPort() As String
            Get
                Return ResourceManager.GetString("RequiredPort", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property RequiredPresent3Mode() As String
            Get
                Return ResourceManager.GetString("RequiredPresent3Mode", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property RequiredRTE() As String
            Get
                Return ResourceManager.GetString("RequiredRTE", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property RequiredReason() As String
            Get
                Return ResourceManager.GetString("RequiredReason", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property RequiredRecurrenceMode() As String
            Get
                Return ResourceManager.GetString("RequiredRecurrenceMode", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property RequiredRelayUnlockTime() As String
            Get
                Return ResourceManager.GetString("RequiredRelayUnlockTime", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property RequiredReportFormat() As String
            Get
                Return ResourceManager.GetString("RequiredReportFormat", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property RequiredSecurityLevel() As String
            Get
                Return ResourceManager.GetString("RequiredSecurityLevel", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property RequiredSendPicture() As String
            Get
                Return ResourceManager.GetString("RequiredSendPicture", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property RequiredShuntOnly() As String
            Get
                Return ResourceManager.GetString("RequiredShuntOnly", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property RequiredShuntTimer() As String
            Get
                Return ResourceManager.GetString("RequiredShuntTimer", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property RequiredSound() As String
            Get
                Return ResourceManager.GetString("RequiredSound", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property RequiredSurname() As String
            Get
                Return ResourceManager.GetString("RequiredSurname", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property RequiredTamperCount() As String
            Get
                Return ResourceManager.GetString("RequiredTamperCount", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property RequiredTelephoneSelectionTime() As String
            Get
                Return ResourceManager.GetString("RequiredTelephoneSelectionTime", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property RequiredTimeZone() As String
            Get
                Return ResourceManager.GetString("RequiredTimeZone", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property RequiredTimeZoneMode() As String
            Get
                Return ResourceManager.GetString("RequiredTimeZoneMode", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property RequiredTimer() As String
            Get
                Return ResourceManager.GetString("RequiredTimer", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property RequiredTransactionSettingsActive() As String
            Get
                Return ResourceManager.GetString("RequiredTransactionSettingsActive", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property RequiredUnlockTime() As String
            Get
                Return ResourceManager.GetString("RequiredUnlockTime", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property RequiredUseNonDefault() As String
            Get
                Return ResourceManager.GetString("RequiredUseNonDefault", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property RequiredUserName() As String
            Get
                Return ResourceManager.GetString("RequiredUserName", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property RequiredVideoDevice() As String
            Get
                Return ResourceManager.GetString("RequiredVideoDevice", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property RequiredWidth() As String
            Get
                Return ResourceManager.GetString("RequiredWidth", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property RequiredWireless() As String
            Get
                Return ResourceManager.GetString("RequiredWireless", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property ReverseNetworkIPAddress() As String
            Get
                Return ResourceManager.GetString("ReverseNetworkIPAddress", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property SelectValidDelay() As String
            Get
                Return ResourceManager.GetString("SelectValidDelay", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property TextColor() As String
            Get
                Return ResourceManager.GetString("TextColor", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Public Shared ReadOnly Property TypeDate() As String
            Get
                Return ResourceManager.GetString("TypeDate", resourceCulture)
            End Get
        End Property
    End Class
End Namespace
