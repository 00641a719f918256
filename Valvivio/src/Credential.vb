Imports System.ComponentModel
Imports System.ComponentModel.DataAnnotations
Imports System.Runtime.Serialization
Imports System.Threading

''' <summary>
''' A credential (card, PIN or mobile key) of a person, with its settings for each site it is
''' enrolled in. The number the user enters is kept in Number; the panels' raw hex, the wireless
''' locks' hex and the BEST lock number are derived from it.
''' </summary>
<DataContract> Public Class Credential
    Inherits UniqueBase

#Region " Events "
    ''' <summary>Raised when the credential is given settings for a site.</summary>
    Friend Event AddedToSite(ByVal sender As Credential, ByVal site As Site)
#End Region

#Region " Fields "
    Private _cardFormat As CardFormat
    Private _settingsBySite As CredentialSettingsBySiteList
    Private _savedSystemTransaction As SystemTransaction
    Private _deletedSystemTransaction As SystemTransaction
    Private NameValidationContext As New ValidationContext(Me, Nothing, Nothing) With {.MemberName = "Name"}
#End Region

#Region " Constructors "
    ''' <summary>A credential read for a report or search, with no person loaded.</summary>
    Protected Friend Sub New(ByVal row As DataRow)
        MyBase.New(row)
    End Sub

    Protected Friend Sub New(ByVal row As DataRow, ByVal parent As Person)
        MyBase.New(row, parent)
    End Sub

    ''' <summary>A new credential of the given type for a person.</summary>
    Protected Friend Sub New(ByVal parent As Person, ByVal type As Enums.CredentialType, ByVal cardFormat As CardFormat)
        MyBase.New(DAL.Credential.Create, parent)
        _row("Type") = CInt(type)
        _row("CardFormat_ID") = If(cardFormat Is Nothing, CObj(DBNull.Value), cardFormat.ID)
        _cardFormat = cardFormat
        _row("Number") = String.Empty
        _row("PIN") = 0
        _row("IsActive") = True
        _row("HasLockdownAccess") = False
        _row("Deleted") = False
    End Sub
#End Region

#Region " Properties "
    ''' <summary>The person who holds the credential; Nothing when it was read without one.</summary>
    Public ReadOnly Property Person As Person
        Get
            Return TryCast(Parent, Person)
        End Get
    End Property

    <StringLength(50, ErrorMessageResourceName:="LengthName", ErrorMessageResourceType:=GetType(My.Resources.DataValidation))>
    <DataMember(Name:="Name")>
    Public Property Name As String
        Get
            Return Text("Name")
        End Get
        Set(value As String)
            Validator.ValidateProperty(value, NameValidationContext)
            SetValue("Name", value)
        End Set
    End Property

    <DataMember(Name:="Type")>
    Public Property Type As Enums.CredentialType
        Get
            Return CType(CInt(Value("Type", 0)), Enums.CredentialType)
        End Get
        Set(value As Enums.CredentialType)
            SetValue("Type", CInt(value))
            SetNumbers(Number)
        End Set
    End Property

    Public Property CardFormat As CardFormat
        Get
            If _cardFormat Is Nothing AndAlso Not IsDBNull(Value("CardFormat_ID", DBNull.Value)) Then
                _cardFormat = ApplicationSettings.CardFormats.FirstOrDefault(Function(f) Object.Equals(f.ID, _row("CardFormat_ID")))
            End If
            Return _cardFormat
        End Get
        Set(value As CardFormat)
            _cardFormat = value
            SetValue("CardFormat_ID", If(value Is Nothing, CObj(DBNull.Value), value.ID), "CardFormat")
            SetNumbers(Number)
        End Set
    End Property

    ''' <summary>
    ''' The number as the user enters it, for example ".012-00045" (facility code and card number)
    ''' or a plain decimal. Setting it also sets the derived hex and BEST numbers.
    ''' </summary>
    <DataMember(Name:="Number")>
    Public Property Number As String
        Get
            Return Text("Number")
        End Get
        Set(value As String)
            SetValue("Number", value)
            SetNumbers(value)
        End Set
    End Property

    ''' <summary>The card number shown and searched for; the same as Number.</summary>
    Public ReadOnly Property CardNumber As String
        Get
            Return Number
        End Get
    End Property

    Public ReadOnly Property HexNumber As String
        Get
            Return Text("HexNumber")
        End Get
    End Property

    Public ReadOnly Property RawHexNumber As String
        Get
            Return HexNumber
        End Get
    End Property

    Public ReadOnly Property EPlexHexNumber As String
        Get
            Return Text("EPlexHexNumber")
        End Get
    End Property

    Public ReadOnly Property BestNumber As String
        Get
            Return Text("BestNumber")
        End Get
    End Property

    Public Property PIN As Integer
        Get
            Return CInt(Value("PIN", 0))
        End Get
        Set(value As Integer)
            SetValue("PIN", value, "PIN", False)
        End Set
    End Property

    Public Property IsActive As Boolean
        Get
            Return CBool(Value("IsActive", False))
        End Get
        Set(value As Boolean)
            SetValue("IsActive", value)
        End Set
    End Property

    Public Property HasLockdownAccess As Boolean
        Get
            Return CBool(Value("HasLockdownAccess", False))
        End Get
        Set(value As Boolean)
            SetValue("HasLockdownAccess", value)
        End Set
    End Property

    Public Property RegistrationKey As String
        Get
            Return Text("RegistrationKey")
        End Get
        Set(value As String)
            SetValue("RegistrationKey", value)
        End Set
    End Property

    ''' <summary>Set while the credential waits to be deleted with its person's next save.</summary>
    Public Property MarkedForDeletion As Boolean

    ''' <summary>The credential's settings (groups, validity, issue code) for each site.</summary>
    Public ReadOnly Property SettingsBySite As CredentialSettingsBySiteList
        Get
            If _settingsBySite Is Nothing Then _settingsBySite = New CredentialSettingsBySiteList(Me)
            Return _settingsBySite
        End Get
    End Property

    Public Overrides ReadOnly Property WasModified As Boolean
        Get
            Return _row.RowState <> DataRowState.Unchanged OrElse MarkedForDeletion
        End Get
    End Property
#End Region

#Region " Row access "
    Private Function Value(column As String, defaultValue As Object) As Object
        Dim version = If(_row.RowState = DataRowState.Deleted, DataRowVersion.Original, DataRowVersion.Default)
        If Not _row.Table.Columns.Contains(column) Then Return defaultValue
        Dim v = _row(column, version)
        Return If(IsDBNull(v), defaultValue, v)
    End Function

    Private Function Text(column As String) As String
        Dim v = Value(column, Nothing)
        Return If(v Is Nothing, String.Empty, CStr(v))
    End Function

    Private Sub SetValue(column As String, newValue As Object, Optional propertyName As String = Nothing, Optional showValues As Boolean = True)
        propertyName = If(propertyName, column)
        _propertyHistory.Add(propertyName, Value(column, Nothing), Me, False, "", showValues)
        _row(column) = newValue
        OnPropertyChanged(New PropertyChangedEventArgs(propertyName))
    End Sub

    Private Sub SetNumbers(number As String)
        _row("HexNumber") = FormatCredentialToRawHex(number, Type, CardFormat)
        Dim ePlexHex = FormatCredentialToEplexHex(number, Type, CardFormat)
        _row("EPlexHexNumber") = If(String.IsNullOrWhiteSpace(ePlexHex), CObj(DBNull.Value), ePlexHex)
        Dim best = FormatCredentialToBestNumber(number, Type, CardFormat)
        _row("BestNumber") = If(String.IsNullOrWhiteSpace(best), CObj(DBNull.Value), best)
    End Sub

    Public Overrides Function ToString() As String
        Return If(String.IsNullOrEmpty(Name), Number, Name)
    End Function
#End Region

#Region " Number formats "
    ''' <summary>
    ''' Splits a number as entered into its facility code and card number: ".012-00045" gives
    ''' ("012", "00045"); a number with no dash has no facility code.
    ''' </summary>
    Private Shared Function SplitNumber(number As String) As String()
        Dim clean = If(number, String.Empty).Trim.TrimStart("."c)
        Dim dash = clean.LastIndexOf("-"c)
        If dash < 0 Then Return {String.Empty, clean}
        Return {clean.Substring(0, dash), clean.Substring(dash + 1)}
    End Function

    Private Shared Function IsHexType(type As Enums.CredentialType) As Boolean
        Return type = Enums.CredentialType.LargeCardHex OrElse type = Enums.CredentialType.SymelorUID OrElse type = Enums.CredentialType.SymelorIntegratedCredential17Byte
    End Function

    ''' <summary>
    ''' The hex number the panels use, 16 characters: each decimal part is written in hex and padded
    ''' to its own width, so ".012-00045" gives "0000000000C0002D". Hex types are kept as entered.
    ''' An empty or unreadable number gives an empty string.
    ''' </summary>
    Public Shared Function FormatCredentialToRawHex(ByVal number As String, ByVal type As Enums.CredentialType, Optional ByVal cardFormat As CardFormat = Nothing) As String
        Dim parts = SplitNumber(number)
        If parts(1).Length = 0 Then Return String.Empty
        Try
            If IsHexType(type) Then Return (parts(0) & parts(1)).ToUpperInvariant.PadLeft(16, "0"c)
            Dim cardPart = Hex(Decimal.Parse(parts(1))).PadLeft(parts(1).Length, "0"c)
            Dim facilityPart = If(parts(0).Length = 0, String.Empty, Hex(Decimal.Parse(parts(0))).PadLeft(parts(0).Length, "0"c))
            Return (facilityPart & cardPart).PadLeft(16, "0"c)
        Catch ex As FormatException
            Return String.Empty
        Catch ex As OverflowException
            Return String.Empty
        End Try
    End Function

    ''' <summary>
    ''' The hex number the wireless locks use: the raw hex without its leading zeros, padded to an
    ''' even length; empty for PIN-only and mobile credentials.
    ''' </summary>
    Public Shared Function FormatCredentialToEplexHex(ByVal number As String, ByVal type As Enums.CredentialType, Optional ByVal cardFormat As CardFormat = Nothing) As String
        If type = Enums.CredentialType.PINOnly OrElse type = Enums.CredentialType.MobileBLE Then Return String.Empty
        Dim raw = FormatCredentialToRawHex(number, type, cardFormat).TrimStart("0"c)
        If raw.Length = 0 Then Return String.Empty
        Return raw.PadLeft(raw.Length + raw.Length Mod 2, "0"c)
    End Function

    ''' <summary>
    ''' The number a BEST lock reads: the card number in decimal, only for BEST credentials or card
    ''' formats; empty otherwise.
    ''' </summary>
    Public Shared Function FormatCredentialToBestNumber(ByVal number As String, ByVal type As Enums.CredentialType, ByVal cardFormat As CardFormat) As String
        Dim isBest = type = Enums.CredentialType.BEST OrElse (cardFormat IsNot Nothing AndAlso cardFormat.FormatType = CardFormatTypes.Best)
        If Not isBest Then Return String.Empty
        Dim card = SplitNumber(number)(1)
        Dim value As Decimal
        If Not Decimal.TryParse(card, value) Then Return String.Empty
        Return value.ToString("0")
    End Function

    ''' <summary>
    ''' The number as entered, back from a panel's raw hex: with a card format of facility code and
    ''' card number widths, "0000000000C0002D" gives ".012-00045"; otherwise the decimal value.
    ''' </summary>
    Public Shared Function RawHexToFormattedCredential(ByVal hexNumber As String, ByVal type As Enums.CredentialType, ByVal cardFormat As CardFormat) As String
        Dim hexValue = If(hexNumber, String.Empty).Trim
        If hexValue.Length = 0 Then Return String.Empty
        If IsHexType(type) Then Return hexValue.TrimStart("0"c)
        Try
            If cardFormat IsNot Nothing AndAlso cardFormat.CardNumberLength > 0 Then
                Dim cardLength = cardFormat.CardNumberLength
                Dim facilityLength = cardFormat.FacilityCodeLength
                Dim padded = hexValue.PadLeft(cardLength + facilityLength, "0"c)
                Dim card = Convert.ToUInt64(padded.Substring(padded.Length - cardLength), 16).ToString.PadLeft(cardLength, "0"c)
                If facilityLength = 0 Then Return "." & card
                Dim facility = Convert.ToUInt64(padded.Substring(padded.Length - cardLength - facilityLength, facilityLength), 16).ToString.PadLeft(facilityLength, "0"c)
                Return String.Format(".{0}-{1}", facility, card)
            End If
            Return Convert.ToUInt64(hexValue, 16).ToString
        Catch ex As FormatException
            Return hexValue
        Catch ex As OverflowException
            Return hexValue
        End Try
    End Function

    ''' <summary>
    ''' The number as entered, back from a wireless lock's hex.
    ''' </summary>
    Public Shared Function EplexHexToFormattedCredential(ByVal hexNumber As String, ByVal type As Enums.CredentialType, ByVal cardFormat As CardFormat) As String
        Return RawHexToFormattedCredential(hexNumber, type, cardFormat)
    End Function

    ''' <summary>
    ''' The number as entered, built from a facility code and a card number padded to the card
    ''' format's widths: facility 12 (length 3) with card 45 (length 5) gives ".012-00045", and a
    ''' format with no facility code gives ".00045". Without a card format the card number is
    ''' returned as given.
    ''' </summary>
    Public Shared Function ConstructCardNumber(ByVal type As Enums.CredentialType, ByVal cardFormat As CardFormat, ByVal facilityCode As String, ByVal cardNumber As String) As String
        If cardFormat Is Nothing Then Return cardNumber
        Dim constructed As String = cardNumber
        DAL.CreateReport.ConstructCardNumber(constructed, facilityCode, cardNumber, cardFormat.FacilityCodeLength, cardFormat.CardNumberLength)
        Return constructed
    End Function

    ''' <summary>
    ''' Checks a number as entered, with its batch (facility code) apart: a number is required,
    ''' must read as a number of the type and card format, and a batch needs a format that has a
    ''' facility code. err gets the resource name of the fault and formattedNumber the number with
    ''' its batch, both trimmed and not padded (".12-45"). The list is empty when the number is valid.
    ''' </summary>
    Public Shared Function ValidateCardNumber(ByVal type As Enums.CredentialType, ByVal cardFormat As CardFormat, ByVal batch As String, ByVal number As String, ByRef err As String, ByRef formattedNumber As String) As List(Of ValidationException)
        Dim errors As New List(Of ValidationException)
        formattedNumber = If(String.IsNullOrWhiteSpace(batch), If(number, String.Empty).Trim, $".{batch.Trim}-{If(number, String.Empty).Trim}")
        If String.IsNullOrWhiteSpace(number) Then
            err = "RequiredNumber"
        ElseIf Not String.IsNullOrWhiteSpace(batch) AndAlso cardFormat IsNot Nothing AndAlso cardFormat.FacilityCodeLength = 0 Then
            err = "FormatDoesNotSupportBatchNumbers"
        ElseIf type <> Enums.CredentialType.MobileBLE AndAlso type <> Enums.CredentialType.PINOnly AndAlso String.IsNullOrEmpty(FormatCredentialToRawHex(formattedNumber, type, cardFormat)) Then
            err = "RequiredNumber"
        Else
            Return errors
        End If
        errors.Add(New ValidationException(Utils.GetDataValidationResource(err)))
        Return errors
    End Function

    ''' <summary>
    ''' Checks this credential's number with the given card format, as the shared
    ''' ValidateCardNumber does.
    ''' </summary>
    Public Function ValidateCardNumber(ByRef err As String, ByVal cardFormat As CardFormat) As List(Of ValidationException)
        Return ValidateCardNumber(Type, cardFormat, String.Empty, Number, err, Nothing)
    End Function

    ''' <summary>
    ''' Gives the credential a new random PIN that is not zero and that no other credential in its
    ''' sites uses (role Edit-Credentials).
    ''' </summary>
    Public Sub GeneratePIN()
        If Not Thread.CurrentPrincipal.IsInRole("Edit-Credentials") Then
            Throw New Security.SecurityException(Utils.DataValidationResourceManager.GetString("NoFeaturePermission"))
        End If
        Dim siteIDs = SettingsBySite.Where(Function(s) s.Site IsNot Nothing).Select(Function(s) s.Site.ID).ToList
        Dim newPIN As Integer
        Do
            newPIN = Crypto.GeneratePIN()
        Loop While newPIN = 0 OrElse DAL.Credential.PINExists(newPIN, ID, siteIDs)
        PIN = newPIN
    End Sub

    ''' <summary>
    ''' True when a credential of the given type with this number is stored.
    ''' </summary>
    Public Shared Function Exists(ByVal type As Enums.CredentialType, ByVal number As String) As Boolean
        Return DAL.Credential.CredentialExists(Guid.Empty, FormatCredentialToRawHex(number, type))
    End Function
#End Region

#Region " Sites "
    ''' <summary>True when the credential's PIN is already used by another credential in the site.</summary>
    Public Shared Function PINExists(ByVal credentialID As Guid, ByVal siteID As Guid) As Boolean
        Return DAL.Credential.PINExists(credentialID, New List(Of Guid)({siteID}))
    End Function

    Public Function HasSettingsForSite(ByVal site As Site) As Boolean
        Return GetSettingsForSite(site) IsNot Nothing
    End Function

    Public Function GetSettingsForSite(ByVal site As Site) As CredentialSettingsBySite
        If site Is Nothing Then Return Nothing
        Return SettingsBySite.FirstOrDefault(Function(s) s.Site IsNot Nothing AndAlso s.Site.ID = site.ID)
    End Function

    ''' <summary>
    ''' Enrolls the credential in a site, with default settings.
    ''' </summary>
    Public Function AddToSite(ByVal site As Site) As CredentialSettingsBySite
        Dim existing = GetSettingsForSite(site)
        If existing IsNot Nothing Then Return existing
        Dim settings = SettingsBySite.Create(site)
        RaiseEvent AddedToSite(Me, site)
        Return settings
    End Function

    Public Sub RemoveFromSite(ByVal site As Site)
        If HasSettingsForSite(site) Then SettingsBySite.Remove(site)
    End Sub

    ''' <summary>
    ''' Gives a credential to another person: its holder loses it (written at once) and the new
    ''' holder gets a credential of the same type and number in the given card format, enrolled in
    ''' the same sites. The new credential is written with the new holder's next save.
    ''' </summary>
    Public Shared Function ReassignCredential(ByVal credential As Credential, ByVal cardFormat As CardFormat, ByVal newHolder As Person) As Credential
        ' Read before the holder's save, which ends the old credential's row.
        Dim type As Enums.CredentialType = credential.Type
        Dim number As String = credential.Number
        Dim sites = credential.SettingsBySite.Where(Function(s) s.Site IsNot Nothing).Select(Function(s) s.Site).ToList
        Dim holder As Person = credential.Person
        If holder IsNot Nothing Then
            holder.Credentials.Remove(credential)
            holder.SaveCredentials()
        End If
        Dim reassigned As Credential = newHolder.Credentials.Create(type, cardFormat)
        reassigned.Number = number
        For Each site In sites
            reassigned.AddToSite(site)
        Next
        Return reassigned
    End Function

    ''' <summary>
    ''' Copies the given site settings to each of the sites (groups, temporary and BEST options as
    ''' the paste behaviours say), reporting progress through the worker; returns the settings
    ''' created or updated.
    ''' </summary>
    Public Function CloneSettingsToSites(ByVal sites As List(Of Site), ByVal settingsToClone As CredentialSettingsBySite, ByVal groupPasteBehaviour As Enums.CopyBehaviourOptions, ByVal tempOptsPasteBehaviour As Enums.CopyBehaviourOptions, ByVal bestOptsPasteBehaviour As Enums.CopyBehaviourOptions, ByVal bgworker As BackgroundWorker) As List(Of CredentialSettingsBySite)
        Return SettingsBySite.Create(sites, settingsToClone, groupPasteBehaviour, tempOptsPasteBehaviour, bestOptsPasteBehaviour, bgworker)
    End Function
#End Region

#Region " Save "
    Public Overrides Function Validate(ByVal validationErrors As List(Of ValvivioValidationError)) As Boolean
        If validationErrors Is Nothing Then validationErrors = New List(Of ValvivioValidationError)
        MyBase.Validate(validationErrors)
        If _settingsBySite IsNot Nothing Then _settingsBySite.Validate(validationErrors)
        Return validationErrors.Count = 0
    End Function

    ''' <summary>
    ''' Writes the credential row and its site settings inside the person's transaction.
    ''' </summary>
    Friend Sub Save(ByVal transaction As DbTransaction)
        PreSave()
        If _deletedSystemTransaction IsNot Nothing Then
            _deletedSystemTransaction.Save(transaction)
        ElseIf _propertyHistory.Count > 0 Then
            _savedSystemTransaction = PropertyHistory.CreateSystemTransaction(If(IsNew, Enums.SystemTransactionType.Added, Enums.SystemTransactionType.Updated), New List(Of Object)({Me}), _propertyHistory, Nothing, "", If(Person Is Nothing, ToString, Person.ToString & " - " & ToString()))
            _savedSystemTransaction.Save(transaction)
        End If
        DAL.Credential.Save(_row, transaction)
        If _settingsBySite IsNot Nothing AndAlso _row.RowState <> DataRowState.Deleted Then _settingsBySite.Save(transaction)
    End Sub

    Protected Friend Overrides Sub Delete()
        If _deletedSystemTransaction Is Nothing Then
            _deletedSystemTransaction = PropertyHistory.CreateSystemTransaction(Enums.SystemTransactionType.Deleted, New List(Of Object)({Me}), Nothing, Nothing, String.Empty, ToString)
        End If
        DAL.Credential.Delete(_row)
    End Sub

    Friend Sub AcceptChanges()
        If _row.RowState <> DataRowState.Detached Then _row.AcceptChanges()
        If _settingsBySite IsNot Nothing Then _settingsBySite.AcceptChanges()
        If _savedSystemTransaction IsNot Nothing Then _savedSystemTransaction.AcceptChanges()
        If _deletedSystemTransaction IsNot Nothing Then _deletedSystemTransaction.AcceptChanges()
        _savedSystemTransaction = Nothing
        _deletedSystemTransaction = Nothing
        _propertyHistory.Clear()
        MarkedForDeletion = False
    End Sub

    Public Overrides Sub RejectChanges()
        MyBase.RejectChanges()
        If _settingsBySite IsNot Nothing Then _settingsBySite.RejectChanges()
        If _savedSystemTransaction IsNot Nothing Then _savedSystemTransaction.RejectChanges()
        _savedSystemTransaction = Nothing
        _deletedSystemTransaction = Nothing
        _propertyHistory.Clear()
        _cardFormat = Nothing
        MarkedForDeletion = False
        RaisePropertyChangedEvents()
    End Sub

    Friend Sub Refresh(ByVal keepChanges As Boolean)
        If _settingsBySite IsNot Nothing Then _settingsBySite.Refresh(keepChanges)
    End Sub

    Protected Friend Overrides Sub CheckForChanges(ByVal maxRowVersion As Long)
        If OriginalRowVersion > maxRowVersion Then
            _cardFormat = Nothing
            RaisePropertyChangedEvents()
        End If
    End Sub
#End Region

End Class
