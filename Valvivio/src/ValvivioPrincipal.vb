Imports System.ComponentModel
Imports System.ComponentModel.DataAnnotations
Imports System.Data.Common
Imports System.Security
Imports System.Security.Principal
Imports System.Threading
Imports Valvivio.Enums
Imports Valvivio.DAL

''' <summary>
''' A user account that also serves as the IPrincipal placed on Thread.CurrentPrincipal after
''' login. Mutating members check that thread principal, and roles hold both the user type
''' (Master, Administrator, VisitorUser, User) and feature permissions such as Edit-Users.
''' </summary>
Public Class ValvivioPrincipal : Inherits UniqueBase : Implements IPrincipal

#Region " Private/Public Member Variables / Structures / Enums "

    ' Property Containers
    Private _deletedSystemTransaction As SystemTransaction = Nothing
    Private _savedSystemTransaction As SystemTransaction = Nothing
    Private _iidentity As IIdentity
    Private Property _identity As IIdentity
        Get
            Return _iidentity
        End Get
        Set(value As IIdentity)
            ' Every assignment of a ValvivioIdentity subscribes IdentityWasModified, so edits
            ' to the identity mark this principal modified.
            _iidentity = value
            If TypeOf _identity Is ValvivioIdentity Then
                AddHandler CType(_identity, ValvivioIdentity).IdentityWasModified, AddressOf IdentityWasModified
            End If
        End Set
    End Property
    '   Roles cannot exist if the Principal does not have an identity yet. 
    '   i.e. a principal must be an IIdentity before it becomes an IPrincipal.
    Private _roles As RoleList
    Private _preferences As ValvivioPrincipalPreferences
    Private _enrolledSites As SiteList

    ' Site Picker
    Private _sites As WorkingSiteList

    ' Lazy-loading Properties
    Private _people As PersonList
    Private _principals As ValvivioPrincipalList
    Private _photos As ValvivioImageList
    Private _visits As VisitList
    Private _isWorkingSitePickerEnabled As Boolean = False


    Private _wasModified As Boolean
    Private _inRefreshMode As Boolean
    Private _sessionID As Guid
    Protected _assignedLicense As AssignablePrincipalLicense
    Protected _softwareConnection As SoftwareConnection
    ''' <summary>
    ''' idName is written by the Name getter and read by LookUpUserName on the worker thread.
    ''' </summary>
    Private idName As String
    Private _isLoggedIn As Boolean

    ' Managed Values
    Private _givenName As String
    Private _surname As String
    Private _principalName As String

    ' Validation Contexts
    Private CommentsValidationContext = New ValidationContext(Me, Nothing, Nothing) With {.MemberName = "Comments"}
    Private EmailValidationContext = New ValidationContext(Me, Nothing, Nothing) With {.MemberName = "Email"}
    Private GivenNameValidationContext = New ValidationContext(Me, Nothing, Nothing) With {.MemberName = "GivenName"}
    Private IsActiveValidationContext = New ValidationContext(Me, Nothing, Nothing) With {.MemberName = "IsActive"}
    Private SurnameValidationContext = New ValidationContext(Me, Nothing, Nothing) With {.MemberName = "Surname"}

    ' Property Changed Event Args
    Protected Shared ReadOnly CommentsEventArgs As New PropertyChangedEventArgs("Comments")
    Protected Shared ReadOnly EmailEventArgs As New PropertyChangedEventArgs("Email")
    Protected Shared ReadOnly GivenNameEventArgs As New PropertyChangedEventArgs("GivenName")
    Protected Shared ReadOnly IsActiveEventArgs As New PropertyChangedEventArgs("IsActive")
    Protected Shared ReadOnly PhotoEventArgs As New PropertyChangedEventArgs("Photo")
    Protected Shared ReadOnly SurnameEventArgs As New PropertyChangedEventArgs("Surname")
    Public Shared ReadOnly TypeEventArgs As New PropertyChangedEventArgs("Type")
    Protected Shared ReadOnly NameEventArgs As New PropertyChangedEventArgs("Name")
    Protected Shared ReadOnly IdentityEventArgs As New PropertyChangedEventArgs("Identity")
    Protected Shared ReadOnly IdentityTypeEventArgs As New PropertyChangedEventArgs("IdentityType")
    Protected Shared ReadOnly IsDeletedEventArgs As New PropertyChangedEventArgs("IsDeleted")

#End Region

#Region " Properties "

    <StringLength(255, ErrorMessageResourceName:="LengthComments", ErrorMessageResourceType:=GetType(My.Resources.DataValidation))>
    Public Property Comments As String
        Get
            Return CStr(If(TypeOf _row("Comments") Is DBNull, Nothing, _row("Comments")))
        End Get
        Set(value As String)
            ' Every setter repeats the same gate. The thread must carry a ValvivioPrincipal in
            ' Master or Administrator, and that principal needs Edit-Users, or Add-Users while
            ' this record is still new. Add-Users alone cannot edit a saved user.
            If Not TypeOf Thread.CurrentPrincipal Is ValvivioPrincipal Then
                Throw New SecurityException(DataValidationResourceManager.GetString("NoFeaturePermission"))
            End If
            If Not Thread.CurrentPrincipal.IsInRole("Master") AndAlso Not Thread.CurrentPrincipal.IsInRole("Administrator") Then
                Throw New SecurityException(DataValidationResourceManager.GetString("NoFeaturePermission"))
            End If
            If Not Thread.CurrentPrincipal.IsInRole("Edit-Users") Then
                If Not Thread.CurrentPrincipal.IsInRole("Add-Users") OrElse Not IsNew Then
                    Throw New SecurityException(DataValidationResourceManager.GetString("NoFeaturePermission"))
                End If
            End If
            Validator.ValidateProperty(value, CommentsValidationContext)
            ' History is recorded before the row is written, so reading Comments here yields
            ' the old value.
            _propertyHistory.Add("Comments", Comments, Me, False, "", True, Nothing)
            _row("Comments") = value
            OnPropertyChanged(CommentsEventArgs)
        End Set
    End Property

    <StringLength(255, ErrorMessageResourceName:="LengthEmails", ErrorMessageResourceType:=GetType(My.Resources.DataValidation))>
    <DataType(DataType.EmailAddress, ErrorMessageResourceName:="DataTypeEmail", ErrorMessageResourceType:=GetType(My.Resources.DataValidation))>
    <RegularExpression("\w+([-+.']\w+)*@\w+([-.]\w+)*", ErrorMessageResourceName:="DataTypeEmail", ErrorMessageResourceType:=GetType(My.Resources.DataValidation))>
    Public Property Email As String
        Get
            Return CStr(If(TypeOf _row("Email") Is DBNull, Nothing, _row("Email")))
        End Get
        Set(value As String)
            If Not TypeOf Thread.CurrentPrincipal Is ValvivioPrincipal Then
                Throw New SecurityException(DataValidationResourceManager.GetString("NoFeaturePermission"))
            End If
            If Not Thread.CurrentPrincipal.IsInRole("Master") AndAlso Not Thread.CurrentPrincipal.IsInRole("Administrator") Then
                Throw New SecurityException(DataValidationResourceManager.GetString("NoFeaturePermission"))
            End If
            If Not Thread.CurrentPrincipal.IsInRole("Edit-Users") Then
                If Not Thread.CurrentPrincipal.IsInRole("Add-Users") OrElse Not IsNew Then
                    Throw New SecurityException(DataValidationResourceManager.GetString("NoFeaturePermission"))
                End If
            End If
            Validator.ValidateProperty(value, EmailValidationContext)
            _propertyHistory.Add("Email", Email, Me, False, "", True, Nothing)
            _row("Email") = value
            OnPropertyChanged(EmailEventArgs)
        End Set
    End Property

    <Required(ErrorMessageResourceName:="RequiredGivenName", ErrorMessageResourceType:=GetType(My.Resources.DataValidation))>
    <StringLength(50, ErrorMessageResourceName:="LengthGivenName", ErrorMessageResourceType:=GetType(My.Resources.DataValidation))>
    Public Property GivenName As String
        Get
            Return _givenName
        End Get
        Set(value As String)
            If Not TypeOf Thread.CurrentPrincipal Is ValvivioPrincipal Then
                Throw New SecurityException(DataValidationResourceManager.GetString("NoFeaturePermission"))
            End If
            If Not Thread.CurrentPrincipal.IsInRole("Master") AndAlso Not Thread.CurrentPrincipal.IsInRole("Administrator") Then
                Throw New SecurityException(DataValidationResourceManager.GetString("NoFeaturePermission"))
            End If
            If Not Thread.CurrentPrincipal.IsInRole("Edit-Users") Then
                If Not Thread.CurrentPrincipal.IsInRole("Add-Users") OrElse Not IsNew Then
                    Throw New SecurityException(DataValidationResourceManager.GetString("NoFeaturePermission"))
                End If
            End If
            Validator.ValidateProperty(value, GivenNameValidationContext)
            _propertyHistory.Add("GivenName", GivenName, Me, False, "", True, Nothing)
            _row("GivenName") = value
            ' The value is also cached in _givenName because the getter reads the field, not
            ' the row. Refresh recopies the field from the row.
            _givenName = value
            OnPropertyChanged(GivenNameEventArgs)
        End Set
    End Property

    <Required(ErrorMessageResourceName:="RequiredIsActive", ErrorMessageResourceType:=GetType(My.Resources.DataValidation))>
    Public Property IsActive As Boolean
        Get
            Return CBool(_row("IsActive"))
        End Get
        Set(value As Boolean)
            If Not TypeOf Thread.CurrentPrincipal Is ValvivioPrincipal Then
                Throw New SecurityException(DataValidationResourceManager.GetString("NoFeaturePermission"))
            End If
            If Not Thread.CurrentPrincipal.IsInRole("Master") AndAlso Not Thread.CurrentPrincipal.IsInRole("Administrator") Then
                Throw New SecurityException(DataValidationResourceManager.GetString("NoFeaturePermission"))
            End If
            If Not Thread.CurrentPrincipal.IsInRole("Edit-Users") Then
                If Not Thread.CurrentPrincipal.IsInRole("Add-Users") OrElse Not IsNew Then
                    Throw New SecurityException(DataValidationResourceManager.GetString("NoFeaturePermission"))
                End If
            End If
            Validator.ValidateProperty(value, IsActiveValidationContext)
            ' A user cannot change their own IsActive flag in either direction. Attribute
            ' validation runs first, so its errors take precedence.
            If Object.Equals(Thread.CurrentPrincipal, Me) Then
                Throw New ValidationException(GetResource("CantDeactivateUser"))
            End If
            _propertyHistory.Add("IsActive", IsActive, Me, False, "", True, Nothing)
            _row("IsActive") = value
            OnPropertyChanged(IsActiveEventArgs)
        End Set
    End Property

    Public Property Photo As ValvivioImage
        Get
            If _photos Is Nothing Then
                _photos = New ValvivioImageList(Me)
            End If
            ' This returns the first image in the list, or Nothing if the list is empty. The
            ' list is loaded on the first read.
            If _photos.Count <> 0 Then
                Return _photos(0)
            End If
            Return Nothing
        End Get
        Set(value As ValvivioImage)
            If Not TypeOf Thread.CurrentPrincipal Is ValvivioPrincipal Then
                Throw New SecurityException(DataValidationResourceManager.GetString("NoFeaturePermission"))
            End If
            If Not Thread.CurrentPrincipal.IsInRole("Master") AndAlso Not Thread.CurrentPrincipal.IsInRole("Administrator") Then
                Throw New SecurityException(DataValidationResourceManager.GetString("NoFeaturePermission"))
            End If
            If Not Thread.CurrentPrincipal.IsInRole("Edit-Users") Then
                If Not Thread.CurrentPrincipal.IsInRole("Add-Users") OrElse Not IsNew Then
                    Throw New SecurityException(DataValidationResourceManager.GetString("NoFeaturePermission"))
                End If
            End If
            If _photos Is Nothing Then
                _photos = New ValvivioImageList(Me)
            End If
            If _photos IsNot Nothing Then
                ' At most one image is kept. Adding to an empty list leaves Photo_ID
                ' untouched. Photo_ID is written only when an existing image is replaced (new
                ' ID) or the value is Nothing (DBNull). The history always records DBNull as
                ' the old value.
                If value IsNot Nothing And _photos.Count = 0 Then
                    _photos.Add(value)
                    _propertyHistory.Add("Photo", DBNull.Value, Me, False, String.Empty, False, Nothing)
                Else
                    If _photos.Count > 0 Then
                        _photos.Remove(_photos(0))
                    End If
                    If value IsNot Nothing Then
                        _photos.Add(value)
                        _row("Photo_ID") = _photos(0).ID
                        _propertyHistory.Add("Photo", DBNull.Value, Me, False, String.Empty, False, Nothing)
                    Else
                        _row("Photo_ID") = DBNull.Value
                    End If
                End If
                OnPropertyChanged(PhotoEventArgs)
            End If
        End Set
    End Property

    <Required(ErrorMessageResourceName:="RequiredSurname", ErrorMessageResourceType:=GetType(My.Resources.DataValidation))>
    <StringLength(50, ErrorMessageResourceName:="LengthSurname", ErrorMessageResourceType:=GetType(My.Resources.DataValidation))>
    Public Property Surname As String
        Get
            Return _surname
        End Get
        Set(value As String)
            If Not TypeOf Thread.CurrentPrincipal Is ValvivioPrincipal Then
                Throw New SecurityException(DataValidationResourceManager.GetString("NoFeaturePermission"))
            End If
            If Not Thread.CurrentPrincipal.IsInRole("Master") AndAlso Not Thread.CurrentPrincipal.IsInRole("Administrator") Then
                Throw New SecurityException(DataValidationResourceManager.GetString("NoFeaturePermission"))
            End If
            If Not Thread.CurrentPrincipal.IsInRole("Edit-Users") Then
                If Not Thread.CurrentPrincipal.IsInRole("Add-Users") OrElse Not IsNew Then
                    Throw New SecurityException(DataValidationResourceManager.GetString("NoFeaturePermission"))
                End If
            End If
            Validator.ValidateProperty(value, SurnameValidationContext)
            _propertyHistory.Add("Surname", Surname, Me, False, "", True, Nothing)
            _row("Surname") = value
            ' This is kept in step with the row for the same reason as GivenName: the getter
            ' returns only _surname.
            _surname = value
            OnPropertyChanged(SurnameEventArgs)
        End Set
    End Property

    Public ReadOnly Property Identity As IIdentity Implements IPrincipal.Identity
        Get
            If _identity Is Nothing Then
                ' The identity is loaded on first use by Name. If no user row is found it
                ' stays Nothing, and the next read tries again.
                Dim userRow As DataRow = DAL.ValvivioIdentity.GetUser(Name)
                If userRow IsNot Nothing Then
                    _identity = New ValvivioIdentity(userRow)
                    AddHandler CType(_identity, ValvivioIdentity).IdentityWasModified, AddressOf IdentityWasModified
                End If
            End If
            Return _identity
        End Get
    End Property

    Public Property IdentityType As Enums.IdentityType
        Get
            Dim result As Enums.IdentityType
            ' A deleted row exposes only its Original version. A row added then deleted has
            ' none, and is reported as Valvivio.
            If _row.RowState = DataRowState.Deleted Then
                If _row.HasVersion(DataRowVersion.Original) Then
                    result = DirectCast(_row("Identity_Type", DataRowVersion.Original), Enums.IdentityType)
                Else
                    result = Enums.IdentityType.Valvivio
                End If
            Else
                result = DirectCast(_row("Identity_Type"), Enums.IdentityType)
            End If
            Return result
        End Get
        Set(value As Enums.IdentityType)
            If Not TypeOf Thread.CurrentPrincipal Is ValvivioPrincipal Then
                Throw New SecurityException(DataValidationResourceManager.GetString("NoFeaturePermission"))
            End If
            If Not Thread.CurrentPrincipal.IsInRole("Master") AndAlso Not Thread.CurrentPrincipal.IsInRole("Administrator") Then
                Throw New SecurityException(DataValidationResourceManager.GetString("NoFeaturePermission"))
            End If
            If Not Thread.CurrentPrincipal.IsInRole("Edit-Users") Then
                If Not Thread.CurrentPrincipal.IsInRole("Add-Users") OrElse Not IsNew Then
                    Throw New SecurityException(DataValidationResourceManager.GetString("NoFeaturePermission"))
                End If
            End If
            ' The identity type can only be set before the record is first saved.
            If Not IsNew Then
                Throw New InvalidOperationException()
            End If
            If Not [Enum].IsDefined(GetType(Enums.IdentityType), value) Then
                Throw New InvalidEnumArgumentException()
            End If
            ' Both Windows-based types need the ActiveDirectory licence.
            If (value = Enums.IdentityType.ADDS Or value = Enums.IdentityType.MSAM) AndAlso Not SoftwareRegistration.IsLicensedFor(LicenseType.ActiveDirectory) Then
                Throw New NoLicensesAvailableException(GetDataValidationResource("NoActiveDirectoryLicenseAvailable"))
            End If
            _propertyHistory.Add("IdentityType", IdentityType, Me, False, "", True, Nothing)
            _propertyHistory.Add("Name", Name, Me, False, "", True, Nothing)
            ' Identity_Name is cleared because its meaning depends on the type. Windows types
            ' store a SID there (see IdentitySID); Valvivio accounts store the identity's user
            ' name, which Save writes.
            _row("Identity_Type") = value
            _row("Identity_Name") = DBNull.Value
            OnPropertyChanged(IdentityTypeEventArgs)
            OnPropertyChanged(NameEventArgs)
        End Set
    End Property

    Public ReadOnly Property Preferences As ValvivioPrincipalPreferences
        Get
            ' An ArgumentNullException from construction is swallowed. Preferences then stays
            ' Nothing and is retried on the next read.
            If _preferences Is Nothing Then
                Try
                    _preferences = New ValvivioPrincipalPreferences(Me)
                Catch ex As ArgumentNullException
                End Try
            End If
            Return _preferences
        End Get
    End Property

    Public ReadOnly Property EnrolledSites As SiteList
        Get
            If _enrolledSites Is Nothing Then
                _enrolledSites = New SiteList(Me)
                AddHandler _enrolledSites.SiteAssignmentsChanged, AddressOf SiteAssignmentsChangedHandler
            End If
            Return _enrolledSites
        End Get
    End Property

    Friend ReadOnly Property EnrolledSitesAreLoaded As Boolean
        Get
            Return _enrolledSites IsNot Nothing
        End Get
    End Property

    Public ReadOnly Property Sites As WorkingSiteList
        Get
            ' The working-site list is created only after the identity is authenticated; until
            ' then this returns Nothing.
            If Identity.IsAuthenticated AndAlso _sites Is Nothing Then
                _sites = New WorkingSiteList(Me)
            End If
            Return _sites
        End Get
    End Property

    Public ReadOnly Property SessionID As Guid
        Get
            ' A session ID is generated once, on the first read after a client licence has
            ' been assigned. Without a licence it stays Guid.Empty.
            If Object.Equals(_sessionID, Guid.Empty) AndAlso _assignedLicense IsNot Nothing Then
                _sessionID = Guid.NewGuid()
            End If
            Return _sessionID
        End Get
    End Property

    Friend ReadOnly Property PeopleAreLoaded As Boolean
        Get
            Return _people IsNot Nothing
        End Get
    End Property

    Public ReadOnly Property People As PersonList
        Get
            ' Returns Nothing unless a ValvivioPrincipal is on the thread. The people list is
            ' loaded once and then reused.
            If Not TypeOf Thread.CurrentPrincipal Is ValvivioPrincipal Then
                Return Nothing
            End If
            If _people Is Nothing Then
                _people = PersonList.GetPeople()
            End If
            Return _people
        End Get
    End Property

    Public ReadOnly Property Principals As ValvivioPrincipalList
        Get
            ' Loaded once, using this principal's ID, and only while a ValvivioPrincipal is on
            ' the thread.
            If _principals Is Nothing AndAlso TypeOf Thread.CurrentPrincipal Is ValvivioPrincipal Then
                _principals = New ValvivioPrincipalList(DAL.ValvivioPrincipal.GetPrincipals(ID), Me)
            End If
            Return _principals
        End Get
    End Property

    Private ReadOnly Property Roles As RoleList
        Get
            If _roles Is Nothing Then
                _roles = New RoleList(Me)
                AddHandler _roles.CollectionChanged, AddressOf RolesCollectionChangedHandler
            End If
            Return _roles
        End Get
    End Property

    Public Overrides ReadOnly Property WasModified As Boolean
        Get
            Return _wasModified
        End Get
    End Property

    Public Property Name As String
        Get
            If String.IsNullOrEmpty(_principalName) Then
                If _row.RowState <> DataRowState.Deleted Then
                    ' A deleted row can only be read through its Original version. A row added
                    ' and then deleted has none, so the name becomes Nothing.
                    idName = CStr(If(IsDBNull(_row("Identity_Name")), Nothing, _row("Identity_Name")))
                ElseIf _row.HasVersion(DataRowVersion.Original) Then
                    idName = CStr(_row("Identity_Name", DataRowVersion.Original))
                Else
                    idName = Nothing
                End If

                ' Saved Windows-type accounts store a SID in Identity_Name, so the display
                ' name is looked up on a background worker. Until the worker fills
                ' _principalName, the placeholder below is returned. Every read made while the
                ' name is still empty starts another worker.
                If Not IsNew AndAlso (IdentityType = Enums.IdentityType.MSAM Or IdentityType = Enums.IdentityType.ADDS) Then
                    Dim worker As New BackgroundWorker
                    AddHandler worker.DoWork, AddressOf LookUpUserName
                    AddHandler worker.RunWorkerCompleted, AddressOf LookUpUserNameComplete
                    worker.RunWorkerAsync()
                Else
                    _principalName = idName
                End If
            End If

            ' Existing records show the "searching" text while the lookup runs; new records
            ' show the raw Identity_Name instead.
            If String.IsNullOrEmpty(_principalName) Then
                If Not IsNew Then
                    Return GetResource("SearchingForUserName")
                Else
                    Return idName
                End If
            Else
                Return _principalName
            End If
        End Get
        Set(value As String)
            If Not TypeOf Thread.CurrentPrincipal Is ValvivioPrincipal Then
                Throw New SecurityException(DataValidationResourceManager.GetString("NoFeaturePermission"))
            End If
            If Not Thread.CurrentPrincipal.IsInRole("Master") AndAlso Not Thread.CurrentPrincipal.IsInRole("Administrator") Then
                Throw New SecurityException(DataValidationResourceManager.GetString("NoFeaturePermission"))
            End If
            If Not Thread.CurrentPrincipal.IsInRole("Edit-Users") Then
                If Not Thread.CurrentPrincipal.IsInRole("Add-Users") OrElse Not IsNew Then
                    Throw New SecurityException(DataValidationResourceManager.GetString("NoFeaturePermission"))
                End If
            End If
            ' Name can only be set on a new Windows-type principal. Valvivio accounts take
            ' their name from the identity at save.
            If Not IsNew OrElse IdentityType = Enums.IdentityType.Valvivio Then
                Throw New InvalidOperationException()
            End If
            If String.IsNullOrWhiteSpace(value) Then
                Throw New ValidationException(DataValidationResourceManager.GetString("RequiredUserName"))
            End If
            ' The value must be a SID string. The SecurityIdentifier constructor throws
            ' ArgumentException on anything else, before the duplicate check runs.
            If DAL.ValvivioPrincipal.SIDAlreadyExists(New SecurityIdentifier(value).ToString()) Then
                Throw New ValidationException(DataValidationResourceManager.GetString("SidExists"))
            End If
            _propertyHistory.Add("Name", Name, Me, False, "", True, Nothing)
            _row("Identity_Name") = value
            OnPropertyChanged(NameEventArgs)
        End Set
    End Property

    Private Sub LookUpUserName(sender As Object, e As DoWorkEventArgs)
        If idName IsNot Nothing AndAlso (IdentityType = Enums.IdentityType.MSAM Or IdentityType = Enums.IdentityType.ADDS) Then
            Try
                ' ADDS accounts are resolved against the domain, MSAM accounts against the
                ' local machine. Lookup failures are logged and never raised, because they
                ' happen on the worker thread.
                Using context As New DirectoryServices.AccountManagement.PrincipalContext(If(IdentityType = Enums.IdentityType.ADDS, DirectoryServices.AccountManagement.ContextType.Domain, DirectoryServices.AccountManagement.ContextType.Machine))
                    Dim user = DirectoryServices.AccountManagement.UserPrincipal.FindByIdentity(context, DirectoryServices.AccountManagement.IdentityType.Sid, idName)
                    If user IsNot Nothing Then
                        _principalName = user.Name
                    End If
                End Using
            Catch ex As Exception
                ErrorManagement.LogError(ex.ToString)
            End Try
        End If
        ' If the account is not found or the lookup fails, the raw SID string is used as the
        ' name.
        If String.IsNullOrEmpty(_principalName) Then
            _principalName = idName
        End If
    End Sub

    Private Sub LookUpUserNameComplete(sender As Object, e As RunWorkerCompletedEventArgs)
        Dim worker = TryCast(sender, BackgroundWorker)
        If worker IsNot Nothing Then
            RemoveHandler worker.DoWork, AddressOf LookUpUserName
            RemoveHandler worker.RunWorkerCompleted, AddressOf LookUpUserNameComplete
            worker.Dispose()
            worker = Nothing
        End If
        ' The Name change is raised under _inRefreshMode so that finishing the lookup does not
        ' set _wasModified.
        _inRefreshMode = True
        OnPropertyChanged(NameEventArgs)
        _inRefreshMode = False
    End Sub

    Public ReadOnly Property IdentitySID As SecurityIdentifier
        Get
            ' Returns Nothing for Valvivio accounts and for a Windows account whose SID has
            ' not been set yet.
            If Not (IdentityType = Enums.IdentityType.Valvivio Or IsDBNull(_row("Identity_Name"))) Then
                Return New SecurityIdentifier(_row("Identity_Name").ToString())
            End If
            Return Nothing
        End Get
    End Property

    Public Property Type As UserType
        Get
            Dim result As UserType
            ' If several type roles are present, the first match wins, in the order Master,
            ' Administrator, VisitorUser, then User.
            If IsInRole("Master") Then
                result = UserType.Master
            ElseIf IsInRole("Administrator") Then
                result = UserType.Administrator
            ElseIf IsInRole("VisitorUser") Then
                result = UserType.VisitorUser
            Else
                result = UserType.User
            End If
            Return result
        End Get
        Set(value As UserType)
            If Not TypeOf Thread.CurrentPrincipal Is ValvivioPrincipal Then
                Throw New SecurityException(DataValidationResourceManager.GetString("NoFeaturePermission"))
            End If
            If Not Thread.CurrentPrincipal.IsInRole("Master") AndAlso Not Thread.CurrentPrincipal.IsInRole("Administrator") Then
                Throw New SecurityException(DataValidationResourceManager.GetString("NoFeaturePermission"))
            End If
            If Not Thread.CurrentPrincipal.IsInRole("Edit-Users") Then
                If Not Thread.CurrentPrincipal.IsInRole("Add-Users") OrElse Not IsNew Then
                    Throw New SecurityException(DataValidationResourceManager.GetString("NoFeaturePermission"))
                End If
            End If
            ' Undefined UserType values are ignored silently; no exception is raised.
            If [Enum].IsDefined(GetType(UserType), value) Then
                ' A user can never change their own type.
                If CType(Thread.CurrentPrincipal, ValvivioPrincipal) = Me Then
                    Throw New ValidationException(GetDataValidationResource("CurrentUserTypeChange"))
                End If
                ' These checks treat a smaller UserType value as a higher rank. A caller
                ' cannot change a user who outranks them, or promote anyone above their own
                ' rank. Writing back the current type is exempt from both checks.
                If Me.Type < CType(Thread.CurrentPrincipal, ValvivioPrincipal).Type And Not (value = Me.Type) Then
                    Throw New ValidationException(GetDataValidationResource("GreaterUserTypeThanCurrentPrincipal"))
                End If
                If value < CType(Thread.CurrentPrincipal, ValvivioPrincipal).Type And Not (value = Me.Type) Then
                    Throw New ValidationException(GetDataValidationResource("GreaterUserType"))
                End If
                ' Only the first other type role found is removed, then the loop exits. A
                ' principal holding two type roles keeps one of them.
                For Each userTypeValue In [Enum].GetValues(GetType(UserType))
                    If Not userTypeValue.Equals(value) AndAlso IsInRole([Enum].GetName(GetType(UserType), userTypeValue)) Then
                        RemoveRole([Enum].GetName(GetType(UserType), userTypeValue))
                        Exit For
                    End If
                Next
                ' The history entry is keyed by the new type's name, with Nothing as the old
                ' value.
                AddRole([Enum].GetName(GetType(UserType), value))
                _propertyHistory.Add([Enum].GetName(GetType(UserType), value), Nothing, Me, False, "", True, Nothing)
                OnPropertyChanged(TypeEventArgs)
            End If
        End Set
    End Property

    Public ReadOnly Property SoftwareConnection As SoftwareConnection
        Get
            Return _softwareConnection
        End Get
    End Property

    Public ReadOnly Property Visits As VisitList
        Get
            If _visits Is Nothing Then
                ' Reading People forces the people list to load before the visit list is
                ' built.
                Dim loadedPeople = People
                _visits = New VisitList(Me)
            End If
            Return _visits
        End Get
    End Property

    Public ReadOnly Property IsDeleted As Boolean
        Get
            ' DirectCast requires a Boolean, so a DBNull in Deleted throws.
            Return DirectCast(_row("Deleted"), Boolean)
        End Get
    End Property

#End Region

#Region " Constructors "

    Protected Friend Sub New(row As DataRow)
        MyBase.New(row)

        ' CStr throws on DBNull, so a row passed here must hold values in GivenName and
        ' Surname.
        _givenName = CStr(_row("GivenName"))
        _surname = CStr(_row("Surname"))

    End Sub

    Private Sub New()
        MyBase.New(DAL.ValvivioPrincipal.Create())

        ' The thread must carry a ValvivioPrincipal, otherwise CType throws. A new user starts
        ' with all of the creator's enrolled sites.
        For Each enrolledSite In CType(Thread.CurrentPrincipal, ValvivioPrincipal).EnrolledSites
            EnrolledSites.Add(enrolledSite)
        Next
        _row.Item("Number") = 0
        _row.Item("IsActive") = True
        _row.Item("Deleted") = False
        _row.Item("Identity_Type") = Enums.IdentityType.Valvivio
        ' Default values go straight into the row and roles, bypassing the setters' permission
        ' gates and history.
        Roles.Add("User")

    End Sub

    Private Sub New(user As IIdentity)
        Me.New()
        _identity = user
    End Sub

    Private Sub New(principalToClone As ValvivioPrincipal, user As IIdentity)
        MyBase.New(DAL.ValvivioPrincipal.Create())

        _identity = user
        _row.Item("Number") = 0
        _row.Item("IsActive") = True
        _row.Item("Deleted") = False
        _row.Item("Identity_Type") = Enums.IdentityType.Valvivio
        '   Copy the Roles collection for the new user
        For Each role In principalToClone.Roles
            ' Roles are copied directly, without the AddRole gate. The Type setter below then
            ' adjusts the type role under the caller's rules.
            Me.Roles.Add(role)
        Next

        '   Find out what type of principal the current user is registering
        Try
            ' If the caller lacks permission to set the type, the copy falls back to User. A
            ' ValidationException from the rank checks is not caught.
            Me.Type = principalToClone.Type
        Catch ex As SecurityException
            Me.Type = UserType.User
        End Try

        '   Copy the new user's site assignments that the 'current user' can see
        _enrolledSites = New SiteList(Me)

        For Each enrolledSite In principalToClone.EnrolledSites
            If Not enrolledSite Is Nothing Then
                Dim siteID = enrolledSite.ID

                '   Only able to view the site... add to the
                '   user's site assignment list
                If CType(Thread.CurrentPrincipal, ValvivioPrincipal).EnrolledSites.FirstOrDefault(Function(s) Object.Equals(siteID, s.ID)) IsNot Nothing Then
                    '   enrolledsite exists for this site & site is assigned 
                    '   to the kp currently being viewed by the user
                    _enrolledSites.Add(enrolledSite)
                End If
            End If
        Next

    End Sub

#End Region

    Public Function IsInRole(role As String) As Boolean Implements System.Security.Principal.IPrincipal.IsInRole
        If Not Roles Is Nothing Then
            Return Roles.HasRole(role)
        Else
            Return False
        End If
    End Function
    ''' <summary>
    ''' Checks whether the current user (assumed to principal)
    ''' has the specified role.
    ''' </summary>
    ''' <param name="role">A string representing the role to check</param>
    ''' <returns>True if the user belongs to that role, false if not.</returns>
    ''' <remarks></remarks>
    Public Shared Function PrincipalIsInRole(role As String) As Boolean
        ' The thread principal must be a ValvivioPrincipal; TryCast gives Nothing otherwise,
        ' and the call fails.
        Return TryCast(Thread.CurrentPrincipal, ValvivioPrincipal).IsInRole(role)
    End Function

    ''' <summary>
    ''' Checks whether the current user (assumed to principal)
    ''' has all of the specified roles.
    ''' </summary>
    ''' <param name="checkRoles">An array of Strings 
    ''' containing the roles to check</param>
    ''' <returns>True if the user belongs to all roles
    ''' specified in the parameter array.
    ''' False if checkroles is nothing, or if the user does not belong 
    ''' to one of the roles in the checkRoles parameter
    ''' array.</returns>
    ''' <remarks></remarks>
    Public Shared Function IsInAllRoles(ParamArray checkRoles() As String) As Boolean
        If checkRoles Is Nothing Then
            Return False
        End If

        ' An empty array returns True, because no role fails the check.
        For Each role In checkRoles
            If Not TryCast(Thread.CurrentPrincipal, ValvivioPrincipal).IsInRole(role) Then
                Return False
            End If
        Next
        Return True
    End Function

    ''' <summary>
    ''' Checks whether the current user (assumed to principal)
    ''' has any one of the specified roles.
    ''' </summary>
    ''' <param name="checkRoles">An array of Strings 
    ''' containing the roles to check</param>
    ''' <returns>True if the user belongs to anyone role
    ''' specified in the parameter array.
    ''' False if the user does not belong 
    ''' to any of the roles in the checkRoles parameter
    ''' array. False is checkRoles is empty.</returns>
    ''' <remarks></remarks>
    Public Shared Function IsInAnyRole(ParamArray checkRoles() As String) As Boolean
        If checkRoles Is Nothing Then
            Return False
        End If

        For Each role In checkRoles
            If TryCast(Thread.CurrentPrincipal, ValvivioPrincipal).IsInRole(role) Then
                Return True
            End If
        Next
        Return False
    End Function

    ''' <summary>
    ''' Adds a role to the list of roles that 
    ''' define the ValvivioPrincipal. Requires permissions
    ''' that correspond to the role being added.
    ''' </summary>
    ''' <param name="role">A string containing the name of the role 
    ''' to be added.</param>
    ''' <remarks></remarks>
    Public Overridable Sub AddRole(role As String)
        If Not TypeOf Thread.CurrentPrincipal Is ValvivioPrincipal Then
            Throw New SecurityException(DataValidationResourceManager.GetString("NoFeaturePermission"))
        End If

        If Not Thread.CurrentPrincipal.IsInRole("Administrator") _
            AndAlso Not Thread.CurrentPrincipal.IsInRole("Master") Then
            Throw New SecurityException(DataValidationResourceManager.GetString("NoFeaturePermission"))
        End If
        If Not Thread.CurrentPrincipal.IsInRole("Edit-Users") Then
            If Not Thread.CurrentPrincipal.IsInRole("Add-Users") OrElse Not Me.IsNew Then
                Throw New SecurityException(DataValidationResourceManager.GetString("NoFeaturePermission"))
            End If
        End If
        ' Blank role names are ignored after the permission checks pass.
        If Not String.IsNullOrWhiteSpace(role) Then
            Roles.Add(role)
        End If
    End Sub

    ''' <summary>
    ''' Removes a role from the list of roles
    ''' that define the valvivio principal. Requires
    ''' permissions that correspond to the role being
    ''' removed.
    ''' </summary>
    ''' <param name="role">A string containing the name of the role
    ''' to be removed.</param>
    ''' <remarks></remarks>
    Public Overridable Function RemoveRole(role As String)
        If Not TypeOf Thread.CurrentPrincipal Is ValvivioPrincipal Then
            Throw New SecurityException(DataValidationResourceManager.GetString("NoFeaturePermission"))
        End If

        If Not Thread.CurrentPrincipal.IsInRole("Administrator") _
            AndAlso Not Thread.CurrentPrincipal.IsInRole("Master") Then
            Throw New SecurityException(DataValidationResourceManager.GetString("NoFeaturePermission"))
        End If

        If Not Thread.CurrentPrincipal.IsInRole("Edit-Users") Then
            If Not Thread.CurrentPrincipal.IsInRole("Add-Users") OrElse Not Me.IsNew Then
                Throw New SecurityException(DataValidationResourceManager.GetString("NoFeaturePermission"))
            End If
        End If

        '* Prevents a user from removing their own editing and viewing
        '* permissions for Users. Users of the valvivio system are able
        '* to edit their own Personal Settings for their ValvivioPrincipal,
        '* which includes modifying their IdentityType and Identity.
        '* However, if a user were allowed to remove their own
        '* View-Users and/or Edit-Users permissions, they would no longer be
        '* able to view/manage their Personal Settings
        If (role = "View-Users" OrElse role = "Edit-Users") _
            AndAlso Object.Equals(Thread.CurrentPrincipal, Me) Then
            Throw New SecurityException(DataValidationResourceManager.GetString("YouCannotRemoveYourOwnViewOrEditUsersPermission"))
        End If
        '   Commit
        If Not String.IsNullOrWhiteSpace(role) Then
            ' Returns the list's Remove result. A blank name returns False.
            Return Roles.Remove(role)
        Else
            Return False
        End If
    End Function

#Region " Database CRUD Methods "

    ''' <summary>
    ''' Invoked prior to OnPropertyChanged when ValvivioPrincipal
    ''' has been added to the the database. Use to notify
    ''' parent associations of a new ValvivioPrincipal
    ''' so it can intergrate to existing objects.
    ''' </summary>
    ''' <param name="sender">Instance of the ValvivioPrincipal 
    ''' to added.</param>
    ''' <remarks></remarks>
    Friend Event NewItemWasAccepted(sender As ValvivioPrincipal)
    ''' <summary>
    ''' Invoked after OnPropertyChanged occurs to put the lists
    ''' that hold the ValvivioPrincipal in the appropriate non-transitional
    ''' state: i.e. "added" -> "unchanged".
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <remarks></remarks>
    Friend Event NewItemWasRejected(sender As ValvivioPrincipal)

    Public Overridable Sub Save(Optional ByVal IsDeleting As Boolean = False)

        If Not TypeOf Thread.CurrentPrincipal Is ValvivioPrincipal Then
            Throw New SecurityException(DataValidationResourceManager.GetString("NoFeaturePermission"))
        End If
        If Not Thread.CurrentPrincipal.IsInRole("Master") AndAlso Not Thread.CurrentPrincipal.IsInRole("Administrator") Then
            Throw New SecurityException(String.Format(GetResource("NoPermissionToEdit"), GetResource("Users")))
        End If
        ' An Administrator can never save changes to a Master user.
        If Thread.CurrentPrincipal.IsInRole("Administrator") And Me.IsInRole("Master") Then
            Throw New SecurityException(String.Format(GetResource("NoPermissionToEdit"),
                    String.Format("{0} {1}", GetEnumResource("Master"), GetResource("Users"))))
        End If
        ' Deleting needs Delete-Users, editing a saved user needs Edit-Users, and saving a new
        ' user needs Add-Users.
        If (IsDeleting AndAlso Not Thread.CurrentPrincipal.IsInRole("Delete-Users")) _
            OrElse (Not IsDeleting AndAlso Not IsNew AndAlso Not Thread.CurrentPrincipal.IsInRole("Edit-Users")) _
            OrElse (IsNew AndAlso Not IsDeleting AndAlso Not Thread.CurrentPrincipal.IsInRole("Add-Users")) Then
            Throw New SecurityException(String.Format(GetResource("NoPermissionToEdit"), GetResource("Users")))
        End If

        ' If another client already deleted this principal, the local copy is refreshed and
        ' nothing is written.
        If DAL.ValvivioPrincipal.PrincipalHasBeenDeleted(ID) Then
            Refresh(False)
            Exit Sub  'Nothing to save, just refresh...kp was deleted 
        End If
        If WasModified Then
            'It is possible that the ValvivioPrincipal is set to "deleted" when it has 
            'been deleted. This is because the 
            'principal could exist as an "existing" item in the database,
            'but have an "added" row state as a new item to be added to the DB.
            'In this case, Row.Validate() returns false, and throws an exception.
            If _row.RowState <> DataRowState.Deleted Then
                ' Deleted rows skip validation and PreSave, so a deletion is never blocked by
                ' field errors.
                If Not Validate(_validationErrors) Then
                    Throw New ValvivioValidationException(_validationErrors)
                End If
                MyBase.PreSave()
            End If

            ' For Valvivio accounts, Identity_Name follows the identity's user name. It is
            ' copied only when the two differ, so an unchanged name does not dirty the row.
            If _row.RowState <> DataRowState.Deleted AndAlso IdentityType = Enums.IdentityType.Valvivio AndAlso Not Identity.Name Is Nothing AndAlso Not Object.Equals(_row.Item("Identity_Name"), Identity.Name) Then
                _row.Item("Identity_Name") = Identity.Name

            End If

            If Not _roles Is Nothing Then
                '* Make sure the data contained in Roles is stale.
                '* Users are able to get roles for multiple users
                '* without invoking the .Roles accessor. These methods
                '* update the roles lists for the Principals/Identities whose
                '* roles were retrieved. This should always be invoked prior to
                '* saving roles data to ensure Roles is not out of sync.
                _roles.Refresh(False)
            End If
            Dim saveSucceeded As Boolean = False
            '* If the user's connection has been aborted, don't
            '* attempt to save to the database
            If DatabaseState.CanConnect Then

                Try
                    Using dbConnection = DAL.Common.GetNewConnection()
                        dbConnection.Open()
                        Using trans = dbConnection.BeginTransaction()

                            Try
                                Dim stType As SystemTransactionType = Nothing
                                ' The audit type is taken from the row state before the row is
                                ' written.
                                If _row.RowState = DataRowState.Detached Or _row.RowState = DataRowState.Added Then
                                    stType = SystemTransactionType.Created
                                ElseIf _row.RowState = DataRowState.Deleted Then
                                    stType = SystemTransactionType.Deleted
                                Else
                                    stType = SystemTransactionType.Updated
                                End If
                                DAL.ValvivioPrincipal.Save(_row, trans)
                                ' Don't save dependencies for deleted items.  
                                If _row.RowState <> DataRowState.Deleted Then
                                    '* Principal Dependencies
                                    If Not _roles Is Nothing Then
                                        _roles.Save(trans)
                                    End If
                                    If Not _photos Is Nothing Then
                                        _photos.Save(trans)
                                    End If

                                    '* ValvivioPrincipal Dependencies
                                    If Not _enrolledSites Is Nothing Then
                                        _enrolledSites.Save(trans)
                                    End If
                                End If

                                '* Save Identity
                                If IdentityType = Enums.IdentityType.Valvivio AndAlso Not _identity Is Nothing AndAlso TypeOf (_identity) Is ValvivioIdentity Then
                                    CType(_identity, ValvivioIdentity).Save(trans)
                                End If

                                ' A saved transaction left over from an earlier failed attempt
                                ' is disposed before a new one is built from the current
                                ' history.
                                If Not _savedSystemTransaction Is Nothing Then
                                    _savedSystemTransaction.Dispose()
                                End If

                                '   Changes were made to this user, and the user did not get deleted
                                'so we create the system transaction here.
                                If _deletedSystemTransaction Is Nothing AndAlso _propertyHistory.Count > 0 Then
                                    ' An update record is written only when there is property
                                    ' history and no deletion is pending.
                                    _savedSystemTransaction = PropertyHistory.CreateSystemTransaction(stType, New List(Of Object)({Me}), _propertyHistory, Nothing, "", "")
                                    _savedSystemTransaction.Save(trans)
                                ElseIf _deletedSystemTransaction IsNot Nothing Then
                                    ' On delete, only the deletion record built by Delete is
                                    ' written.
                                    _deletedSystemTransaction.Save(trans)
                                End If


                                trans.Commit()
                                saveSucceeded = True
                            Catch ex As DBConcurrencyException
                                trans.Rollback()
                                Throw New ValvivioConcurrencyException
                            Catch sqlEx As SqlClient.SqlException
                                trans.Rollback()
                                ' SQL Server errors 2627 and 2601 are unique key violations,
                                ' and 547 is a constraint conflict. All three are raised as
                                ' ValvivioConcurrencyException and are not logged.
                                If sqlEx.Number = 2627 Or sqlEx.Number = 2601 Or sqlEx.Number = 547 Then
                                    Throw New ValvivioConcurrencyException()
                                Else
                                    ErrorManagement.LogError(sqlEx.ToString)
                                    Throw New Exception(GetResource("ErrorEncounteredSaving"), sqlEx)
                                End If
                            Catch ex As Exception
                                trans.Rollback()
                                ErrorManagement.LogError(String.Format("{1}{0}{2}{0}", Environment.NewLine, ex.ToString, ex.StackTrace))
                                Throw New Exception(GetResource("ErrorEncounteredSaving"), ex)
                            End Try

                        End Using
                    End Using
                Catch sqlEx As SqlClient.SqlException
                    ' SqlExceptions from opening the connection or starting the transaction
                    ' land here. The database is marked unreachable and Save returns without
                    ' raising. While CanConnect stays False, later saves and refreshes do
                    ' nothing.
                    ErrorManagement.LogError(sqlEx.ToString)
                    DatabaseState.CanConnect = False
                    Exit Sub
                End Try

                If saveSucceeded Then
                    ' DataRow.AcceptChanges detaches a Deleted row, so the deleted state must
                    ' be read before AcceptChanges runs.
                    Dim st As Boolean = _row.RowState = DataRowState.Deleted

                    AcceptChanges()
                    If Not st Then
                        '* Only refresh if the ValvivioPrincipal is not
                        '* about to be deleted from the database
                        '* (users can delete their own KP too).
                        '* Refreshing a deleted row would fail
                        '* because _row won't exist in the DB.
                        Refresh(False)
                    End If
                End If
            End If
        End If

    End Sub

    Protected Friend Sub AcceptSiteAssignmentsChanges()
        If Not _enrolledSites Is Nothing Then
            _enrolledSites.AcceptChanges()
        End If
        _row.AcceptChanges()
        ' Only roles, photos and the identity are counted here. Pending property history does
        ' not keep the principal modified once site assignments are accepted.
        _wasModified = (Not _roles Is Nothing AndAlso _roles.WasModified) _
                Or (Not _photos Is Nothing AndAlso _photos.WasModified) _
                Or (Not _identity Is Nothing AndAlso TypeOf (_identity) Is ValvivioIdentity AndAlso CType(_identity, ValvivioIdentity).WasModified)

        If _wasModified AndAlso _row.RowState = DataRowState.Unchanged Then
            '   Force the principal row to be modified, so that the loss of a site assignment
            '   propogates to the database with a simultaneous change to the principal.
            _row.SetModified()
        End If
    End Sub
    Protected Friend Sub RejectSiteAssignmentsChanges()
        If Not _enrolledSites Is Nothing Then
            _enrolledSites.RejectChanges()
        End If

        ' Unlike the accept path, pending property history also counts. The row is rolled back
        ' only when nothing else is pending.
        _wasModified = (Not _roles Is Nothing AndAlso _roles.WasModified) _
               Or (Not _photos Is Nothing AndAlso _photos.WasModified) _
               Or (Not _identity Is Nothing AndAlso TypeOf (_identity) Is ValvivioIdentity AndAlso CType(_identity, ValvivioIdentity).WasModified) _
               Or ((_row.RowState <> DataRowState.Unchanged AndAlso _propertyHistory.Count > 0))

        '   This is done to prevent the rejection of site assignment changes
        '   from clearing out property changes to the principal that exist 
        '   prior to the configuration of site assignments.
        If Not _wasModified Then
            _row.RejectChanges()
        End If
    End Sub

    Private Overloads Sub AcceptChanges()
        '* Identity
        If Not _identity Is Nothing AndAlso TypeOf (_identity) Is ValvivioIdentity Then
            ' The identity is saved only for Valvivio accounts, so for other types its edits
            ' are rolled back rather than accepted.
            If IdentityType = Enums.IdentityType.Valvivio Then
                CType(_identity, ValvivioIdentity).AcceptChanges()
            Else
                CType(_identity, ValvivioIdentity).RejectChanges()
            End If
        End If
        '* Roles
        If Not _roles Is Nothing Then
            _roles.AcceptChanges()
        End If

        '* Photos 
        If Not _photos Is Nothing Then
            _photos.AcceptChanges()
        End If

        '   Users, kp deps.
        If Not _enrolledSites Is Nothing Then
            _enrolledSites.AcceptChanges()
        End If

        _wasModified = False
        _propertyHistory.Clear()
        If Not _deletedSystemTransaction Is Nothing Then
            _deletedSystemTransaction.AcceptChanges()
            _deletedSystemTransaction = Nothing
        End If
        If Not _savedSystemTransaction Is Nothing Then
            _savedSystemTransaction.AcceptChanges()
            _savedSystemTransaction = Nothing
        End If

        _row.AcceptChanges()

        If Me.IsNew Then

            RaiseEvent NewItemWasAccepted(Me)
        End If

    End Sub

    Public Overrides Sub RejectChanges()

        ' The base rollback and the change events run only for rows with pending changes.
        ' Detached and Unchanged rows are left alone.
        If Not (_row.RowState = DataRowState.Detached _
            Or _row.RowState = DataRowState.Unchanged) Then
            MyBase.RejectChanges()
            RaisePropertyChangedEvents()
        End If

        '* Identity
        If IdentityType = Enums.IdentityType.Valvivio AndAlso (Not _identity Is Nothing) AndAlso TypeOf (_identity) Is ValvivioIdentity Then
            CType(_identity, ValvivioIdentity).RejectChanges()
        End If

        '* Roles
        If Not _roles Is Nothing Then
            _roles.RejectChanges()
        End If


        '* Photos
        If Not _photos Is Nothing Then
            _photos.RejectChanges()
            OnPropertyChanged(PhotoEventArgs)
        End If

        '   Others
        If Not _enrolledSites Is Nothing Then
            _enrolledSites.RejectChanges()
        End If

        _wasModified = False
        _propertyHistory.Clear()

        If Not _deletedSystemTransaction Is Nothing Then
            _deletedSystemTransaction.RejectChanges()
            _deletedSystemTransaction = Nothing
        End If
        If Not _savedSystemTransaction Is Nothing Then
            _savedSystemTransaction.RejectChanges()
            _savedSystemTransaction = Nothing
        End If

        If Me.IsNew Then
            RaiseEvent NewItemWasRejected(Me)
        End If

    End Sub

    Public Sub Refresh(Optional ByVal preserveChanges As Boolean = False)
        If DatabaseState.CanConnect Then
            ' The row version is captured before reloading. CheckForChanges compares against
            ' it to decide whether all change events must be raised.
            Dim previousMaxRowVersion As Long = OriginalRowVersion

            ' Refresh mode stops reloaded values, and role changes, from setting _wasModified.
            _inRefreshMode = True

            If DAL.ValvivioPrincipal.RefreshPrincipal(ID, preserveChanges) Then

                '* Ensure that if the row has been modified by Refresh
                '* that wasModified is properly set.
                CheckForChanges(previousMaxRowVersion)

                '* Identity
                If IdentityType = Enums.IdentityType.Valvivio AndAlso Not _identity Is Nothing AndAlso TypeOf (_identity) Is ValvivioIdentity Then
                    CType(_identity, ValvivioIdentity).Refresh(preserveChanges)
                End If

                '* Principal Dependencies
                If Not _roles Is Nothing Then
                    _roles.Refresh(preserveChanges)
                    OnPropertyChanged(TypeEventArgs)
                End If

                If Not _photos Is Nothing Then
                    _photos.Refresh(preserveChanges)
                    OnPropertyChanged(PhotoEventArgs)
                End If
                '* ValvivioPrincipal Dependencies

                If Not _enrolledSites Is Nothing Then
                    _enrolledSites.Refresh(preserveChanges)
                End If

                '* Update Managed Values
                If Not preserveChanges OrElse _propertyHistory.FirstOrDefault(Function(ph) ph.PropertyName = "GivenName") Is Nothing Then
                    If Not _row.RowState = DataRowState.Detached Then
                        _givenName = CStr(_row("GivenName"))
                    End If
                End If

                If Not preserveChanges OrElse _propertyHistory.FirstOrDefault(Function(ph) ph.PropertyName = "Surname") Is Nothing Then
                    If Not _row.RowState = DataRowState.Detached Then
                        _surname = CStr(_row("Surname"))
                    End If
                End If
            End If

            _inRefreshMode = False


            '* Clear the property history, if
            '* the caller didn't request that changes
            '* be preserved. This means we are throwing
            '* away any changes that have been
            '* made to the entity.
            If Not preserveChanges Then
                _propertyHistory.Clear()
                If Not _deletedSystemTransaction Is Nothing Then
                    _deletedSystemTransaction.RejectChanges()
                    _deletedSystemTransaction = Nothing
                End If
                If Not _savedSystemTransaction Is Nothing Then
                    _savedSystemTransaction.RejectChanges()
                    _savedSystemTransaction = Nothing
                End If
            End If

        End If

    End Sub

    Protected Friend Overrides Sub CheckForChanges(previousMaxRowVersion As Long)
        '  This method does 2 things:
        '  First, raise PropertyChangedEvents for ALL public properties whenever
        '  the row is refreshed; since it became modified, one can no longer
        '  guarantee that no remote clients were editing the same row simultaneously.
        '  Second, this method ensures that wasModified is updated 
        '  properly for both newly created and pre-existing KPs.
        If OriginalRowVersion > previousMaxRowVersion Then
            ' RaisePropertyChangedEvents sets _wasModified through OnPropertyChanged, so its
            ' value is cached and restored. A remote change alone does not make this copy
            ' dirty.
            Dim wasModifiedCache As Boolean = _wasModified
            RaisePropertyChangedEvents()
            _wasModified = wasModifiedCache
        End If

    End Sub

    Protected Overrides Sub RaisePropertyChangedEvents()

        MyBase.RaisePropertyChangedEvents()
        ' Clearing the cached name makes the next Name read repeat the Identity_Name read and,
        ' for Windows accounts, the SID lookup.
        _principalName = String.Empty

        OnPropertyChanged(CommentsEventArgs)
        OnPropertyChanged(EmailEventArgs)
        OnPropertyChanged(GivenNameEventArgs)
        OnPropertyChanged(IsActiveEventArgs)
        OnPropertyChanged(PhotoEventArgs)
        OnPropertyChanged(SurnameEventArgs)
        OnPropertyChanged(TypeEventArgs)
        OnPropertyChanged(NameEventArgs)
        OnPropertyChanged(IdentityEventArgs)
        OnPropertyChanged(IdentityTypeEventArgs)

    End Sub

#End Region

    Protected Friend Overrides Sub Delete()

        ' Delete-Users is checked before the role gate, so missing it gives the more specific
        ' message.
        If Not TypeOf Thread.CurrentPrincipal Is ValvivioPrincipal OrElse
            Not Thread.CurrentPrincipal.IsInRole("Delete-Users") Then
            Throw New SecurityException(DataValidationResourceManager.GetString("NoPermissionToDeleteSystemUsers"))
        End If

        If Not Thread.CurrentPrincipal.IsInRole("Master") AndAlso Not Thread.CurrentPrincipal.IsInRole("Administrator") Then
            Throw New SecurityException(DataValidationResourceManager.GetString("NoFeaturePermission"))
        End If
        ' An Administrator can never delete a Master user.
        If Thread.CurrentPrincipal.IsInRole("Administrator") And Me.IsInRole("Master") Then
            Throw New SecurityException(DataValidationResourceManager.GetString("NoFeaturePermission"))
        End If

        '* If one or more sites assigned to the ValvivioPrincipal
        '* are not viewable by the 'current user', prevent the 
        '* KP from being deleted, as it may end up having no
        '* site assignments after the user's configuration of his/her
        '* site assignments is saved.
        If InSiteNotSeenByUser() Then
            Throw New ValidationException(GetDataValidationResource("UserInSiteNotSeen"))
        End If

        '   Organize transactions

        If _deletedSystemTransaction Is Nothing Then

            '   Create the deleted transaction
            _deletedSystemTransaction = PropertyHistory.CreateSystemTransaction(SystemTransactionType.Deleted, New List(Of Object)({Me}), Nothing, Nothing, "", "")
        End If


        '* Identity
        If Not Identity Is Nothing AndAlso TypeOf (Identity) Is ValvivioIdentity Then
            CType(_identity, ValvivioIdentity).Delete()
        End If

        '   Roles
        If Not _roles Is Nothing Then
            ' Clearing the roles removes every role, including the type role, ahead of the
            ' delete.
            _roles.Clear()
        End If


        '* enrolled sites
        If Not _enrolledSites Is Nothing Then
            '* Delete all site assignments for the ValvivioPrincipal
            _enrolledSites.Delete()
        End If

        ' This marks the row deleted and forces _wasModified, so Save does not skip on its
        ' WasModified check.
        DAL.ValvivioPrincipal.Delete(_row)
        _wasModified = True
        Save(True)

        ' The current user's cached site transaction settings are reloaded after the deletion.
        CType(Thread.CurrentPrincipal, ValvivioPrincipal).RefreshTransactionSettings()
    End Sub

    Public Shared Function Login() As System.Security.Principal.IPrincipal

        If SoftwareRegistration.IsLicensedFor(LicenseType.ActiveDirectory) Then

            Dim adWindowsIdentity = WindowsIdentity.GetCurrent

            ' Only Kerberos, NTLM and Negotiate logons are accepted. Other authenticated
            ' Windows logons are logged and refused.
            Dim isAuthenticated = adWindowsIdentity.IsAuthenticated AndAlso (adWindowsIdentity.AuthenticationType = "Kerberos" Or adWindowsIdentity.AuthenticationType = "NTLM" Or adWindowsIdentity.AuthenticationType = "Negotiate")
            If adWindowsIdentity.IsAuthenticated And Not isAuthenticated Then
                ErrorManagement.LogInfo(String.Format("AD user filed to log in: Authentication type is {0}", adWindowsIdentity.AuthenticationType.ToString))
            End If


            If isAuthenticated Then
                Dim principalRow As DataRow = Nothing
                Try
                    ' Windows accounts are looked up by SID string, while password logins are
                    ' looked up by user name.
                    principalRow = DAL.ValvivioPrincipal.GetPrincipalRow(adWindowsIdentity.User.ToString)
                Catch ex As TypeInitializationException
                    ' Only these inner exceptions are rethrown. Any other
                    ' TypeInitializationException is swallowed, which leaves principalRow
                    ' Nothing so Login returns Nothing.
                    If TypeOf (ex.InnerException) Is DbException _
                        OrElse TypeOf (ex.InnerException) Is ValvivioClientOutOfDateException _
                        OrElse TypeOf (ex.InnerException) Is ValvivioDatabaseVersionException _
                        OrElse TypeOf (ex.InnerException) Is NoLicensesAvailableException Then

                        Throw ex.InnerException
                    End If
                End Try

                If principalRow IsNot Nothing Then

                    Dim adUserPrincipal = New ValvivioPrincipal(principalRow)

                    Dim assignedLicense As AssignablePrincipalLicense = Nothing
                    '   check for an available license when logging in
                    '   to apps other than the Service App
                    If Not String.Equals(ApplicationSettings.ApplicationName, "Valvivio Aurora Database Maintenance") Then
                        assignedLicense = AvailableLicenses.GetAvailableLogInLicense(adUserPrincipal, My.Computer.Name)
                        If assignedLicense Is Nothing Then
                            Throw New NoLicensesAvailableException(GetDataValidationResource("NoAvailableClientLicenses"))
                        End If
                    End If

                    ' The account name is resolved on this thread so that the connection
                    ' records the looked-up name rather than the searching text.
                    adUserPrincipal.idName = adWindowsIdentity.User.ToString
                    adUserPrincipal.LookUpUserName(Nothing, Nothing)
                    Dim newConnection = SoftwareConnections.CreateSoftwareConnection(adUserPrincipal.ID, adUserPrincipal.Name, My.Computer.Name)
                    ' The licence is disposed before failing, so a login that cannot open a
                    ' connection does not keep it.
                    If newConnection Is Nothing Then
                        If assignedLicense IsNot Nothing Then
                            assignedLicense.Dispose()
                        End If
                        Throw New NoLicensesAvailableException(GetDataValidationResource("NoAvailableClientLicenses"))
                    End If
                    If adUserPrincipal IsNot Nothing Then

                        ' The identity is a WindowsIdentity, so no IdentityWasModified handler
                        ' is attached and Save never writes it.
                        adUserPrincipal._identity = adWindowsIdentity
                        adUserPrincipal._assignedLicense = assignedLicense
                        adUserPrincipal._softwareConnection = newConnection

                        ' The thread principal is set before the audit record. _isLoggedIn is
                        ' set last, and Logout acts only when it is set, so a login that fails
                        ' before this point writes no logout record.
                        Thread.CurrentPrincipal = adUserPrincipal

                        CreateLoginSystemTransaction(adUserPrincipal, SystemTransactionType.LogIn, "")

                        adUserPrincipal._isLoggedIn = True

                        Return adUserPrincipal

                    End If

                End If
            End If

        End If

        Return Nothing

    End Function

    Public Shared Function Login(username As String, password As String) As IPrincipal
        Return DoLogin(username, password, My.Computer.Name)
    End Function

    Public Shared Function Login(username As String, password As String, ip As Net.IPAddress) As IPrincipal
        Return DoLogin(username, password, ip.ToString)
    End Function

    Private Shared Function DoLogin(username As String, password As String, machineName As String) As IPrincipal

        Try
            DAL.Common.CheckDatabaseVersion(Nothing, Nothing)
        Catch ex As ValvivioDatabaseVersionException
            Throw New ValvivioDatabaseVersionException
        End Try

        '* Check to see if the maximum number of failed login attempts
        '* have been reached for the user. If so, throw an error.
        Dim failedAttempts As FailedLoginAttempts = Nothing
        Try
            failedAttempts = DAL.FailedLoginAttempts.GetFailedLoginAttempts(username, machineName, ApplicationSettings.ApplicationName)
        Catch ex As TypeInitializationException When ex.InnerException.GetType() Is GetType(ValvivioClientOutOfDateException)
            Throw ex.InnerException
        Catch ex As TypeInitializationException When ex.InnerException.GetType() Is GetType(ValvivioDatabaseVersionException)
            Throw ex.InnerException
        End Try

        If failedAttempts IsNot Nothing Then
            Dim attemptsCount As Integer = If(Not failedAttempts.NumberOfAttempts.HasValue, 0, failedAttempts.NumberOfAttempts.Value)
            Dim lockedoutDate As Date? = If(Not failedAttempts.LastLockedOut.HasValue, Date.MinValue, Utils.ConvertDateFromUTCDate(failedAttempts.LastLockedOut.Value))

            If attemptsCount >= ApplicationSettings.AppSettings.AllowedLoginAttempts Then
                ' Lockout lasts 5 minutes plus one minute per recorded attempt, counted from
                ' the last lockout time. For example, 4 attempts locked out at 10:00 stay
                ' locked until 10:09. A null LastLockedOut becomes Date.MinValue, so that
                ' window is long past and the login goes ahead even at the attempt limit.
                ' lockedoutDate always holds a value here, so the HasValue test never decides
                ' the outcome.
                If Not lockedoutDate.HasValue _
                    OrElse lockedoutDate.Value.AddMinutes(5 + attemptsCount) > Now Then
                    ' TimeSpan.Minutes is the minutes part, not the total. With 7 min 40 s
                    ' left it gives 7; with under a minute left it gives 0, which the message
                    ' shows as 1.
                    Dim minutesremaining = (lockedoutDate.Value.AddMinutes(5 + attemptsCount) - Now).Minutes
                    Dim MessageText = String.Format(GetDataValidationResource("FailedLoginAccountLockedOutException"),
                                                    If(minutesremaining = 0, 1, minutesremaining))
                    If failedAttempts IsNot Nothing Then
                        failedAttempts = Nothing
                    End If
                    Throw New FailedLoginAttemptsExceededException(MessageText)
                End If
            End If
        End If


        '* If the person's account hasn't been locked out, attempt to log them in.
        Dim newIdentity As ValvivioIdentity = ValvivioIdentity.Login(username, password)
        If newIdentity Is Nothing Then
            '* Create login attempt failed system transaction
            CreateLoginSystemTransaction(Nothing, SystemTransactionType.LoginAttemptFailed, username)

            '* Increase the failed login count, or create a new instance
            '* if the person doesn't have an existing row in the LoginAttempts 
            '* table.
            DAL.FailedLoginAttempts.UpdateFailedLoginAttempts(failedAttempts)

            ' A wrong password returns a non-Valvivio GenericPrincipal, not Nothing. Nothing
            ' (below) means the password was accepted but no principal row exists, so callers
            ' must tell the two apart.
            Return New GenericPrincipal(New GenericIdentity("NoUser", "FailedLogin"), Nothing)
        Else
            '* If a failed login row exists for the ApplicationValvivioPrincipal, delete it
            DAL.FailedLoginAttempts.ClearFailedLoginAttempts(failedAttempts)

            If failedAttempts IsNot Nothing Then
                failedAttempts = Nothing
            End If

            ' The failed-attempt row is already cleared at this point, so a valid identity
            ' with no principal row does not count toward lockout.
            Dim kpRow As DataRow = DAL.ValvivioPrincipal.GetPrincipalRow(username)
            If kpRow Is Nothing Then  'user name is not in the principals table
                Return Nothing
            End If
            Dim newValvivioPrincipal As New ValvivioPrincipal(kpRow)

            '   Check for an available license for the newly logged in user authentication
            Dim assignedLicense As AssignablePrincipalLicense = Nothing
            '   check for an available license when logging in
            '   to apps other than the Service App
            If Not String.Equals(ApplicationSettings.ApplicationName, "Valvivio Aurora Database Maintenance") Then
                ' The same licence rule as the Windows login applies: every application except
                ' the maintenance one needs a free client licence.
                assignedLicense = AvailableLicenses.GetAvailableLogInLicense(newValvivioPrincipal, machineName)
                If assignedLicense Is Nothing Then
                    Throw New NoLicensesAvailableException(GetDataValidationResource("NoAvailableClientLicenses"))
                End If
            End If

            '   Create the software connection
            Dim newConnection = SoftwareConnections.CreateSoftwareConnection(newValvivioPrincipal.ID, newValvivioPrincipal.Name, machineName)
            If newConnection Is Nothing Then
                If assignedLicense IsNot Nothing Then
                    assignedLicense.Dispose()
                End If
                Throw New NoLicensesAvailableException("Unable to establish a software connection")
            End If

            '   The new valvivio user was successfully created and authenticated
            '   Assign a license to the newly created ValvivioPrincipal
            newValvivioPrincipal._identity = newIdentity
            newValvivioPrincipal._assignedLicense = assignedLicense
            newValvivioPrincipal._softwareConnection = newConnection

            Thread.CurrentPrincipal = newValvivioPrincipal

            '   Create login system transaction
            CreateLoginSystemTransaction(newValvivioPrincipal, SystemTransactionType.LogIn, "")

            newValvivioPrincipal._isLoggedIn = True
            ' Working sites are keyed by SessionID. In the maintenance application no licence
            ' is assigned, so that ID stays Guid.Empty.
            WorkingSiteList.InitializeWorkingSites(newValvivioPrincipal.ID, newValvivioPrincipal.SessionID)

            Return newValvivioPrincipal
        End If

    End Function

    Public Shared Function ChangeLoggedInUserPassword(username As String, password As String, newpassword As String) As Boolean
        Return DoCurrentUserChangePassword(username, password, newpassword, My.Computer.Name)
    End Function

    Public Shared Function ChangeLoggedInUserPassword(username As String, password As String, newpassword As String, ip As Net.IPAddress) As Boolean
        Return DoCurrentUserChangePassword(username, password, newpassword, ip.ToString)
    End Function

    Private Shared Function DoCurrentUserChangePassword(username As String, password As String, newpassword As String, machineName As String) As Boolean
        '   Return true if password changed
        If DatabaseState.CanConnect Then
            Try
                DAL.Common.CheckDatabaseVersion(Nothing, Nothing)
            Catch ex As ValvivioDatabaseVersionException
                Throw New ValvivioDatabaseVersionException
            End Try

            If Not TypeOf Thread.CurrentPrincipal Is ValvivioPrincipal Then
                Throw New SecurityException("You must login before you use this method.")
            End If

            ' ValvivioInvalidIdentity is accepted so a user whose previous change attempt
            ' failed can try again.
            If Not TypeOf Thread.CurrentPrincipal.Identity Is ValvivioIdentity AndAlso Not TypeOf Thread.CurrentPrincipal.Identity Is ValvivioInvalidIdentity Then
                Throw New SecurityException("You cannot change this user's password: they are not a Valvivio user.")
            End If

            ' User names are compared case-insensitively, and only the logged-in user's own
            ' password can be changed here.
            If String.Compare(TryCast(Thread.CurrentPrincipal, ValvivioPrincipal).Identity.Name, username, True) <> 0 Then
                Throw New SecurityException("You cannot change the password for another user using this method.")
            End If

            ' Complexity is checked before lockout and before the old password is verified. A
            ' complexity failure is audited but not counted as a failed attempt.
            If ApplicationSettings.AppSettings.ComplexPasswordsEnabled Then
                If Not Text.RegularExpressions.Regex.IsMatch(newpassword, RegularExpressionResources.GetString("PasswordComplexityPattern")) Then
                    CreateLoginSystemTransaction(TryCast(Thread.CurrentPrincipal, ValvivioPrincipal), SystemTransactionType.ChangePasswordAttemptFailed, username)
                    Throw New PasswordComplexityException(GetDataValidationResource("PasswordComplexityCheckFailed"))
                End If
            End If

            '* Check to see if the maximum number of failed login attempts
            '* have been reached for the user. If so, throw an error.
            Dim failedAttempts As FailedLoginAttempts = Nothing
            Try
                failedAttempts = DAL.FailedLoginAttempts.GetFailedLoginAttempts(username, machineName, ApplicationSettings.ApplicationName)
            Catch ex As TypeInitializationException When TypeOf (ex.InnerException) Is ValvivioClientOutOfDateException
                Throw ex.InnerException
            End Try
            If failedAttempts IsNot Nothing Then
                Dim attemptsCount As Integer = If(Not failedAttempts.NumberOfAttempts.HasValue, 0, failedAttempts.NumberOfAttempts)
                Dim lockedoutDate As Date? = If(Not failedAttempts.LastLockedOut.HasValue, Date.MinValue, Utils.ConvertDateFromUTCDate(failedAttempts.LastLockedOut))

                If attemptsCount >= ApplicationSettings.AppSettings.AllowedLoginAttempts Then
                    ' This is the same lockout window as DoLogin, e.g. 6 attempts locked at
                    ' 09:00 block until 09:11. lockedoutDate always holds a value, because the
                    ' If above falls back to Date.MinValue.
                    If lockedoutDate.HasValue _
                        AndAlso lockedoutDate.Value.AddMinutes(5 + attemptsCount) > Now Then
                        Dim minutesremaining = (lockedoutDate.Value.AddMinutes(5 + attemptsCount) - Now).Minutes
                        Dim MessageText = String.Format(GetDataValidationResource("FailedLoginAccountLockedOutException"),
                                                        If(minutesremaining = 0, 1, minutesremaining))
                        If failedAttempts IsNot Nothing Then
                            failedAttempts = Nothing
                        End If
                        Throw New FailedLoginAttemptsExceededException(MessageText)
                    End If
                End If
            End If

            '* If the person's account hasn't been locked out, attempt to log them in.
            Dim newIdentity As ValvivioIdentity = ValvivioIdentity.Login(username, password, newpassword)
            If newIdentity Is Nothing Then
                '* Create login attempt failed system transaction
                CreateLoginSystemTransaction(Nothing, SystemTransactionType.LoginAttemptFailed, username)

                '* Increase the failed login count, or create a new instance
                '* if the person doesn't have an existing row in the LoginAttempts 
                '* table.
                DAL.FailedLoginAttempts.UpdateFailedLoginAttempts(failedAttempts)

                ' After a wrong old password, the current identity is disposed and replaced
                ' with an invalid one. The principal stays on the thread, but no longer holds
                ' a valid identity.
                With CType(Thread.CurrentPrincipal, ValvivioPrincipal)
                    If TypeOf (.Identity) Is ValvivioIdentity Then
                        CType(.Identity, ValvivioIdentity).Dispose()
                    End If
                    '  Mark invalid identity as current
                    ._identity = New ValvivioInvalidIdentity(username)
                End With

                Return False
            Else

                '* If a failed login row exists for the ApplicationValvivioPrincipal, delete it
                DAL.FailedLoginAttempts.ClearFailedLoginAttempts(failedAttempts)

                If failedAttempts IsNot Nothing Then
                    failedAttempts = Nothing
                End If


                '   Check that the login attempt actually succeeded
                If Not newIdentity.IsAuthenticated Then
                    ' Should never be thrown.  ValvivioIdentity.Login() sets the identity to nothing if the identity is not authenticated.
                    CreateLoginSystemTransaction(TryCast(Thread.CurrentPrincipal, ValvivioPrincipal), SystemTransactionType.ChangePasswordAttemptFailed, username)
                    Throw New PasswordComplexityException(GetDataValidationResource("PasswordMatchesExisting"))
                End If

                Dim newValvivioPrincipal = DirectCast(Thread.CurrentPrincipal, ValvivioPrincipal)

                ' The old identity is disposed before the new authenticated one takes its
                ' place.
                If TypeOf (newValvivioPrincipal._identity) Is ValvivioIdentity Then
                    CType(newValvivioPrincipal._identity, ValvivioIdentity).Dispose()
                End If

                newValvivioPrincipal._identity = newIdentity
                Thread.CurrentPrincipal = newValvivioPrincipal

                '   Create login system transaction
                CreateLoginSystemTransaction(newValvivioPrincipal, SystemTransactionType.LogIn, "")
                newValvivioPrincipal._isLoggedIn = True

                Return True
            End If
        End If
        Return False

    End Function

    Friend Shared Function Create() As ValvivioPrincipal
        If Not TypeOf Thread.CurrentPrincipal Is ValvivioPrincipal Then
            Throw New SecurityException(DataValidationResourceManager.GetString("NoFeaturePermission"))
        End If
        If Not Thread.CurrentPrincipal.IsInRole("Master") AndAlso Not Thread.CurrentPrincipal.IsInRole("Administrator") Then
            Throw New SecurityException(DataValidationResourceManager.GetString("NoFeaturePermission"))
        End If
        ' Creating a user needs Add-Users; Edit-Users alone is not enough.
        If Not Thread.CurrentPrincipal.IsInRole("Add-Users") Then
            Throw New SecurityException(DataValidationResourceManager.GetString("NoFeaturePermission"))
        End If
        Return New ValvivioPrincipal(ValvivioIdentity.Create)
    End Function

    ''' <summary>
    ''' Creates a new ValvivioPrincipal whose security and profile
    ''' properties are copied from this ValvivioPrincipal. This method is used
    ''' such that employees can register other employees in the system.
    ''' </summary>
    ''' <param name="newIdentity">A ValvivioIdentity for the new User. This parameter
    ''' should be pre-populated with (at minimum) a username (ValvivioIdentity.Name) and
    ''' password (ValvivioIdentity.Password).
    ''' </param>
    ''' <returns>A ValvivioPrincipal object which contains a reference to the ValvivioIdentity
    ''' passed as the identity argument, and copies the security properties at the time the method is invoked.</returns>
    ''' <remarks>When this method is invoked from the AddUser form, all roles and site assignments
    ''' are copied to the new user, but are blanked out. The user adding other users can assign
    ''' their permissions at the same time as site assignments.
    '''  <para>An InvalidEntitlementException will be thrown if this ValvivioPrincipal cannot be written to the
    ''' database; (e.g. the Principal is not able to add a row to the Identities table in accordance with
    ''' the rules defined in the identities_insert stored procedure.)</para></remarks>
    Friend Shared Function Create(newIdentity As ValvivioIdentity) As ValvivioPrincipal
        If Not TypeOf Thread.CurrentPrincipal Is ValvivioPrincipal Then
            Throw New SecurityException(DataValidationResourceManager.GetString("NoFeaturePermission"))
        End If
        If Not Thread.CurrentPrincipal.IsInRole("Master") AndAlso Not Thread.CurrentPrincipal.IsInRole("Administrator") Then
            Throw New SecurityException(DataValidationResourceManager.GetString("NoFeaturePermission"))
        End If
        If Not Thread.CurrentPrincipal.IsInRole("Add-Users") Then
            Throw New SecurityException(DataValidationResourceManager.GetString("NoFeaturePermission"))
        End If

        Return New ValvivioPrincipal(newIdentity)
    End Function

    Friend Function Clone() As ValvivioPrincipal
        If Not TypeOf Thread.CurrentPrincipal Is ValvivioPrincipal Then
            Throw New SecurityException(DataValidationResourceManager.GetString("NoFeaturePermission"))
        End If
        If Not Thread.CurrentPrincipal.IsInRole("Master") AndAlso Not Thread.CurrentPrincipal.IsInRole("Administrator") Then
            Throw New SecurityException(DataValidationResourceManager.GetString("NoFeaturePermission"))
        End If
        If Not Thread.CurrentPrincipal.IsInRole("Add-Users") Then
            Throw New SecurityException(DataValidationResourceManager.GetString("NoFeaturePermission"))
        End If

        Return New ValvivioPrincipal(Me, ValvivioIdentity.Create)
    End Function
    Public Sub RefreshOptionalFields()
        '* This method exists to update the fields in the ValvivioPrincipal
        '* that contain EntitlementType enum values. This method should be invoked
        '* when a KP is first loaded for editing in the PersonalSettings form so
        '* that the appropriate fields are selected.
        If Not _enrolledSites Is Nothing Then
            For Each enrolledSite In _enrolledSites
                enrolledSite.RefreshSiteOptionalFields()
            Next
        End If
    End Sub
    Friend Sub RefreshTransactionSettings()
        '* This method exists to update the properties in ValvivioPrincipal's
        '* Dependencies that correspond to Transaction settings. These property
        '* may change if transaction settings change in the database, and because
        '* they are cached in a software connection's instance, they must be refreshed
        '* when transaction settings change remotely so that the system is an
        '* accurate representation of what is in the database
        If Not _enrolledSites Is Nothing Then
            For Each enrolledSite In _enrolledSites
                enrolledSite.RefreshTransactionSettings()
            Next
        End If
    End Sub


    Public Overrides Function Validate(validationErrors As List(Of ValvivioValidationError)) As Boolean
        Dim valid As Boolean = True

        ' For Valvivio accounts, reading Identity may load it from the database by Name.
        If Me.IdentityType = Enums.IdentityType.Valvivio Then
            '* If the Person is from valvivio, Identity is required
            If Identity Is Nothing Then
                validationErrors.Add(New ValvivioValidationError(Me, {"Identity"}, "A ValvivioIdentity is required."))
            Else
                If TypeOf (_identity) Is ValvivioIdentity Then
                    valid = valid And DirectCast(_identity, ValvivioIdentity).Validate(validationErrors)
                End If
            End If
        Else
            ' For a new Windows account, Name returns the raw Identity_Name, so Nothing here
            ' means no SID was set.
            If Me.Name Is Nothing Then
                validationErrors.Add(New ValvivioValidationError(Me, {"Name"}, GetDataValidationResource("NameRequired")))
            End If
            If Me.IsNew AndAlso Not String.IsNullOrEmpty(Me.Name) _
                    AndAlso DAL.ValvivioPrincipal.SIDAlreadyExists(Me.Name.ToString) Then
                validationErrors.Add(New ValvivioValidationError(Me, {"Name"},
                                                                DataValidationResourceManager.GetString("SidExists")))
            End If
        End If

        Return MyBase.Validate(validationErrors) And valid

    End Function

    Public Overrides Function ToString() As String
        ' When both names are empty, a generic resource label is returned instead of a lone
        ' space.
        If String.IsNullOrEmpty(GivenName) AndAlso String.IsNullOrEmpty(Surname) Then
            Return GetResource("ValvivioPrincipal")
        End If
        Return String.Format("{0} {1}", GivenName, Surname)
    End Function

    Friend Sub DeletedFromDatabase()
        OnPropertyChanged(IsDeletedEventArgs)
    End Sub

    Public Function InSiteNotSeenByUser() As Boolean

        Dim kpSites = Me.EnrolledSites
        Dim userSites = CType(Thread.CurrentPrincipal, ValvivioPrincipal).EnrolledSites
        ' Yields this principal's enrolled sites that have no equal site among the current
        ' user's enrolled sites.
        Dim CannotSee = From UserSite In kpSites
                    Group Join KPSite In userSites _
                              On UserSite Equals KPSite Into Group _
                    Where Group.Count = 0 _
                    Select CantSee = UserSite

        Return (CannotSee.Count > 0)
    End Function

    Public Shared Function EnrolledSitesFilter(psbs As PersonSettingsBySite) As Boolean
        Dim returnVal As Boolean = False
        If Not psbs Is Nothing Then
            returnVal = EnrolledSitesFilter(psbs.Site)
        End If
        Return returnVal
    End Function

    Public Shared Function EnrolledSitesFilter(site As Site) As Boolean
        Dim returnVal As Boolean = False
        If Not site Is Nothing Then
            ' This checks the current user's working sites, not their enrolled sites. Sites is
            ' Nothing until the identity is authenticated.
            returnVal = CType(Thread.CurrentPrincipal, ValvivioPrincipal).Sites.ToList.Contains(site)
        End If
        Return returnVal
    End Function

    Public Shared Function EnrolledSitesFilter(csbs As CredentialSettingsBySite) As Boolean
        Dim returnVal As Boolean = False
        If Not csbs Is Nothing Then
            returnVal = EnrolledSitesFilter(csbs.Site)
        End If
        Return returnVal
    End Function

#Region " IDisposable "

    ''' <summary>
    ''' The logout record is written first, then the connection is deleted, then the licence is
    ''' released. A failure in either release is logged and does not stop the rest.
    ''' </summary>
    Public Sub Logout()
        If _isLoggedIn Then
            CreateLoginSystemTransaction(Me, SystemTransactionType.LogOut, "")

            If Not _softwareConnection Is Nothing Then
                Try
                    _softwareConnection.Delete(Me)
                Catch ex As Exception
                    ErrorManagement.LogError(String.Format("Error encountered releasing software connection: {0}{1}", Environment.NewLine, ex.ToString))
                End Try

                _softwareConnection.Dispose()
                _softwareConnection = Nothing
            End If
            If Not _assignedLicense Is Nothing Then
                Try
                    _assignedLicense.Release()
                Catch ex As Exception
                    ErrorManagement.LogError(String.Format("Error encountered releasing assigned client license: {0}{1}", Environment.NewLine, ex.ToString))
                End Try

                _assignedLicense.Dispose()
                _assignedLicense = Nothing
            End If
            _isLoggedIn = False
        End If
    End Sub

    ''' <summary>
    ''' Only the logout record is written; the connection and licence are left as they are.
    ''' </summary>
    Public Sub LogoutServiceUser()
        If _isLoggedIn Then
            CreateLoginSystemTransaction(Me, SystemTransactionType.LogOut, "")
            _isLoggedIn = False
        End If
    End Sub

    '* Event Handlers

    ''' <summary>
    ''' Event handler. Notices when an item is added or removed
    ''' from the Roles collection object and sets wasModified to true
    ''' unless the collection has changed as part of a Refresh operation.
    ''' </summary>
    ''' <param name="sender">The instance of the ValvivioPrincipal
    ''' that was modified.</param>
    ''' <param name="e">Reference to the event arguments.</param>
    ''' <remarks></remarks>
    Private Sub RolesCollectionChangedHandler(sender As Object, e As Specialized.NotifyCollectionChangedEventArgs)
        '* Ignore changes to _roles when we are refreshing data from the database
        If Not _inRefreshMode Then
            _wasModified = True
        End If
    End Sub

    Private Sub SitePickerEnabledChangedHandler()
        '* Ignore changes to _enrolledSites when we are refreshing data from the database
        If Not _inRefreshMode Then
            _wasModified = True
        End If
    End Sub

    Private Sub SiteAssignmentsChangedHandler(sender As Object)
        '* Makes Save available by allowing
        '* PersonalAccessGrid.UpdatePrincipals to call Save()
        If Not _inRefreshMode AndAlso Not (CType(Thread.CurrentPrincipal, Base) = Me) Then
            _wasModified = True
        End If
    End Sub

    ''' <summary>
    ''' Whenever the contents of the identity is modified, set
    ''' wasModified to true so that Save may be invoked.
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub IdentityWasModified()
        _wasModified = True
    End Sub

    Protected Shared Sub CreateLoginSystemTransaction(kprincipal As ValvivioPrincipal, transactionType As SystemTransactionType, Optional userName As String = "")
        ' Only the four logon-related types are accepted; anything else throws before any
        ' record is built.
        If Not (transactionType = SystemTransactionType.LogIn _
                Or transactionType = SystemTransactionType.LogOut _
                Or transactionType = SystemTransactionType.LoginAttemptFailed _
                Or transactionType = SystemTransactionType.ChangePasswordAttemptFailed) Then
            Throw New InvalidEnumArgumentException("Please provide a login, logout, login attempt failed enum")
        End If

        Dim st As SystemTransaction = Nothing

        Try
            Dim action As String = "Unknown Login Action"
            Select Case transactionType
                Case SystemTransactionType.LogIn
                    action = "Logged In"
                Case SystemTransactionType.LogOut
                    action = "Logged Out"
                Case SystemTransactionType.LoginAttemptFailed
                    action = "Failed to Log In"
                Case SystemTransactionType.ChangePasswordAttemptFailed
                    action = "Failed to Change Password"
            End Select

            '   Create and save sys trans
            If kprincipal IsNot Nothing Then
                st = New SystemTransaction(transactionType,
                                          action,
                                          New List(Of Object)({kprincipal}),
                                          Nothing,
                                          kprincipal.ToString,
                                          kprincipal.ID)
            Else
                ' Anonymous failures are recorded against DefaultPrincipalID, with the name
                ' that was typed.
                st = New SystemTransaction(transactionType,
                                          action,
                                          New List(Of Object)({GetType(ValvivioPrincipal)}),
                                          Nothing,
                                          userName,
                                          DAL.ValvivioPrincipal.DefaultPrincipalID)

            End If
            st.Save()
            st.AcceptChanges()
            st.Dispose()
            st = Nothing

        Catch ex As Exception
            '   Log error
            ErrorManagement.LogError(String.Format("Error encountered saving transaction (Log in/out): {0}{1}", Environment.NewLine, ex.ToString))
        Finally
            ' st is still set only when saving threw, so the record is rolled back before
            ' disposal.
            If Not st Is Nothing Then
                st.RejectChanges()
                st.Dispose()
                st = Nothing
            End If
        End Try

    End Sub

    Protected Overrides Sub OnPropertyChanged(e As PropertyChangedEventArgs)
        '  Members in ValvivioPrincipal can be "properties" in fact a row can have no data relating
        ' to properties defined within itself; however, the existence of dependencies such
        ' as roles can be construed as a property change.
        If Not _inRefreshMode AndAlso e.PropertyName <> "LastRefreshed" Then
            _wasModified = True
        End If

        MyBase.OnPropertyChanged(e)

    End Sub


    ''' <summary>
    ''' IDisposable Interface
    ''' Overrides Version
    ''' </summary>
    ''' <param name="disposing"></param>
    ''' <remarks></remarks>
    Protected Overrides Sub Dispose(disposing As Boolean)
        If Not disposedValue Then
            If disposing Then
                ' free other state (managed objects).
                disposedValue = True

                ' Disposing the logged-in principal logs it out first, releasing its
                ' connection and licence.
                If TypeOf Thread.CurrentPrincipal Is ValvivioPrincipal _
                    AndAlso CType(Thread.CurrentPrincipal, Base) = Me Then
                    Logout()
                End If

                If _identity IsNot Nothing AndAlso TypeOf (_identity) Is ValvivioIdentity Then
                    RemoveHandler CType(Me._identity, ValvivioIdentity).IdentityWasModified, AddressOf IdentityWasModified

                    CType(_identity, ValvivioIdentity).Dispose()
                End If

                If Not _roles Is Nothing Then
                    RemoveHandler _roles.CollectionChanged, AddressOf RolesCollectionChangedHandler
                    _roles.Dispose()
                    _roles = Nothing
                End If

                ' The row leaves its table only when no software connection for this ID
                ' remains. A row missing from the table has its edit cancelled instead.
                If DAL.SoftwareConnections.PrincipalSoftwareConnectionsCount(Me.ID) = 0 AndAlso _row IsNot Nothing Then
                    If _row.Table.Rows.IndexOf(_row) = -1 Then
                        _row.CancelEdit()
                    Else
                        _row.Table.Rows.Remove(_row)
                    End If
                    _row = Nothing
                End If
                '* Site Picker
                If Not _sites Is Nothing Then
                    _sites.Dispose()
                    _sites = Nothing
                End If

                If _enrolledSites IsNot Nothing Then
                    RemoveHandler _enrolledSites.SiteAssignmentsChanged, AddressOf SiteAssignmentsChangedHandler
                    _enrolledSites.Dispose()
                    _enrolledSites = Nothing
                End If

                If Not _people Is Nothing Then
                    _people.Dispose()
                    _people.Clear()
                    _people = Nothing
                End If
                If Not _visits Is Nothing Then
                    _visits.Dispose()
                    _visits.Clear()
                    _visits = Nothing
                End If
                If Not _principals Is Nothing Then
                    _principals.Dispose()
                    _principals = Nothing
                End If
                If Not _photos Is Nothing Then
                    _photos.Dispose()
                    _photos = Nothing
                End If
                If Not _preferences Is Nothing Then
                    _preferences.Dispose()
                    _preferences = Nothing
                End If
            End If
        End If
        ' Let Base dispose
        MyBase.Dispose(disposing)

    End Sub

#End Region

End Class
