' Wraps one DataRow that joins a credential to a site and exposes that pair's options (temporary
' flag, validity dates, limited uses, assigned and temporary groups, door flags) as properties
' that read and write the row directly. Most data-member properties do nothing unless Site
' resolves for the current principal and the row is neither Detached nor Deleted; in that case
' getters return defaults and setters are ignored. Each setter records the old value in
' _propertyHistory before writing and then raises PropertyChanged. Save writes an audit system
' transaction, the row and the group list inside the caller's DbTransaction, and AcceptChanges or
' RejectChanges must follow to settle the row, the groups, the site's bookkeeping and any pending
' transactions. Issue-code members check the thread principal and call the data layer for BEST
' card formats.
Imports System.ComponentModel.DataAnnotations
Imports System.Runtime.Serialization
Imports Valvivio.Enums
Imports System.ComponentModel
Imports System.Threading
Imports System.Security

''' <summary>
''' Serialized through DataContract, with Site at Order 0 so it comes first. Equality and hashing
''' are keyed on the site alone, so two settings objects for one site compare equal whatever
''' credential they belong to.
''' </summary>
<DataContract()>
Public Class CredentialSettingsBySite
    Inherits Base
    Implements INotifyPropertyChanged
    Implements IEquatable(Of CredentialSettingsBySite)
    Implements IEquatable(Of Site)

#Region " Member Variables "

    ''' <summary>
    ''' Cache filled lazily by the Site getter from the principal's enrolled sites, or set directly
    ''' by the constructors that create or copy settings.
    ''' </summary>
    Private _site As Site
    ''' <summary>
    ''' Stays Nothing until AssignedGroups is first read with a known site. Save, Validate,
    ''' AcceptChanges, RejectChanges and Refresh test for Nothing, so an unloaded list is never
    ''' built just to be saved or checked.
    ''' </summary>
    Private _assignedGroups As GroupList
    ''' <summary>
    ''' Held only in memory, not in the row; Save reads it to choose between the removal path and
    ''' the normal update path.
    ''' </summary>
    Private _markedForDeletion As Boolean
    ''' <summary>
    ''' Audit record for removing these settings from the site. Delete or Save creates it once and
    ''' later calls reuse it, so only one removal entry is written; AcceptChanges and RejectChanges
    ''' clear it.
    ''' </summary>
    Private _deletedSystemTransaction As SystemTransaction = Nothing
    ''' <summary>
    ''' Audit record for created, updated or encoded settings. Save rejects any leftover one before
    ''' building a new one, and AcceptChanges or RejectChanges releases it.
    ''' </summary>
    Private _systemTransaction As SystemTransaction = Nothing
    ''' <summary>
    ''' Copied from the row in every constructor. _siteID also feeds GetHashCode, so the hash does
    ''' not move when the row is edited or replaced.
    ''' </summary>
    Private _credentialID As Guid
    Private _siteID As Guid
    ''' <summary>
    ''' Re-raises CollectionChanged from the assigned group list so owners can listen here instead
    ''' of on the list.
    ''' </summary>
    Friend Event ChildCollectionChanged(sender As Object, e As Specialized.NotifyCollectionChangedEventArgs)
    Private _cardFormat As CardFormat
    ''' <summary>
    ''' Reused by every LimitedUses set. MemberName tells Validator.ValidateProperty to apply the
    ''' attributes declared on LimitedUses, namely the Range below.
    ''' </summary>
    Private LimitedUsesValidationContext = New ValidationContext(Me, Nothing, Nothing) With {.MemberName = "LimitedUses"}
    Private EnablePresent2DoorToggleValidationContext = New ValidationContext(Me, Nothing, Nothing) With {.MemberName = "EnablePresent2DoorToggle"}

#End Region

#Region " Properties "

#Region " Data Members "

    ''' <summary>
    ''' Returns False when there is no site or the row is not live. The AndAlso chain
    ''' short-circuits, so the column is read and converted to Boolean only for a live row.
    ''' </summary>
    <DataMember(Name:="IsTemporary", Order:=1)>
    Public Property IsTemporary() As Boolean
        Get
            Return Not Me.Site Is Nothing AndAlso Not _row.RowState = DataRowState.Detached AndAlso
                                Not _row.RowState = DataRowState.Deleted AndAlso _row("IsTemporary")
        End Get
        Set(value As Boolean)
            If Not Me.Site Is Nothing AndAlso
                    Not _row.RowState = DataRowState.Detached AndAlso
                    Not _row.RowState = DataRowState.Deleted Then
                ' Old value is stored first so the audit record can show before and after.
                _propertyHistory.Add("IsTemporary", IsTemporary, Me)
                _row("IsTemporary") = value
                ' Clearing the flag raises ValidFrom and ValidTo so bound views refresh the date
                ' fields; the dates themselves stay in the row.
                If Not value Then
                    OnPropertyChanged(ValidFromEventArgs)
                    OnPropertyChanged(ValidToEventArgs)
                End If
                OnPropertyChanged(IsTemporaryEventArgs)
            End If
        End Set

    End Property
    ''' <summary>
    ''' Shared, reused instances avoid allocating event args on every change.
    ''' </summary>
    Protected Shared ReadOnly IsTemporaryEventArgs As New PropertyChangedEventArgs("IsTemporary")

    ''' <summary>
    ''' The range 0 to 250 is enforced in the setter before anything is written.
    ''' </summary>
    <Range(0, 250, ErrorMessageResourceName:="RangeLimitedUses", ErrorMessageResourceType:=GetType(My.Resources.DataValidation))>
    <DataMember(Name:="LimitedUses", Order:=4, EmitDefaultValue:=False)>
    Public Property LimitedUses() As Integer?
        Get
            ' Returns Nothing when there is no site, the row is not live or the column holds
            ' DBNull.
            If Not Me.Site Is Nothing AndAlso
                    Not _row.RowState = DataRowState.Detached AndAlso
                    Not IsDBNull(_row("LimitedUses")) AndAlso
                    Not _row.RowState = DataRowState.Deleted Then
                Return _row("LimitedUses")
            End If
            Return Nothing

        End Get
        Set(value As Integer?)
            If Not Me.Site Is Nothing AndAlso
                    Not _row.RowState = DataRowState.Detached AndAlso
                    Not _row.RowState = DataRowState.Deleted Then

                ' Throws ValidationException for an out-of-range value before history or row
                ' change, so setting 251 leaves everything as it was. Nothing passes, because
                ' RangeAttribute treats null as valid.
                Validator.ValidateProperty(value, LimitedUsesValidationContext)

                _propertyHistory.Add("LimitedUses", LimitedUses, Me)
                ' Nothing is stored as DBNull, which the getter turns back into Nothing.
                _row("LimitedUses") = If(value Is Nothing, DBNull.Value, DirectCast(value, Object))
                ' Keeps the original column equal to the new value, so after setting 5 both
                ' LimitedUses and OriginalLimitedUses read 5.
                _row("OriginalLimitedUses") = _row("LimitedUses")
                OnPropertyChanged(LimitedUsesEventArgs)
                OnPropertyChanged(OriginalLimitedUsesEventArgs)
            End If
        End Set
    End Property
    Protected Shared ReadOnly LimitedUsesEventArgs As New PropertyChangedEventArgs("LimitedUses")
    Protected Shared ReadOnly OriginalLimitedUsesEventArgs As New PropertyChangedEventArgs("OriginalLimitedUses")

    ''' <summary>
    ''' The getter yields 0 instead of Nothing when there is no site, the row is not live or the
    ''' column is DBNull. The private setter is empty, so the value changes only through
    ''' LimitedUses.
    ''' </summary>
    <DataMember(Name:="OriginalLimitedUses", Order:=5, EmitDefaultValue:=False)>
    Public Property OriginalLimitedUses() As UInteger?
        Get
            Return If(Me.Site Is Nothing OrElse
                   _row.RowState = DataRowState.Detached OrElse
                   IsDBNull(_row("OriginalLimitedUses")) OrElse
                   _row.RowState = DataRowState.Deleted, 0UI, Convert.ToUInt32(_row("OriginalLimitedUses")))
        End Get
        Private Set(value As UInteger?)
        End Set
    End Property

    ''' <summary>
    ''' Shared by the IsTemporary, ValidFrom and ValidTo setters and by SetTemporaryDateRange.
    ''' </summary>
    Protected Shared ReadOnly ValidFromEventArgs As New PropertyChangedEventArgs("ValidFrom")
    Protected Shared ReadOnly ValidToEventArgs As New PropertyChangedEventArgs("ValidTo")

    ''' <summary>
    ''' Toggling the flag also tells the site to drop or restore this credential; without a site
    ''' neither the flag nor the site changes.
    ''' </summary>
    Public Property MarkedForDeletion() As Boolean
        Get
            Return _markedForDeletion
        End Get
        Set(value As Boolean)
            If Not Me.Site Is Nothing Then
                _markedForDeletion = value
                ' True removes the credential from the site's setting list and False adds it back,
                ' the same pair the constructors and AcceptChanges/RejectChanges work with.
                If _markedForDeletion Then
                    Me.Site.RemoveCredentialSetting(_credentialID)
                Else
                    Me.Site.AddCredentialSetting(_credentialID)
                End If
                OnPropertyChanged(MarkedForDeletionEventArgs)
            End If
        End Set
    End Property
    Protected Shared ReadOnly MarkedForDeletionEventArgs As New PropertyChangedEventArgs("MarkedForDeletion")

    ''' <summary>
    ''' Nothing when Parent is not a Credential.
    ''' </summary>
    Public ReadOnly Property Credential() As Credential
        Get
            Return TryCast(Me.Parent, Credential)
        End Get
    End Property

    ''' <summary>
    ''' Any row state other than Unchanged counts, including Added, Detached and Deleted, as does a
    ''' loaded group list that reports changes.
    ''' </summary>
    Public Overrides ReadOnly Property WasModified() As Boolean
        Get
            Return _row.RowState <> DataRowState.Unchanged OrElse (Not _assignedGroups Is Nothing AndAlso _assignedGroups.WasModified)
        End Get
    End Property

    ''' <summary>
    ''' For a Detached or Deleted row the cached _site is returned as it is, with no principal
    ''' lookup.
    ''' </summary>
    <DataMember(Name:="Site", Order:=0)>
    Public Property Site() As Site
        Get
            If Not _row.RowState = DataRowState.Detached AndAlso Not _row.RowState = DataRowState.Deleted Then
                ' A failed lookup leaves _site Nothing, so the lookup is tried again on the next
                ' read.
                If _site Is Nothing Then
                    ' The site is looked up in the EnrolledSites of the current thread principal.
                    ' The cast throws InvalidCastException if that principal is not a
                    ' ValvivioPrincipal.
                    _site = CType(Thread.CurrentPrincipal, ValvivioPrincipal).EnrolledSites.FirstOrDefault(Function(x As Site) x.ID.Equals(_row("Site_ID")))
                Else
                    ' Once cached, every read checks that the site is still enrolled for the
                    ' current principal. If it is not, Nothing is returned but _site is kept, so
                    ' the guarded properties act as absent until the principal has the site again.
                    Dim enrolledSite = CType(Thread.CurrentPrincipal, ValvivioPrincipal).EnrolledSites.FirstOrDefault(Function(x As Site) x.ID.Equals(_site.ID))
                    If enrolledSite Is Nothing Then Return Nothing
                End If
            End If
            Return _site
        End Get
        Private Set(value As Site)
        End Set
    End Property

    ''' <summary>
    ''' Nothing when there is no site, the row is not live or the column is DBNull.
    ''' </summary>
    <DataMember(Name:="ValidFrom", Order:=2, EmitDefaultValue:=False)>
    Public Property ValidFrom() As DateTime?
        Get
            Return If(Me.Site Is Nothing OrElse
                   _row.RowState = DataRowState.Detached OrElse
                   _row.RowState = DataRowState.Deleted OrElse
                   IsDBNull(_row("ValidFrom")), Nothing, CType(_row("ValidFrom"), DateTime?))
        End Get
        Set(value As DateTime?)
            If Not Me.Site Is Nothing AndAlso
                    Not _row.RowState = DataRowState.Detached AndAlso
                    Not _row.RowState = DataRowState.Deleted Then

                ' With either date Nothing the comparison is Nothing, which If treats as False, so
                ' no check is made. With ValidTo on the 10th, setting the 10th throws and the 9th
                ' passes.
                If value >= ValidTo Then Throw New ValidationException(Utils.GetResource("FromDateGreaterThanToDate"))

                _propertyHistory.Add("ValidFrom", ValidFrom, Me)
                _row("ValidFrom") = If(value Is Nothing, DBNull.Value, DirectCast(value, Object))
                OnPropertyChanged(ValidFromEventArgs)
                ' Both are raised because whether each one is valid depends on the other.
                OnPropertyChanged(ValidToEventArgs)
            End If
        End Set
    End Property

    <DataMember(Name:="ValidTo", Order:=3, EmitDefaultValue:=False)>
    Public Property ValidTo() As DateTime?
        Get
            Return If(Me.Site Is Nothing OrElse
                   _row.RowState = DataRowState.Detached OrElse
                   _row.RowState = DataRowState.Deleted OrElse
                   IsDBNull(_row("ValidTo")), Nothing, CType(_row("ValidTo"), DateTime?))
        End Get
        Set(value As DateTime?)

            If Not Me.Site Is Nothing AndAlso
                    Not _row.RowState = DataRowState.Detached AndAlso
                    Not _row.RowState = DataRowState.Deleted Then

                ' Mirrors the ValidFrom check, so equal dates are rejected from either side.
                If value <= ValidFrom Then Throw New ValidationException(Utils.GetResource("ToDateBeforeFromDate"))

                _propertyHistory.Add("ValidTo", ValidTo, Me)
                _row("ValidTo") = If(value Is Nothing, DBNull.Value, DirectCast(value, Object))
                OnPropertyChanged(ValidFromEventArgs)
                OnPropertyChanged(ValidToEventArgs)

            End If
        End Set
    End Property

    ''' <summary>
    ''' Built on the first read once a site resolves and Nothing until then. The handler forwards
    ''' list changes through ChildCollectionChanged.
    ''' </summary>
    <DataMember(Name:="AssignedGroups", Order:=7)>
    Public ReadOnly Property AssignedGroups() As GroupList
        Get
            If _assignedGroups Is Nothing AndAlso Not Me.Site Is Nothing Then
                _assignedGroups = New GroupList(Me)
                AddHandler _assignedGroups.CollectionChanged, AddressOf ChildCollectionChangedHandler
            End If
            Return _assignedGroups
        End Get
    End Property

    ''' <summary>
    ''' License-driven ceiling: 10 without an Enterprise license, and with one 30 when
    ''' AppSettings.SymelorIntegratedMode is set or 40 otherwise.
    ''' </summary>
    Public Shared ReadOnly Property MaxGroups() As Integer
        Get
            If SoftwareRegistration.IsLicensedFor(LicenseType.Enterprise) Then
                If ApplicationSettings.AppSettings.SymelorIntegratedMode Then
                    Return 30
                Else
                    Return 40
                End If
            Else
                Return 10
            End If
        End Get
    End Property

    ''' <summary>
    ''' Read only under an Enterprise license. The stored ID is matched against the site's groups
    ''' with First, which throws if that group is no longer in the site.
    ''' </summary>
    <DataMember(Name:="TemporaryGroup", Order:=6, EmitDefaultValue:=False)>
    Public Property TemporaryGroup() As Group
        Get
            If SoftwareRegistration.IsLicensedFor(LicenseType.Enterprise) AndAlso
                    Not Me.Site Is Nothing AndAlso
                    Not _row.RowState = DataRowState.Detached AndAlso
                    Not _row.RowState = DataRowState.Deleted AndAlso
                    Not IsDBNull(_row("TemporaryGroup_ID")) Then

                Return Me.Site.Groups.First(Function(x) x.ID.Equals(_row("TemporaryGroup_ID")))

            Else
                Return Nothing
            End If
        End Get
        Set(value As Group)
            If SoftwareRegistration.IsLicensedFor(LicenseType.Enterprise) AndAlso
                    Not Me.Site Is Nothing AndAlso
                    Not _row.RowState = DataRowState.Detached AndAlso
                    Not _row.RowState = DataRowState.Deleted Then

                ' Nothing clears the group without checks. Any other group must belong to the site
                ' and already be assigned to this credential, so callers add it to AssignedGroups
                ' first.
                If Not value Is Nothing Then
                    'Check the group is supported by the site
                    If Not Me.Site.Groups.Contains(value) Then Throw New ArgumentException(Utils.GetResource("GroupNotInSite"))

                    'Check the group is applied to the credential
                    If Not Me.AssignedGroups.Contains(value) Then Throw New ArgumentException(Utils.GetResource("GroupNotAppliedToCredential"))
                End If

                _propertyHistory.Add("TemporaryGroup", TemporaryGroup, Me)
                ' Only the group's ID is stored, and the getter resolves it again from the site.
                _row("TemporaryGroup_ID") = If(value Is Nothing, DBNull.Value, DirectCast(value.ID, Object))
                OnPropertyChanged(TemporaryGroupEventArgs)
            End If
        End Set
    End Property
    Protected Shared ReadOnly TemporaryGroupEventArgs As New PropertyChangedEventArgs("TemporaryGroup")
    Protected Shared ReadOnly IssueCodeEventArgs As New PropertyChangedEventArgs("IssueCode")
    Protected Shared ReadOnly LastEncodedEventArgs As New PropertyChangedEventArgs("LastEncoded")

    ''' <summary>
    ''' Unlike the guarded properties, this reads and writes the row with no site or row-state
    ''' check; DBNull reads as False.
    ''' </summary>
    Public Property EnablePresent2DoorToggle As Boolean
        Get
            Return If(IsDBNull(_row("EnablePresent2DoorToggle")), False, CType(_row("EnablePresent2DoorToggle"), Boolean))
        End Get
        Set(value As Boolean)
            _propertyHistory.Add("EnablePresent2DoorToggle", EnablePresent2DoorToggle, Me)
            _row("EnablePresent2DoorToggle") = value
            OnPropertyChanged(EnablePresent2DoorToggleEvenArgs)
        End Set
    End Property
    Protected Shared ReadOnly EnablePresent2DoorToggleEvenArgs As New PropertyChangedEventArgs("EnablePresent2DoorToggle")

    ''' <summary>
    ''' Backed by the DeadboltOverrideEnabled column, and the history entry uses that column name
    ''' instead of the property name.
    ''' </summary>
    Public Property EnableDeadboltOverride As Boolean
        Get
            Return If(IsDBNull(_row("DeadboltOverrideEnabled")), False, CType(_row("DeadboltOverrideEnabled"), Boolean))
        End Get
        Set(value As Boolean)
            _propertyHistory.Add("DeadboltOverrideEnabled", EnableDeadboltOverride, Me)
            _row("DeadboltOverrideEnabled") = value
            OnPropertyChanged(EnableDeadboltOverrideEventArgs)
        End Set
    End Property
    Protected Shared ReadOnly EnableDeadboltOverrideEventArgs As New PropertyChangedEventArgs("EnableDeadboltOverride")
#End Region

#Region " Issue Code "

    ''' <summary>
    ''' Queried from the data layer on every read, not cached. Returns -1 when the parent credential
    ''' has no card number or no BEST number; the CType throws if Parent is not a Credential.
    ''' </summary>
    <Range(0, 99, ErrorMessageResourceName:="IssueCodeOutOfRange", ErrorMessageResourceType:=GetType(My.Resources.DataValidation))>
    Public ReadOnly Property IssueCode() As Integer
        Get
            Dim currentIssueCode = -1
            If Not String.IsNullOrEmpty(CType(Parent, Credential).CardNumber) Then
                If Not String.IsNullOrEmpty(CType(Parent, Credential).BestNumber) Then
                    currentIssueCode = DAL.Credential.GetIssueCode(CType(Parent, Credential).CardNumber, Site.ID)
                End If
            End If
            Return currentIssueCode
        End Get
    End Property

    ''' <summary>
    ''' Requires a ValvivioPrincipal in the View-Credentials role and a BEST card format, works out
    ''' the code with GetEncodeIssueCode, then stores it with the principal's ID. The issue-code and
    ''' last-encoded change events fire only after a successful call.
    ''' </summary>
    Public Function UpdateIssueCode(incrementIssueCode As Boolean) As Boolean

        If Not TypeOf Thread.CurrentPrincipal Is ValvivioPrincipal Then
            Throw New SecurityException
        End If

        If Not Thread.CurrentPrincipal.IsInRole("View-Credentials") Then
            Throw New SecurityException
        End If

        ' _cardFormat is assigned only in the constructors from the credential's format at that
        ' time.
        If _cardFormat Is Nothing OrElse _cardFormat.FormatType <> CardFormatTypes.Best Then
            Throw New InvalidOperationException("You cannot encode this card type")
        End If

        ' An IssueCodeOrder below 1 marks a format that carries no issue code, so there is nothing
        ' to increment.
        If incrementIssueCode AndAlso _cardFormat.IssueCodeOrder < 1 Then
            Throw New InvalidOperationException("You cannot increment the issue code for a card format that does not use issue code")
        End If

        Dim encodeIssueCode As Integer = GetEncodeIssueCode(incrementIssueCode)

        Dim result As Boolean
        Try
            result = DAL.Credential.UpdateIssueCode(Me.Credential.ID(), Me.Credential.Person.ID(), Site.ID, encodeIssueCode, CType(Thread.CurrentPrincipal, ValvivioPrincipal).ID)
        Catch ex As Exception
            result = False
            ErrorManagement.LogError(ex.ToString)
            ' Logs and rethrows, so the change events below are skipped when the update fails.
            Throw ex
        End Try

        OnPropertyChanged(IssueCodeEventArgs)
        OnPropertyChanged(LastEncodedEventArgs)

        Return result

    End Function

    ''' <summary>
    ''' _cardFormat must be set here; UpdateIssueCode checks this before calling. Format with
    ''' IssueCodeOrder 0 gives -1. A guest-token format turns a missing code (-1) into 0 even when
    ''' incrementing, and adds 1 only to an existing code. Other formats turn -1 into 0 and then add
    ''' 1 if asked, so -1 with increment gives 1. The argument goes through CBool.
    ''' </summary>
    Public Function GetEncodeIssueCode(incrementIssueCode As Object) As Integer

        If Not TypeOf Thread.CurrentPrincipal Is ValvivioPrincipal Then
            Throw New SecurityException
        End If

        If Not Thread.CurrentPrincipal.IsInRole("View-Credentials") Then
            Throw New SecurityException
        End If

        Dim encodeIssueCode = IssueCode

        If _cardFormat.IssueCodeOrder = 0 Then
            encodeIssueCode = -1
        Else
            If _cardFormat.GuestTokenFormat Then
                If encodeIssueCode < 0 Then
                    encodeIssueCode = 0
                Else
                    If CBool(incrementIssueCode) Then
                        encodeIssueCode += 1
                    End If

                End If
            Else
                If encodeIssueCode < 0 Then encodeIssueCode = 0
                If CBool(incrementIssueCode) Then encodeIssueCode += 1
            End If


            Dim maxIssueCode As Integer
            ' Builds a string of nines IssueCodeLength long: length 2 gives 99, so 99 plus 1
            ' becomes 100 and wraps to 0. A length of 0 gives an empty string, TryParse fails, the
            ' maximum stays 0 and any positive code wraps to 0.
            Integer.TryParse(String.Empty.PadLeft(_cardFormat.IssueCodeLength, "9"c), maxIssueCode)
            If encodeIssueCode > maxIssueCode Then encodeIssueCode = 0
        End If

        Return encodeIssueCode

    End Function

    ''' <summary>
    ''' Records an encoding time without changing the issue code. It checks the principal's type but
    ''' not its role, then raises the same two change events as UpdateIssueCode.
    ''' </summary>
    Public Function UpdateLastEncodedDetails() As Boolean

        If Not TypeOf Thread.CurrentPrincipal Is ValvivioPrincipal Then
            Throw New SecurityException
        End If

        If _cardFormat Is Nothing OrElse _cardFormat.FormatType <> CardFormatTypes.Best Then
            Throw New InvalidOperationException("You cannot encode this card type")
        End If

        Dim result As Boolean
        Try
            result = DAL.Credential.UpdateLastEncoded(Me.Credential.ID(), Me.Credential.Person.ID(), Site.ID, CType(Thread.CurrentPrincipal, ValvivioPrincipal).ID)
        Catch ex As Exception
            result = False
            ErrorManagement.LogError(ex.ToString)
            Throw ex
        End Try

        OnPropertyChanged(IssueCodeEventArgs)
        OnPropertyChanged(LastEncodedEventArgs)

        Return result

    End Function

    ''' <summary>
    ''' Queried on every read. The stored value is converted from UTC through
    ''' Utils.ConvertDateFromUTCDate; Nothing when there is no card number or no record.
    ''' </summary>
    Public ReadOnly Property LastEncoded() As Date?

        Get

            If Not String.IsNullOrEmpty(CType(Parent, Credential).CardNumber) Then
                Dim lastEncodedDate = DAL.Credential.GetLastEncoded(CType(Parent, Credential).CardNumber, Site.ID)
                If lastEncodedDate.HasValue Then
                    Return Utils.ConvertDateFromUTCDate(lastEncodedDate.Value)
                End If
            End If

            Return Nothing

        End Get

    End Property


    ''' <summary>
    ''' Same lookup as the IssueCode property but for any card number and site, returning -1 for an
    ''' empty number.
    ''' </summary>
    Shared Function GetIssueCode(cardNumber As String, siteID As Guid) As Integer

        If Not TypeOf Thread.CurrentPrincipal Is ValvivioPrincipal Then
            Throw New SecurityException
        End If

        If String.IsNullOrEmpty(cardNumber) Then
            Return -1
        End If

        Return DAL.Credential.GetIssueCode(cardNumber, siteID)

    End Function

    ''' <summary>
    ''' Unlike LastEncoded, returns the stored value without converting it from UTC.
    ''' </summary>
    Shared Function GetLastEncodedDate(cardNumber As String, siteID As Guid) As DateTime?

        If Not TypeOf Thread.CurrentPrincipal Is ValvivioPrincipal Then
            Throw New SecurityException
        End If

        If String.IsNullOrEmpty(cardNumber) Then
            Return Nothing
        End If

        Return DAL.Credential.GetLastEncoded(cardNumber, siteID)

    End Function

    ''' <summary>
    ''' Checks run in order: principal type, then a required site (throws), then a missing format,
    ''' which returns Nothing instead of throwing.
    ''' </summary>
    Public Shared Function GetAssignedBestRooms(cardNumber As Integer, cardFormat As CardFormat, Site As Site) As DataTable

        If Not TypeOf Thread.CurrentPrincipal Is ValvivioPrincipal Then
            Throw New SecurityException
        End If

        If Site Is Nothing Then
            Throw New ArgumentException("Please provide the site", "site")
        End If

        If cardFormat Is Nothing Then
            Return Nothing
        End If

        If String.IsNullOrEmpty(cardNumber) Then
            Return Nothing
        End If

        Return DAL.Credential.GetAssignedBestRooms(cardNumber, cardFormat, Site)

    End Function

#End Region

    ''' <summary>
    ''' Uses the parent credential's current CardFormat, not the _cardFormat captured at
    ''' construction, and lets that format build the track data from the credential and these
    ''' settings.
    ''' </summary>
    Public Function GetCardEncodingData(incrementIssueCode As Boolean) As String
        Dim parentCredential As Credential = DirectCast(Parent, Credential)
        If parentCredential.CardFormat Is Nothing OrElse parentCredential.CardFormat.FormatType <> CardFormatTypes.Best Then
            Throw New InvalidOperationException("You cannot encode this type of card")
        End If
        Return parentCredential.CardFormat.GetACTrackData(parentCredential, Me, incrementIssueCode)

    End Function

    ''' <summary>
    ''' True when no credential holds this BEST number and issue code at the site (Guid.Empty) or
    ''' this credential holds it. The CType throws if BestNumber is not numeric.
    ''' </summary>
    Public Function IssueCodeBelongsToCredential() As Boolean

        Dim assignedCredentialID As Guid = DAL.Credential.GetCredentialAssignedToIssueCode(CType(Me.Credential.BestNumber(), Integer), Me.IssueCode(), Me.Site.ID())
        Return (assignedCredentialID.Equals(Guid.Empty) Or assignedCredentialID.Equals(Me.Credential.ID()))

    End Function

#End Region

#Region " Constructors "

    ''' <summary>
    ''' Wraps an existing row. The site is not known yet and is resolved lazily by the Site getter
    ''' from Site_ID.
    ''' </summary>
    Protected Friend Sub New(row As DataRow, parent As Credential)
        MyBase.New(row)
        Me.Parent = parent
        _cardFormat = parent.CardFormat
        _credentialID = CType(_row("Credential_ID"), Guid)
        _siteID = CType(_row("Site_ID"), Guid)
        _cardFormat = parent.CardFormat
        ' The shared data-layer event fires for every credential and site;
        ' CredentialSettingUpdated ignores pairs that are not this one.
        AddHandler DAL.JoinCredentialSettingsBySite.CredentialSettingUpdated, AddressOf CredentialSettingUpdated
    End Sub

    ''' <summary>
    ''' Creates a fresh row through the data layer for a credential newly given settings at a site.
    ''' </summary>
    Protected Friend Sub New(site As Site, credential As Credential)
        MyBase.New(DAL.JoinCredentialSettingsBySite.Create(credential.ID, site.ID), credential)
        Me._site = site
        Me.Parent = credential
        _cardFormat = credential.CardFormat
        ' The IsTemporary getter converts the column to Boolean, so it is seeded with False rather
        ' than left as DBNull.
        _row("IsTemporary") = False
        _credentialID = CType(_row("Credential_ID"), Guid)
        _siteID = CType(_row("Site_ID"), Guid)
        ' Registers the credential with the site, the counterpart of MarkedForDeletion's removal.
        Me.Site.AddCredentialSetting(_credentialID)
        AddHandler DAL.JoinCredentialSettingsBySite.CredentialSettingUpdated, AddressOf CredentialSettingUpdated
    End Sub

    ''' <summary>
    ''' Copy constructor used by Clone: same site, new target credential, fresh row.
    ''' </summary>
    Private Sub New(settings As CredentialSettingsBySite, target As Credential)

        MyBase.New(DAL.JoinCredentialSettingsBySite.Create(target.ID, settings.Site.ID), target)
        _site = settings.Site
        Parent = target
        _cardFormat = target.CardFormat

        ' Resets the row to known defaults so the setters below run their range and ordering
        ' checks against empty values. With ValidTo still DBNull, setting ValidFrom cannot fail
        ' the ordering check, and ValidTo is then compared with the new ValidFrom.
        _row("IsTemporary") = False
        _row("ValidFrom") = DBNull.Value
        _row("ValidTo") = DBNull.Value
        _row("LimitedUses") = DBNull.Value

        ' Copies go through the setters so history is recorded and validation runs. The setters do
        ' nothing if the principal is not enrolled in the site.
        IsTemporary = settings.IsTemporary
        ValidFrom = settings.ValidFrom
        ValidTo = settings.ValidTo
        LimitedUses = settings.LimitedUses

        For Each sourceGroup In settings.AssignedGroups
            ' Visitor users copy only visitor groups; everyone else copies all groups.
            If Not Thread.CurrentPrincipal.IsInRole("VisitorUser") OrElse sourceGroup.IsVisitor Then
                Me.AssignedGroups.Add(sourceGroup)
            End If
        Next

        ' Set after the groups because the setter requires the group to be assigned already. If
        ' the visitor filter dropped it, the setter throws ArgumentException.
        If SoftwareRegistration.IsLicensedFor(LicenseType.Enterprise) Then
            TemporaryGroup = settings.TemporaryGroup
        End If

        'Only credentials with credential numbers have credential data, if there is no card format make sure credentials are set to defaults
        If _cardFormat IsNot Nothing Then
            EnableDeadboltOverride = settings.EnableDeadboltOverride
            EnablePresent2DoorToggle = settings.EnablePresent2DoorToggle
        End If

        ' Read from the new row, which holds the target credential's ID.
        _credentialID = CType(_row("Credential_ID"), Guid)
        _siteID = CType(_row("Site_ID"), Guid)
        Me.Site.AddCredentialSetting(_credentialID)
        AddHandler DAL.JoinCredentialSettingsBySite.CredentialSettingUpdated, AddressOf CredentialSettingUpdated

    End Sub

    ''' <summary>
    ''' Paste constructor: builds settings for a target credential at a possibly different site,
    ''' resets the row like the copy constructor and applies the source according to the three paste
    ''' behaviours.
    ''' </summary>
    Protected Friend Sub New(settings As CredentialSettingsBySite, targetCredential As Credential, targetSite As Site,
                             groupPasteBehaviour As CopyBehaviourOptions, tempOptsPasteBehaviour As CopyBehaviourOptions,
                             bestOptsPasteBehaviour As CopyBehaviourOptions)

        MyBase.New(DAL.JoinCredentialSettingsBySite.Create(targetCredential.ID, targetSite.ID), targetCredential)
        _site = targetSite
        Parent = targetCredential
        _cardFormat = targetCredential.CardFormat

        _row("IsTemporary") = False
        _row("ValidFrom") = DBNull.Value
        _row("ValidTo") = DBNull.Value
        _row("LimitedUses") = DBNull.Value
        _credentialID = CType(_row("Credential_ID"), Guid)
        _siteID = CType(_row("Site_ID"), Guid)

        ApplyCopiedSettings(settings, targetSite, groupPasteBehaviour, tempOptsPasteBehaviour, bestOptsPasteBehaviour)

        Me.Site.AddCredentialSetting(_credentialID)
        AddHandler DAL.JoinCredentialSettingsBySite.CredentialSettingUpdated, AddressOf CredentialSettingUpdated

    End Sub

    ''' <summary>
    ''' Three independent sections. DoNothing skips a section, Overwrite replaces the target's
    ''' values, and any other value merges, filling only what the target lacks. The option section
    ''' is copied only when the target has a card format.
    ''' </summary>
    Friend Sub ApplyCopiedSettings(settings As CredentialSettingsBySite, targetSite As Site,
                                   groupPasteBehaviour As CopyBehaviourOptions, tempOptsPasteBehaviour As CopyBehaviourOptions,
                                   bestOptsPasteBehaviour As CopyBehaviourOptions)

        If groupPasteBehaviour <> CopyBehaviourOptions.DoNothing Then
            If groupPasteBehaviour = CopyBehaviourOptions.Overwrite Then
                ' ToList takes a snapshot so removing does not change the collection being
                ' enumerated.
                For Each existingGroup In Me.AssignedGroups.ToList
                    Me.AssignedGroups.Remove(existingGroup)
                Next
            End If
            For Each sourceGroup In settings.AssignedGroups
                Dim groupId = sourceGroup.ID
                Dim groupName = sourceGroup.Name
                Dim targetGroup As Group = Nothing
                ' Within the same site groups match by ID; across sites they match by name,
                ' ignoring case, taking the first match. Source groups with no match are dropped.
                If settings.Site.ID.Equals(targetSite.ID()) Then
                    targetGroup = targetSite.Groups.FirstOrDefault(Function(g) g.ID.Equals(groupId))
                Else
                    targetGroup = targetSite.Groups.FirstOrDefault(Function(g) String.Compare(g.Name, groupName, True) = 0)
                End If
                If targetGroup IsNot Nothing Then
                    If Not Thread.CurrentPrincipal.IsInRole("VisitorUser") OrElse targetGroup.IsVisitor Then
                        Try
                            Me.AssignedGroups.Add(targetGroup)
                        Catch ex As ArgumentException
                            'Group already selected
                        End Try
                    End If
                End If
            Next
        End If

        If tempOptsPasteBehaviour <> CopyBehaviourOptions.DoNothing Then
            ' When merging the flag can only be turned on: a temporary source makes the target
            ' temporary, never the reverse.
            If tempOptsPasteBehaviour = CopyBehaviourOptions.Overwrite OrElse
                    ((Not Me.IsTemporary()) And settings.IsTemporary()) Then
                Me.IsTemporary = settings.IsTemporary
            End If
            ' Dates go through SetTemporaryDateRange, which checks roles and rejects half-ranges,
            ' so a source with ValidFrom but no ValidTo throws. Merging fills dates only when the
            ' target has neither; Overwrite with an empty source clears both.
            If tempOptsPasteBehaviour = CopyBehaviourOptions.Overwrite OrElse
                    (Not Me.ValidFrom.HasValue AndAlso Not Me.ValidTo.HasValue) Then
                Me.SetTemporaryDateRange(settings.ValidFrom, settings.ValidTo)
            End If
            ' When merging, limited uses are copied only when the target has none.
            If tempOptsPasteBehaviour = CopyBehaviourOptions.Overwrite OrElse Not Me.LimitedUses.HasValue Then
                Me.LimitedUses = settings.LimitedUses
            End If

            If SoftwareRegistration.IsLicensedFor(LicenseType.Enterprise) Then
                If tempOptsPasteBehaviour = CopyBehaviourOptions.Overwrite OrElse
                        Me.TemporaryGroup Is Nothing Then

                    ' Resolved the same way as the assigned groups and added to them first,
                    ' because the TemporaryGroup setter requires it to be assigned.
                    If Not settings.TemporaryGroup Is Nothing Then
                        Dim groupId = settings.TemporaryGroup.ID
                        Dim groupName = settings.TemporaryGroup.Name
                        Dim targetGroup As Group = Nothing
                        If settings.Site.ID.Equals(targetSite.ID()) Then
                            targetGroup = targetSite.Groups.FirstOrDefault(Function(g) g.ID.Equals(groupId))
                        Else
                            targetGroup = targetSite.Groups.FirstOrDefault(Function(g) String.Compare(g.Name, groupName, True) = 0)
                        End If
                        If targetGroup IsNot Nothing Then
                            If Not Me.AssignedGroups.Contains(targetGroup) Then
                                Me.AssignedGroups.Add(targetGroup)
                            End If
                            Me.TemporaryGroup = targetGroup
                        End If

                    ElseIf tempOptsPasteBehaviour = CopyBehaviourOptions.Overwrite Then
                        ' Overwrite from a source without a temporary group clears the target's.
                        Me.TemporaryGroup = Nothing
                    End If
                End If
            End If

        End If

        ' Both door flags are copied together, and only when the target has a card format.
        If bestOptsPasteBehaviour <> CopyBehaviourOptions.DoNothing Then
            If Not _cardFormat Is Nothing Then
                Me.EnableDeadboltOverride = settings.EnableDeadboltOverride
                Me.EnablePresent2DoorToggle = settings.EnablePresent2DoorToggle
            End If
        End If

    End Sub

#End Region

#Region " Methods "

    ''' <summary>
    ''' Does nothing when _site was never set; the field is used, so this path skips the principal
    ''' check in the Site getter. It does not accept changes: the caller calls AcceptChanges after
    ''' committing or RejectChanges after rolling back.
    ''' </summary>
    Public Overloads Sub Save(transaction As DbTransaction)
        If Not _site Is Nothing Then
            ' Removal path: empty and save any loaded group list, delete leftover group links in
            ' the database, save the removal audit record, then the row.
            If MarkedForDeletion Then
                'Make sure the credential lists are built, if they aren't built yet then the credential assignments to sites are not loaded
                If Not _assignedGroups Is Nothing Then
                    'Empty the list if it isn't already empty, 
                    Me.AssignedGroups.Clear()
                    'Save the changes in the in memory list - circumventing the link table
                    Me.AssignedGroups.Save(transaction)
                End If
                'Clear any assigned groups in the database but not in memory - direct method, no need to build the in memory list first
                DAL.JoinCredentialSiteGroups.DeleteAssignedGroupsNotInMemory(transaction, Me.Credential.ID, _site.ID)

                ' Reuses a removal record already made by Delete so one entry is written.
                If _deletedSystemTransaction Is Nothing Then
                    _deletedSystemTransaction = PropertyHistory.CreateSystemTransaction(SystemTransactionType.Removed, New List(Of Object)({Me.Credential}), Nothing, Me.Site, $"Settings for credential ({Me.Credential.ToString}) removed from site ({Me.Site})")
                End If
                _deletedSystemTransaction.Save(transaction)
                DAL.JoinCredentialSettingsBySite.Save(_row, transaction)
            ElseIf Not _row.RowState = DataRowState.Unchanged Then

                '**************************
                'Bug 5932 - there are cases where the encoding transaction has not been accepted and rejected
                'As we are handling the accept/reject in this method it is safe to assume that a pre-existing
                ' system transaction must have unaccepted changes and therefore needs to be rejected
                If (Not _systemTransaction Is Nothing) Then

                    _systemTransaction.RejectChanges()

                End If
                '**************************


                If _deletedSystemTransaction Is Nothing Then

                    ' A Detached or Added row is a first save, so the history is topped up with
                    ' current values and the record links both credential and site. Later saves
                    ' link only the credential.
                    If _row.RowState = DataRowState.Detached Or _row.RowState = DataRowState.Added Then
                        ' This is a new credential assignment to this site so output the add message
                        Me.PrepareAddedPropertyHistory()
                        _systemTransaction = PropertyHistory.CreateSystemTransaction(SystemTransactionType.Updated, New List(Of Object)({Me.Credential, Me.Site}), _propertyHistory, Me.Site, $"Settings created for credential ({Me.Credential.ToString}) in site ({Me.Site}).")
                    Else
                        _systemTransaction = PropertyHistory.CreateSystemTransaction(SystemTransactionType.Updated, New List(Of Object)({Me.Credential}), _propertyHistory, Me.Site, $"Settings updated for credential ({Me.Credential.ToString}) in site ({Me.Site}).")
                    End If

                    _systemTransaction.Save(transaction)
                Else
                    ' If Delete made a removal record but the settings are not marked for
                    ' deletion, that record is written instead of an update record.
                    _deletedSystemTransaction.Save(transaction)
                End If

                DAL.JoinCredentialSettingsBySite.Save(_row, transaction)
            End If

            ' Group list changes are saved in every branch, including when the row itself is
            ' unchanged.
            If Not _assignedGroups Is Nothing Then
                _assignedGroups.Save(transaction)
            End If
        End If

    End Sub

    ''' <summary>
    ''' Called after a successful commit: settles the row and groups, clears history, confirms the
    ''' site's bookkeeping and drops both audit records.
    ''' </summary>
    Friend Sub AcceptChanges()
        If Not _row.RowState = DataRowState.Detached Then _row.AcceptChanges()
        If Not _assignedGroups Is Nothing Then _assignedGroups.AcceptChanges()
        _propertyHistory.Clear()

        If Not Me.Site Is Nothing Then
            Me.Site.AcceptCredentialSetting(_credentialID)
        End If
        If Not _deletedSystemTransaction Is Nothing Then
            _deletedSystemTransaction.AcceptChanges()
            _deletedSystemTransaction = Nothing
        End If
        If Not _systemTransaction Is Nothing Then
            _systemTransaction.AcceptChanges()
            _systemTransaction = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Rejecting an Added row detaches it, so change events are raised only when the row is still
    ''' attached. IsRefreshing is set while they are raised.
    ''' </summary>
    Public Overrides Sub RejectChanges()
        If Not _row.RowState = DataRowState.Detached And Not _row.RowState = DataRowState.Unchanged Then
            _row.RejectChanges()
            If Not _row.RowState = DataRowState.Detached Then
                Me.IsRefreshing = True
                RaisePropertyChangedEvents()
                Me.IsRefreshing = False
            End If
        End If
        If Not _assignedGroups Is Nothing Then _assignedGroups.RejectChanges()
        If Not Me.Site Is Nothing Then Me.Site.RejectCredentialSetting(_credentialID)
        _propertyHistory.Clear()
        If Not _deletedSystemTransaction Is Nothing Then
            _deletedSystemTransaction.RejectChanges()
            _deletedSystemTransaction = Nothing
        End If
        If Not _systemTransaction Is Nothing Then
            _systemTransaction.RejectChanges()
            _systemTransaction = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Touches only the group list and, unless changes are kept, the property history; the row is
    ''' not reloaded here.
    ''' </summary>
    Friend Overloads Sub Refresh(KeepChanges As Boolean)
        If Not _assignedGroups Is Nothing Then _assignedGroups.Refresh(KeepChanges)
        If Not KeepChanges Then
            _propertyHistory.Clear()
        End If
    End Sub


    ''' <summary>
    ''' Raises change events only when this row's original version is newer than the highest version
    ''' seen before, e.g. 42 against 40 raises and 40 against 40 does not.
    ''' </summary>
    Protected Friend Overrides Sub CheckForChanges(previousMaxRowVersion As Long)
        If OriginalRowVersion > previousMaxRowVersion Then RaisePropertyChangedEvents()
    End Sub

    ''' <summary>
    ''' Covers the guarded data members and MarkedForDeletion; the door flags, IssueCode and
    ''' LastEncoded are not raised here.
    ''' </summary>
    Protected Overrides Sub RaisePropertyChangedEvents()
        OnPropertyChanged(TemporaryGroupEventArgs)
        OnPropertyChanged(IsTemporaryEventArgs)
        OnPropertyChanged(LimitedUsesEventArgs)
        OnPropertyChanged(ValidFromEventArgs)
        OnPropertyChanged(ValidToEventArgs)
        OnPropertyChanged(OriginalLimitedUsesEventArgs)

        OnPropertyChanged(MarkedForDeletionEventArgs)
    End Sub

    ''' <summary>
    ''' Public entry point for raising the same set of change events.
    ''' </summary>
    Public Sub RefeshPropertyEvents()
        RaisePropertyChangedEvents()
    End Sub

    ''' <summary>
    ''' Builds the removal record once, for Save to write later, then hands the row to the data
    ''' layer for deletion.
    ''' </summary>
    Protected Friend Overrides Sub Delete()
        If _deletedSystemTransaction Is Nothing Then
            _deletedSystemTransaction = PropertyHistory.CreateSystemTransaction(SystemTransactionType.Removed, New List(Of Object)({Me.Credential}), Nothing, Me.Site, $"Settings for credential ({Me.Credential.ToString}) removed from site ({Me.Site})")
        End If
        DAL.JoinCredentialSettingsBySite.Delete(_row)
    End Sub

#End Region

#Region " Validation "

    ''' <summary>
    ''' Same as setting MarkedForDeletion, so it has no effect without a site.
    ''' </summary>
    Public Sub MarkForDeletion()
        Me.MarkedForDeletion = True
    End Sub

    ''' <summary>
    ''' Skips every check when marked for deletion. The result counts the whole list, so errors
    ''' added before the call also make it False.
    ''' </summary>
    Public Overrides Function Validate(validationErrors As List(Of ValvivioValidationError)) As Boolean

        If Not _markedForDeletion Then
            MyBase.Validate(validationErrors)

            If IsTemporary Then
                If ValidFrom.HasValue And Not ValidTo.HasValue Then
                    validationErrors.Add(New ValvivioValidationError(Credential.Person, {"ValidTo"}, Utils.GetResource("SelectValidToDate")))
                End If
                If ValidTo.HasValue And Not ValidFrom.HasValue Then
                    validationErrors.Add(New ValvivioValidationError(Credential.Person, {"ValidFrom"}, Utils.GetResource("SelectValidFromDate")))
                End If
                If ValidTo.HasValue And ValidFrom.HasValue Then
                    ' One inverted range adds two errors, one on each date field.
                    If ValidTo <= ValidFrom Then
                        validationErrors.Add(New ValvivioValidationError(Credential.Person, {"ValidTo"}, Utils.GetResource("ToDateBeforeFromDate")))
                        validationErrors.Add(New ValvivioValidationError(Credential.Person, {"ValidFrom"}, Utils.GetResource("FromDateGreaterThanToDate")))
                    End If
                End If

            End If

            ' Guest-token formats need the settings to be temporary with both dates present.
            If _cardFormat IsNot Nothing Then
                If _cardFormat.GuestTokenFormat Then
                    If Not Me.IsTemporary Then
                        validationErrors.Add(New ValvivioValidationError(Credential.Person, {"IsTemporary"}, Utils.GetDataValidationResource("GuestTokenRequireTemporary")))
                    End If
                    If Not ValidFrom.HasValue Then
                        validationErrors.Add(New ValvivioValidationError(Credential.Person, {"ValidFrom"}, Utils.GetDataValidationResource("GuestTokenRequireValidFrom")))
                    End If
                    If Not ValidTo.HasValue Then
                        validationErrors.Add(New ValvivioValidationError(Credential.Person, {"ValidTo"}, Utils.GetDataValidationResource("GuestTokenRequireValidTo")))
                    End If
                End If
            End If

            If Not _assignedGroups Is Nothing Then
                Me.AssignedGroups.Validate(validationErrors)

                ' The firmware query runs only with more than four groups and a group number above
                ' 255: five groups with a highest number of 300 trigger it, four groups with 300
                ' do not.
                If Me.AssignedGroups.Count > 4 Then
                    If Me.AssignedGroups.Max(Function(assigned) assigned.Number) > 255 Then
                        If DAL.Panel.GroupIssueBadFirmwareVersion(Site) Then
                            validationErrors.Add(New ValvivioValidationError(Credential.Person, {"AssignedGroups"}, String.Format(Utils.GetResource("CredentialOldFirmware"), Credential.CardNumber)))
                        End If
                    End If
                End If
            Else
                ' An unloaded group list on new settings means no groups were assigned; this error
                ' is attached to the settings rather than the person.
                If Me.IsNew Then
                    validationErrors.Add(New ValvivioValidationError(Me, {"AssignedGroups"}.AsEnumerable, Utils.GetResource("NoAssignedGroups")))
                End If
            End If
        End If

        Return validationErrors.Count = 0

    End Function

#End Region

#Region " Clone "

    ''' <summary>
    ''' Copies into a fresh row for target through the private copy constructor.
    ''' </summary>
    Friend Function Clone(target As Credential) As CredentialSettingsBySite
        Return New CredentialSettingsBySite(Me, target)
    End Function

    Friend Sub CredModifiedDeleted()
        'Called when a modified credential is deleted, and the credential/user is reinstated 
        'The settings for credentials are really children of the site, so we must not delete them
        If Not _assignedGroups Is Nothing Then
            _assignedGroups.CredModifiedDeleted()
        End If
        'We want the original settings for the credential/site combination so we need to remove the current row 
        'and copy the original values into a new row)
        Dim newRow As DataRow = _row.Table.NewRow
        ' Takes each column's original value where the row has one, otherwise its current value.
        For Each column In _row.Table.Columns
            newRow(column) = If(_row.HasVersion(DataRowVersion.Original), _row(column, DataRowVersion.Original), _row(column))
        Next
        ' The old row is removed from its table outright. The replacement from NewRow is never
        ' added, so it is Detached, and the guarded properties then return defaults and ignore
        ' sets.
        _row.Table.Rows.Remove(_row)
        _row = newRow
    End Sub

#End Region

#Region " Temporary Date Range "

    ''' <summary>
    ''' Reading by precedence, it throws when the principal has neither Edit-Credentials nor
    ''' Add-Credentials on new settings, or has a visitors-only role while the person is not a
    ''' visitor.
    ''' </summary>
    Public Sub SetTemporaryDateRange(fDate As Nullable(Of DateTime), tDate As Nullable(Of DateTime))

        If (Not Thread.CurrentPrincipal.IsInRole("Edit-Credentials")) AndAlso
        (Not (Thread.CurrentPrincipal.IsInRole("Add-Credentials") AndAlso Me.IsNew)) OrElse
        (Thread.CurrentPrincipal.IsInRole("ViewVisitorsOnly") Or
        Thread.CurrentPrincipal.IsInRole("EditVisitorsOnly")) AndAlso Not CType(Me.Parent, Credential).Person.Type.IsVisitor() Then
            Throw New SecurityException(Utils.GetDataValidationResource("NoEditCredential"))
        End If

        If Me.Site Is Nothing Then
            Throw New SecurityException(Utils.GetDataValidationResource("NoEditCredential"))
        End If

        ' Both dates given must be strictly ordered, exactly one given is rejected, and both
        ' Nothing clears the range, which the single-date setters cannot do in one step.
        If fDate.HasValue AndAlso tDate.HasValue Then
            If fDate >= tDate Then Throw New ValidationException(Utils.GetResource("ToDateBeforeFromDate"))
        Else
            If fDate.HasValue And tDate Is Nothing Then Throw New ValidationException(Utils.GetResource("SelectValidToDate"))
            If fDate Is Nothing And tDate.HasValue Then Throw New ValidationException(Utils.GetResource("SelectValidFromDate"))
        End If

        ' Both old values are recorded before either column changes.
        _propertyHistory.Add("ValidFrom", ValidFrom, Me)
        _propertyHistory.Add("ValidTo", ValidTo, Me)

        _row("ValidFrom") = If(fDate Is Nothing, DBNull.Value, DirectCast(fDate, Object))
        _row("ValidTo") = If(tDate Is Nothing, DBNull.Value, DirectCast(tDate, Object))

        OnPropertyChanged(ValidFromEventArgs)
        OnPropertyChanged(ValidToEventArgs)

    End Sub

#End Region

#Region " To String "

    ''' <summary>
    ''' Falls back to the base text when the site does not resolve for the current principal.
    ''' </summary>
    Public Overrides Function ToString() As String
        If Me.Site Is Nothing Then Return MyBase.ToString

        Return $"{Me.Credential} ({Me.Site})"
    End Function

#End Region

#Region " System Transactions "

    ''' <summary>
    ''' Writes and accepts the audit record at once, outside any caller transaction, and leaves
    ''' _systemTransaction Nothing. A first encoding of unsaved settings is logged as creation, any
    ''' later one as an encoding.
    ''' </summary>
    Public Sub RecordEncodingTransaction()
        If _row.RowState = DataRowState.Detached Or _row.RowState = DataRowState.Added Then
            ' This is the initial encoding
            Me.PrepareAddedPropertyHistory()
            _systemTransaction = PropertyHistory.CreateSystemTransaction(SystemTransactionType.Updated, New List(Of Object)({Me.Credential, Me.Site}), _propertyHistory, Me.Site, $"Settings created for credential ({Me.Credential.ToString}) in site ({Me.Site}).")
        Else
            _systemTransaction = PropertyHistory.CreateSystemTransaction(SystemTransactionType.Encoded, New List(Of Object)({Me.Credential}), _propertyHistory, Me.Site, $"Credential ({Me.Credential.ToString}) Encoded in Site ({Me.Site}).")
        End If

        _systemTransaction.Save()
        _systemTransaction.AcceptChanges()
        _systemTransaction.Dispose()
        _systemTransaction = Nothing
    End Sub

    ''' <summary>
    ''' Adds the current value of each temporary-setting field that has no history entry yet, so a
    ''' creation record lists starting values without overwriting recorded changes.
    ''' </summary>
    Private Sub PrepareAddedPropertyHistory()
        If Not _propertyHistory.HasPropertyHistory("IsTemporary") Then _propertyHistory.Add("IsTemporary", Me.IsTemporary, Me)
        If Not _propertyHistory.HasPropertyHistory("LimitedUses") Then _propertyHistory.Add("LimitedUses", Me.LimitedUses, Me)
        If Not _propertyHistory.HasPropertyHistory("ValidFrom") Then _propertyHistory.Add("ValidFrom", Me.ValidFrom, Me)
        If Not _propertyHistory.HasPropertyHistory("ValidTo") Then _propertyHistory.Add("ValidTo", Me.ValidTo, Me)
        If Not _propertyHistory.HasPropertyHistory("TemporaryGroup") Then _propertyHistory.Add("TemporaryGroup", Me.TemporaryGroup, Me)
    End Sub

#End Region

#Region " Child Collection Changed "

    ''' <summary>
    ''' Re-raises the group list's collection changes as ChildCollectionChanged.
    ''' </summary>
    Private Sub ChildCollectionChangedHandler(sender As Object, e As Specialized.NotifyCollectionChangedEventArgs)
        RaiseEvent ChildCollectionChanged(sender, e)
    End Sub
#End Region

#Region " Credential Setting Updated "

    ''' <summary>
    ''' Acts only when both IDs match this pair. IsRefreshing is set on the credential and its
    ''' person around the events and reset afterwards; the CType throws if the credential's parent
    ''' is not a Person.
    ''' </summary>
    Private Sub CredentialSettingUpdated(credentialID As Guid, siteID As Guid, e As EventArgs)
        If Not Me.Site Is Nothing AndAlso (Equals(credentialID, Parent.ID()) And Equals(siteID, Site.ID)) Then
            Credential.IsRefreshing = True
            CType(Credential.Parent, Person).IsRefreshing = True
            Me.RaisePropertyChangedEvents()
            CType(Credential.Parent, Person).IsRefreshing = False
            Credential.IsRefreshing = False
        End If
    End Sub

#End Region

#Region " Notify Property Changed "

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    ''' <summary>
    ''' Events are queued through MTDispatchHelper.BeginInvoke instead of being raised inline.
    ''' </summary>
    Protected Sub OnPropertyChanged(e As PropertyChangedEventArgs)
        MTDispatchHelper.BeginInvoke(Sub() RaiseEvent PropertyChanged(Me, e))
    End Sub

#End Region

#Region " IEquatable Implementation "

    ''' <summary>
    ''' Both Site properties must resolve for the current principal, so settings whose site the
    ''' principal lacks are unequal to everything, including themselves.
    ''' </summary>
    Public Overloads Function Equals(other As CredentialSettingsBySite) As Boolean Implements IEquatable(Of CredentialSettingsBySite).Equals
        If other IsNot Nothing AndAlso Me.Site IsNot Nothing AndAlso other.Site IsNot Nothing Then
            Return _site.Equals(other.Site)
        End If
        Return False
    End Function

    Public Overrides Function GetHashCode() As Integer
        ' Uses the site ID only, matching Equals, and stays stable while the row changes.
        Return _siteID.GetHashCode
    End Function

    ''' <summary>
    ''' False when either side is Nothing or this site does not resolve for the current principal.
    ''' </summary>
    Public Overloads Function Equals(other As Site) As Boolean Implements IEquatable(Of Site).Equals
        If Me.Site Is Nothing OrElse other Is Nothing Then
            Return False
        End If
        Return Me.Site.Equals(other)
    End Function

#End Region

End Class
