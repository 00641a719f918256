' Holds the application-wide settings as a wrapper over one DataRow. Each column is exposed as a
' property that validates the new value, records the old one in the property history and raises
' change notification. Save validates, runs a database transaction that writes the row and any
' dependent bulk updates, commits, then accepts changes and reloads; a timer started in the
' constructor reloads the row periodically while keeping local edits. Lazily cached flags report
' whether certain door groups and panels exist. The rest manages an RSA key and an ECDSA
' certificate hierarchy: a root and end-entity certificates stored in the database as public bytes
' plus private key blobs, rebuilt into CNG keys to sign, export or import into the Windows
' certificate store.
#Region " Imports "

Imports System.ComponentModel
Imports System.ComponentModel.DataAnnotations
Imports System.Data.Common
Imports System.Data.SqlClient
Imports System.Reflection
Imports System.Security.Cryptography
Imports System.Security.Cryptography.X509Certificates
Imports System.Security.Principal
Imports System.Threading.Tasks
Imports System.Timers
Imports Valvivio.Cryptography
Imports Valvivio.DAL
Imports Valvivio.Enums
Imports Valvivio.HelperClasses

#End Region

''' <summary>
''' Members used here but not declared here, such as _row, _propertyHistory, OnPropertyChanged,
''' PreSave, IsNew and OriginalRowVersion, come from UniqueBase.
''' </summary>
Public Class AppSettings
    Inherits UniqueBase

#Region " Fields "

    ''' <summary>
    ''' Highest row version in the settings table, read just before Refresh repopulates;
    ''' CheckForChanges compares the reloaded row's original version against it.
    ''' </summary>
    Private _maxRowVersion As Long
    ''' <summary>
    ''' Built on first access of RefreshTimer and started by the constructor; its Elapsed handler
    ''' reloads the settings.
    ''' </summary>
    Private _refreshTimer As Timer
    ''' <summary>
    ''' System transaction written by the last Save(transaction). It is kept until AcceptChanges or
    ''' RejectChanges finishes it, and is disposed if another save runs first.
    ''' </summary>
    Private _savedSystemTransaction As SystemTransaction = Nothing
    ''' <summary>
    ''' Last value assigned through ComplexPasswordsEnabled; it gates that setter, and while True,
    ''' Save(transaction) forces users to change passwords.
    ''' </summary>
    Private _complexPasswordsWereEnabled As Boolean = False
    ''' <summary>
    ''' Last value assigned through SymelorIntegratedMode; it gates that setter the same way.
    ''' </summary>
    Private _symelorIntegratedModeWasEnabled As Boolean = False
    ''' <summary>
    ''' Set by every LargeCardMode assignment and cleared on accept or reject; Save(transaction)
    ''' switches card mode in the database only while it is set.
    ''' </summary>
    Private _cardModeChanged As Boolean = False
    ''' <summary>
    ''' Set by every EnforcePeopleSiteEnrollment assignment and cleared on accept or reject; exposed
    ''' through EnforcePersonSiteEnrollmentChanged and read by Save(transaction).
    ''' </summary>
    Private _enforcePersonSiteEnrollmentChanged As Boolean = False
    ''' <summary>
    ''' Cached results of the door group and panel queries. Each is Nothing until first read, then
    ''' changes only through the matching Check...Visibility method.
    ''' </summary>
    Private _ePlexVisible As Nullable(Of Boolean)
    Private _koneVisible As Nullable(Of Boolean)
    Private _bestVisible As Nullable(Of Boolean)

    ''' <summary>
    ''' Both identifiers are built lazily over the same row, and only when its table has the
    ''' CMACEnabled column.
    ''' </summary>
    Private _customSiteIdentifier As CustomSiteUniqueIdentifier
    Private _customPersonIdentifier As CustomPersonUniqueIdentifier

    ' RSA and X.509 members
    Private _rsaKeyData As Byte()
    ''' <summary>
    ''' Cached answer of RSAKeyExists; the RSAKeyData setter refreshes it after each write attempt.
    ''' </summary>
    Private _rsaKeyExists As Nullable(Of Boolean)
    ''' <summary>
    ''' Loaded on the first read of RootCertificate that finds data, then kept for the object's
    ''' lifetime.
    ''' </summary>
    Private _rootCertificate As X509Certificate2
    ''' <summary>
    ''' Last collection built by Certificates. It stays Nothing until that property is read, so
    ''' CreateEndEntityCertificate adds to it only after the list has been loaded.
    ''' </summary>
    Private _certificates As MTObservableCollection(Of X509Certificate2) = Nothing
    ''' <summary>
    ''' Each context is bound to this object and one property name, so Validator.ValidateProperty
    ''' checks the attributes declared on that property from inside its setter.
    ''' </summary>
    Private AutoGeneratePINValidationContext As New ValidationContext(Me) With {.MemberName = "AutoGeneratePIN"}
    Private CorporateIDValidationContext As New ValidationContext(Me) With {.MemberName = "CorporateID"}
    Private MiddleNameEnabledValidationContext As New ValidationContext(Me) With {.MemberName = "MiddleNameEnabled"}
    Private SecurityLevelsEnabledValidationContext As New ValidationContext(Me) With {.MemberName = "SecurityLevelsEnabled"}
    Private RefreshTimeValidationContext As New ValidationContext(Me) With {.MemberName = "RefreshTime"}
    Private LoggingLevelValidationContext As New ValidationContext(Me) With {.MemberName = "LoggingLevel"}
    Private AllowedLoginAttemptsValidationContext As New ValidationContext(Me) With {.MemberName = "AllowedLoginAttempts"}
    Private IntrusionDelayValidationContext As New ValidationContext(Me) With {.MemberName = "IntrusionDelay"}

    Private ReducePhotosOverSizeValidationContext As New ValidationContext(Me) With {.MemberName = "ReducePhotosOverSize"}
    Private ReducePhotosToSizeValidationContext As New ValidationContext(Me) With {.MemberName = "ReducePhotosToSize"}
    Private EnforcePeopleSiteEnrollmentValidationContext As New ValidationContext(Me) With {.MemberName = "EnforcePeopleSiteEnrollment"}
    Private SeparateReportBySurnameValidationContext As New ValidationContext(Me) With {.MemberName = "SeparateReportBySurname"}
    Private TransactionReportTimeFormatValidationContext As New ValidationContext(Me) With {.MemberName = "TransactionReportTimeFormat"}

    ''' <summary>
    ''' Shared instances, so each change notification reuses one event-args object per property name
    ''' instead of allocating a new one.
    ''' </summary>
    Protected Shared ReadOnly AutoGeneratePINEventArgs As New PropertyChangedEventArgs("AutoGeneratePIN")
    Protected Shared ReadOnly CorporateIDEventArgs As New PropertyChangedEventArgs("CorporateID")
    Protected Shared ReadOnly MiddleNameEnabledEventArgs As New PropertyChangedEventArgs("MiddleNameEnabled")
    Protected Shared ReadOnly SecurityLevelsEnabledEventArgs As New PropertyChangedEventArgs("SecurityLevelsEnabled")
    Protected Shared ReadOnly RefreshTimeEventArgs As New PropertyChangedEventArgs("RefreshTime")
    Protected Shared ReadOnly AllowedLoginAttemptsEventArgs As New PropertyChangedEventArgs("AllowedLoginAttempts")
    Protected Shared ReadOnly IntrusionDelayEventArgs As New PropertyChangedEventArgs("IntrusionDelay")
    Protected Shared ReadOnly LoggingLevelEventArgs As New PropertyChangedEventArgs("LoggingLevel")
    Protected Shared ReadOnly PasswordExpirationEventArgs As New PropertyChangedEventArgs("PasswordExpiration")
    Protected Shared ReadOnly ComplexPasswordsEnabledEventArgs As New PropertyChangedEventArgs("ComplexPasswordsEnabled")
    Protected Shared ReadOnly AutoClearDaysEventArgs As New PropertyChangedEventArgs("AutoClearDays")
    Protected Shared ReadOnly AutoClearAllEventArgs As New PropertyChangedEventArgs("AutoClearAll")
    Protected Shared ReadOnly SymelorIntegratedModeEventArgs As New PropertyChangedEventArgs("SymelorIntegratedMode")
    Protected Shared ReadOnly ReducePhotosOverSizeEventArgs As New PropertyChangedEventArgs("ReducePhotosOverSize")
    Protected Shared ReadOnly ReducePhotosToSizeEventArgs As New PropertyChangedEventArgs("ReducePhotosToSize")
    Protected Shared ReadOnly AutoDeleteOnExpiryEventArgs As New PropertyChangedEventArgs("AutoDeleteOnExpiry")
    Protected Shared ReadOnly LargeCardModeEventArgs As New PropertyChangedEventArgs("LargeCardMode")
    Protected Shared ReadOnly EnforcePeopleSiteEnrollmentEventArgs As New PropertyChangedEventArgs("EnforcePeopleSiteEnrollment")
    Protected Shared ReadOnly EPlexVisibleEventArgs As New PropertyChangedEventArgs("EPlexVisible")
    Protected Shared ReadOnly BestVisibleEventArgs As New PropertyChangedEventArgs("BestVisible")
    Protected Shared ReadOnly KONEVisibleEventArgs As New PropertyChangedEventArgs("KONEVisible")
    Protected Shared ReadOnly AutoLogoutTimeEventArgs As New PropertyChangedEventArgs("AutoLogoutTime")
    Protected Shared ReadOnly SeparateReportBySurnameEventArgs As New PropertyChangedEventArgs("SeparateReportBySurname")
    Protected Shared ReadOnly TransactionReportTimeFormatEventArgs As New PropertyChangedEventArgs("TransactionReportTimeFormat")
    Protected Shared ReadOnly ExtendedPINEventArgs As New PropertyChangedEventArgs("ExtendedPin")
    Protected Shared ReadOnly BypassPasswordResetRequirementEventArgs As New PropertyChangedEventArgs("BypassPasswordResetRequirement")

#End Region

#Region " Properties "

    ''' <summary>
    ''' Interval is RefreshTime minutes in milliseconds: RefreshTime 5 gives 5 * 60 * 1000 = 300000
    ''' ms, and the allowed maximum of 60 gives 3600000 ms. The value is read from the row, so the
    ''' row must be loaded before first access.
    ''' </summary>
    Private ReadOnly Property RefreshTimer() As Timer
        Get
            If _refreshTimer Is Nothing Then
                _refreshTimer = New Timer(RefreshTime * 60 * 1000)

                ' With no synchronizing object, Elapsed fires on a thread-pool thread, so
                ' AutoRefresh runs off the caller's thread.
                AddHandler _refreshTimer.Elapsed, AddressOf AutoRefresh
            End If

            Return _refreshTimer
        End Get
    End Property

    ''' <summary>
    ''' The setter throws when the row already holds True but no True has been assigned through this
    ''' property on this object. So a row loaded with the option on cannot be changed, while one
    ''' switched on here can still be switched back before saving.
    ''' </summary>
    Public Property ComplexPasswordsEnabled() As Boolean
        Get
            Return _row("ComplexPasswordsEnabled")
        End Get
        Set
            ' never disalbed complex passwords once they are on
            If _complexPasswordsWereEnabled = False AndAlso _row("ComplexPasswordsEnabled") = True Then
                Throw New ValidationException(Utils.GetDataValidationResource("ComplexPasswordAlreadyEnabled"))
            End If

            ' The previous value is recorded before the write, so the property history can
            ' describe the change in the system transaction that Save(transaction) creates.
            _propertyHistory.Add("ComplexPasswordsEnabled", ComplexPasswordsEnabled, Me, False)
            _row("ComplexPasswordsEnabled") = Value
            ' Remembering the assigned value both reopens the setter for this object and tells
            ' Save(transaction) whether to force password changes.
            _complexPasswordsWereEnabled = Value
            OnPropertyChanged(ComplexPasswordsEnabledEventArgs)
        End Set
    End Property

    ''' <summary>
    ''' Stored in the PasswordExpirationDays column. For example, 45 fails the check and throws
    ''' ValidationException before anything is recorded, while 0 is accepted.
    ''' </summary>
    Public Property PasswordExpiration() As Integer
        Get
            Return _row("PasswordExpirationDays")
        End Get
        Set
            ' Value can be 0, 30, 60, 90
            If Value <> 0 And Value <> 60 And Value <> 30 And Value <> 90 Then
                Throw New ValidationException(Utils.GetDataValidationResource("SpecifyExpiry"))
            End If

            _propertyHistory.Add("PasswordExpiration", PasswordExpiration, Me, False)
            _row("PasswordExpirationDays") = Value
            OnPropertyChanged(PasswordExpirationEventArgs)
        End Set
    End Property

    ''' <summary>
    ''' EnumDataType rejects any value not defined in LoggingLevel, such as an integer cast to the
    ''' enum that matches no member.
    ''' </summary>
    <EnumDataType(GetType(LoggingLevel), ErrorMessageResourceName:="RequiredLoggingLevel", ErrorMessageResourceType:=GetType(My.Resources.DataValidation))>
    Public Property LoggingLevel() As LoggingLevel
        Get
            Return _row("LoggingLevel")
        End Get
        Set
            ' Validation runs first, so a rejected value leaves both the row and the property
            ' history unchanged.
            Validator.ValidateProperty(Value, LoggingLevelValidationContext)

            _propertyHistory.Add("LoggingLevel", LoggingLevel, Me, False)
            _row("LoggingLevel") = Value
            OnPropertyChanged(LoggingLevelEventArgs)
        End Set
    End Property

    ''' <summary>
    ''' Also forced to True, through this setter, when SymelorIntegratedMode is switched on.
    ''' </summary>
    Public Property AutoGeneratePIN() As Boolean
        Get
            Return _row("AutoGeneratePIN")
        End Get
        Set
            _propertyHistory.Add("AutoGeneratePIN", AutoGeneratePIN, Me, False)
            _row("AutoGeneratePIN") = Value
            OnPropertyChanged(AutoGeneratePINEventArgs)
        End Set
    End Property

    ''' <summary>
    ''' StringLength caps the text at 6 characters, checked by ValidateProperty before the hex check
    ''' below.
    ''' </summary>
    <StringLength(6, ErrorMessageResourceName:="LengthCorporateID", ErrorMessageResourceType:=GetType(My.Resources.DataValidation))>
    Public Property CorporateID() As String
        Get
            Return _row("CorporateID").ToString()
        End Get
        Set
            Validator.ValidateProperty(Value, CorporateIDValidationContext)

            Dim intVal As Integer

            ' An empty string skips the check; otherwise the text must parse as hexadecimal.
            ' "1a2b" parses and is stored as "1A2B", while "G1" throws ArgumentException. Six hex
            ' digits at most (FFFFFF) always fit in an Integer.
            If Value <> String.Empty AndAlso Not Integer.TryParse(Value, System.Globalization.NumberStyles.AllowHexSpecifier,
                                                                  System.Globalization.NumberFormatInfo.CurrentInfo, intVal) Then
                Throw New ArgumentException(Utils.GetResource("InvalidCorporateID"))
            End If

            ' Upper-casing before storing means values differing only in letter case are saved the
            ' same way.
            Value = Value.ToUpper()
            _propertyHistory.Add("CorporateID", CorporateID, Me, False)
            _row("CorporateID") = Value
            OnPropertyChanged(CorporateIDEventArgs)
        End Set
    End Property

    Public Property MiddleNameEnabled() As Boolean
        Get
            Return _row("MiddleNameEnabled")
        End Get
        Set
            _propertyHistory.Add("MiddleNameEnabled", MiddleNameEnabled, Me, False)
            _row("MiddleNameEnabled") = Value
            OnPropertyChanged(MiddleNameEnabledEventArgs)
        End Set
    End Property

    ''' <summary>
    ''' Read-only here; the DuplicatePINS column is never written by this class.
    ''' </summary>
    Public ReadOnly Property DuplicatePINSEnabled() As Boolean
        Get
            Return _row("DuplicatePINS")
        End Get
    End Property

    Public Property SecurityLevelsEnabled() As Boolean
        Get
            Return _row("SecurityLevelsEnabled")
        End Get
        Set
            _propertyHistory.Add("SecurityLevelsEnabled", SecurityLevelsEnabled, Me, False)
            _row("SecurityLevelsEnabled") = Value
            OnPropertyChanged(SecurityLevelsEnabledEventArgs)
        End Set
    End Property

    ''' <summary>
    ''' Range rejects anything outside 5 to 60, for example 4 or 61, with the RefreshTime resource
    ''' message.
    ''' </summary>
    <Required(ErrorMessageResourceName:="RefreshTime", ErrorMessageResourceType:=GetType(My.Resources.DataValidation))>
    <Range(5, 60, ErrorMessageResourceName:="RefreshTime", ErrorMessageResourceType:=GetType(My.Resources.DataValidation))>
    Public Property RefreshTime() As Integer
        Get
            Return _row("RefreshTime")
        End Get
        Set
            ' The setter does not touch the refresh timer; the interval already in use is not
            ' changed here.
            Validator.ValidateProperty(Value, RefreshTimeValidationContext)

            _propertyHistory.Add("RefreshTime", RefreshTime, Me, False)
            _row("RefreshTime") = Value
            OnPropertyChanged(RefreshTimeEventArgs)
        End Set
    End Property

    ''' <summary>
    ''' Range allows 3 to 10 attempts, so 2 or 11 throws ValidationException from ValidateProperty.
    ''' </summary>
    <Range(3, 10, ErrorMessageResourceName:="RangeAllowedLoginAttempts", ErrorMessageResourceType:=GetType(My.Resources.DataValidation))>
    Public Property AllowedLoginAttempts() As Integer
        Get
            Return _row("AllowedLoginAttempts")
        End Get
        Set
            Validator.ValidateProperty(Value, AllowedLoginAttemptsValidationContext)

            _propertyHistory.Add("AllowedLoginAttempts", AllowedLoginAttempts, Me, False)
            _row("AllowedLoginAttempts") = Value
            OnPropertyChanged(AllowedLoginAttemptsEventArgs)
        End Set
    End Property

    ''' <summary>
    ''' Backed by the DSCDelay column; EnumDataType rejects values not defined in IntrusionDelay.
    ''' </summary>
    <EnumDataType(GetType(IntrusionDelay), ErrorMessageResourceName:="RequiredIntrusionDelay", ErrorMessageResourceType:=GetType(My.Resources.DataValidation))>
    Public Property IntrusionDelay() As IntrusionDelay
        Get
            Return _row("DSCDelay")
        End Get
        Set
            Validator.ValidateProperty(Value, IntrusionDelayValidationContext)

            _propertyHistory.Add("IntrusionDelay", IntrusionDelay, Me, False)
            _row("DSCDelay") = Value
            OnPropertyChanged(IntrusionDelayEventArgs)
        End Set
    End Property

    ''' <summary>
    ''' Traced against the check: 0 passes, 1 and 8 throw ValidationException, and 2 through 7 pass.
    ''' The same values are offered by AutoClearDaysList.
    ''' </summary>
    Public Property AutoClearDays() As Integer
        Get
            Return _row("AutoClearDays")
        End Get
        Set
            ' value must be 0 or between 2 and 7
            If Value <> 0 And Not (Value >= 2 And Value <= 7) Then
                Throw New ValidationException(Utils.GetDataValidationResource("ProvideValidAutoClearAlarmsNumberOfDays"))
            End If

            _propertyHistory.Add("AutoClearDays", AutoClearDays, Me, False)
            _row("AutoClearDays") = Value

            ' Cleared through its setter rather than the row, so the reset is recorded in the
            ' history and raises its own change event before AutoClearDays does.
            If Value = 0 Then
                AutoClearAll = False ' this row can only be set if autoClearDays has value.
            End If

            OnPropertyChanged(AutoClearDaysEventArgs)
        End Set
    End Property

    ''' <summary>
    ''' The values AutoClearDays accepts, each as Value and the text shown for it (Display): 0 is
    ''' off, shown as the Disabled text; 2 to 7 are days.
    ''' </summary>
    Public ReadOnly Property AutoClearDaysList As IEnumerable
        Get
            Return {0, 2, 3, 4, 5, 6, 7}.Select(Function(days) New With {Key .Value = days, Key .Display = If(days = 0, Utils.GetEnumResource(DateRange.Disabled), days.ToString())}).ToList()
        End Get
    End Property

    Public Property AutoClearAll() As Boolean
        Get
            Return _row("AutoClearAll")
        End Get
        Set
            _propertyHistory.Add("AutoClearAll", AutoClearAll, Me, False)
            _row("AutoClearAll") = Value
            OnPropertyChanged(AutoClearAllEventArgs)
        End Set
    End Property

    ''' <summary>
    ''' Backed by the SymelorMode column. The setter throws under the same rule as
    ''' ComplexPasswordsEnabled, using its own flag.
    ''' </summary>
    Public Property SymelorIntegratedMode() As Boolean
        Get
            Return _row("SymelorMode")
        End Get
        Set
            ' never disalbed Symelor Integrated mode once they are on
            If _symelorIntegratedModeWasEnabled = False AndAlso _row("SymelorMode") = True Then
                Throw New ValidationException(Utils.GetDataValidationResource("SymelorIntegratedModeAlreadyEnabled"))
            End If

            ' No property history is recorded for this setting, so this change by itself produces
            ' no entry in the system transaction.
            _row("SymelorMode") = Value
            _symelorIntegratedModeWasEnabled = Value

            ' Switching on also assigns AutoDeleteOnExpiry and AutoGeneratePIN through their
            ' setters, so those two changes are recorded and notified. Switching off leaves them
            ' as they are.
            If Value Then
                Me.AutoDeleteOnExpiry = AutoDeleteOnExpiryType.DeletePerson
                Me.AutoGeneratePIN = True
            End If

            OnPropertyChanged(SymelorIntegratedModeEventArgs)
        End Set
    End Property

    ''' <summary>
    ''' No property history is recorded here. The flag is set even when the value is unchanged, so
    ''' Save(transaction) still runs the card-mode switch.
    ''' </summary>
    Public Property LargeCardMode() As Boolean
        Get
            Return _row("LargeCardMode")
        End Get
        Set
            _row("LargeCardMode") = Value
            _cardModeChanged = True

            OnPropertyChanged(LargeCardModeEventArgs)
        End Set
    End Property

    Public Property AutoDeleteOnExpiry() As AutoDeleteOnExpiryType
        Get
            Return _row("AutoDeleteOnExpiry")
        End Get
        Set
            _propertyHistory.Add("AutoDeleteOnExpiry", AutoDeleteOnExpiry, Me, False)
            _row("AutoDeleteOnExpiry") = Value
            OnPropertyChanged(AutoDeleteOnExpiryEventArgs)
        End Set
    End Property

    ''' <summary>
    ''' The over-size and to-size values are validated separately here; Validate then checks them
    ''' against each other.
    ''' </summary>
    <EnumDataType(GetType(ReducePhotos), ErrorMessageResourceName:="RequiredPhotoResize", ErrorMessageResourceType:=GetType(My.Resources.DataValidation))>
    Public Property ReducePhotosOverSize() As ReducePhotos
        Get
            Return _row("ReducePhotosOverSize")
        End Get
        Set
            Validator.ValidateProperty(Value, ReducePhotosOverSizeValidationContext)

            _propertyHistory.Add("ReducePhotosOverSize", ReducePhotosOverSize, Me, False)
            _row("ReducePhotosOverSize") = Value
            OnPropertyChanged(ReducePhotosOverSizeEventArgs)
        End Set
    End Property

    <EnumDataType(GetType(ReducePhotos), ErrorMessageResourceName:="RequiredPhotoResize", ErrorMessageResourceType:=GetType(My.Resources.DataValidation))>
    Public Property ReducePhotosToSize() As ReducePhotos
        Get
            Return _row("ReducePhotosToSize")
        End Get
        Set
            Validator.ValidateProperty(Value, ReducePhotosToSizeValidationContext)

            _propertyHistory.Add("ReducePhotosToSize", ReducePhotosToSize, Me, False)
            _row("ReducePhotosToSize") = Value
            OnPropertyChanged(ReducePhotosToSizeEventArgs)
        End Set
    End Property

    Public Property EnforcePeopleSiteEnrollment() As Boolean
        Get
            Return _row("EnforcePeopleSiteEnrollment")
        End Get
        Set
            ' No validation attributes are declared on this property, so this call accepts any
            ' Boolean.
            Validator.ValidateProperty(Value, EnforcePeopleSiteEnrollmentValidationContext)

            _propertyHistory.Add("EnforcePeopleSiteEnrollment", EnforcePeopleSiteEnrollment, Me, False)
            _row("EnforcePeopleSiteEnrollment") = Value
            ' Set on every assignment, even to the same value. After any assignment, a save with
            ' True deletes people not in a site, even if it was already True.
            _enforcePersonSiteEnrollmentChanged = True
            OnPropertyChanged(EnforcePeopleSiteEnrollmentEventArgs)
        End Set
    End Property

    Public ReadOnly Property EnforcePersonSiteEnrollmentChanged As Boolean
        Get
            Return _enforcePersonSiteEnrollmentChanged
        End Get
    End Property

    ''' <summary>
    ''' Returns Nothing on every call when the table lacks the CMACEnabled column; otherwise the
    ''' same instance each time.
    ''' </summary>
    Public ReadOnly Property CustomSiteIdentifier As CustomSiteUniqueIdentifier
        Get
            If _customSiteIdentifier Is Nothing AndAlso _row.Table.Columns.Contains("CMACEnabled") Then
                _customSiteIdentifier = New CustomSiteUniqueIdentifier(_row)
            End If
            Return _customSiteIdentifier
        End Get
    End Property

    Public ReadOnly Property CustomPersonIdentifier As CustomPersonUniqueIdentifier
        Get
            If _customPersonIdentifier Is Nothing AndAlso _row.Table.Columns.Contains("CMACEnabled") Then
                _customPersonIdentifier = New CustomPersonUniqueIdentifier(_row)
            End If
            Return _customPersonIdentifier
        End Get
    End Property

    ''' <summary>
    ''' The getter returns False when there is no row, the CMACEnabled column is absent or the value
    ''' is DBNull. SiteNotesEnabled and ForcedWorkingSites follow the same pattern on their own
    ''' columns.
    ''' </summary>
    Public Property CMACFeaturesEnabled() As Boolean
        Get
            Return If(_row Is Nothing OrElse Not _row.Table.Columns.Contains("CMACEnabled"),
                      False,
                      If(IsDBNull(_row("CMACEnabled")), False, _row("CMACEnabled")))
        End Get
        Set
            _propertyHistory.Add("CMACFeaturesEnabled", CMACFeaturesEnabled, Me, False)
            _row("CMACEnabled") = Value
            OnPropertyChanged(New PropertyChangedEventArgs("CMACFeaturesEnabled"))
        End Set
    End Property

    Public Property SiteNotesEnabled() As Boolean
        Get
            Return If(_row Is Nothing OrElse Not _row.Table.Columns.Contains("CMACSiteNotesEnabled"),
                      False,
                      If(IsDBNull(_row("CMACSiteNotesEnabled")), False, _row("CMACSiteNotesEnabled")))
        End Get
        Set
            _propertyHistory.Add("SiteNotesEnabled", SiteNotesEnabled, Me, False)
            _row("CMACSiteNotesEnabled") = Value
            OnPropertyChanged(New PropertyChangedEventArgs("SiteNotesEnabled"))
        End Set
    End Property

    Public Property ForcedWorkingSites() As Boolean
        Get
            Return If(_row Is Nothing OrElse Not _row.Table.Columns.Contains("CMACForcedWorkingSites"),
                      False,
                      If(IsDBNull(_row("CMACForcedWorkingSites")), False, _row("CMACForcedWorkingSites")))
        End Get
        Set
            _propertyHistory.Add("ForcedWorkingSites", ForcedWorkingSites, Me, False)
            _row("CMACForcedWorkingSites") = Value
            OnPropertyChanged(New PropertyChangedEventArgs("ForcedWorkingSites"))
        End Set
    End Property

    ''' <summary>
    ''' Only RefreshTime gets its error text built here; every other name goes to the base
    ''' implementation. An empty string means no error.
    ''' </summary>
    Public Overrides ReadOnly Property Item(propertyName As String) As String
        Get
            Dim result As String = String.Empty

            Select Case propertyName
                Case "RefreshTime"
                    Dim validationErrors As New List(Of ValidationResult)
                    Dim vc As New ValidationContext(Me, Nothing, Nothing)

                    vc.MemberName = propertyName

                    ' A fresh context is built on each call, and an ArgumentException from
                    ' validation is swallowed, so no errors means an empty result.
                    Try
                        ' Validate the property
                        Validator.TryValidateProperty(RefreshTime, vc, validationErrors)
                    Catch ex As ArgumentException
                        ' Do nothing as the error only happens when the sub error is asked for 
                    End Try

                    ' Several messages are joined with line breaks, so each one appears on its own
                    ' line.
                    If validationErrors.Count > 0 Then
                        Dim stringBuilder As New Text.StringBuilder

                        For Each validationResult As ValidationResult In validationErrors
                            stringBuilder.AppendLine(validationResult.ErrorMessage)
                        Next

                        result = stringBuilder.ToString()
                    End If

                Case Else
                    result = MyBase.Item(propertyName)

            End Select

            Return result
        End Get
    End Property

    ''' <summary>
    ''' Any row state other than Unchanged counts, so Added, Modified, Deleted and Detached rows all
    ''' report True.
    ''' </summary>
    Public Overrides ReadOnly Property WasModified As Boolean
        Get
            Return _row.RowState <> DataRowState.Unchanged
        End Get
    End Property

    ''' <summary>
    ''' The first read queries the database and caches the result; later reads return the cache
    ''' until CheckEplexVisibility updates it. BestVisible and KONEVisible work the same way.
    ''' </summary>
    Public ReadOnly Property EPlexVisible As Boolean
        Get
            If Not _ePlexVisible.HasValue Then
                _ePlexVisible = DAL.DoorGroup.HasDoorGroups()
            End If

            Return _ePlexVisible.Value
        End Get
    End Property

    Public ReadOnly Property BestVisible As Boolean
        Get
            If Not _bestVisible.HasValue Then
                _bestVisible = DAL.BestDoorGroup.HasBestDoorGroups()
            End If

            Return _bestVisible.Value
        End Get
    End Property

    Public ReadOnly Property KONEVisible As Boolean
        Get
            If Not _koneVisible.HasValue Then
                _koneVisible = DAL.ECU.HasKONEPanel()
            End If

            Return _koneVisible.Value
        End Get
    End Property

    ''' <summary>
    ''' The getter returns 0 when the table lacks the AutoLogoutTime column. Negative values throw,
    ''' and 0 is accepted.
    ''' </summary>
    Public Property AutoLogoutTime() As Integer
        Get
            Return If(_row.Table.Columns.Contains("AutoLogoutTime"), _row("AutoLogoutTime"), 0)
        End Get
        Set
            If Value < 0 Then
                Throw New ValidationException(Utils.GetDataValidationResource("AutoLogoutTimeRange"))
            End If

            _propertyHistory.Add("AutoLogoutTime", AutoLogoutTime, Me, False)
            _row("AutoLogoutTime") = Value
            OnPropertyChanged(AutoLogoutTimeEventArgs)
        End Set
    End Property

    ''' <summary>
    ''' The getter returns False when there is no row, the column is missing or the value is DBNull.
    ''' </summary>
    Public Property ExtendedPin As Boolean
        Get
            Return If(_row Is Nothing OrElse Not _row.Table.Columns.Contains("ExtendedPin"),
                      False,
                      If(IsDBNull(_row("ExtendedPin")), False, _row("ExtendedPin")))
        End Get
        Set
            ' While SymelorIntegratedMode is on, ExtendedPin can only be set to True. The
            ' change event is raised before throwing so a bound control re-reads the stored
            ' value instead of showing the rejected one.
            If SymelorIntegratedMode = False OrElse (Value = True AndAlso SymelorIntegratedMode = True) Then
                _propertyHistory.Add("ExtendedPin", ExtendedPin, Me, False)
                _row("ExtendedPin") = Value
                OnPropertyChanged(ExtendedPINEventArgs)
            Else
                OnPropertyChanged(ExtendedPINEventArgs)
                Throw New ValidationException(Utils.GetDataValidationResource("CannotDisableExtendedPINSymelorMode"))
            End If
        End Set
    End Property

    Public Property SeparateReportBySurname() As Boolean
        Get
            Return _row("SeparateReportBySurname")
        End Get
        Set
            _propertyHistory.Add("SeparateReportBySurname", SeparateReportBySurname, Me, False)
            _row("SeparateReportBySurname") = Value
            OnPropertyChanged(SeparateReportBySurnameEventArgs)
        End Set
    End Property

    Public Property TransactionReportTimeFormat() As Boolean
        Get
            Return _row("TransactionReportTimeFormat")
        End Get
        Set
            _propertyHistory.Add("TransactionReportTimeFormat", TransactionReportTimeFormat, Me, False)
            _row("TransactionReportTimeFormat") = Value
            OnPropertyChanged(TransactionReportTimeFormatEventArgs)
        End Set
    End Property

    ''' <summary>
    ''' The getter returns False when there is no row, the column is missing or the value is DBNull.
    ''' </summary>
    Public Property BypassPasswordResetRequirement As Boolean
        Get
            Return If(_row Is Nothing OrElse Not _row.Table.Columns.Contains("BypassPasswordResetRequirement"),
                      False,
                      If(IsDBNull(_row("BypassPasswordResetRequirement")), False, _row("BypassPasswordResetRequirement")))
        End Get
        Set
            _propertyHistory.Add("BypassPasswordResetRequirement", BypassPasswordResetRequirement, Me, False)
            _row("BypassPasswordResetRequirement") = Value
            OnPropertyChanged(BypassPasswordResetRequirementEventArgs)
        End Set
    End Property

#End Region

#Region " Constructors "

    ''' <summary>
    ''' Starting the timer reads RefreshTime from the row, so the base constructor must have
    ''' attached the row first.
    ''' </summary>
    Protected Friend Sub New(row As DataRow)
        MyBase.New(row)
        RefreshTimer.Start()
    End Sub

#End Region

#Region " Methods "

    ''' <summary>
    ''' The full save flow: prepare, validate, write inside one database transaction, then accept
    ''' and reload. Validation failures throw ValvivioValidationException before any connection is
    ''' opened.
    ''' </summary>
    Public Sub Save()
        PreSave()

        Dim lValErrors As New List(Of ValvivioValidationError)
        If Not Validate(lValErrors) Then
            Throw New ValvivioValidationException(lValErrors)
        End If

        Dim saveCompleted As Boolean = False

        ' When the database is marked unreachable, nothing is written, no error is raised and the
        ' row keeps its pending changes.
        If DatabaseState.CanConnect Then

            Try
                Using connection As DbConnection = DAL.Common.GetNewConnection()
                    connection.Open()

                    Using transaction As DbTransaction = connection.BeginTransaction

                        Try
                            ' All row and dependent writes share this transaction, so a failure in
                            ' any of them rolls back the whole save.
                            Save(transaction)

                            transaction.Commit()
                            saveCompleted = True

                        Catch ex1 As DBConcurrencyException
                            ' someone has modified a record already
                            transaction.Rollback()
                            ' A concurrency failure is rolled back and rethrown as
                            ' ValvivioConcurrencyException, without logging.
                            Throw New ValvivioConcurrencyException
                        Catch ex As Exception
                            ErrorManagement.LogError(String.Format("{1}{0}{2}{0}", Environment.NewLine, ex.ToString(), ex.StackTrace))
                            transaction.Rollback()
                            ' Other failures are logged and rolled back, then rethrown with a
                            ' localized message that wraps the original.
                            Throw New Exception(Utils.GetResource("ErrorEncounteredSaving"), ex)
                        End Try
                    End Using
                End Using

            Catch ex2 As SqlException
                ErrorManagement.LogError(ex2.ToString())

                ' A SqlException, for example while opening the connection, is logged and marks
                ' the database unreachable. The method then returns without throwing, so later
                ' Save and Refresh calls skip the database.
                DatabaseState.CanConnect = False
                Return
            End Try
        End If

        If saveCompleted Then

            ' Accepting runs only after commit; it also finishes the saved system transaction.
            ' Refresh then reloads so the row carries its new version.
            AcceptChanges()

            'to get the correct row version used below
            Refresh()

        End If
    End Sub

    ''' <summary>
    ''' Marks the row as unchanged through the DAL, clears the change flags and history, and accepts
    ''' the system transaction from the last Save(transaction).
    ''' </summary>
    Friend Sub AcceptChanges()
        DAL.ApplicationSettings.AcceptChanges(_row)
        _cardModeChanged = False
        _enforcePersonSiteEnrollmentChanged = False

        _propertyHistory.Clear()

        If _savedSystemTransaction IsNot Nothing Then

            _savedSystemTransaction.AcceptChanges()
            _savedSystemTransaction = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Restores the row through the base class, then clears the change flags. It raises change
    ''' events for every stored setting, so bound views show the restored values.
    ''' </summary>
    Public Overrides Sub RejectChanges()
        MyBase.RejectChanges()

        _cardModeChanged = False
        _enforcePersonSiteEnrollmentChanged = False
        RaisePropertyChangedEvents()

        _propertyHistory.Clear()

        ' A system transaction from a save that was never accepted is rolled back here as well.
        If _savedSystemTransaction IsNot Nothing Then

            _savedSystemTransaction.RejectChanges()
            _savedSystemTransaction = Nothing
        End If
    End Sub

    ''' <summary>
    ''' With keepChanges True (as the timer uses), the reload keeps local edits; by default the row
    ''' is repopulated without them. Nothing happens while the database is unreachable.
    ''' </summary>
    Public Sub Refresh(Optional keepChanges As Boolean = False)
        If DatabaseState.CanConnect Then
            ' Refresh info only if database is present 

            _maxRowVersion = DAL.ApplicationSettings.GetMaxRowVersion

            DAL.ApplicationSettings.Populate(keepChanges)

            ' For example, if the maximum was 100 before reloading and the row now has original
            ' version 105, another client changed it, so every setting raises a change event.
            CheckForChanges(_maxRowVersion)
            CheckEplexVisibility()
            CheckBestVisibility()
            CheckKONEVisibility()
        End If
    End Sub

    ''' <summary>
    ''' Photo sizes are checked only when neither is NotUsed. The comparison uses the enums'
    ''' underlying order, so an over-size threshold below the target size adds an error and returns
    ''' False.
    ''' </summary>
    Public Overrides Function Validate(validationErrors As List(Of ValvivioValidationError)) As Boolean
        Dim result As Boolean = MyBase.Validate(validationErrors)

        If (ReducePhotosOverSize = ReducePhotos.NotUsed OrElse ReducePhotosToSize = ReducePhotos.NotUsed) Then
            Return result
        End If

        If (ReducePhotosOverSize < ReducePhotosToSize) Then
            validationErrors.Add(New ValvivioValidationError(Me, {Utils.GetResource("AppSettings")}, Utils.GetResource("PhotoSizesError")))
            result = False
        End If

        Return result
    End Function

    Public Function CheckIfAnyCredentialsHaveMoreThen30Groups() As Boolean
        Return DAL.JoinCredentialSiteGroups.AnyCredentialHasOver30Groups()
    End Function

#End Region

#Region " RSA and Certificates "

    '''<summary>Gets or sets the RSA key data associated with the solution.</summary>
    Friend Property RSAKeyData() As Byte()
        Get
            ' Loaded from the database on first read and cached; while the database has none,
            ' every read queries again.
            If _rsaKeyData Is Nothing Then
                _rsaKeyData = DAL.ApplicationSettings.GetRSAKeyData()
            End If

            Return _rsaKeyData
        End Get
        Private Set(ByVal value As Byte())
            ' The cache changes only when the write reports at least one affected row; otherwise
            ' the old cached data stays.
            If DAL.ApplicationSettings.SetRSAKeyData(value) > 0 Then
                _rsaKeyData = value
            End If

            ' Recomputed after every write attempt, so RSAKeyExists reflects the cache even when
            ' the write failed.
            _rsaKeyExists = _rsaKeyData IsNot Nothing
        End Set
    End Property

    '''<summary>Creates the RSA key.</summary>
    Public Function CreateRSAKeyAsync() As Task
        ' The existence check runs on the calling thread, so an existing key throws at once
        ' instead of through the returned task.
        If RSAKeyExists() Then Throw New InvalidOperationException()

        ' Key generation and the database write run on a pool thread; exceptions there surface
        ' only through the returned Task.
        Return System.Threading.Tasks.Task.Factory.StartNew(
            Sub()
                RSAKeyData = Crypto.GenerateRSAPrivateKey(Crypto.RSASecurityStrength.ComparableTo192Bits)
            End Sub
            )
    End Function

    '''<summary>Tests whether an RSA key exists.</summary>
    Public Function RSAKeyExists() As Boolean
        ' Only the first call queries through RSAKeyData; later answers come from the cache, which
        ' the private setter updates.
        If Not _rsaKeyExists.HasValue Then
            If RSAKeyData IsNot Nothing Then
                _rsaKeyExists = True
            Else
                _rsaKeyExists = False
            End If
        End If

        Return _rsaKeyExists.Value
    End Function

    '''<summary>Exports the public RSA key to a file.</summary>
    Public Sub ExportPublicKey(path As String)
        If Not RSAKeyExists() Then Throw New InvalidOperationException()

        ' The public key is derived from the stored private key data each time, not stored
        ' separately.
        Dim publicKey As Byte() = Crypto.GenerateRSAPublicKey(RSAKeyData)

        ' FileMode.Create overwrites an existing file, and FileShare.None blocks other readers and
        ' writers while it is written.
        Using stream As New Global.System.IO.FileStream(path, Global.System.IO.FileMode.Create, Global.System.IO.FileAccess.Write, Global.System.IO.FileShare.None)
            stream.Write(publicKey, 0, publicKey.Length)
        End Using
    End Sub

#End Region

#Region " Visibility Setters "

    ''' <summary>
    ''' Queries again and raises a change event only when the cached value differs. On the very
    ''' first call, reading EPlexVisible runs the same query, so the values match and no event is
    ''' raised. The Best and KONE checks work the same way.
    ''' </summary>
    Public Sub CheckEplexVisibility()
        Dim value As Boolean = DAL.DoorGroup.HasDoorGroups()

        If value <> EPlexVisible Then
            _ePlexVisible = value
            OnPropertyChanged(EPlexVisibleEventArgs)
        End If
    End Sub

    Public Sub CheckBestVisibility()
        Dim value As Boolean = DAL.BestDoorGroup.HasBestDoorGroups()

        If value <> BestVisible Then
            _bestVisible = value
            OnPropertyChanged(BestVisibleEventArgs)
        End If
    End Sub

    Public Sub CheckKONEVisibility()
        Dim value As Boolean = DAL.ECU.HasKONEPanel()

        If value <> KONEVisible Then
            _koneVisible = value
            OnPropertyChanged(KONEVisibleEventArgs)
        End If
    End Sub

#End Region

#Region " Certificates "

    ''' <summary>
    ''' Creates the root certificate and stores its public part and private key blob through the
    ''' DAL. Every failure is logged and swallowed and nothing is returned, so callers learn the
    ''' result only through CARootExists.
    ''' </summary>
    Public Sub CreateCARoot()
        Try
            '########################################################################################################################################################################################################
            'We need to use the reflections object as we want to separate the .net standard library from the .net framework only library. This keeps the cryptography library confined to the one solution for the framework 
            'This imports the assembly for the cryptography library, as well as the cng and dsa certificates and x509 certificates
            Dim cryptographyAssembly = Assembly.LoadFrom("Valvivio.Cryptography.dll")
            ' The assembly is loaded from a path relative to the current directory, and the static
            ' CreateRootCertificate is invoked with no arguments. A missing file or type throws
            ' and lands in the catch below.
            Dim certificateType = cryptographyAssembly.GetType("Valvivio.Cryptography.Certificates.X509Certificate")
            Dim obj = certificateType.GetMethod("CreateRootCertificate").Invoke(Nothing, Nothing)

            'If the entity returned a certificate then proceed to export and insert into table
            If obj IsNot Nothing Then
                ' A non-X509Certificate2 result fails this cast and is logged by the catch.
                Dim certificate As X509Certificate2 = obj
                'Export the rootcertificate from cng to get the public key
                Dim rootCertificateData As Byte() = certificate.Export(X509ContentType.Cert)

                'Next step is to export the private key from the cert, in order to do this, we must use the microsoft .net framework bcl, instead of the .net standard
                'Therefore we will import the assembly from the windows/microsoft.net/framewrok/v4.0.x directory in order to allow for the export
                'The two .net framework versions that are most commonly used have the same export method overload, so updating the hard coded framework directory version will not be necessary
                Dim X509ext = Assembly.LoadFrom(String.Concat(Environment.GetFolderPath(Environment.SpecialFolder.Windows), "\Microsoft.NET\Framework\v4.0.30319\System.Security.Cryptography.X509Certificates.dll"))
                ' GetECDsaPrivateKey is a static extension method, so it is invoked with the
                ' certificate as its only argument.
                Dim dsacerts = X509ext.GetType("System.Security.Cryptography.X509Certificates.ECDsaCertificateExtensions")
                Dim dsaprivkey = dsacerts.GetMethod("GetECDsaPrivateKey").Invoke(Nothing, New Object() {certificate})

                ' A certificate without an ECDSA private key stores nothing.
                If dsaprivkey IsNot Nothing Then
                    'Now that we have the dsakey cng, we can use its export method to export the private key into the db
                    Dim privateRootKey() As Byte = CType(dsaprivkey, ECDsaCng).Key.Export(CngKeyBlobFormat.GenericPrivateBlob)

                    'Now we just insert into the db and we are done
                    DAL.X509Certificate.InsertRootCertificate(rootCertificateData, privateRootKey)
                End If
            End If
        Catch ex As Exception
            ErrorManagement.LogError(String.Format("{1}{0}{2}{0}", Environment.NewLine, ex.ToString(), ex.StackTrace))
        End Try
    End Sub

    ''' <summary>
    ''' Typed as Object but holds an X509Certificate2. When the database has no root, it returns
    ''' Nothing and queries again on the next read.
    ''' </summary>
    Public ReadOnly Property RootCertificate() As Object
        Get
            If _rootCertificate Is Nothing Then
                Dim rootCertificateData As Byte() = DAL.X509Certificate.GetRootCertificate()

                If rootCertificateData IsNot Nothing Then _rootCertificate = New X509Certificate2(rootCertificateData)
            End If

            Return _rootCertificate
        End Get
    End Property

    ''' <summary>
    ''' Always queries the database, unlike RootCertificate, so it sees a root created after the
    ''' property was cached.
    ''' </summary>
    Public Function CARootExists() As Boolean
        Dim rootCertificateData As Byte() = DAL.X509Certificate.GetRootCertificate()

        Return rootCertificateData IsNot Nothing
    End Function

    ''' <summary>
    ''' Assumes a root is stored; unlike RootCertificate, it neither caches nor checks for missing
    ''' data.
    ''' </summary>
    Private Function GetRootCertificate() As X509Certificate2
        Dim rootCertificateData As Byte() = DAL.X509Certificate.GetRootCertificate()

        Return New X509Certificate2(rootCertificateData)
    End Function

    ''' <summary>
    ''' Rebuilds the root signing certificate by importing the stored private key blob into CNG and
    ''' pairing it with the stored public certificate.
    ''' </summary>
    Private Function GetPrivateRootCertificate() As X509Certificate2
        Dim publicOnlyEndEntityCertificate As X509Certificate2 = GetRootCertificate()

        ' create a CngKey from the CngKeyBlob derived private key
        Dim rootPrivateKeyCreationParameters As New CngKeyCreationParameters()


        ' Plaintext export is allowed so the imported key can be exported again, as done when
        ' storing key blobs.
        rootPrivateKeyCreationParameters.ExportPolicy = CngExportPolicies.AllowPlaintextExport
        rootPrivateKeyCreationParameters.Parameters.Add(
            New CngProperty(CngKeyBlobFormat.GenericPrivateBlob.ToString(),
                            DAL.X509Certificate.GetPrivateKey("CN=renrara .Net Root CA"),
                            CngPropertyOptions.None)
            )

        ' A Nothing key name creates an ephemeral CNG key, so nothing is left in the key store
        ' after use. The curve must match the one the blob was created with.
        Dim rootCng As CngKey = CngKey.Create(CngAlgorithm.ECDsaP384, Nothing, rootPrivateKeyCreationParameters)

        ' create an ECDsaCng from the CngKey
        Dim rootDsa As New ECDsaCng(rootCng)

        ' create a private key enabled X509Certificate
        Return ECDsaCertificateExtensions.CopyWithPrivateKey(publicOnlyEndEntityCertificate, rootDsa)
    End Function

    '''<summary>Exports the public X.509 end entity certificate to a file.</summary>
    Public Sub ExportRootCertificate(filepath As String)
        ' Exported as DER, public part only; FileMode.Create overwrites any existing file.
        Dim certificate As Byte() = GetRootCertificate().Export(X509ContentType.Cert)

        Using stream As System.IO.FileStream = New Global.System.IO.FileStream(filepath, IO.FileMode.Create)
            stream.Write(certificate, 0, certificate.Length)
        End Using
    End Sub

    ''' <summary>
    ''' Returns the DAL's insert result, or 0 when the name is invalid, creation fails or no private
    ''' key is found. Failures are logged, not thrown.
    ''' </summary>
    Public Function CreateEndEntityCertificate(commonName As String) As Integer
        Dim result As Integer = 0

        ' A name that does not parse as a distinguished name is retried with a CN= prefix; for
        ' example, if "Door Server" fails, "CN=Door Server" is tried. If that also fails, 0 is
        ' returned.
        If Not CheckDistinguishedName(commonName) Then
            commonName = "CN=" & commonName

            If Not CheckDistinguishedName(commonName) Then Return result
        End If

        Try
            ' Signed by the root rebuilt from the database, so a root must already exist.
            Dim certificate As X509Certificate2 = Valvivio.Cryptography.Certificates.X509Certificate.CreateEndEntityCertificate(GetPrivateRootCertificate(), commonName)

            If certificate IsNot Nothing Then
                Dim eeCertificate As Byte() = certificate.Export(X509ContentType.Cert)
                Dim eePrivateKey As ECDsaCng = ECDsaCertificateExtensions.GetECDsaPrivateKey(certificate)

                If eePrivateKey IsNot Nothing Then
                    result = Valvivio.DAL.X509Certificate.InsertEndEntityCertificate(certificate.Subject,
                                eeCertificate, eePrivateKey.Key.Export(CngKeyBlobFormat.GenericPrivateBlob))

                    ' The cached list is updated only after a successful insert and only if
                    ' Certificates has been read.
                    If result > 0 AndAlso _certificates IsNot Nothing Then _certificates.Add(certificate)
                End If
            End If
        Catch ex As Exception
            ErrorManagement.LogError(String.Format("{1}{0}{2}{0}", Environment.NewLine, ex.ToString(), ex.StackTrace))
        End Try


        Return result
    End Function

    ''' <summary>
    ''' The CN= prefix is always added without parsing, so passing "CN=x" gives "CN=CN=x". The
    ''' certificate is neither stored nor added to the list, and Nothing is returned when creation
    ''' fails.
    ''' </summary>
    Public Function CreateGatewayCertificate(commonName As String) As X509Certificate2
        commonName = String.Format("CN={0}", commonName)

        Dim certificate As X509Certificate2 = Nothing

        Try
            certificate = Valvivio.Cryptography.Certificates.X509Certificate.CreateEndEntityCertificate(GetPrivateRootCertificate(), commonName)
        Catch ex As Exception
            ErrorManagement.LogError(String.Format("{1}{0}{2}{0}", Environment.NewLine, ex.ToString(), ex.StackTrace))
        End Try

        Return certificate
    End Function

    ''' <summary>
    ''' Every read rebuilds the list from the database. The collection returned earlier is cleared
    ''' and replaced, so holders of the old instance see it empty.
    ''' </summary>
    Public ReadOnly Property Certificates() As MTObservableCollection(Of X509Certificate2)
        Get
            If _certificates IsNot Nothing Then
                _certificates.Clear()
                _certificates = Nothing
            End If

            _certificates = New MTObservableCollection(Of X509Certificate2)

            For Each certificate As Byte() In DAL.X509Certificate.GetEndEntityCertificates()
                _certificates.Add(New X509Certificate2(certificate))
            Next

            Return _certificates
        End Get
    End Property

    '''<summary>Exports a PKCS#12 file.</summary>
    Public Sub ExportPKCS12(filepath As String, publicCertificate As X509Certificate2, pkcs12Password As Security.SecureString)
        ' Writes a password-protected PKCS#12 file containing the certificate and its private key.
        Dim exportCertificate As X509Certificate2 = Nothing

        ' set exportCertificate so that it has a private key
        If publicCertificate.HasPrivateKey Then
            exportCertificate = publicCertificate
        Else
            ' The key is found by the certificate's subject; when none is stored, the method exits
            ' silently and no file is written.
            Dim eeKey As Byte() = DAL.X509Certificate.GetPrivateKey(publicCertificate.Subject)

            If eeKey Is Nothing Then Exit Sub

            ' create a CngKey from the CngKeyBlob derived private key
            Dim eePrivateKeyCreationParameters As New CngKeyCreationParameters()

            eePrivateKeyCreationParameters.ExportPolicy = CngExportPolicies.AllowPlaintextExport
            eePrivateKeyCreationParameters.Parameters.Add(
                New CngProperty(CngKeyBlobFormat.GenericPrivateBlob.ToString(),
                                eeKey,
                                CngPropertyOptions.None)
                )

            ' An ephemeral key is enough here, because it lives only long enough to build the
            ' exported file.
            Dim eeCng As CngKey = CngKey.Create(CngAlgorithm.ECDsaP384, Nothing, eePrivateKeyCreationParameters)

            ' create an ECDsaCng from the CngKey
            Dim eeDsa As New ECDsaCng(eeCng)

            ' create a private key enabled X509Certificate
            exportCertificate = ECDsaCertificateExtensions.CopyWithPrivateKey(publicCertificate, eeDsa)
        End If

        ' now export the certificate as a password protected PKCS#12 certificate collection
        Dim pkcs12 As Byte() = exportCertificate.Export(X509ContentType.Pfx, pkcs12Password)

        ' FileMode.Create overwrites an existing file at the path.
        Using stream As New Global.System.IO.FileStream(filepath, System.IO.FileMode.Create)
            stream.Write(pkcs12, 0, pkcs12.Length)
        End Using
    End Sub

    ''' <summary>
    ''' Nothing changes unless the database delete, by subject, affects at least one row. The store
    ''' removal happens only for administrators, so for other users a stored copy stays in place.
    ''' </summary>
    Public Sub DeleteEndEntityCertificate(certificate As X509Certificate2)
        If DAL.X509Certificate.DeleteEndEntityCertificate(certificate.Subject) > 0 Then
            _certificates.Remove(certificate)

            Dim windowsPrincipal As New WindowsPrincipal(WindowsIdentity.GetCurrent())

            If windowsPrincipal.IsInRole(WindowsBuiltInRole.Administrator) Then
                Valvivio.Cryptography.Certificates.X509Certificate.RemoveFromStore(certificate)
            End If
        End If
    End Sub

    '''<summary>Exports an X.509 certificate.</summary>
    Public Sub ExportX509(path As String, certificate As X509Certificate2)
        ' DER export of the public certificate only; an existing file is overwritten.
        Dim buf() As Byte = certificate.Export(X509ContentType.Cert)

        Using stream As New Global.System.IO.FileStream(path, Global.System.IO.FileMode.Create)
            stream.Write(buf, 0, buf.Length)
        End Using
    End Sub

    '''<summary>Imports the server certificate, with its private key, into the certificate store.</summary>
    Public Function ImportServerCertificateIntoStore(certificate As X509Certificate2) As Boolean
        ' Returns False for non-administrators, a Nothing certificate, a missing stored key or any
        ' logged exception; True only after the store call returns.
        Dim windowsPrincipal As New WindowsPrincipal(WindowsIdentity.GetCurrent())

        If Not windowsPrincipal.IsInRole(WindowsBuiltInRole.Administrator) Then Return False

        Try
            If certificate Is Nothing Then Return False

            Dim exportCertificate As X509Certificate2 = Nothing

            ' set exportCertificate so that it has a private key
            If certificate.HasPrivateKey Then
                exportCertificate = certificate
            Else
                Dim eeKey As Byte() = DAL.X509Certificate.GetPrivateKey(certificate.Subject)

                If eeKey Is Nothing Then Return False

                ' create a CngKey from the CngKeyBlob derived private key
                Dim eePrivateKeyCreationParameters As New CngKeyCreationParameters()

                eePrivateKeyCreationParameters.ExportPolicy = CngExportPolicies.AllowPlaintextExport
                eePrivateKeyCreationParameters.Parameters.Add(
                    New CngProperty(CngKeyBlobFormat.GenericPrivateBlob.ToString(),
                                    eeKey,
                                    CngPropertyOptions.None)
                    )

                ' Unlike the other rebuilt keys, this one gets a new braced GUID name, so CNG
                ' persists it and the certificate placed in the store keeps a usable private key.
                Dim eeCng As CngKey = CngKey.Create(CngAlgorithm.ECDsaP384, Guid.NewGuid().ToString("B"), eePrivateKeyCreationParameters)

                ' create an ECDsaCng from the CngKey
                Dim eeDsa As New ECDsaCng(eeCng)

                ' create a private key enabled X509Certificate
                exportCertificate = ECDsaCertificateExtensions.CopyWithPrivateKey(certificate, eeDsa)
            End If

            ' import the certificate into the store
            Valvivio.Cryptography.Certificates.X509Certificate.Export(exportCertificate)

            Return True
        Catch ex As Exception
            ErrorManagement.LogError(String.Format("{1}{0}{2}{0}", Environment.NewLine, ex.ToString(), ex.StackTrace))
        End Try

        Return False
    End Function

    '''<summary>Imports the root certificate into the certificate store.</summary>
    Public Function ImportRootCertificateIntoStore(certificate As X509Certificate2) As Boolean
        ' Returns False for non-administrators, a Nothing certificate or a logged exception. No
        ' private key is attached, so the certificate is stored as given.
        Dim windowsPrincipal As New WindowsPrincipal(WindowsIdentity.GetCurrent())

        If Not windowsPrincipal.IsInRole(WindowsBuiltInRole.Administrator) Then Return False

        Try
            If certificate Is Nothing Then Return False

            ' import the certificate into the store
            Valvivio.Cryptography.Certificates.X509Certificate.Export(certificate)

            Return True
        Catch ex As Exception
            ErrorManagement.LogError(String.Format("{1}{0}{2}{0}", Environment.NewLine, ex.ToString(), ex.StackTrace))
        End Try

        Return False
    End Function

#End Region

#Region " Private Methods "

    ''' <summary>
    ''' Timer handler: reloads while keeping local edits, so edits in progress survive the periodic
    ''' refresh.
    ''' </summary>
    Private Sub AutoRefresh(sender As Object, e As System.Timers.ElapsedEventArgs)
        Refresh(keepChanges:=True)

        RefreshTimer.Interval = ApplicationSettings.RefreshTime
    End Sub

    ''' <summary>
    ''' Raises events for every row-backed setting listed here. The visibility flags and the
    ''' CMAC-column properties are not included.
    ''' </summary>
    Protected Overrides Sub RaisePropertyChangedEvents()
        MyBase.RaisePropertyChangedEvents()

        OnPropertyChanged(AutoGeneratePINEventArgs)
        OnPropertyChanged(CorporateIDEventArgs)
        OnPropertyChanged(MiddleNameEnabledEventArgs)
        OnPropertyChanged(SecurityLevelsEnabledEventArgs)
        OnPropertyChanged(RefreshTimeEventArgs)
        OnPropertyChanged(AllowedLoginAttemptsEventArgs)
        OnPropertyChanged(IntrusionDelayEventArgs)
        OnPropertyChanged(LoggingLevelEventArgs)
        OnPropertyChanged(PasswordExpirationEventArgs)
        OnPropertyChanged(ComplexPasswordsEnabledEventArgs)
        OnPropertyChanged(AutoClearDaysEventArgs)
        OnPropertyChanged(AutoClearAllEventArgs)
        OnPropertyChanged(SymelorIntegratedModeEventArgs)
        OnPropertyChanged(ReducePhotosOverSizeEventArgs)
        OnPropertyChanged(ReducePhotosToSizeEventArgs)
        OnPropertyChanged(AutoDeleteOnExpiryEventArgs)
        OnPropertyChanged(LargeCardModeEventArgs)
        OnPropertyChanged(EnforcePeopleSiteEnrollmentEventArgs)
        OnPropertyChanged(AutoLogoutTimeEventArgs)
        OnPropertyChanged(SeparateReportBySurnameEventArgs)
        OnPropertyChanged(TransactionReportTimeFormatEventArgs)
        OnPropertyChanged(ExtendedPINEventArgs)
        OnPropertyChanged(BypassPasswordResetRequirementEventArgs)
    End Sub

    ''' <summary>
    ''' Writes the row and its dependent updates inside the caller's transaction. It does not commit
    ''' or accept changes, so the caller must commit and then call AcceptChanges, or roll back.
    ''' </summary>
    Protected Friend Sub Save(transaction As DbTransaction)
        Dim transactionType As SystemTransactionType = Nothing

        ' The transaction type is taken from the row state before the DAL write, which can change
        ' it.
        If _row.RowState = DataRowState.Detached Then
            transactionType = SystemTransactionType.Created
        ElseIf _row.RowState = DataRowState.Deleted Then
            transactionType = SystemTransactionType.Deleted
        Else
            transactionType = SystemTransactionType.Updated
        End If

        ' PreSave runs here as well, so callers inside the assembly that pass their own
        ' transaction get it too; through the public Save, it runs twice.
        PreSave()

        DAL.ApplicationSettings.Add(_row)
        DAL.ApplicationSettings.Save(_row, transaction)

        If _complexPasswordsWereEnabled Then
            ' Any users with no password will now be forced to have their password changed, those with a password will no longer have to store thier
            ' old password in history
            DAL.ApplicationSettings.ForceAllUsersToChangePassword(transaction)
        End If

        ' Only runs after a LargeCardMode assignment since the last accept or reject, and passes
        ' the current value.
        If _cardModeChanged Then
            DAL.ApplicationSettings.SwitchLargeCardMode(LargeCardMode, transaction)
        End If

        ' Compares the loaded value with the current one, so the update runs only when ExtendedPin
        ' actually changed since the last accept.
        If _row("ExtendedPin", DataRowVersion.Original) <> ExtendedPin Then
            DAL.ApplicationSettings.ExtendedPinChanged(transaction)
        End If

        ' Both conditions are needed: an assignment happened and the current value is True.
        If EnforcePeopleSiteEnrollment = True AndAlso _enforcePersonSiteEnrollmentChanged Then
            DAL.Person.DeletePeopleNotInSite(transaction)
        End If

        ' An earlier unaccepted system transaction is disposed before a new one replaces it.
        If _savedSystemTransaction IsNot Nothing Then

            _savedSystemTransaction.Dispose()
            _savedSystemTransaction = Nothing
        End If

        ' No history, no system transaction. Changes to SymelorIntegratedMode or LargeCardMode
        ' alone leave none, because their setters record nothing.
        If _propertyHistory.Count > 0 Then

            _savedSystemTransaction = PropertyHistory.CreateSystemTransaction(transactionType,
                                                                              New List(Of Object)({Me}),
                                                                              _propertyHistory, Nothing)
            _savedSystemTransaction.Save(transaction)
        End If
    End Sub

    ''' <summary>
    ''' Reacts only for rows already stored whose reloaded version is above the pre-reload maximum.
    ''' A row with no original version throws VersionNotFoundException, which is swallowed, so no
    ''' events are raised.
    ''' </summary>
    Protected Friend Overrides Sub CheckForChanges(maxRowVersion As Long)
        Try
            If IsNew = False AndAlso OriginalRowVersion > maxRowVersion Then
                RaisePropertyChangedEvents()
            End If
        Catch ex As VersionNotFoundException
        End Try
    End Sub

    ''' <summary>
    ''' This object does not support deletion; every call throws.
    ''' </summary>
    Protected Friend Overrides Sub Delete()
        Throw New NotImplementedException()
    End Sub

    ''' <summary>
    ''' True when X500DistinguishedName accepts the text. Any exception from parsing gives False.
    ''' </summary>
    Private Function CheckDistinguishedName(ByVal name As String) As Boolean
        Dim result As Boolean

        Try
            Dim x500Name As New X500DistinguishedName(name)
            result = True
        Catch ex As Exception
            result = False
        End Try

        Return result
    End Function

#End Region

End Class
