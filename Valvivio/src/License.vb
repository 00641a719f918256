Imports System.ComponentModel
Imports System.ComponentModel.DataAnnotations
Imports System.Data.Common
Imports System.Text.RegularExpressions
Imports Valvivio.DAL
Imports Valvivio.DAL.License
Imports Valvivio.Enums
Imports Valvivio.PropertyHistory
Imports Registration.PublicRegistration.Client.NetFramework

''' <summary>
''' Wraps one license data row and keeps its value, registration flag and creation date in step with
''' property-change notifications, property history and system-transaction records. A license starts
''' as a bare type prefix, takes a body through LicenseBody, and takes an unlock code either
''' directly or from SetFromSerialNumberRegistration. Register checks the code against the license
''' value and a machine key, flips the registered flag, saves, and creates the child
''' AssignableLicense records for pack types. Save writes the row and its system transaction inside
''' the caller's DbTransaction, and nothing is final until AcceptChanges or RejectChanges commits or
''' rolls back the row, children and transactions together.
''' </summary>
Public Class License
    Inherits UniqueBase

#Region "Member Variables"

    ''' <summary>
    ''' Snapshot of OriginalRowVersion, taken at construction and after each Refresh, used to decide
    ''' whether a refreshed row changed.
    ''' </summary>
    Protected _rversion As Object
    ''' <summary>
    ''' Held only in memory, never written to the row; AcceptChanges clears it once the license is
    ''' registered, and RejectChanges always clears it.
    ''' </summary>
    Private _unlockCode As String
    Protected _wasModified As Boolean
    ''' <summary>
    ''' Child licenses created by Register; they accumulate until AcceptChanges or RejectChanges
    ''' processes them and empties the list.
    ''' </summary>
    Private _newLicenses As New List(Of AssignableLicense)
    ''' <summary>
    ''' System transaction written by the most recent Save; a later Save rejects it before creating
    ''' its replacement.
    ''' </summary>
    Private _savedSystemTransaction As SystemTransaction = Nothing
    ''' <summary>
    ''' Created once by Delete; while set, Save writes this transaction instead of building a new
    ''' one.
    ''' </summary>
    Private _deletedSystemTransaction As SystemTransaction = Nothing
    ''' <summary>
    ''' Shared across all instances and filled on first use by LicensePrefixes; every prefix is six
    ''' characters, which the LicenseBody getter relies on.
    ''' </summary>
    Private Shared _licensePrefixes As Dictionary(Of LicenseType, String)
    Private Shared _serialNumberRegistrationIDs As Dictionary(Of LicenseType, Guid)

#End Region

#Region "Properties"


    ''' <summary>
    ''' Shared event-args instances, reused for every notification instead of allocating new ones.
    ''' </summary>
    Protected Shared ReadOnly LicenseBodyEventArgs As New PropertyChangedEventArgs("LicenseBody")
    Protected Shared ReadOnly LicenseValueEventArgs As New PropertyChangedEventArgs("LicenseValue")
    Protected Shared ReadOnly IsRegisteredEventArgs As New PropertyChangedEventArgs("IsRegistered")
    Protected Shared ReadOnly UnlockCodeEventArgs As New PropertyChangedEventArgs("UnlockCode")

    Public ReadOnly Property Name As String
        Get
            Return LicenseValue
        End Get
    End Property

    ''' <summary>
    ''' Lazily builds the type-to-prefix map on first access; it covers the same twenty types as
    ''' SerialNumberRegistrationIDs.
    ''' </summary>
    Private ReadOnly Property LicensePrefixes As Dictionary(Of LicenseType, String)
        Get
            If _licensePrefixes Is Nothing Then
                _licensePrefixes = New Dictionary(Of LicenseType, String)
                _licensePrefixes.Add(LicenseType.Basic, "AUR150")
                _licensePrefixes.Add(LicenseType.Enterprise, "AUR155")
                _licensePrefixes.Add(LicenseType.Web, "AUR100")
                _licensePrefixes.Add(LicenseType.Video, "AUR450")
                _licensePrefixes.Add(LicenseType.SDK, "AUR650")
                _licensePrefixes.Add(LicenseType.ActiveDirectory, "AUR750")
                _licensePrefixes.Add(LicenseType.Intrusion, "AUR850")
                _licensePrefixes.Add(LicenseType.CardScanning, "AUR901")
                _licensePrefixes.Add(LicenseType.EnhancedLockdown, "AUR911")
                _licensePrefixes.Add(LicenseType.FullSQL, "AUR950")
                _licensePrefixes.Add(LicenseType.AdditionalSingleClient, "AUR201")
                _licensePrefixes.Add(LicenseType.AdditionalFivePackClient, "AUR205")
                _licensePrefixes.Add(LicenseType.AdditionalTenPackClient, "AUR210")
                _licensePrefixes.Add(LicenseType.EnterpriseSingleClient, "AUR301")
                _licensePrefixes.Add(LicenseType.EnterpriseFivePackClient, "AUR305")
                _licensePrefixes.Add(LicenseType.EnterpriseTenPackClient, "AUR310")
                _licensePrefixes.Add(LicenseType.ReverseNetworkSingle, "AUR501")
                _licensePrefixes.Add(LicenseType.ReverseNetworkFivePack, "AUR505")
                _licensePrefixes.Add(LicenseType.ReverseNetworkTenPack, "AUR510")
                _licensePrefixes.Add(LicenseType.VirtualElevator, "AUR810")
            End If
            Return _licensePrefixes
        End Get
    End Property

    Public ReadOnly Property LicensePrefix As String
        Get
            ' Dictionary lookup, so a type with no entry raises KeyNotFoundException.
            Return LicensePrefixes.Item(Me.Type)
        End Get
    End Property

    ''' <summary>
    ''' The getter drops the six-character prefix and all dashes, so a stored value of a prefix
    ''' followed by -ABCDE-FGHIJ-KLMNO-PQRST yields ABCDEFGHIJKLMNOPQRST. A bare prefix, or a prefix
    ''' plus one dash, yields an empty string.
    ''' </summary>
    Public Property LicenseBody As String
        Get
            Dim regex As New Regex("-")
            ' Assumes the stored value is at least six characters long; the constructor and setter
            ' always store at least the prefix.
            Dim uValue As String = _row.Item("LicenseValue")
            Dim toClean As String = uValue.Substring(6, uValue.Length - 6)
            Dim clean As String = regex.Replace(toClean, "")
            Return clean
        End Get
        Set(ByVal value As String)
            ' The body is frozen once registered, because the unlock code was checked against this
            ' exact value.
            If IsRegistered Then
                Throw New ValidationException(Utils.GetDataValidationResource("CannotChangeSetting"))
            End If
            Dim pattern As New Regex(RegularExpressionResources.GetString("LicensePattern"))
            Dim fixedValue As String = value
            If Not String.IsNullOrEmpty(fixedValue) Then
                ' A dash-free 20-character entry is split into four groups of five and prefixed,
                ' so ABCDEFGHIJKLMNOPQRST becomes the prefix followed by -ABCDE-FGHIJ-KLMNO-PQRST;
                ' any other length or a dashed entry is checked against the pattern as typed.
                If Not value.Contains("-") And value.Length = 20 Then
                    'fix into "XXXXX-XXXXX-XXXXX-XXXXX"
                    fixedValue = LicensePrefix & "-" & fixedValue.Substring(0, 5) & "-" & fixedValue.Substring(5, 5) & "-" & fixedValue.Substring(10, 5) & "-" & fixedValue.Substring(15, 5)
                End If
                If Not pattern.IsMatch(fixedValue) Then
                    Throw New ValidationException(Utils.GetDataValidationResource("InvalidLicense"))
                End If
            End If
            'set back to blank
            If String.IsNullOrEmpty(fixedValue) Then
                fixedValue = LicensePrefixes(Type) & "-"
            End If
            ' Ordinal, case-sensitive comparison, so re-entering the same value records no
            ' history, raises no events and leaves WasModified alone.
            If String.Compare(fixedValue, _row.Item("LicenseValue")) <> 0 Then
                ' Records the old full value before the row is overwritten, so history holds what
                ' was replaced.
                _propertyHistory.Add("LicenseValue", Me.LicenseValue, Me, False, "", True, Nothing)
                _row.Item("LicenseValue") = fixedValue
                OnPropertyChanged(LicenseBodyEventArgs)
                OnPropertyChanged(LicenseValueEventArgs)
                _wasModified = True
            End If
        End Set
    End Property

    Public ReadOnly Property LicenseValue As String
        Get
            Return _row.Item("LicenseValue")
        End Get
    End Property

    Public Property IsRegistered As Boolean
        Get
            ' Reading a column of a deleted DataRow's current version throws, so deleted licenses
            ' simply report unregistered.
            If _row.RowState = DataRowState.Deleted Then
                Return False
            End If
            Return _row.Item("IsRegistered")
        End Get
        Protected Friend Set(value As Boolean)
            If CBool(_row.Item("IsRegistered")) Then
                Throw New ValidationException(Utils.GetDataValidationResource("CannotChangeSetting"))
            End If
            _propertyHistory.Add("IsRegistered", Me.IsRegistered, Me, False, "", True, Nothing)
            _row.Item("IsRegistered") = value
            OnPropertyChanged(IsRegisteredEventArgs)
            _wasModified = True
        End Set
    End Property

    Public Property UnlockCode As String
        Get
            Return _unlockCode
        End Get
        Set(ByVal value As String)
            ' Setting any value, even the same one, marks the license modified so a later Save
            ' runs.
            _unlockCode = value
            OnPropertyChanged(UnlockCodeEventArgs)
            _wasModified = True
        End Set
    End Property

    Public ReadOnly Property Type As LicenseType
        Get
            Return CType(_row.Item("LicenseType"), LicenseType)
        End Get
    End Property

    Public Overrides ReadOnly Property WasModified As Boolean
        Get
            Return _wasModified
        End Get
    End Property

    ''' <summary>
    ''' Stored in UTC by the type constructor and converted back on every read.
    ''' </summary>
    Public ReadOnly Property DateCreated As DateTime
        Get
            Return Utils.ConvertDateFromUTCDate(CDate(_row("DateCreated")))
        End Get
    End Property

#End Region

    ''' <summary>
    ''' Wraps an existing row and remembers its original row version as the baseline for Refresh.
    ''' </summary>
    Protected Friend Sub New(row As DataRow)
        MyBase.New(row)
        _rversion = Me.OriginalRowVersion
    End Sub

    ''' <summary>
    ''' Builds a new unregistered row whose value is only the type's prefix, so LicenseBody starts
    ''' empty.
    ''' </summary>
    Friend Sub New(newType As LicenseType)
        MyBase.New(DAL.License.Create(newType))
        _row.Item("LicenseType") = newType
        _row("LicenseValue") = LicensePrefixes(newType)
        _row("IsRegistered") = False
        _row.Item("DateCreated") = Utils.ConvertDateToUTCDate(Now)
    End Sub

    ''' <summary>
    ''' Does nothing unless something marked the license modified. Row state picks the audit type:
    ''' Detached gives Created, Deleted gives Deleted, anything else gives Updated; a registered
    ''' license then overrides this with Registered.
    ''' </summary>
    Friend Sub Save(transaction As DbTransaction)
        If _wasModified Then
            Dim transactionType As SystemTransactionType = Nothing
            If _row.RowState = DataRowState.Detached Then
                transactionType = SystemTransactionType.Created
            Else
                If _row.RowState = DataRowState.Deleted Then
                    transactionType = SystemTransactionType.Deleted
                Else
                    transactionType = SystemTransactionType.Updated
                End If
            End If
            ' Deleted rows skip PreSave and validation; validation also runs only once a body has
            ' been entered, so saving an empty license is allowed.
            If _row.RowState <> DataRowState.Deleted Then
                MyBase.PreSave()
                If Not String.IsNullOrEmpty(Me.LicenseBody) Then
                    ' Reuses the shared error list so callers can inspect _validationErrors after
                    ' a ValvivioValidationException.
                    If _validationErrors IsNot Nothing Then
                        _validationErrors.Clear()
                    Else
                        _validationErrors = New List(Of ValvivioValidationError)
                    End If
                    If Not Validate(_validationErrors) Then
                        Throw New ValvivioValidationException(_validationErrors)
                    End If
                End If
            End If
            DAL.License.Save(_row, transaction)

            ' Delete has already prepared its audit record, so that record is written instead of a
            ' Created or Updated one.
            If _deletedSystemTransaction Is Nothing Then 'if we already deleted this license and have a deleted system transaction continue to that instead.
                If _savedSystemTransaction IsNot Nothing Then
                    ' A repeated Save before AcceptChanges rejects the earlier audit record, so
                    ' only one saved transaction per license is pending.
                    _savedSystemTransaction.RejectChanges()
                End If
                If Me.IsRegistered Then
                    transactionType = SystemTransactionType.Registered
                End If
                _savedSystemTransaction = CreateSystemTransaction(transactionType, New List(Of Object) From {Me}, _propertyHistory, Nothing, "", "")
                _savedSystemTransaction.Save(transaction)
            Else
                If _deletedSystemTransaction IsNot Nothing Then
                    _deletedSystemTransaction.Save(transaction)
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Commits child licenses first, then the pending audit records, history and finally the row
    ''' itself, after which WasModified is false until the next change.
    ''' </summary>
    Friend Sub AcceptChanges()
        For Each license As AssignableLicense In _newLicenses
            license.AcceptChanges()
        Next
        For Each license As AssignableLicense In _newLicenses
            license.AcceptChanges()
        Next
        _newLicenses.Clear()
        If _deletedSystemTransaction IsNot Nothing Then
            _deletedSystemTransaction.AcceptChanges()
            _deletedSystemTransaction = Nothing
        End If
        If _savedSystemTransaction IsNot Nothing Then
            _savedSystemTransaction.AcceptChanges()
            _savedSystemTransaction = Nothing
        End If
        _propertyHistory.Clear()
        ' After registration the unlock code has done its job and is dropped; an unregistered
        ' license keeps it so registration can be retried.
        If Me.IsRegistered Then
            _unlockCode = ""
        End If
        _row.AcceptChanges()
        _wasModified = False
    End Sub

    ''' <summary>
    ''' Rolls back the row through the base class, then the unlock code, children and pending audit
    ''' records. Events are raised before and after so listeners see both the reverted values and
    ''' the reset state.
    ''' </summary>
    Public Overrides Sub RejectChanges()
        MyBase.RejectChanges()
        _unlockCode = String.Empty
        RaisePropertyChangedEvents()
        For Each license As AssignableLicense In _newLicenses
            license.RejectChanges()
        Next
        For Each license As AssignableLicense In _newLicenses
            license.RejectChanges()
        Next
        _newLicenses.Clear()
        If _deletedSystemTransaction IsNot Nothing Then
            _deletedSystemTransaction.RejectChanges()
            _deletedSystemTransaction = Nothing
        End If
        If _savedSystemTransaction IsNot Nothing Then
            _savedSystemTransaction.RejectChanges()
            _savedSystemTransaction = Nothing
        End If
        _propertyHistory.Clear()
        _wasModified = False
        RaisePropertyChangedEvents()
    End Sub

    ''' <summary>
    ''' Raises change notifications only when the row's original version is newer than the caller's
    ''' baseline, and restores _wasModified around the raise so a refresh never changes the modified
    ''' flag.
    ''' </summary>
    Protected Friend Overrides Sub CheckForChanges(previousMaxRowVersion As Long)
        If Me.OriginalRowVersion > previousMaxRowVersion Then
            Dim modified As Boolean = _wasModified
            RaisePropertyChangedEvents()
            _wasModified = modified
        End If
    End Sub

    ''' <summary>
    ''' Only unregistered add-on client and reverse-network licenses (single, five- and ten-pack)
    ''' may be deleted; registered licenses and every other type throw InvalidOperationException.
    ''' </summary>
    Protected Friend Overrides Sub Delete()
        If Me.IsRegistered Then
            Throw New InvalidOperationException(Utils.GetDataValidationResource("DeleteRegisteredLicense"))
        End If
        If Me.Type = LicenseType.AdditionalSingleClient Or Me.Type = LicenseType.AdditionalFivePackClient Or Me.Type = LicenseType.AdditionalTenPackClient Or Me.Type = LicenseType.EnterpriseSingleClient Or Me.Type = LicenseType.EnterpriseFivePackClient Or Me.Type = LicenseType.EnterpriseTenPackClient Or Me.Type = LicenseType.ReverseNetworkSingle Or Me.Type = LicenseType.ReverseNetworkFivePack Or Me.Type = LicenseType.ReverseNetworkTenPack Then
            ' A repeated Delete reuses the existing audit record rather than creating a second
            ' one.
            If _deletedSystemTransaction Is Nothing Then
                _deletedSystemTransaction = CreateSystemTransaction(SystemTransactionType.Deleted, New List(Of Object) From {Me}, Nothing, Nothing, String.Empty, String.Empty)
            End If
            _wasModified = True
            _row.Delete()
        Else
            Throw New InvalidOperationException(Utils.GetDataValidationResource("DeleteStandardLicense"))
        End If
    End Sub

    ''' <summary>
    ''' Reloads data through the DAL, notifies listeners if this row's version moved past the stored
    ''' baseline, then advances the baseline so the same change is not reported twice.
    ''' </summary>
    Public Sub Refresh(Optional keepChanges As Boolean = False)
        DAL.License.Populate(keepChanges, Nothing)
        CheckForChanges(_rversion)
        _rversion = Me.OriginalRowVersion
    End Sub

    Public Overrides Function ToString() As String
        Return LicenseValue
    End Function

    Friend Sub RaiseAllPropertyChangedEvents()
        RaisePropertyChangedEvents()
    End Sub

    ''' <summary>
    ''' Raises all four notifications regardless of what changed; the base RejectChanges path and
    ''' bound views rely on this to refresh.
    ''' </summary>
    Protected Overrides Sub RaisePropertyChangedEvents()
        OnPropertyChanged(LicenseBodyEventArgs)
        OnPropertyChanged(LicenseValueEventArgs)
        OnPropertyChanged(UnlockCodeEventArgs)
        OnPropertyChanged(IsRegisteredEventArgs)
    End Sub

    ''' <summary>
    ''' Clears the shared _validationErrors field but appends to the list it is given, and the
    ''' result is true only if that list ends up empty, so errors already in a caller's list also
    ''' make it false.
    ''' </summary>
    Public Overrides Function Validate(validationErrors As System.Collections.Generic.List(Of ValvivioValidationError)) As Boolean
        If _validationErrors IsNot Nothing Then _validationErrors.Clear()
        If _row.RowState <> DataRowState.Deleted Then
            MyBase.Validate(validationErrors)
            If Not String.IsNullOrEmpty(Me.LicenseBody) Then
                Dim pattern As New Regex(RegularExpressionResources.GetString("LicensePattern"))
                ' The pattern is matched against the full prefixed value, not the body alone.
                If Not pattern.IsMatch(Me.LicenseValue) Then
                    validationErrors.Add(New ValvivioValidationError(DirectCast(Me, Object), New String() {"LicenseBody"}, Utils.GetDataValidationResource("InvalidLicense"), ToString()))
                End If
            End If
            ' An unlock code without a license body is reported as an invalid license.
            If Not String.IsNullOrEmpty(Me.UnlockCode) AndAlso String.IsNullOrEmpty(Me.LicenseBody) Then
                validationErrors.Add(New ValvivioValidationError(DirectCast(Me, Object), New String() {"LicenseBody"}, Utils.GetDataValidationResource("InvalidLicense"), ToString()))
            End If
        End If
        Return validationErrors.Count = 0
    End Function

    ''' <summary>
    ''' Runs normal validation, then cross-license checks against SoftwareRegistration: any license
    ''' with a body needs a Basic license body, and the three enterprise client types also need an
    ''' Enterprise license body. The unlock code is checked only when both code and body are
    ''' present.
    ''' </summary>
    Public Function ValidateForRegistration(validationErrors As System.Collections.Generic.List(Of ValvivioValidationError)) As Boolean
        Validate(validationErrors)
        If Not String.IsNullOrEmpty(Me.LicenseBody) Then
            If String.IsNullOrEmpty(SoftwareRegistration.BasicLicense.LicenseBody) Then
                validationErrors.Add(New ValvivioValidationError(DirectCast(Me, Object), New String() {""}, Utils.GetDataValidationResource("BasicLicenseMissing"), ToString()))
            End If
        End If
        If Not String.IsNullOrEmpty(Me.LicenseBody) Then
            If String.IsNullOrEmpty(SoftwareRegistration.EnterpriseLicense.LicenseBody) Then
                If Me.Type = LicenseType.EnterpriseSingleClient OrElse Me.Type = LicenseType.EnterpriseFivePackClient OrElse Me.Type = LicenseType.EnterpriseTenPackClient Then
                    validationErrors.Add(New ValvivioValidationError(DirectCast(Me, Object), New String() {""}, Utils.GetDataValidationResource("EnterpriseLockoutMissingEnterpriseBasicLicense"), ToString()))
                End If
            End If
        End If
        If Not String.IsNullOrEmpty(Me.UnlockCode) Then
            If Not String.IsNullOrEmpty(LicenseBody) Then
                If Not ValidateUnlockCode() Then
                    validationErrors.Add(New ValvivioValidationError(DirectCast(Me, Object), New String() {"UnlockCode"}, Utils.GetDataValidationResource("InvalidRegistrationUnlockCode"), ToString()))
                End If
            End If
        End If
        Return validationErrors.Count = 0
    End Function

    ''' <summary>
    ''' Rebuilds the expected code from fixed character positions of the full license value and the
    ''' first and last two characters of the machine key, concatenating the computed numbers and
    ''' text slices, then requires an exact, case-sensitive match with UnlockCode. Falls back to
    ''' SoftwareRegistration.MachineKey when no key is passed.
    ''' </summary>
    Private Function ValidateUnlockCode(Optional machineKey As String = "") As Boolean

        If (Not String.IsNullOrEmpty(Me.UnlockCode)) AndAlso (Not String.IsNullOrEmpty(Me.LicenseBody)) Then
            If String.IsNullOrEmpty(machineKey) Then machineKey = SoftwareRegistration.MachineKey
            ' The fixed offsets need the formatted value, at least 30 characters long, with digits
            ' at each numeric slice; CInt throws on anything else.
            Dim One As Integer = CInt(Me.LicenseValue.Substring(3, 3)) Mod 14
            Dim Two As Integer = CInt(machineKey.Substring(0, 2)) * 3
            Dim Three As String = Me.LicenseValue.Substring(6, 3)
            Dim Four As Integer = CInt(Me.LicenseValue.Substring(12, 5)) * 5
            Dim Five As String = machineKey.Substring(0, 2)
            Dim Four_2 As Integer = CInt(Me.LicenseValue.Substring(21, 4)) * 4
            Dim Five_2 As Integer = CInt(machineKey.Substring(machineKey.Length - 2)) * 7
            Dim Six As Integer = CInt(Me.LicenseValue.Substring(27, 3)) * 7
            Dim uCode As String = String.Format("{0}{1}{2}{3}{4}{5}{6}{7}", One.ToString, Two.ToString,
                                           Three, Four.ToString, Five, Four_2.ToString, Five_2.ToString,
                                           Six.ToString)
            ' The three-character slice starting at index 6 begins with the dash that follows the
            ' prefix, and stripping dashes here removes it before the comparison.
            Dim clean As String = uCode.Replace("-", "")

            If clean = Me.UnlockCode Then
                Return True
            End If
        End If

        Return False
    End Function

    ''' <summary>
    ''' Swaps the underlying row (for example after a reload) and tells listeners that every value
    ''' may have changed.
    ''' </summary>
    Protected Friend Sub ChangeRow(newRow As Object)
        _row = newRow
        RaisePropertyChangedEvents()
    End Sub

    ''' <summary>
    ''' Silently does nothing for deleted rows, licenses missing a code or body, and licenses that
    ''' are already registered; a code that fails the check adds a validation error instead of
    ''' throwing.
    ''' </summary>
    Protected Friend Sub Register(machineKey As String, validationErrors As System.Collections.Generic.List(Of ValvivioValidationError), ownerIDs As List(Of Guid), ByRef ownerIndex As Integer, transaction As DbTransaction)
        If Not _row.RowState = DataRowState.Deleted Then
            If (Not String.IsNullOrEmpty(UnlockCode)) AndAlso (Not String.IsNullOrEmpty(Me.LicenseBody)) Then
                If Not Me.IsRegistered Then
                    If ValidateUnlockCode(machineKey) Then

                        ' History records the change from False, and the column is written
                        ' directly rather than through the IsRegistered setter.
                        _propertyHistory.Add("IsRegistered", False, Me, False, "", True, Nothing)
                        _row("IsRegistered") = True
                        _wasModified = True
                        ' Saving while registered writes a Registered audit record before any
                        ' child licenses exist.
                        Save(transaction)

                        ' Creates one child per seat: one for single packs, five for five-packs,
                        ' ten for ten-packs, three for Enterprise; every other type gets none.
                        Select Case Type
                            Case LicenseType.AdditionalSingleClient
                                _newLicenses.Add(New AssignableLicense(Me.ID, Nothing, LicenseType.AdditionalSingleClient))
                            Case LicenseType.AdditionalFivePackClient
                                For i As Integer = 0 To 4
                                    _newLicenses.Add(New AssignableLicense(Me.ID, Nothing, LicenseType.AdditionalFivePackClient))
                                Next
                            Case LicenseType.AdditionalTenPackClient
                                For i As Integer = 0 To 9
                                    _newLicenses.Add(New AssignableLicense(Me.ID, Nothing, LicenseType.AdditionalTenPackClient))
                                Next
                            Case LicenseType.EnterpriseSingleClient
                                ' Enterprise client seats take owner IDs in order from ownerIndex,
                                ' which is ByRef so successive Register calls hand each owner out
                                ' once. With three IDs and ownerIndex 0, a five-pack assigns three
                                ' owners, leaves ownerIndex at 3 and creates two unowned seats.
                                If ownerIDs IsNot Nothing AndAlso ownerIDs.Count > 0 AndAlso ownerIndex < ownerIDs.Count Then
                                    _newLicenses.Add(New AssignableLicense(Me.ID, ownerIDs(ownerIndex), LicenseType.EnterpriseSingleClient))
                                    ownerIndex += 1
                                Else
                                    _newLicenses.Add(New AssignableLicense(Me.ID, Nothing, LicenseType.EnterpriseSingleClient))
                                End If
                            Case LicenseType.EnterpriseFivePackClient
                                For i As Integer = 0 To 4
                                    If ownerIDs IsNot Nothing AndAlso ownerIDs.Count > 0 AndAlso ownerIndex < ownerIDs.Count Then
                                        _newLicenses.Add(New AssignableLicense(Me.ID, ownerIDs(ownerIndex), LicenseType.EnterpriseFivePackClient))
                                        ownerIndex += 1
                                    Else
                                        _newLicenses.Add(New AssignableLicense(Me.ID, Nothing, LicenseType.EnterpriseFivePackClient))
                                    End If
                                Next
                            Case LicenseType.EnterpriseTenPackClient
                                For i As Integer = 0 To 9
                                    If ownerIDs IsNot Nothing AndAlso ownerIDs.Count > 0 AndAlso ownerIndex < ownerIDs.Count Then
                                        _newLicenses.Add(New AssignableLicense(Me.ID, ownerIDs(ownerIndex), LicenseType.EnterpriseTenPackClient))
                                        ownerIndex += 1
                                    Else
                                        _newLicenses.Add(New AssignableLicense(Me.ID, Nothing, LicenseType.EnterpriseTenPackClient))
                                    End If
                                Next
                            Case LicenseType.Enterprise
                                For i As Integer = 0 To 2
                                    _newLicenses.Add(New AssignableLicense(Me.ID, Nothing, LicenseType.Enterprise))
                                Next
                            Case LicenseType.ReverseNetworkSingle
                                _newLicenses.Add(New AssignableLicense(Me.ID, Nothing, LicenseType.ReverseNetworkSingle))
                            Case LicenseType.ReverseNetworkFivePack
                                For i As Integer = 0 To 4
                                    _newLicenses.Add(New AssignableLicense(Me.ID, Nothing, LicenseType.ReverseNetworkFivePack))
                                Next
                            Case LicenseType.ReverseNetworkTenPack
                                For i As Integer = 0 To 9
                                    _newLicenses.Add(New AssignableLicense(Me.ID, Nothing, LicenseType.ReverseNetworkTenPack))
                                Next
                        End Select
                        ' Children are saved in the caller's transaction but stay pending in
                        ' _newLicenses until AcceptChanges or RejectChanges.
                        For Each license As AssignableLicense In _newLicenses
                            license.Save(transaction)
                        Next
                        OnPropertyChanged(IsRegisteredEventArgs)
                    Else
                        validationErrors.Add(New ValvivioValidationError(DirectCast(Me, Object), New String() {"UnlockCode"}, Utils.GetDataValidationResource("InvalidRegistrationUnlockCode"), ToString()))
                    End If
                End If
            End If
        End If
    End Sub

#Region "Serial Number Registration IDs"

    ''' <summary>
    ''' Lazily built map from license type to the registration-service license type ID; it holds
    ''' exactly the twenty types that have prefixes.
    ''' </summary>
    Private Shared ReadOnly Property SerialNumberRegistrationIDs As Dictionary(Of LicenseType, Guid)
        Get
            If _serialNumberRegistrationIDs Is Nothing Then
                _serialNumberRegistrationIDs = New Dictionary(Of LicenseType, Guid)
                _serialNumberRegistrationIDs.Add(LicenseType.ActiveDirectory, Guid.Parse("d97225b6-a510-4e5e-8405-c6319945d459"))
                _serialNumberRegistrationIDs.Add(LicenseType.AdditionalSingleClient, Guid.Parse("0c99ef70-8e5d-41ed-85fe-77f52e56e72e"))
                _serialNumberRegistrationIDs.Add(LicenseType.AdditionalFivePackClient, Guid.Parse("af4051e5-5534-4015-a260-92c442c400c4"))
                _serialNumberRegistrationIDs.Add(LicenseType.AdditionalTenPackClient, Guid.Parse("3431361a-cceb-40d0-9a5a-822b40aac686"))
                _serialNumberRegistrationIDs.Add(LicenseType.Basic, Guid.Parse("52713d03-7f3d-40ce-a6fc-a1da6e8ce89f"))
                _serialNumberRegistrationIDs.Add(LicenseType.CardScanning, Guid.Parse("e64194f8-1c22-4948-acf4-c5c10d2bb7c3"))
                _serialNumberRegistrationIDs.Add(LicenseType.EnhancedLockdown, Guid.Parse("e835aa28-df7a-4f3c-964b-04f2ec737503"))
                _serialNumberRegistrationIDs.Add(LicenseType.Enterprise, Guid.Parse("262b80ca-eb03-4e1f-89ab-dfccdf0b1dd3"))
                _serialNumberRegistrationIDs.Add(LicenseType.EnterpriseSingleClient, Guid.Parse("fdbc9544-5bbf-4f9c-9c77-6a9d98bc2ad3"))
                _serialNumberRegistrationIDs.Add(LicenseType.EnterpriseFivePackClient, Guid.Parse("9851943b-9cec-4323-acca-619438e325f2"))
                _serialNumberRegistrationIDs.Add(LicenseType.EnterpriseTenPackClient, Guid.Parse("1a3fcdeb-4cb2-4900-9e13-730d39d0f69c"))
                _serialNumberRegistrationIDs.Add(LicenseType.FullSQL, Guid.Parse("09b20c5a-c73e-4204-b963-d89bc255d339"))
                _serialNumberRegistrationIDs.Add(LicenseType.Intrusion, Guid.Parse("198fa481-2d84-4948-adc4-29812e5a0a9c"))
                _serialNumberRegistrationIDs.Add(LicenseType.ReverseNetworkSingle, Guid.Parse("d3d3bba4-213c-46d3-8cf2-42dca9363882"))
                _serialNumberRegistrationIDs.Add(LicenseType.ReverseNetworkFivePack, Guid.Parse("61a3cd4f-5309-4ee7-8d74-e22191ad6602"))
                _serialNumberRegistrationIDs.Add(LicenseType.ReverseNetworkTenPack, Guid.Parse("80d7fdc6-b993-40c8-92fe-1bfdccda7813"))
                _serialNumberRegistrationIDs.Add(LicenseType.SDK, Guid.Parse("9c64f3b9-5186-40f5-8545-2b858608d24b"))
                _serialNumberRegistrationIDs.Add(LicenseType.Video, Guid.Parse("4fc0d54b-436b-4508-b011-a1d1b98daee0"))
                _serialNumberRegistrationIDs.Add(LicenseType.VirtualElevator, Guid.Parse("f005e225-5c00-4907-a228-4cc450ee6134"))
                _serialNumberRegistrationIDs.Add(LicenseType.Web, Guid.Parse("fa9a28d7-fb7e-4dd5-80a7-0a07b5423225"))
            End If
            Return _serialNumberRegistrationIDs
        End Get
    End Property

    Protected Friend Shared Function CheckLicenseSupport(licneseID As Guid) As Boolean
        Return SerialNumberRegistrationIDs.ContainsValue(licneseID)
    End Function

    ''' <summary>
    ''' Linear scan over the map; returns Nothing when no type carries the given ID.
    ''' </summary>
    Protected Friend Shared Function GetLicenseType(licneseID As Guid) As LicenseType?
        GetLicenseType = Nothing
        For Each kvp As KeyValuePair(Of LicenseType, Guid) In SerialNumberRegistrationIDs
            If kvp.Value = licneseID Then GetLicenseType = kvp.Key
        Next
    End Function

    ''' <summary>
    ''' Returns Nothing for a type with no entry rather than throwing.
    ''' </summary>
    Protected Friend Shared Function GetLicenseID(liceneseID As LicenseType) As Guid?
        If SerialNumberRegistrationIDs.ContainsKey(liceneseID) Then
            Return SerialNumberRegistrationIDs(liceneseID)
        End If
        Return Nothing
    End Function

#End Region

    ''' <summary>
    ''' Packages the full prefixed value with the type's service ID; the dictionary indexer throws
    ''' for a type missing from the map.
    ''' </summary>
    Protected Friend Function ToSerialNumberRegistration() As SerialNumberRegistration
        Return New SerialNumberRegistration With {.SerialNumber = LicenseValue, .LicenseTypeID = SerialNumberRegistrationIDs(Me.Type)}
    End Function

    ''' <summary>
    ''' Applies a registration-service reply: a returned unlock code is stored and marks the license
    ''' modified, otherwise any error text becomes a validation error on LicenseBody. A Nothing
    ''' reply, or one with neither code nor error, changes nothing.
    ''' </summary>
    Protected Friend Sub SetFromSerialNumberRegistration(snr As SerialNumberRegistration, validationErrors As System.Collections.Generic.List(Of ValvivioValidationError))
        If snr IsNot Nothing Then
            If Not String.IsNullOrEmpty(snr.Unlock) Then
                UnlockCode = snr.Unlock
            Else
                If Not String.IsNullOrEmpty(snr.Error) Then
                    validationErrors.Add(New ValvivioValidationError(DirectCast(Me, Object), New String() {"LicenseBody"}, snr.Error))
                End If
            End If
        End If
    End Sub

End Class
