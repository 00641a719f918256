' Holds the filter, sort and result-shape settings for a credential search, publishes change
' notifications for them, and runs the search through DAL.Credential.GetCredentials after checking
' the caller's roles. Most setters pass a cached shared event-args instance to OnPropertyChanged
' and set _wasModified, which the constructors and ClearSearchCriteria reset to False. The site
' filters are linked: NoSite, SiteIDs and WorkingSite update one another. The assigned, removed
' and unused dates are stored converted to UTC and converted back on read. Instances can be built
' from a PersonSearchCriteria, partly copied by the copy constructor, or fully copied by Clone.
Imports System.ComponentModel
Imports System.Runtime.Serialization
Imports System.Security
Imports System.Security.Principal
Imports System.Threading
Imports Valvivio.Enums


''' <summary>
''' DataContractSerializer writes only the seven properties marked DataMember, and it fills them
''' through their setters, so PINNumber's licence and role gate also applies on deserialization; the
''' Serializable attribute separately governs field-based serializers.
''' </summary>
<Serializable()>
<DataContract()> _
    Public Class CredentialSearchCriteria
    Implements INotifyPropertyChanged
    Implements ICloneable
    Implements IDisposable

#Region "Public Enums"

    ''' <summary>
    ''' Selects the shape of the search result; the value is only stored here and carried by Clone,
    ''' and whatever reads it lies outside this class.
    ''' </summary>
    Public Enum CredentialReturnType
        CredentialInfo = 0
        CredentialIDs = 1
        CredentialAndOwnerInfo = 2
    End Enum
#End Region

#Region "Member Variables"
    ''' <summary>
    ''' Dirty flag: most setters set it even when they change nothing else, while both constructors
    ''' and ClearSearchCriteria end by clearing it, and Clone sets it to True on the copy.
    ''' </summary>
    Private _wasModified As Boolean
    Private _description As String
    Private _ownerName As String
    Private _cardNumber As String
    Private _pinNumber As String

    Private _groupName As String

    ''' <summary>
    ''' Created lazily by the SiteIDs getter, so it can be Nothing internally while callers always
    ''' receive a list.
    ''' </summary>
    Private _siteIDs As List(Of Guid)

    Private _site As Site
    Private _siteName As String

    Private _anyActiveType As ActiveType
    Private _group As Group
    Private _sortOn As String
    Private _sortDirection As String
    Private _noSite As Boolean

    ''' <summary>
    ''' The expiry and last-updated bounds are stored exactly as given, while the assigned, removed
    ''' and unused dates below hold UTC-converted values.
    ''' </summary>
    Private _expiryStartDate As DateTime?
    Private _expiryEndDate As DateTime?
    Private _lastUpdatedStartDate As DateTime?
    Private _lastUpdatedEndDate As DateTime?
    Private _assignedStartDate As DateTime?
    Private _assignedEndDate As DateTime?
    Private _removedStartDate As DateTime?
    Private _removedEndDate As DateTime?

    Private _credentialType As CredentialType?

    ''' <summary>
    ''' When set to a site, this replaces the contents of _siteIDs, so the two must be read
    ''' together.
    ''' </summary>
    Private _workingSite As Site
    Private _returnType As CredentialReturnType
    Private _unusedSince As Date?
    Private _deleteState As DeleteState
    Private _personType As PersonType
    Private _anyVisitorPersonType As Boolean
    Private _optionalField As String
    Private _cardFormat As CardFormat
#End Region

    ''' <summary>
    ''' Not a DataMember and raises no PropertyChanged, but a real change still marks the criteria
    ''' modified.
    ''' </summary>
    Public Property ReturnType() As CredentialReturnType
        Get
            Return _returnType
        End Get
        Set(value As CredentialReturnType)
            If _returnType <> value Then
                _returnType = value
                _wasModified = True
            End If
        End Set
    End Property


#Region "Public properties"

    <DataMember(Name:="Description")>
    Public Property Description As String
        Get
            Return _description
        End Get
        Set(value As String)
            ' VB string comparison treats Nothing and String.Empty as equal, so replacing Nothing
            ' with "" (or the reverse) raises no event and leaves the field unchanged.
            If _description <> value Then
                _description = value
                OnPropertyChanged(_descriptionPropertyChangedArgs)
                _wasModified = True
            End If
        End Set
    End Property

    <DataMember(Name:="OwnerName")>
    Public Property OwnerName As String
        Get
            Return _ownerName
        End Get
        Set(value As String)
            If _ownerName <> value Then
                _ownerName = value
                OnPropertyChanged(_ownerNamePropertyChangedArgs)
                _wasModified = True
            End If
        End Set
    End Property

    <DataMember(Name:="CardNumber")>
    Public Property CardNumber As String
        Get
            Return _cardNumber
        End Get
        Set(value As String)
            If _cardNumber <> value Then
                _cardNumber = value
                OnPropertyChanged(_cardNumberPropertyChangedArgs)
                _wasModified = True
            End If
        End Set
    End Property

    <DataMember(Name:="PINNumber")>
    Public Property PINNumber As String
        Get
            Return _pinNumber
        End Get
        Set(value As String)
            ' The whole setter does nothing unless SoftwareRegistration.IsCYVORIALicense is True;
            ' with the licence present, the value is stored only for principals in the Master or
            ' Administrator role.
            If SoftwareRegistration.IsCYVORIALicense Then
                If _pinNumber <> value Then
                    If Thread.CurrentPrincipal.IsInRole("Master") OrElse _
                       Thread.CurrentPrincipal.IsInRole( _
                           "Administrator") Then
                        _pinNumber = value
                    End If
                    ' This notification and the dirty flag follow whenever the incoming value
                    ' differs, whether or not the role check allowed the store.
                    OnPropertyChanged(_pinNumberPropertyChangedArgs)
                    _wasModified = True
                End If
            End If
        End Set
    End Property

    <DataMember(Name:="GroupName")>
    Public Property GroupName As String
        Get
            Return _groupName
        End Get
        Set(value As String)
            If _groupName <> value Then
                _groupName = value
                OnPropertyChanged(_groupNamePropertyChangedArgs)
                _wasModified = True
            End If
        End Set
    End Property

    <DataMember(Name:="SiteIDs")>
    Public Property SiteIDs() As List(Of Guid)
        Get
            ' A getter with a side effect: after SiteIDs = Nothing, the next read returns a fresh
            ' empty list rather than Nothing.
            If _siteIDs Is Nothing Then
                _siteIDs = New List(Of Guid)
            End If
            Return _siteIDs
        End Get
        Set(value As List(Of Guid))
            _siteIDs = value
            ' Supplying a list switches NoSite off through its property, which raises the NoSite
            ' notification too. Setting Nothing leaves NoSite alone, which is what lets the NoSite
            ' setter assign Nothing here without looping back.
            If Not _siteIDs Is Nothing Then
                If (_noSite) Then
                    Me.NoSite = False
                End If
            End If

            Me.OnPropertyChanged(_siteIDsPropertyChangedArgs)
            _wasModified = True
        End Set
    End Property

    Public Property WorkingSite() As Site
        Get
            Return _workingSite
        End Get
        Set(value As Site)
            _workingSite = value
            If Not _workingSite Is Nothing Then
                ' The list is cleared in place, not replaced, so any caller still holding the list
                ' returned by SiteIDs sees the change. Example: SiteIDs {A, B}, then WorkingSite =
                ' site C, leaves {C}.
                If _siteIDs Is Nothing Then
                    _siteIDs = New List(Of Guid)
                Else
                    _siteIDs.Clear()
                End If
                _siteIDs.Add(_workingSite.ID)
                If _noSite Then Me.NoSite = False
            End If

            ' Both notifications fire on every assignment, including Nothing, which leaves SiteIDs
            ' untouched.
            Me.OnPropertyChanged(_workingSitePropertyChangedArgs)
            Me.OnPropertyChanged(_siteIDsPropertyChangedArgs)
            _wasModified = True
        End Set
    End Property

    Public Property Site As Site
        Get
            Return _site
        End Get
        Set(value As Site)
            If _site <> value Then
                _site = value
                OnPropertyChanged(_sitePropertyChangedArgs)
                _wasModified = True
            End If
        End Set
    End Property

    <DataMember(Name:="SiteName")>
    Public Property SiteName As String
        Get
            Return _siteName
        End Get
        Set(value As String)
            If _siteName <> value Then
                _siteName = value
                OnPropertyChanged(_siteNamePropertyChangedArgs)
                _wasModified = True
            End If
        End Set
    End Property


    Public Property AnyActiveType As ActiveType
        Get
            Return _anyActiveType
        End Get
        Set(value As ActiveType)
            If _anyActiveType <> value Then
                _anyActiveType = value
                Me.OnPropertyChanged(_anyActiveTypePropertyChangedArgs)
                _wasModified = True
            End If
        End Set
    End Property

    ''' <summary>
    ''' Unlike the string setters, this and the Group, PersonType, OptionalField and CardFormat
    ''' setters notify and mark modified on every assignment, even when the value is the same.
    ''' </summary>
    Public Property CredentialType As CredentialType?
        Get
            Return _credentialType
        End Get
        Set(value As CredentialType?)


            _credentialType = value
            OnPropertyChanged(_credentialTypePropertyChangedArgs)
            _wasModified = True
        End Set
    End Property

    Public Property Group As Group
        Get
            Return _group
        End Get
        Set(value As Group)

            _group = value
            OnPropertyChanged(_groupPropertyChangedArgs)
            _wasModified = True

        End Set
    End Property


    Public Property SortOn As String
        Get
            Return _sortOn
        End Get
        Set(value As String)
            If _sortOn <> value Then
                ' Any name outside the three accepted ones is replaced, so SortOn = "Surname" is
                ' stored as "CredentialNumber".
                If Not (value = "CredentialNumber" Or _
                       value = "Description" Or value = "Type") Then
                    value = "CredentialNumber"
                End If
                _sortOn = value
                OnPropertyChanged(_sortOnPropertyChangedArgs)
                _wasModified = True
            End If
        End Set
    End Property

    Public Property SortDirection As String
        Get
            Return _sortDirection
        End Get
        Set(value As String)
            If _sortDirection <> value Then
                ' The check above compares the raw value, then it is normalized here: "desc"
                ' becomes "DESC", while Nothing becomes "" and, like "up", ends as "ASC".
                value = If(value, String.Empty).ToUpper
                If Not (value = "ASC" Or value = "DESC") Then
                    value = "ASC"
                End If
                _sortDirection = value
                OnPropertyChanged(_sortDirectionPropertyChangedArgs)
                _wasModified = True
            End If
        End Set
    End Property

    Public Property NoSite() As Boolean
        Get
            Return _noSite
        End Get
        Set(value As Boolean)
            ' Turning NoSite on clears WorkingSite and then sets SiteIDs to Nothing; each of those
            ' setters raises its own notifications. Turning it off leaves the site filters as they
            ' are.
            If _noSite <> value Then
                _noSite = value
                _wasModified = True
                Me.OnPropertyChanged(_noSitePropertyChangedArgs)
                If _noSite Then
                    Me.WorkingSite = Nothing
                    Me.SiteIDs = Nothing
                End If
            End If
        End Set
    End Property

    Public Property DeleteState() As DeleteState
        Get
            Return _deleteState
        End Get
        Set(value As DeleteState)
            If _deleteState <> value Then
                _deleteState = value
                _wasModified = True
                Me.OnPropertyChanged(_deleteStatePropertyChangedArgs)
            End If
        End Set
    End Property

    Public Property ExpiryStartDate() As DateTime?
        Get
            Return _expiryStartDate
        End Get
        Set(value As DateTime?)
            _expiryStartDate = value
            _wasModified = True
            Me.OnPropertyChanged(_expiryStartDatePropertyChangedArgs)
        End Set
    End Property

    Public Property ExpiryEndDate() As DateTime?
        Get
            Return _expiryEndDate
        End Get
        Set(value As DateTime?)
            _expiryEndDate = value
            _wasModified = True
            Me.OnPropertyChanged(_expiryEndDatePropertyChangedArgs)
        End Set
    End Property

    Public Property LastUpdatedStartDate() As DateTime?
        Get
            Return _lastUpdatedStartDate
        End Get
        Set(value As DateTime?)
            _lastUpdatedStartDate = value
            _wasModified = True
            Me.OnPropertyChanged(_lastUpdatedStartDatePropertyChangedArgs)
        End Set
    End Property

    Public Property LastUpdatedEndDate() As DateTime?
        Get
            Return _lastUpdatedEndDate
        End Get
        Set(value As DateTime?)
            _lastUpdatedEndDate = value
            _wasModified = True
            OnPropertyChanged(_lastUpdatedEndDatePropertyChangedArgs)
        End Set
    End Property

    ''' <summary>
    ''' Reads convert back through Utils.ConvertDateFromUTCDate. Writes store the result of
    ''' Utils.ConvertDateToUTCDate. Nothing passes through unconverted in both directions. The same
    ''' pattern holds for the removed and unused dates below.
    ''' </summary>
    Public Property AssignedStartDate() As DateTime?
        Get
            If _assignedStartDate.HasValue Then
                Return Utils.ConvertDateFromUTCDate(_assignedStartDate.Value)
            Else
                Return _assignedStartDate
            End If
        End Get
        Set(value As DateTime?)
            If value.HasValue Then
                _assignedStartDate = Utils.ConvertDateToUTCDate(value.Value)
            Else
                _assignedStartDate = value
            End If
            _wasModified = True
            OnPropertyChanged(_assignedStartDatePropertyChangedArgs)
        End Set
    End Property

    Public Property AssignedEndDate() As DateTime?
        Get
            If _assignedEndDate.HasValue Then
                Return Utils.ConvertDateFromUTCDate(_assignedEndDate.Value)
            Else
                Return _assignedEndDate
            End If
        End Get
        Set(value As DateTime?)
            If value.HasValue Then
                _assignedEndDate = Utils.ConvertDateToUTCDate(value.Value)
            Else
                _assignedEndDate = value
            End If

            _wasModified = True
            OnPropertyChanged(_assignedEndDatePropertyChangedArgs)
        End Set
    End Property

    Public Property RemovedStartDate() As DateTime?
        Get
            If _removedStartDate.HasValue Then
                Return Utils.ConvertDateFromUTCDate(_removedStartDate.Value)
            Else
                Return _removedStartDate
            End If
        End Get
        Set(value As DateTime?)
            If value.HasValue Then
                _removedStartDate = Utils.ConvertDateToUTCDate(value.Value)
            Else
                _removedStartDate = value
            End If

            _wasModified = True
            OnPropertyChanged(_removedStartDatePropertyChangedArgs)
        End Set
    End Property

    Public Property RemovedEndDate() As DateTime?
        Get
            If _removedEndDate.HasValue Then
                Return Utils.ConvertDateFromUTCDate(_removedEndDate.Value)
            Else
                Return _removedEndDate
            End If
        End Get
        Set(value As DateTime?)
            If value.HasValue Then
                _removedEndDate = Utils.ConvertDateToUTCDate(value.Value)
            Else
                _removedEndDate = value
            End If

            _wasModified = True
            OnPropertyChanged(_removedEndDatePropertyChangedArgs)
        End Set
    End Property


    Public Property UnusedSince() As Date?
        Get
            If _unusedSince.HasValue Then
                Return Utils.ConvertDateFromUTCDate(_unusedSince.Value)
            Else
                Return _unusedSince
            End If
        End Get
        Set(value As Date?)
            If value.HasValue Then
                _unusedSince = Utils.ConvertDateToUTCDate(value.Value)
            Else
                _unusedSince = value
            End If
            _wasModified = True
            OnPropertyChanged(_unusedSincePropertyChangedArgs)
        End Set
    End Property

    Public Property PersonType() As PersonType
        Get
            Return _personType
        End Get
        Set(value As PersonType)
            _personType = value
            Me.OnPropertyChanged(_personTypePropertyChangedArgs)
            _wasModified = True
        End Set
    End Property

    ''' <summary>
    ''' Search sets this from the caller's roles, overwriting any value set earlier. It raises no
    ''' PropertyChanged and does not touch the dirty flag.
    ''' </summary>
    Public Property AnyVisitorPersonType() As Boolean
        Get
            Return _anyVisitorPersonType
        End Get
        Set(value As Boolean)
            _anyVisitorPersonType = value
        End Set
    End Property


    Public Property OptionalField() As String
        Get
            Return _optionalField
        End Get
        Set(value As String)
            _optionalField = value

            Me.OnPropertyChanged(_optionalFieldPropertyChangedArgs)
            _wasModified = True
        End Set
    End Property

    Public Property CardFormat() As CardFormat
        Get
            Return _cardFormat
        End Get
        Set(value As CardFormat)
            _cardFormat = value
            Me.OnPropertyChanged(_cardFormatPropertyChangedArgs)
            _wasModified = True
        End Set
    End Property


    ''' <summary>
    ''' Lets callers acknowledge or force the dirty state directly; no notification is raised.
    ''' </summary>
    Public Property WasModified() As Boolean
        Get
            Return _wasModified
        End Get
        Set(value As Boolean)
            _wasModified = value
        End Set
    End Property
#End Region

#Region "Constructor"
    Public Sub New()
        ' Only this constructor sets DeleteState to NotDeleted; the PersonSearchCriteria and copy
        ' constructors leave it at the enum's default value.
        _deleteState = Enums.DeleteState.NotDeleted
    End Sub

    ''' <summary>
    ''' Writes fields directly, so no events fire and SortOn and SortDirection are taken as-is
    ''' without the setters' normalization. pCriteria.SiteIDs must not be Nothing, or the List(Of
    ''' Guid) constructor throws ArgumentNullException. The result always ends with _wasModified
    ''' False.
    ''' </summary>
    Public Sub New(pCriteria As PersonSearchCriteria)
        _ownerName = pCriteria.Name
        _cardNumber = pCriteria.CardNumber
        _pinNumber = pCriteria.PINNumber
        _groupName = pCriteria.GroupName
        ' The site IDs are copied into a new list, so later edits to either criteria's list do not
        ' affect the other.
        _siteIDs = New List(Of Guid)(pCriteria.SiteIDs)
        _siteName = pCriteria.SiteName
        _anyActiveType = pCriteria.AnyActiveType

        _group = pCriteria.Group
        _sortOn = pCriteria.SortOn
        _sortDirection = pCriteria.SortDirection
        _noSite = pCriteria.NoSite
        _expiryStartDate = pCriteria.ExpiryStartDate
        _expiryEndDate = pCriteria.ExpiryEndDate
        _wasModified = True
        _sortDirection = pCriteria.SortDirection
        _lastUpdatedStartDate = pCriteria.LastUpdatedStartDate
        _lastUpdatedEndDate = pCriteria.LastUpdatedEndDate
        _wasModified = False
    End Sub

    ''' <summary>
    ''' Copies only owner, card number, site, the assigned, removed and unused dates, person type
    ''' and card format; every other filter keeps its field default. The dates are copied directly
    ''' from the UTC fields.
    ''' </summary>
    Public Sub New(csc As CredentialSearchCriteria)
        _ownerName = csc.OwnerName
        _cardNumber = csc.CardNumber
        _site = csc.Site
        _assignedStartDate = csc._assignedStartDate
        _assignedEndDate = csc._assignedEndDate
        _removedStartDate = csc._removedStartDate
        _removedEndDate = csc._removedEndDate
        _unusedSince = csc._unusedSince
        _personType = csc.PersonType
        _cardFormat = csc.CardFormat
        _wasModified = False
    End Sub
#End Region

#Region "Methods"
    Public Sub ClearSearchCriteria()
        ' Each reset goes through its property, so notifications fire only for values that
        ' actually change. The exceptions are the PINNumber setter, which may keep its old value
        ' under its licence and role gate, and PersonType and CardFormat, which are notified
        ' explicitly as well.
        Me.Description = String.Empty
        Me.OwnerName = String.Empty
        Me.CardNumber = String.Empty
        Me.PINNumber = String.Empty
        Me.GroupName = String.Empty
        ' The list is emptied in place without its own notification; the WorkingSite assignment
        ' further down raises the SiteIDs notification.
        If Not _siteIDs Is Nothing Then _siteIDs.Clear()

        Me.SiteName = String.Empty
        Me.Site = Nothing
        Me.AnyActiveType = ActiveType.All
        Me.Group = Nothing
        Me.NoSite = False
        Me.DeleteState = Enums.DeleteState.NotDeleted
        Me.ExpiryStartDate = Nothing
        Me.ExpiryEndDate = Nothing
        ' "Surname" is not one of the names SortOn accepts, so, if it differs from the current
        ' value, the stored sort field becomes "CredentialNumber".
        Me.SortOn = "Surname"
        Me.SortDirection = "ASC"
        Me.LastUpdatedStartDate = Nothing
        Me.LastUpdatedEndDate = Nothing
        Me.AssignedStartDate = Nothing
        Me.AssignedEndDate = Nothing
        Me.RemovedStartDate = Nothing
        Me.RemovedEndDate = Nothing
        Me.CredentialType = Nothing
        Me.WorkingSite = Nothing
        Me.UnusedSince = Nothing
        Me.PersonType = Nothing
        OnPropertyChanged(_personTypePropertyChangedArgs)
        Me.OptionalField = String.Empty
        Me.CardFormat = Nothing
        OnPropertyChanged(_cardFormatPropertyChangedArgs)
        ' Clearing comes last because nearly every setter above sets the flag to True.
        _wasModified = False
    End Sub

    Public Function Clone() As Object Implements ICloneable.Clone

        ' The object initializer can assign private fields because it runs inside the class, so no
        ' setter logic, normalization or UTC conversion runs and no events fire. SiteIDs gets its
        ' own list, while Site, Group, WorkingSite, PersonType and CardFormat are shared by
        ' reference with the original. The copy starts with no PropertyChanged subscribers.
        Return New CredentialSearchCriteria With {
            ._description = Me._description,
            ._ownerName = Me._ownerName,
            ._cardNumber = Me._cardNumber,
            ._pinNumber = Me._pinNumber,
            ._groupName = Me._groupName,
            ._siteIDs = If(Me._siteIDs Is Nothing, Nothing, New List(Of Guid)(Me._siteIDs)),
            ._siteName = Me._siteName,
            ._anyActiveType = Me._anyActiveType,
            ._group = Me._group,
            ._sortOn = Me._sortOn,
            ._sortDirection = Me._sortDirection,
            ._noSite = Me._noSite,
            ._site = Me._site,
            ._deleteState = Me._deleteState,
            ._expiryStartDate = Me._expiryStartDate,
            ._expiryEndDate = Me._expiryEndDate,
            ._wasModified = True,
            ._lastUpdatedStartDate = Me._lastUpdatedStartDate,
            ._lastUpdatedEndDate = Me._lastUpdatedEndDate,
            ._assignedStartDate = Me._assignedStartDate,
            ._assignedEndDate = Me._assignedEndDate,
            ._removedStartDate = Me._removedStartDate,
            ._removedEndDate = Me._removedEndDate,
            ._credentialType = Me._credentialType,
            ._workingSite = Me._workingSite,
            ._returnType = Me._returnType,
            ._unusedSince = Me._unusedSince,
            ._personType = Me._personType,
            ._anyVisitorPersonType = Me._anyVisitorPersonType,
            ._optionalField = Me._optionalField,
            ._cardFormat = Me._cardFormat
            }
    End Function

    ''' <summary>
    ''' The principal must be a ValvivioPrincipal and hold at least one of the four credential or
    ''' report roles, otherwise a SecurityException is thrown before any data access.
    ''' </summary>
    Public Function Search() As DataTable
        ' The first check also guarantees that the TryCast in the return statement yields a
        ' non-null ValvivioPrincipal.
        If Not TypeOf (Thread.CurrentPrincipal) Is ValvivioPrincipal Then
            Throw New SecurityException(Utils.DataValidationResourceManager.GetString("NoViewCredentials"))
        End If
        ' With Or instead of OrElse, all four IsInRole calls are evaluated; any one True is enough
        ' to pass.
        If Not (Thread.CurrentPrincipal.IsInRole("View-Credentials") Or
             Thread.CurrentPrincipal.IsInRole("Edit-Credentials") Or
             Thread.CurrentPrincipal.IsInRole("Delete-Credentials") Or
             Thread.CurrentPrincipal.IsInRole("CanRunReports")) Then
            Throw New SecurityException(Utils.DataValidationResourceManager.GetString("NoViewCredentials"))
        End If


        ' The search object itself is changed here, so the visitor restriction is still applied
        ' after this call returns. Example: a ViewVisitorsOnly principal searching with a
        ' PersonType whose IsVisitor is False gets PersonType cleared, with the related
        ' notification, and AnyVisitorPersonType set to True.
        If Thread.CurrentPrincipal.IsInRole("ViewVisitorsOnly") Then
            Me.AnyVisitorPersonType = True
            If Not Me.PersonType Is Nothing Then
                If Me.PersonType.IsVisitor = False Then
                    Me.PersonType = Nothing
                End If
            End If
        Else
            Me.AnyVisitorPersonType = False
        End If

        ' The role checks and the visitor adjustment above must come before this call, because the
        ' criteria object, as adjusted, is passed straight to the data layer.
        Return DAL.Credential.GetCredentials(TryCast(Thread.CurrentPrincipal, ValvivioPrincipal), Me)
    End Function

    ''' <summary>
    ''' Every notification is raised inside a lambda handed to MTDispatchHelper.BeginInvoke, so when
    ''' and on which thread handlers run depends on that helper, not on the setter that triggered
    ''' it. Overriders receive the shared cached args instances.
    ''' </summary>
    Protected Overridable Sub OnPropertyChanged(e As PropertyChangedEventArgs)
        MTDispatchHelper.BeginInvoke(Sub() RaiseEvent PropertyChanged(Me, e))
    End Sub

    Protected Overridable Sub Dispose(disposing As Boolean)
        ' The guard makes repeat calls no-ops, because disposedValue is set after the first call
        ' whether or not disposing was True.
        If Not Me.disposedValue Then
            If disposing Then
                Me._personType = Nothing
                Me._cardFormat = Nothing
                ' The list is emptied before the reference is dropped, so any caller still holding
                ' it through SiteIDs sees it empty. A later read of SiteIDs would create a new
                ' list.
                If _siteIDs IsNot Nothing Then
                    _siteIDs.Clear()
                    _siteIDs = Nothing
                End If

                If _group IsNot Nothing Then _group = Nothing
                If _workingSite IsNot Nothing Then _workingSite = Nothing
            End If
        End If
        Me.disposedValue = True
    End Sub

    Public Sub Dispose() Implements System.IDisposable.Dispose
        ' Do not change this code. Put cleanup code in Dispose(disposing As Boolean) above.
        Me.Dispose(True)
        System.GC.SuppressFinalize(Me)
    End Sub

#End Region

#Region "Events"
    Public Event PropertyChanged As PropertyChangedEventHandler _
        Implements INotifyPropertyChanged.PropertyChanged

#End Region

    ''' <summary>
    ''' Set by Dispose(disposing) and checked there to keep cleanup to a single run; Clone does not
    ''' copy it.
    ''' </summary>
    Dim disposedValue As Boolean

#Region "Shared PropertyChangeArgs"
    ''' <summary>
    ''' Shared, immutable event args are created once per property name and reused by every
    ''' instance, so raising a notification allocates no new args object.
    ''' </summary>
    Private Shared _descriptionPropertyChangedArgs As New PropertyChangedEventArgs("Description")
    Private Shared _ownerNamePropertyChangedArgs As New PropertyChangedEventArgs("OwnerName")
    Private Shared _cardNumberPropertyChangedArgs As New PropertyChangedEventArgs("CardNumber")
    Private Shared _pinNumberPropertyChangedArgs As New PropertyChangedEventArgs("PINNumber")

    Private Shared _credentialTypePropertyChangedArgs As New PropertyChangedEventArgs("CredentialType")

    Private Shared _groupNamePropertyChangedArgs As New PropertyChangedEventArgs("GroupName")
    Private Shared _siteIDsPropertyChangedArgs As New PropertyChangedEventArgs("SiteIDs")
    Private Shared _siteNamePropertyChangedArgs As New PropertyChangedEventArgs("SiteName")
    Private Shared _noSitePropertyChangedArgs As New PropertyChangedEventArgs("NoSite")
    Private Shared _sitePropertyChangedArgs As New PropertyChangedEventArgs("Site")
    Private Shared _anyActiveTypePropertyChangedArgs As New PropertyChangedEventArgs("AnyActiveType")
    Private Shared _groupPropertyChangedArgs As New PropertyChangedEventArgs("Group")
    Private Shared _sortOnPropertyChangedArgs As New PropertyChangedEventArgs("SortOn")
    Private Shared _sortDirectionPropertyChangedArgs As New PropertyChangedEventArgs("SortDirection")
    Private Shared _workingSitePropertyChangedArgs As New PropertyChangedEventArgs("WorkingSite")
    Private Shared _deleteStatePropertyChangedArgs As New PropertyChangedEventArgs("DeleteState")
    Private Shared _expiryStartDatePropertyChangedArgs As New PropertyChangedEventArgs("ExpiryStartDate")
    Private Shared _expiryEndDatePropertyChangedArgs As New PropertyChangedEventArgs("ExpiryEndDate")
    Private Shared _lastUpdatedStartDatePropertyChangedArgs As New PropertyChangedEventArgs("LastUpdatedStartDate")
    Private Shared _lastUpdatedEndDatePropertyChangedArgs As New PropertyChangedEventArgs("LastUpdatedEndDate")
    Private Shared _assignedStartDatePropertyChangedArgs As New PropertyChangedEventArgs("AssignedStartDate")
    Private Shared _assignedEndDatePropertyChangedArgs As New PropertyChangedEventArgs("AssignedEndDate")
    Private Shared _removedStartDatePropertyChangedArgs As New PropertyChangedEventArgs("RemovedStartDate")
    Private Shared _removedEndDatePropertyChangedArgs As New PropertyChangedEventArgs("RemovedEndDate")
    Private Shared _unusedSincePropertyChangedArgs As New PropertyChangedEventArgs("UnusedSince")
    Private Shared _personTypePropertyChangedArgs As New PropertyChangedEventArgs("PersonType")
    Private Shared _optionalFieldPropertyChangedArgs As New PropertyChangedEventArgs("OptionalField")
    Private Shared _cardFormatPropertyChangedArgs As New PropertyChangedEventArgs("CardFormat")

#End Region

End Class
