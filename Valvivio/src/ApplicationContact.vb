''' <summary>
''' An abstract contact entity that wraps a DataRow. Each string property reads its column, turning
''' DBNull into an empty string. Each setter validates with DataAnnotations, records the old value
''' in _propertyHistory, writes the column, raises PropertyChanged and sets _wasModified. Save
''' writes the row and a SystemTransaction built from that history inside the caller's database
''' transaction, and AcceptChanges or RejectChanges must then follow to commit or discard both,
''' clearing the history and the modified flag. Refresh repopulates through the data layer and uses
''' row versions to decide whether to re-raise notifications, while two conversion methods map the
''' contact to and from a registration service Contact.
''' </summary>
Public MustInherit Class ApplicationContact
    Inherits UniqueBase

    Private _wasSaved As Boolean
    ''' <summary>
    ''' Row-version baseline taken at construction and after each successful Refresh;
    ''' CheckForChanges compares the newly loaded OriginalRowVersion against it.
    ''' </summary>
    Protected _rversion As Object
    ''' <summary>
    ''' Set by every setter and by Register. Save does nothing while it is False, and AcceptChanges
    ''' and RejectChanges reset it.
    ''' </summary>
    Protected _wasModified As Boolean
    ''' <summary>
    ''' History transaction written by the latest Save and not yet committed. It is kept so that a
    ''' repeated Save can discard it and AcceptChanges or RejectChanges can finish it.
    ''' </summary>
    Private _savedSystemTransaction As SystemTransaction = Nothing
    ''' <summary>
    ''' Cache shared by all instances, built on the first read of CountryOptions.
    ''' </summary>
    Private Shared _countryOptions As List(Of System.Globalization.RegionInfo)

    ''' <summary>
    ''' Builds the list once from every specific culture, keeping one RegionInfo per distinct
    ''' English name, then sorts it by that name. For example, en-CA and fr-CA yield the same
    ''' region, so only the first one seen is kept.
    ''' </summary>
    Public Shared Property CountryOptions As Object
        Get
            If _countryOptions Is Nothing Then
                Dim LCultures() As System.Globalization.CultureInfo = System.Globalization.CultureInfo.GetCultures(System.Globalization.CultureTypes.SpecificCultures)
                Dim CountryOptionsNames = New List(Of String)
                _countryOptions = New List(Of System.Globalization.RegionInfo)
                For Each culture In LCultures
                    Dim region As New System.Globalization.RegionInfo(culture.Name)
                    ' Duplicates are detected by English name rather than by region code, so the
                    ' list shows each displayed country once.
                    If Not CountryOptionsNames.Contains(region.EnglishName) Then
                        _countryOptions.Add(region)
                        CountryOptionsNames.Add(region.EnglishName)
                    End If
                Next
                ' Sorting happens after de-duplication, so which culture's RegionInfo survives
                ' depends on culture enumeration order, not on the sort.
                _countryOptions = (From ci In _countryOptions Order By ci.EnglishName).ToList
            End If
            Return _countryOptions
        End Get
        Set(value As Object)
            ' Assigning Nothing is ignored, so the cached list can only be replaced, never
            ' cleared.
            If value IsNot Nothing Then
                _countryOptions = value
            End If
        End Set
    End Property

    ''' <summary>
    ''' Snapshots OriginalRowVersion so that the first Refresh has a baseline to compare against.
    ''' </summary>
    Protected Friend Sub New(ByVal row As DataRow)
        MyBase.New(row)
        _wasSaved = False
        _rversion = OriginalRowVersion
    End Sub

    ''' <summary>
    ''' Runs inside the caller's transaction and does not commit. The caller must call AcceptChanges
    ''' after committing, or RejectChanges after rolling back, to settle the row and the history
    ''' transaction.
    ''' </summary>
    Friend Overloads Sub Save(ByVal transaction As System.Data.Common.DbTransaction)
        ' Only rows flagged by a setter or by Register are validated and written; otherwise the
        ' call does nothing.
        If _wasModified = True Then
            Dim ltt As Enums.SystemTransactionType = Nothing
            ' The history type follows the row state: a Detached row (not yet in a table) is
            ' Created, a Deleted row is Deleted, and anything else is Updated. The IsRegistered
            ' check below may still override this.
            If _row.RowState = DataRowState.Detached Then
                ltt = Enums.SystemTransactionType.Created
            ElseIf _row.RowState = DataRowState.Deleted Then
                ltt = Enums.SystemTransactionType.Deleted
            Else
                ltt = Enums.SystemTransactionType.Updated
            End If

            'update created, modified and rowversion fields
            MyBase.PreSave()

            'validate the row to be saved
            If _validationErrors IsNot Nothing Then _validationErrors.Clear() Else _validationErrors = New List(Of ValvivioValidationError)
            ' Validate fails whenever the list is non-empty, so it is cleared first. On failure
            ' the exception carries all collected errors and nothing reaches the database.
            If Validate(_validationErrors) = False Then Throw New ValvivioValidationException(_validationErrors)

            ' The row is written before the history so that the history only describes a change
            ' that was actually sent to the database.
            DAL.ApplicationContact.Save(_row, transaction)

            'save changes
            If _propertyHistory.Count > 0 Then
                'if this row has been saved prior to an actual commit, remove previous system transaction since this new change replaces it
                If _savedSystemTransaction IsNot Nothing Then _savedSystemTransaction.RejectChanges()
                ' A change in IsRegistered overrides the type. For example, Register moves the
                ' value from False to True, so the transaction is recorded as Registered rather
                ' than Updated.
                If _row("IsRegistered", DataRowVersion.Original) <> _row("IsRegistered", DataRowVersion.Current) Then ltt = Enums.SystemTransactionType.Registered
                ' The transaction is built from the accumulated property history, with this
                ' contact as its only subject.
                _savedSystemTransaction = PropertyHistory.CreateSystemTransaction(ltt, New List(Of Object) From {Me}, _propertyHistory, Nothing, "", "")
                ' The same DbTransaction is used, so the row write and its history commit or roll
                ' back together.
                _savedSystemTransaction.Save(transaction)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Call only after the database transaction has committed. It makes the current row values the
    ''' originals, accepts the pending history transaction, and starts a fresh change set.
    ''' </summary>
    Friend Overloads Sub AcceptChanges()
        _row.AcceptChanges()

        If _savedSystemTransaction IsNot Nothing Then
            ' Accepting before the reference is dropped ensures that the next Save does not reject
            ' a transaction that is already committed.
            _savedSystemTransaction.AcceptChanges()
            _savedSystemTransaction = Nothing
        End If
        _propertyHistory.Clear()
        _wasModified = False
    End Sub

    ''' <summary>
    ''' Restores the base state and then notifies binders, so every displayed string property is
    ''' re-read after rollback.
    ''' </summary>
    Public Overrides Sub RejectChanges()
        MyBase.RejectChanges()
        RaisePropertyChangedEvents()

        'if changes were rejected this was because the savedSystemTransaction was rolled back.  So, remove this reference to it since it no longer exists.
        If _savedSystemTransaction IsNot Nothing Then
            _savedSystemTransaction.RejectChanges()
            _savedSystemTransaction = Nothing
        End If

        _propertyHistory.Clear()
        _wasModified = False
    End Sub

    ''' <summary>
    ''' Re-raises notifications only when the loaded row is newer than the baseline. For example,
    ''' with baseline 120, a loaded version 125 triggers notifications, while 120 does nothing.
    ''' </summary>
    Protected Friend Overrides Sub CheckForChanges(ByVal previousMaxRowVersion As Long)
        'modifications if any, are handled in refresh
        If OriginalRowVersion > previousMaxRowVersion Then
            'store the modification state
            Dim wm As Boolean = _wasModified
            ' _wasModified is saved before and restored after the notifications, so whatever they
            ' trigger cannot change the pending-change state.
            RaisePropertyChangedEvents()
            _wasModified = wm
        End If
    End Sub

    Protected Friend Overrides Sub Delete()
        ' Contacts can never be deleted through this entity; every call throws.
        Throw New InvalidOperationException("You cannot delete an application contact")
    End Sub

#Region "Properties"
    ''' <summary>
    ''' Shared argument instances are reused by the setters and by RaisePropertyChangedEvents, so no
    ''' allocation happens per notification.
    ''' </summary>
    Protected Shared ReadOnly NameEventArgs As New System.ComponentModel.PropertyChangedEventArgs("Name")
    ''' <summary>
    ''' Each instance holds a context targeting one member, so ValidateProperty checks only the
    ''' attributes declared on that property.
    ''' </summary>
    Private NameValidationContext As New ComponentModel.DataAnnotations.ValidationContext(Me, Nothing, Nothing) With {.MemberName = "Name"}
    ''' <summary>
    ''' Required rejects null, empty and whitespace-only strings, and StringLength caps the value at
    ''' 50 characters. Error texts come from the DataValidation resources.
    ''' </summary>
    <ComponentModel.DataAnnotations.StringLength(50, ErrorMessageResourceType:=GetType(My.Resources.DataValidation), ErrorMessageResourceName:="LengthAppContactClientName")>
    <ComponentModel.DataAnnotations.Required(ErrorMessageResourceType:=GetType(My.Resources.DataValidation), ErrorMessageResourceName:="RequiredAppContactClientName")>
    Public Property Name As String
        Get
            ' DBNull becomes String.Empty, so binders never see DBNull even for a new row.
            Return If(IsDBNull(_row("Name")), String.Empty, _row("Name"))
        End Get
        Set(value As String)
            ' Validation runs first. A rejected value throws ValidationException before the
            ' history or the row is touched.
            ComponentModel.DataAnnotations.Validator.ValidateProperty(value, NameValidationContext)
            ' The getter is read before the column is overwritten, so the history holds the old
            ' value.
            _propertyHistory.Add("Name", Name, Me, False, "", True, Nothing)
            _row("Name") = value
            OnPropertyChanged(NameEventArgs)
            _wasModified = True
        End Set
    End Property

    Protected Shared ReadOnly AddressEventArgs As New System.ComponentModel.PropertyChangedEventArgs("Address")
    Private AddressValidationContext As New ComponentModel.DataAnnotations.ValidationContext(Me, Nothing, Nothing) With {.MemberName = "Address"}
    <ComponentModel.DataAnnotations.StringLength(50, ErrorMessageResourceType:=GetType(My.Resources.DataValidation), ErrorMessageResourceName:="LengthAppContactAddress")>
    <ComponentModel.DataAnnotations.Required(ErrorMessageResourceType:=GetType(My.Resources.DataValidation), ErrorMessageResourceName:="RequiredAppContactAddress")>
    Public Property Address As String
        Get
            ' Same DBNull-to-empty mapping as Name.
            Return If(IsDBNull(_row("Address")), String.Empty, _row("Address"))
        End Get
        Set(value As String)
            ' Address follows the Name pattern: it is required and at most 50 characters, and
            ' nothing is written when validation throws.
            ComponentModel.DataAnnotations.Validator.ValidateProperty(value, AddressValidationContext)
            _propertyHistory.Add("Address", [Address], Me, False, "", True, Nothing)
            _row("Address") = value
            OnPropertyChanged(AddressEventArgs)
            _wasModified = True
        End Set
    End Property

    Protected Shared ReadOnly CityEventArgs As New System.ComponentModel.PropertyChangedEventArgs("City")
    Private CityValidationContext As New ComponentModel.DataAnnotations.ValidationContext(Me, Nothing, Nothing) With {.MemberName = "City"}
    <ComponentModel.DataAnnotations.StringLength(50, ErrorMessageResourceType:=GetType(My.Resources.DataValidation), ErrorMessageResourceName:="LengthAppContactCity")>
    <ComponentModel.DataAnnotations.Required(ErrorMessageResourceType:=GetType(My.Resources.DataValidation), ErrorMessageResourceName:="RequiredAppContactCity")>
    Public Property City As String
        Get
            Return If(IsDBNull(_row("City")), String.Empty, _row("City"))
        End Get
        Set(value As String)
            ' Same validate, record, write and notify order as Name.
            ComponentModel.DataAnnotations.Validator.ValidateProperty(value, CityValidationContext)
            _propertyHistory.Add("City", [City], Me, False, "", True, Nothing)
            _row("City") = value
            OnPropertyChanged(CityEventArgs)
            _wasModified = True
        End Set
    End Property

    Protected Shared ReadOnly ProvinceEventArgs As New System.ComponentModel.PropertyChangedEventArgs("Province")
    Private ProvinceValidationContext As New ComponentModel.DataAnnotations.ValidationContext(Me, Nothing, Nothing) With {.MemberName = "Province"}
    <ComponentModel.DataAnnotations.StringLength(50, ErrorMessageResourceType:=GetType(My.Resources.DataValidation), ErrorMessageResourceName:="LengthAppContactProvince")>
    <ComponentModel.DataAnnotations.Required(ErrorMessageResourceType:=GetType(My.Resources.DataValidation), ErrorMessageResourceName:="RequiredAppContactProvince")>
    Public Property Province As String
        Get
            Return If(IsDBNull(_row("Province")), String.Empty, _row("Province"))
        End Get
        Set(value As String)
            ' Same validate, record, write and notify order as Name.
            ComponentModel.DataAnnotations.Validator.ValidateProperty(value, ProvinceValidationContext)
            _propertyHistory.Add("Province", [Province], Me, False, "", True, Nothing)
            _row("Province") = value
            OnPropertyChanged(ProvinceEventArgs)
            _wasModified = True
        End Set
    End Property

    Protected Shared ReadOnly PostalCodeEventArgs As New System.ComponentModel.PropertyChangedEventArgs("PostalCode")
    Private PostalCodeValidationContext As New ComponentModel.DataAnnotations.ValidationContext(Me, Nothing, Nothing) With {.MemberName = "PostalCode"}
    <ComponentModel.DataAnnotations.StringLength(50, ErrorMessageResourceType:=GetType(My.Resources.DataValidation), ErrorMessageResourceName:="LengthAppContactPostalCode")>
    <ComponentModel.DataAnnotations.Required(ErrorMessageResourceType:=GetType(My.Resources.DataValidation), ErrorMessageResourceName:="RequiredAppContactPostalCode")>
    Public Property PostalCode As String
        Get
            Return If(IsDBNull(_row("PostalCode")), String.Empty, _row("PostalCode"))
        End Get
        Set(value As String)
            ' Same validate, record, write and notify order as Name.
            ComponentModel.DataAnnotations.Validator.ValidateProperty(value, PostalCodeValidationContext)
            _propertyHistory.Add("PostalCode", [PostalCode], Me, False, "", True, Nothing)
            _row("PostalCode") = value
            OnPropertyChanged(PostalCodeEventArgs)
            _wasModified = True
        End Set
    End Property

    Protected Shared ReadOnly CountryEventArgs As New System.ComponentModel.PropertyChangedEventArgs("Country")
    Private CountryValidationContext As New ComponentModel.DataAnnotations.ValidationContext(Me, Nothing, Nothing) With {.MemberName = "Country"}
    <ComponentModel.DataAnnotations.StringLength(50, ErrorMessageResourceType:=GetType(My.Resources.DataValidation), ErrorMessageResourceName:="LengthAppContactCountry")>
    <ComponentModel.DataAnnotations.Required(ErrorMessageResourceType:=GetType(My.Resources.DataValidation), ErrorMessageResourceName:="RequiredAppContactCountry")>
    Public Property Country As String
        Get
            Return If(IsDBNull(_row("Country")), String.Empty, _row("Country"))
        End Get
        Set(value As String)
            ' Country accepts any text up to 50 characters; this setter does not compare it with
            ' CountryOptions.
            ComponentModel.DataAnnotations.Validator.ValidateProperty(value, CountryValidationContext)
            _propertyHistory.Add("Country", [Country], Me, False, "", True, Nothing)
            _row("Country") = value
            OnPropertyChanged(CountryEventArgs)
            _wasModified = True
        End Set
    End Property

    Protected Shared ReadOnly ContactNameEventArgs As New System.ComponentModel.PropertyChangedEventArgs("ContactName")
    Private ContactNameValidationContext As New ComponentModel.DataAnnotations.ValidationContext(Me, Nothing, Nothing) With {.MemberName = "ContactName"}
    ''' <summary>
    ''' ContactName has no Required attribute, so an empty value is accepted.
    ''' </summary>
    <ComponentModel.DataAnnotations.StringLength(50, ErrorMessageResourceType:=GetType(My.Resources.DataValidation), ErrorMessageResourceName:="LengthAppContactContactName")>
    Public Property ContactName As String
        Get
            ' The condition is inverted compared with the other getters, but the result is the
            ' same: DBNull reads as an empty string.
            Return If(Not IsDBNull(_row("ContactName")), _row("ContactName"), String.Empty)
        End Get
        Set(value As String)
            ComponentModel.DataAnnotations.Validator.ValidateProperty(value, ContactNameValidationContext)
            _propertyHistory.Add("ContactName", [ContactName], Me, False, "", True, Nothing)
            _row("ContactName") = value
            OnPropertyChanged(ContactNameEventArgs)
            _wasModified = True
        End Set
    End Property

    Protected Shared ReadOnly EmailAddressEventArgs As New System.ComponentModel.PropertyChangedEventArgs("EmailAddress")
    Private EmailAddressValidationContext As New ComponentModel.DataAnnotations.ValidationContext(Me, Nothing, Nothing) With {.MemberName = "EmailAddress"}
    ''' <summary>
    ''' RegularExpressionAttribute must match the whole value. For example, a.b@x-y.com passes as a,
    ''' .b, @, x, -y and .com.
    ''' </summary>
    <ComponentModel.DataAnnotations.RegularExpression("\w+([-+.']\w+)*@\w+([-.]\w+)*", ErrorMessageResourceType:=GetType(My.Resources.DataValidation), ErrorMessageResourceName:="DataTypeEmail")>
    <ComponentModel.DataAnnotations.StringLength(255, ErrorMessageResourceType:=GetType(My.Resources.DataValidation), ErrorMessageResourceName:="LengthEmails")>
    Public Property EmailAddress As String
        Get
            ' The property is stored in the Email column, so the names differ.
            Return If(IsDBNull(_row("Email")), String.Empty, _row("Email"))
        End Get
        Set(value As String)
            ' Email is optional here. Null or empty skips both checks and clears the column.
            If Not String.IsNullOrEmpty(value) Then ComponentModel.DataAnnotations.Validator.ValidateProperty(value, EmailAddressValidationContext)
            ' A non-empty value must also pass Utils.ValidateEmailAddresses; a failure throws the
            ' same DataTypeEmail message.
            If Not String.IsNullOrEmpty(value) AndAlso Not Utils.ValidateEmailAddresses(value) Then Throw New ComponentModel.DataAnnotations.ValidationException(Utils.GetDataValidationResource("DataTypeEmail"))
            _propertyHistory.Add("EmailAddress", [EmailAddress], Me, False, "", True, Nothing)
            _row("Email") = value
            OnPropertyChanged(EmailAddressEventArgs)
            _wasModified = True
        End Set
    End Property

    Protected Shared ReadOnly PhoneNumberEventArgs As New System.ComponentModel.PropertyChangedEventArgs("PhoneNumber")
    Private PhoneNumberValidationContext As New ComponentModel.DataAnnotations.ValidationContext(Me, Nothing, Nothing) With {.MemberName = "PhoneNumber"}
    ''' <summary>
    ''' The value must be a valid phone number of at most 50 characters. Because the setter skips
    ''' validation for null or empty, Required is not enforced when assigning an empty value.
    ''' </summary>
    <ComponentModel.DataAnnotations.StringLength(50, ErrorMessageResourceType:=GetType(My.Resources.DataValidation), ErrorMessageResourceName:="LengthPhoneNumber")>
    <ComponentModel.DataAnnotations.Required(ErrorMessageResourceType:=GetType(My.Resources.DataValidation), ErrorMessageResourceName:="RequiredAppContactPhone")>
    <ComponentModel.DataAnnotations.Phone(ErrorMessageResourceType:=GetType(My.Resources.DataValidation), ErrorMessageResourceName:="PhoneInvalid")>
    Public Property PhoneNumber As String
        Get
            ' The property is stored in the Telephone column.
            Return If(IsDBNull(_row("Telephone")), String.Empty, _row("Telephone"))
        End Get
        Set(value As String)
            ' Validation runs only for a non-empty value, so the phone number can be cleared.
            If Not String.IsNullOrEmpty(value) Then ComponentModel.DataAnnotations.Validator.ValidateProperty(value, PhoneNumberValidationContext)
            _propertyHistory.Add("PhoneNumber", [PhoneNumber], Me, False, "", True, Nothing)
            _row("Telephone") = value
            OnPropertyChanged(PhoneNumberEventArgs)
            _wasModified = True
        End Set
    End Property

    Protected Shared ReadOnly FaxNumberEventArgs As New System.ComponentModel.PropertyChangedEventArgs("FaxNumber")
    Private FaxNumberValidationContext As New ComponentModel.DataAnnotations.ValidationContext(Me, Nothing, Nothing) With {.MemberName = "FaxNumber"}
    <ComponentModel.DataAnnotations.StringLength(50, ErrorMessageResourceType:=GetType(My.Resources.DataValidation), ErrorMessageResourceName:="LengthFaxNumber")>
    <ComponentModel.DataAnnotations.Phone(ErrorMessageResourceType:=GetType(My.Resources.DataValidation), ErrorMessageResourceName:="PhoneInvalid")>
    Public Property FaxNumber As String
        Get
            ' The property is stored in the Fax column.
            Return If(IsDBNull(_row("Fax")), String.Empty, _row("Fax"))
        End Get
        Set(value As String)
            ' The fax number is optional: an empty value clears it, and a non-empty one must pass
            ' the Phone and length checks.
            If Not String.IsNullOrEmpty(value) Then ComponentModel.DataAnnotations.Validator.ValidateProperty(value, FaxNumberValidationContext)
            _propertyHistory.Add("FaxNumber", [FaxNumber], Me, False, "", True, Nothing)
            _row("Fax") = value
            OnPropertyChanged(FaxNumberEventArgs)
            _wasModified = True
        End Set
    End Property

    Protected Shared ReadOnly WebSiteEventArgs As New System.ComponentModel.PropertyChangedEventArgs("WebSite")
    Private WebSiteValidationContext As New ComponentModel.DataAnnotations.ValidationContext(Me, Nothing, Nothing) With {.MemberName = "WebSite"}
    <ComponentModel.DataAnnotations.StringLength(50, ErrorMessageResourceType:=GetType(My.Resources.DataValidation), ErrorMessageResourceName:="LengthWebsite")>
    Public Property WebSite As String
        Get
            Return If(IsDBNull(_row("WebSite")), String.Empty, _row("WebSite"))
        End Get
        Set(value As String)
            ' Validation runs even for an empty value. StringLength accepts null, and there is no
            ' Required attribute, so empty is allowed.
            ComponentModel.DataAnnotations.Validator.ValidateProperty(value, WebSiteValidationContext)
            _propertyHistory.Add("WebSite", [WebSite], Me, False, "", True, Nothing)
            _row("WebSite") = value
            OnPropertyChanged(WebSiteEventArgs)
            _wasModified = True
        End Set
    End Property

    Protected Shared ReadOnly ValvivioClientIDEventArgs As New System.ComponentModel.PropertyChangedEventArgs("ValvivioClientID")
    Private ValvivioClientIDValidationContext As New ComponentModel.DataAnnotations.ValidationContext(Me, Nothing, Nothing) With {.MemberName = "ValvivioClientID"}
    ''' <summary>
    ''' This setter records no history, raises no event and does no validation; it only marks the
    ''' row as modified. CInt throws if the column holds DBNull.
    ''' </summary>
    Protected Friend Property ValvivioClientID As Integer
        Get
            Return CInt(_row("ValvivioClientID"))
        End Get
        Set(ByVal value As Integer)
            _row("ValvivioClientID") = value
            _wasModified = True
        End Set
    End Property

    Protected Shared ReadOnly ValvivioDealerIDEventArgs As New System.ComponentModel.PropertyChangedEventArgs("ValvivioDealerID")
    Private ValvivioDealerIDValidationContext As New ComponentModel.DataAnnotations.ValidationContext(Me, Nothing, Nothing) With {.MemberName = "ValvivioDealerID"}
    ''' <summary>
    ''' Same behaviour as ValvivioClientID: the row is marked modified, with no history or
    ''' notification.
    ''' </summary>
    Protected Friend Property ValvivioDealerID As Integer
        Get
            Return CInt(_row("ValvivioDealerID"))
        End Get
        Set(ByVal value As Integer)
            _row("ValvivioDealerID") = value
            _wasModified = True
        End Set
    End Property

    Public ReadOnly Property Type As Enums.ApplicationContactType
        Get
            ' The stored integer is converted implicitly to the enum; there is no setter, so the
            ' type is fixed by the row.
            Return CInt(_row("ContactType"))
        End Get
    End Property

    Protected Shared ReadOnly IsRegisteredEventArgs As New System.ComponentModel.PropertyChangedEventArgs("IsRegistered")
    Public ReadOnly Property IsRegistered As Boolean
        Get
            ' DirectCast requires a stored Boolean, so a DBNull value throws InvalidCastException.
            Return DirectCast(_row("IsRegistered"), Boolean)
        End Get
    End Property

#End Region

    ''' <summary>
    ''' When no database connection is available, nothing happens and the baseline stays unchanged.
    ''' keepChanges is passed through to the data layer's Populate.
    ''' </summary>
    Public Sub Refresh(Optional ByVal keepChanges As Boolean = False)
        If DAL.DbExtensions.DatabaseState.CanConnect Then
            DAL.ApplicationContact.Populate(keepChanges)

            ' The old baseline is compared before being replaced. Reversing these steps would make
            ' the version check always see no change.
            CheckForChanges(CLng(_rversion))

            'stored needed variables
            _rversion = OriginalRowVersion
        End If
    End Sub

    ''' <summary>
    ''' Covers the eleven editable string properties. The IDs, Type and IsRegistered are not
    ''' included.
    ''' </summary>
    Protected Overrides Sub RaisePropertyChangedEvents()
        OnPropertyChanged(NameEventArgs)
        OnPropertyChanged(AddressEventArgs)
        OnPropertyChanged(CityEventArgs)
        OnPropertyChanged(ProvinceEventArgs)
        OnPropertyChanged(PostalCodeEventArgs)
        OnPropertyChanged(CountryEventArgs)
        OnPropertyChanged(ContactNameEventArgs)
        OnPropertyChanged(EmailAddressEventArgs)
        OnPropertyChanged(PhoneNumberEventArgs)
        OnPropertyChanged(FaxNumberEventArgs)
        OnPropertyChanged(WebSiteEventArgs)
    End Sub

    ''' <summary>
    ''' The result depends only on whether the list is empty after the base adds its errors, so a
    ''' list passed in with entries always yields False. Save clears it first.
    ''' </summary>
    Public Overrides Function Validate(ByVal validationErrors As System.Collections.Generic.List(Of ValvivioValidationError)) As Boolean
        MyBase.Validate(validationErrors)

        Return validationErrors.Count = 0
    End Function

    ''' <summary>
    ''' Does nothing if the contact is already registered. Otherwise it records False as the old
    ''' value, sets the flag and saves in the caller's transaction, so the caller still has to call
    ''' AcceptChanges or RejectChanges.
    ''' </summary>
    Protected Friend Sub Register(ByVal transaction As System.Data.Common.DbTransaction)
        If Not IsRegistered Then
            _propertyHistory.Add("IsRegistered", False, Me, False, "", True, Nothing)
            _row("IsRegistered") = True
            _wasModified = True
            Save(transaction)
            ' The notification is raised only after Save returns. If validation or the write
            ' throws, no event fires, although the row column already reads True.
            OnPropertyChanged(IsRegisteredEventArgs)
        End If
    End Sub

    ''' <summary>
    ''' Writes a value that has no setter validation, such as data arriving from the registration
    ''' service. History is recorded through the property named propertyName, matched
    ''' case-insensitively among ApplicationContact's public properties. If no property matches,
    ''' nothing is written.
    ''' </summary>
    Protected Sub ChangeStringProperty(ByVal propertyName As String, ByVal columnName As String, ByVal value As String)
        ' An unchanged value is skipped, so no empty history entries or events are produced.
        If Not (_row(columnName) = value) Then
            Dim pi As System.Reflection.PropertyInfo = (From p In GetType(ApplicationContact).GetProperties Where String.Compare(p.Name, propertyName, True) = 0).FirstOrDefault
            If pi IsNot Nothing Then
                ' The old value is read through the property getter, so DBNull is recorded as an
                ' empty string.
                _propertyHistory.Add(propertyName, pi.GetValue(Me, Nothing), Me, False, "", True, Nothing)
                _row(columnName) = value
                ' The event uses the property's declared name rather than the caller's spelling.
                ' For example, "emailaddress" raises "EmailAddress".
                OnPropertyChanged(New System.ComponentModel.PropertyChangedEventArgs(pi.Name))
            End If
        End If
    End Sub

    ''' <summary>
    ''' Builds a service Contact from this entity. Customers are sent their ContactName and other
    ''' types their Name, and empty phone or fax values become Nothing. The fax number is sent as
    ''' Phone2.
    ''' </summary>
    Public Function ToOnlineRegistrationServiceContact() As Registration.PublicRegistration.Client.NetFramework.Contact
        Dim serviceContact As New Registration.PublicRegistration.Client.NetFramework.Contact
        serviceContact.Email = EmailAddress
        ' Contact by email is allowed exactly when the email address is not blank.
        If String.IsNullOrWhiteSpace(EmailAddress) = False Then serviceContact.CanContactViaEmail = True Else serviceContact.CanContactViaEmail = False
        If Type = Enums.ApplicationContactType.Customer Then serviceContact.Name = ContactName Else serviceContact.Name = Name
        Dim LPhone As String = PhoneNumber
        Dim LFax As String = FaxNumber
        If String.IsNullOrEmpty(PhoneNumber) Then LPhone = Nothing
        If String.IsNullOrEmpty(FaxNumber) Then LFax = Nothing
        serviceContact.Phone = LPhone
        serviceContact.Phone2 = LFax
        ' Every contact is sent with the same fixed TypeId.
        serviceContact.TypeId = Guid.Parse("b8206b0b-42d0-4c08-b09b-73679918ab7d")
        ' The language code comes from the current thread culture. For example, es-MX becomes SP,
        ' fr-CA becomes FR, and any other culture becomes EN.
        Dim LLanguage As String = System.Threading.Thread.CurrentThread.CurrentCulture.Name.ToUpper
        If LLanguage.StartsWith("ES") Then
            LLanguage = "SP"
        ElseIf LLanguage.StartsWith("FR") Then
            LLanguage = "FR"
        Else
            LLanguage = "EN"
        End If
        serviceContact.Archived = False
        serviceContact.Language = LLanguage
        Return serviceContact
    End Function

    ''' <summary>
    ''' Copies only the email, the name (ContactName for customers, Name otherwise) and the phone
    ''' number back, without validation or setting _wasModified. Each service error is then added to
    ''' validationErrors under the local property name.
    ''' </summary>
    Public Sub FromOnlineRegistrationServiceContact(ByVal serviceContact As Registration.PublicRegistration.Client.NetFramework.Contact, ByVal validationErrors As List(Of ValvivioValidationError))
        ChangeStringProperty("EmailAddress", "Email", serviceContact.Email)
        If Type = Enums.ApplicationContactType.Customer Then ChangeStringProperty("ContactName", "ContactName", serviceContact.Name) Else ChangeStringProperty("Name", "Name", serviceContact.Name)
        ChangeStringProperty("PhoneNumber", "Telephone", serviceContact.Phone)
        ' Each service error adds one entry; keys are not de-duplicated against errors the caller
        ' already collected.
        For Each invalidField In serviceContact.Errors
            Dim key As String = invalidField.Key
            'replace the web service field names with the ones used here
            If String.Compare(key, "Fax", True) = 0 Then
                ' For example, an error keyed "postal" in any case becomes "PostalCode", and keys
                ' that are not listed pass through unchanged.
                key = "FaxNumber"
            ElseIf String.Compare(key, "Email", True) = 0 Then
                key = "EmailAddress"
            ElseIf String.Compare(key, "Phone", True) = 0 Then
                key = "PhoneNumber"
            ElseIf String.Compare(key, "Postal", True) = 0 Then
                key = "PostalCode"
            End If
            validationErrors.Add(New ValvivioValidationError(Me, {key}, key))
        Next
    End Sub

End Class
