' Holds the filters and sort settings for a person search and reports each change to bound views
' through PropertyChanged. Every constructor, and the loading of saved defaults, requires the
' thread's current principal to be a ValvivioPrincipal. Construction can apply that principal's
' saved default criteria, ClearSearchCriteria resets the filters, SetAsUserPreferences writes a
' subset of them back to the principal's preferences, and Clone copies the whole state. Many
' setters raise a shared modified flag, and loading defaults, clearing and saving each reset it to
' False, so WasModified reflects caller edits since the last of those calls. The last-updated,
' assigned and removed date filters are stored after conversion through Utils and converted back
' when read.
#Region "Imports"

Imports System.Security
Imports System.Collections.Generic
Imports System.Linq
Imports System.Runtime.Serialization
Imports System.ComponentModel
Imports System.Threading
Imports Valvivio.Enums

#End Region

''' <summary>
''' Public setters validate or normalise input, but the constructor, Clone and Dispose write the
''' backing fields directly and so bypass those checks, the notifications and the modified flag.
''' </summary>
<Serializable()> _
<DataContract()> _
Public Class PersonSearchCriteria
    Implements INotifyPropertyChanged
    Implements ICloneable
    Implements IDisposable

#Region "PropertyChanged Events Args"

    ''' <summary>
    ''' Each event-args instance is created once for the type and reused on every change, so a
    ''' setter allocates nothing to notify. The string in each must match its property name exactly,
    ''' or bound views refresh the wrong member.
    ''' </summary>
    Private Shared NamePropertyChangedArgs As New PropertyChangedEventArgs("Name")
    Private Shared SurnamePropertyChangedArgs As New PropertyChangedEventArgs("Surname")
    Private Shared GivenNamePropertyChangedArgs As New PropertyChangedEventArgs("GivenName")
    Private Shared MiddleNamePropertyChangedArgs As New PropertyChangedEventArgs("MiddleName")
    Private Shared CardNumberPropertyChangedArgs As New PropertyChangedEventArgs("CardNumber")
    Private Shared PINNumberPropertyChangedArgs As New PropertyChangedEventArgs("PINNumber")
    Private Shared GroupNamePropertyChangedArgs As New PropertyChangedEventArgs("GroupName")
    Private Shared OptionalFieldPropertyChangedArgs As New PropertyChangedEventArgs("OptionalField")
    Private Shared SiteIDsPropertyChangedArgs As New PropertyChangedEventArgs("SiteIDs")
    Private Shared SiteNamePropertyChangedArgs As New PropertyChangedEventArgs("SiteName")
    Private Shared PersonIDPropertyChangedArgs As New PropertyChangedEventArgs("PersonID")
    Private Shared PersonTypePropertyChangedArgs As New PropertyChangedEventArgs("PersonType")
    Private Shared PersonTypeIDPropertyChangedArgs As New PropertyChangedEventArgs("PersonTypeID")
    Private Shared AnyActiveTypePropertyChangedArgs As New PropertyChangedEventArgs("AnyActiveType")
    Private Shared GroupPropertyChangedArgs As New PropertyChangedEventArgs("Group")
    Private Shared VisitTypePropertyChangedArgs As New PropertyChangedEventArgs("VisitType")
    Private Shared TodaysVisitsOnlyPropertyChangedArgs As New PropertyChangedEventArgs("TodaysVisitsOnly")
    Private Shared SortOnPropertyChangedArgs As New PropertyChangedEventArgs("SortOn")
    Private Shared SortDirectionPropertyChangedArgs As New PropertyChangedEventArgs("SortDirection")
    Private Shared WorkingSitePropertyChangedArgs As New PropertyChangedEventArgs("WorkingSite")
    Private Shared IncludeDeletedPeoplePropertyChangedArgs As New PropertyChangedEventArgs("IncludeDeletedPeople")
    Private Shared IncludeOnlyDeletedPeoplePropertyChangedArgs As New PropertyChangedEventArgs("IncludeOnlyDeletedPeople")
    Private Shared Person_IDsPropertyChangedArgs As New PropertyChangedEventArgs("Person_IDs")
    Private Shared SelectedDatesPropertyChangedArgs As New PropertyChangedEventArgs("SelectedDates")
    Private Shared StartDatePropertyChangedArgs As New PropertyChangedEventArgs("StartDate")
    Private Shared EndDatePropertyChangedArgs As New PropertyChangedEventArgs("EndDate")
    Private Shared ExpiryStartDatePropertyChangedArgs As New PropertyChangedEventArgs("ExpiryStartDate")
    Private Shared ExpiryEndDatePropertyChangedArgs As New PropertyChangedEventArgs("ExpiryEndDate")
    Private Shared LastUpdatedStartDatePropertyChangedArgs As New PropertyChangedEventArgs("LastUpdatedStartDate")
    Private Shared LastUpdatedEndDatePropertyChangedArgs As New PropertyChangedEventArgs("LastUpdatedEndDate")
    Private Shared AssignedStartDatePropertyChangedArgs As New PropertyChangedEventArgs("AssignedStartDate")
    Private Shared AssignedEndDatePropertyChangedArgs As New PropertyChangedEventArgs("AssignedEndDate")
    Private Shared RemovedStartDatePropertyChangedArgs As New PropertyChangedEventArgs("RemovedStartDate")
    Private Shared RemovedEndDatePropertyChangedArgs As New PropertyChangedEventArgs("RemovedEndDate")
    Private Shared CustomPersonIdentifierPropertyChangedArgs As New PropertyChangedEventArgs("CustomPersonIdentifier")
    Private Shared SearchPeopleOnlyPropertyChangedArgs As New PropertyChangedEventArgs("SearchPeopleOnly")
    Private Shared PeopleWithoutCredentialsPropertyChangedArgs As New PropertyChangedEventArgs("PeopleWithoutCredentials")

#End Region

#Region "Variables"
    ''' <summary>
    ''' Set to True by the setters of the text filters, PersonType, PersonTypeID, AnyActiveType,
    ''' Group, VisitType, TodaysVisitsOnly, SortOn, SortDirection, SearchPeopleOnly and
    ''' PeopleWithoutCredentials. It is not set by the list, date, site, deleted-people,
    ''' custom-identifier or Any*PersonType setters.
    ''' </summary>
    Private _wasModified As Boolean
    ''' <summary>
    ''' Has no public setter and no notification. Clone does not copy it and ClearSearchCriteria
    ''' does not reset it, so a clone always starts with False.
    ''' </summary>
    Private _returnOnlyIDs As Boolean
    'People
    Private _name As String
    Private _surname As String
    Private _givenName As String
    Private _middleName As String
    Private _cardNumber As String
    Private _pinNumber As String
    Private _groupName As String
    Private _optionalField As String
    ''' <summary>
    ''' Can be Nothing until the SiteIDs getter first creates it, so code in this class checks for
    ''' Nothing before clearing it.
    ''' </summary>
    Private _siteIDs As List(Of Guid)
    Private _siteName As String
    Private _personID As Guid?
    Private _personType As PersonType
    ''' <summary>
    ''' A Guid, so assigning Nothing stores Guid.Empty. It is set independently of _personType, and
    ''' neither setter updates the other.
    ''' </summary>
    Private _personTypeID As Guid
    Private _anyEmployeePersonType As Boolean
    Private _anyVisitorPersonType As Boolean
    Private _anyActiveType As ActiveType
    Private _group As Group
    ''' <summary>
    ''' Nullable. Stays Nothing when a saved default names no known VisitStatus.
    ''' </summary>
    Private _visitType As VisitStatus?
    Private _todaysVisitsOnly As Boolean
    Private _sortOn As String
    Private _sortDirection As String
    Private _workingSite As Site
    Private _noSite As Boolean
    Private _includeOnlyDeletedPeople As Boolean
    Private _includeDeletedPeople As Boolean
    ''' <summary>
    ''' Handled in the same way as _siteIDs, except that Dispose also drops the reference after
    ''' emptying the list.
    ''' </summary>
    Private _person_IDs As List(Of Guid)
    Private _selectedDates As Boolean
    ''' <summary>
    ''' Not nullable. ClearSearchCriteria sets these two to a window running from six months before
    ''' now up to now.
    ''' </summary>
    Private _startDate As Date
    Private _endDate As Date
    Private _expiryStartDate As Date?
    Private _expiryEndDate As Date?
    ''' <summary>
    ''' These hold the converted values. IsEmpty and Clone read the fields directly, so neither
    ''' converts them again.
    ''' </summary>
    Private _lastUpdatedStartDate As Date?
    Private _lastUpdatedEndDate As Date?
    Private _assignedStartDate As DateTime?
    Private _assignedEndDate As DateTime?
    Private _removedStartDate As DateTime?
    Private _removedEndDate As DateTime?
    Private _customPersonIdentifier As String
    Private _exactMatchCustomPersonIdentifier As Boolean
    Private _searchPeopleOnly As Boolean
    Private _peopleWithoutCredentials As Boolean

#End Region

#Region "Properties"

    ''' <summary>
    ''' Indicates that we are only going to return Person_ID values..
    ''' </summary>
    ''' <value>Boolean</value>
    ''' <returns>Boolean</returns>
    Friend Property ReturnOnlyIDs() As Boolean
        Get
            Return _returnOnlyIDs
        End Get
        Set(ByVal value As Boolean)
            _returnOnlyIDs = value
        End Set
    End Property

    ''' <summary>
    ''' Data-contract serialization writes only members marked like this. OptionalField is written
    ''' under the name "OptionalFieldName" and Person_IDs under "PersonIDs". Members without the
    ''' attribute are not carried over.
    ''' </summary>
    <DataMember(Name:="Name")> _
    Public Property Name() As String
        Get
            Return _name
        End Get
        Set(ByVal value As String)
            _name = value
            OnPropertyChanged(NamePropertyChangedArgs)
            _wasModified = True
        End Set
    End Property

    <DataMember(Name:="Surname")> _
    Public Property Surname() As String
        Get
            Return _surname
        End Get
        Set(ByVal value As String)
            _surname = value
            OnPropertyChanged(SurnamePropertyChangedArgs)
            _wasModified = True
        End Set
    End Property

    <DataMember(Name:="GivenName")> _
    Public Property GivenName() As String
        Get
            Return _givenName
        End Get
        Set(ByVal value As String)
            _givenName = value
            OnPropertyChanged(GivenNamePropertyChangedArgs)
            _wasModified = True
        End Set
    End Property

    <DataMember(Name:="MiddleName")> _
    Public Property MiddleName() As String
        Get
            Return _middleName
        End Get
        Set(ByVal value As String)
            _middleName = value
            OnPropertyChanged(MiddleNamePropertyChangedArgs)
            _wasModified = True
        End Set
    End Property

    <DataMember(Name:="CardNumber")> _
    Public Property CardNumber() As String
        Get
            Return _cardNumber
        End Get
        Set(ByVal value As String)
            _cardNumber = value
            OnPropertyChanged(CardNumberPropertyChangedArgs)
            _wasModified = True
        End Set
    End Property

    <DataMember(Name:="PINNumber")> _
    Public Property PINNumber() As String
        Get
            Return _pinNumber
        End Get
        Set(ByVal value As String)
            'Security Check
            If SoftwareRegistration.IsCYVORIALicense Then
                ' When SoftwareRegistration.IsCYVORIALicense is False, the setter does nothing at
                ' all. When it is True, only a principal in the Master or Administrator role
                ' changes the stored value. The notification and the modified flag follow for
                ' every principal, even when the stored PIN is left unchanged.
                If Thread.CurrentPrincipal.IsInRole("Master") OrElse Thread.CurrentPrincipal.IsInRole("Administrator") Then
                    _pinNumber = value
                End If
                OnPropertyChanged(PINNumberPropertyChangedArgs)
                _wasModified = True
            End If
        End Set
    End Property

    <DataMember(Name:="GroupName")> _
    Public Property GroupName() As String
        Get
            Return _groupName
        End Get
        Set(ByVal value As String)
            _groupName = value
            OnPropertyChanged(GroupNamePropertyChangedArgs)
            _wasModified = True
        End Set
    End Property

    <DataMember(Name:="OptionalFieldName")> _
    Public Property OptionalField() As String
        Get
            Return _optionalField
        End Get
        Set(ByVal value As String)
            _optionalField = value
            OnPropertyChanged(OptionalFieldPropertyChangedArgs)
            _wasModified = True
        End Set
    End Property

    <DataMember(name:="SiteIDs")> _
    Public Property SiteIDs() As List(Of Guid)
        Get
            ' Created on first read, so the getter never returns Nothing. Assigning Nothing is
            ' allowed, but the next read then creates a fresh empty list, unconnected to any list
            ' handed out earlier. This setter does not set the modified flag.
            If (_siteIDs Is Nothing) Then
                _siteIDs = New List(Of Guid)
            End If
            Return _siteIDs
        End Get
        Set(ByVal value As List(Of Guid))
            _siteIDs = value
            OnPropertyChanged(SiteIDsPropertyChangedArgs)
        End Set
    End Property

    <DataMember(Name:="SiteName")> _
    Public Property SiteName() As String
        Get
            Return _siteName
        End Get
        Set(ByVal value As String)
            _siteName = value
            OnPropertyChanged(SiteNamePropertyChangedArgs)
            _wasModified = True
        End Set
    End Property

    Public Property PersonType() As PersonType
        Get
            Return _personType
        End Get
        Set(ByVal value As PersonType)
            _personType = value
            OnPropertyChanged(PersonTypePropertyChangedArgs)
            _wasModified = True
        End Set
    End Property

    Public Property PersonTypeID() As Guid
        Get
            Return _personTypeID
        End Get
        Set(ByVal value As Guid)
            _personTypeID = value
            OnPropertyChanged(PersonTypeIDPropertyChangedArgs)
            _wasModified = True
        End Set
    End Property

    ''' <summary>
    ''' This property and AnyVisitorPersonType raise no notification and leave the modified flag
    ''' alone. SetToDefaultCriteria forces AnyVisitorPersonType to True for principals in the
    ''' ViewVisitorsOnly role.
    ''' </summary>
    Public Property AnyEmployeePersonType() As Boolean
        Get
            Return _anyEmployeePersonType
        End Get
        Set(ByVal value As Boolean)
            _anyEmployeePersonType = value
        End Set
    End Property

    Public Property AnyVisitorPersonType() As Boolean
        Get
            Return _anyVisitorPersonType
        End Get
        Set(ByVal value As Boolean)
            _anyVisitorPersonType = value
        End Set
    End Property


    Public Property AnyActiveType() As ActiveType
        Get
            Return _anyActiveType
        End Get
        Set(ByVal value As ActiveType)
            _anyActiveType = value
            OnPropertyChanged(AnyActiveTypePropertyChangedArgs)
            _wasModified = True
        End Set
    End Property

    ''' <summary>
    ''' Group is a reference that Clone copies as is, so a clone and its source share one Group
    ''' object. Dispose drops it.
    ''' </summary>
    Public Property Group() As Group
        Get
            Return _group
        End Get
        Set(ByVal value As Group)
            _group = value
            OnPropertyChanged(GroupPropertyChangedArgs)
            _wasModified = True
        End Set
    End Property

    Public Property VisitType() As VisitStatus?
        Get
            Return _visitType
        End Get
        Set(ByVal value As VisitStatus?)
            _visitType = value
            OnPropertyChanged(VisitTypePropertyChangedArgs)
            _wasModified = True
        End Set
    End Property

    Public Property TodaysVisitsOnly() As Boolean
        Get
            Return _todaysVisitsOnly
        End Get
        Set(ByVal value As Boolean)
            _todaysVisitsOnly = value
            OnPropertyChanged(TodaysVisitsOnlyPropertyChangedArgs)
            _wasModified = True
        End Set
    End Property

    Public Property SortOn() As String
        Get
            Return _sortOn
        End Get
        Set(ByVal value As String)
            ' Any value other than the three accepted names becomes "Surname". For example,
            ' "Name", "" or Nothing all store "Surname", while "Type" is kept. The comparison is
            ' case-sensitive, so "surname" also falls back to "Surname".
            If value <> "GivenName" And value <> "Surname" And value <> "Type" Then
                value = "Surname"
            End If
            _sortOn = value
            OnPropertyChanged(SortOnPropertyChangedArgs)
            _wasModified = True
        End Set
    End Property

    Public Property SortDirection() As String
        Get
            Return _sortDirection
        End Get
        Set(ByVal value As String)
            ' Calling ToUpper on a Nothing value throws NullReferenceException before anything is
            ' stored. Otherwise "desc" is stored as "DESC", and anything that is not ASC or DESC
            ' after upper-casing, such as "down", becomes "ASC".
            value = value.ToUpper
            If value <> "ASC" And value <> "DESC" Then
                value = "ASC"
            End If
            _sortDirection = value
            OnPropertyChanged(SortDirectionPropertyChangedArgs)
            _wasModified = True
        End Set
    End Property

    ''' <summary>
    ''' Raises a notification but does not set the modified flag. Clone shares the same Site object,
    ''' and ClearSearchCriteria leaves this property as it is.
    ''' </summary>
    Public Property WorkingSite() As Site
        Get
            Return _workingSite
        End Get
        Set(ByVal value As Site)
            _workingSite = value
            OnPropertyChanged(WorkingSitePropertyChangedArgs)
        End Set
    End Property

    Public Property NoSite() As Boolean
        Get
            Return _noSite
        End Get
        Set(ByVal value As Boolean)
            _noSite = value
        End Set
    End Property

    Public Property IncludeDeletedPeople() As Boolean
        Get
            Return _includeDeletedPeople
        End Get
        Set(ByVal value As Boolean)
            _includeDeletedPeople = value
            ' Keeps the rule that "only deleted" implies "include deleted". Turning this property
            ' off also turns IncludeOnlyDeletedPeople off. The nested setter then finds
            ' _includeDeletedPeople already False and so does not call back, which ends the
            ' recursion.
            If _includeDeletedPeople = False And _includeOnlyDeletedPeople = True Then
                IncludeOnlyDeletedPeople = False
            End If
            OnPropertyChanged(IncludeDeletedPeoplePropertyChangedArgs)
        End Set
    End Property

    Public Property IncludeOnlyDeletedPeople() As Boolean
        Get
            Return _includeOnlyDeletedPeople
        End Get
        Set(ByVal value As Boolean)
            _includeOnlyDeletedPeople = value
            ' Trace: with both flags False, setting this property to True stores True and then
            ' sets IncludeDeletedPeople to True. That setter's check fails, so it just notifies,
            ' and then this notification follows. Neither setter touches the modified flag, and
            ' ClearSearchCriteria resets neither flag.
            If _includeOnlyDeletedPeople = True And _includeDeletedPeople = False Then
                IncludeDeletedPeople = True
            End If
            OnPropertyChanged(IncludeOnlyDeletedPeoplePropertyChangedArgs)
        End Set
    End Property

    <DataMember(Name:="PersonIDs")> _
    Public Property Person_IDs() As List(Of Guid)
        Get
            If (_person_IDs Is Nothing) Then
                _person_IDs = New List(Of Guid)
            End If
            Return _person_IDs
        End Get
        Set(ByVal value As List(Of Guid))
            _person_IDs = value
            OnPropertyChanged(Person_IDsPropertyChangedArgs)
        End Set
    End Property

    Public Property SelectedDates() As Boolean
        Get
            Return _selectedDates
        End Get
        Set(ByVal value As Boolean)
            _selectedDates = value
            OnPropertyChanged(SelectedDatesPropertyChangedArgs)
        End Set
    End Property

    Public Property StartDate() As Date
        Get
            Return _startDate
        End Get
        Set(ByVal value As Date)
            _startDate = value
            OnPropertyChanged(StartDatePropertyChangedArgs)
        End Set
    End Property

    Public Property EndDate() As Date
        Get
            Return _endDate
        End Get
        Set(ByVal value As Date)
            _endDate = value
            OnPropertyChanged(EndDatePropertyChangedArgs)
        End Set
    End Property

    Public Property ExpiryStartDate() As Date?
        Get
            Return _expiryStartDate
        End Get
        Set(ByVal value As Date?)
            _expiryStartDate = value
            OnPropertyChanged(ExpiryStartDatePropertyChangedArgs)
        End Set
    End Property

    Public Property ExpiryEndDate() As Date?
        Get
            Return _expiryEndDate
        End Get
        Set(ByVal value As Date?)
            _expiryEndDate = value
            OnPropertyChanged(ExpiryEndDatePropertyChangedArgs)
        End Set
    End Property

    Public Property CustomPersonIdentifier() As String
        Get
            Return _customPersonIdentifier
        End Get
        Set(ByVal value As String)
            ' An empty or Nothing value is always accepted. A non-empty value throws
            ' ArgumentException unless the application has custom person identifiers enabled, and
            ' nothing is stored when it throws.
            If Not String.IsNullOrEmpty(value) AndAlso Not ApplicationSettings.AppSettings.CustomPersonIdentifier.IsEnabled Then Throw New ArgumentException("You must configure your application to use custom person identifiers before you can search for people using this criteria.")

            _customPersonIdentifier = value

            OnPropertyChanged(CustomPersonIdentifierPropertyChangedArgs)
        End Set
    End Property

    Public Property ExactMatchCustomPersonIdentifier() As Boolean
        Get
            Return _exactMatchCustomPersonIdentifier
        End Get
        Set(ByVal value As Boolean)
            ' Throws only when the value actually changes while the feature is disabled. Assigning
            ' the current value again is always accepted. This setter raises no notification.
            If (Not _exactMatchCustomPersonIdentifier = value) AndAlso Not ApplicationSettings.AppSettings.CustomPersonIdentifier.IsEnabled Then Throw New ArgumentException("You must configure your application to use custom person identifiers before you can search for people using this criteria.")

            _exactMatchCustomPersonIdentifier = value
        End Set
    End Property

    Public Property LastUpdatedStartDate() As Date?
        Get
            ' The setter stores the result of Utils.ConvertDateToUTCDate and the getter returns
            ' the result of Utils.ConvertDateFromUTCDate. Nothing passes through both unchanged.
            ' The two LastUpdated properties and the Assigned and Removed pairs all follow this
            ' pattern, and none of them sets the modified flag.
            Return If(_lastUpdatedStartDate.HasValue, Utils.ConvertDateFromUTCDate(_lastUpdatedStartDate.Value), _lastUpdatedStartDate)
        End Get
        Set(ByVal value As Date?)
            _lastUpdatedStartDate = If(value.HasValue, Utils.ConvertDateToUTCDate(value.Value), value)

            OnPropertyChanged(LastUpdatedStartDatePropertyChangedArgs)
        End Set
    End Property

    Public Property LastUpdatedEndDate() As Date?
        Get
            Return If(_lastUpdatedEndDate.HasValue, Utils.ConvertDateFromUTCDate(_lastUpdatedEndDate.Value), _lastUpdatedEndDate)
        End Get
        Set(ByVal value As Date?)
            _lastUpdatedEndDate = If(value.HasValue, Utils.ConvertDateToUTCDate(value.Value), value)

            OnPropertyChanged(LastUpdatedEndDatePropertyChangedArgs)
        End Set
    End Property

    Public Property AssignedStartDate() As DateTime?
        Get
            Return If(_assignedStartDate.HasValue, Utils.ConvertDateFromUTCDate(_assignedStartDate.Value), _assignedStartDate)
        End Get
        Set(ByVal value As DateTime?)
            _assignedStartDate = If(value.HasValue, Utils.ConvertDateToUTCDate(value.Value), value)
            OnPropertyChanged(AssignedStartDatePropertyChangedArgs)
        End Set
    End Property

    Public Property AssignedEndDate() As DateTime?
        Get
            Return If(_assignedEndDate.HasValue, Utils.ConvertDateFromUTCDate(_assignedEndDate.Value), _assignedEndDate)
        End Get
        Set(ByVal value As DateTime?)
            _assignedEndDate = If(value.HasValue, Utils.ConvertDateToUTCDate(value.Value), value)
            OnPropertyChanged(AssignedEndDatePropertyChangedArgs)
        End Set
    End Property

    Public Property RemovedStartDate() As DateTime?
        Get
            Return If(_removedStartDate.HasValue, Utils.ConvertDateFromUTCDate(_removedStartDate.Value), _removedStartDate)
        End Get
        Set(ByVal value As DateTime?)
            _removedStartDate = If(value.HasValue, Utils.ConvertDateToUTCDate(value.Value), value)
            OnPropertyChanged(RemovedStartDatePropertyChangedArgs)
        End Set
    End Property

    Public Property RemovedEndDate() As DateTime?
        Get
            Return If(_removedEndDate.HasValue, Utils.ConvertDateFromUTCDate(_removedEndDate.Value), _removedEndDate)
        End Get
        Set(ByVal value As DateTime?)
            _removedEndDate = If(value.HasValue, Utils.ConvertDateToUTCDate(value.Value), value)
            OnPropertyChanged(RemovedEndDatePropertyChangedArgs)
        End Set
    End Property


    Public Property SearchPeopleOnly() As Boolean
        Get
            Return _searchPeopleOnly
        End Get
        Set(ByVal value As Boolean)
            _searchPeopleOnly = value
            OnPropertyChanged(SearchPeopleOnlyPropertyChangedArgs)
            _wasModified = True
        End Set
    End Property

    Public Property PeopleWithoutCredentials() As Boolean
        Get
            Return _peopleWithoutCredentials
        End Get
        Set(ByVal value As Boolean)
            _peopleWithoutCredentials = value
            OnPropertyChanged(PeopleWithoutCredentialsPropertyChangedArgs)
            _wasModified = True
        End Set
    End Property

    ''' <summary>
    ''' Public and writable, so a caller can mark the criteria as clean or dirty directly. The reset
    ''' methods and Clone also write the field directly.
    ''' </summary>
    Public Property WasModified() As Boolean
        Get
            Return _wasModified
        End Get
        Set(ByVal value As Boolean)
            _wasModified = value
        End Set
    End Property

#End Region

#Region "Constructor"

    Public Sub New()
        Me.New(False)
    End Sub

    ''' <summary>
    ''' Throws SecurityException before setting any state when the current principal is missing or
    ''' is not a ValvivioPrincipal. This also applies to every Clone, because Clone builds its copy
    ''' through this constructor.
    ''' </summary>
    Public Sub New(ByVal bypassDefaultCriteria As Boolean)
        'Check permission
        If Thread.CurrentPrincipal Is Nothing OrElse Not (TypeOf Thread.CurrentPrincipal Is ValvivioPrincipal) Then Throw New SecurityException()

        'Set Default Values
        _sortOn = "Surname"
        ' These defaults are written to fields rather than through setters, so no notification
        ' fires and the modified flag stays False. Assigning Nothing to _personTypeID stores
        ' Guid.Empty.
        _anyActiveType = ActiveType.All
        _sortDirection = "ASC"
        _personType = Nothing
        _personTypeID = Nothing
        _searchPeopleOnly = False

        ' Passing True skips the user's saved defaults; Clone relies on this. Otherwise the
        ' defaults are applied without a prior clear, on top of the values set just above.
        If Not bypassDefaultCriteria Then SetToDefaultCriteria(False)
    End Sub

#End Region

#Region "Public Methods"

    ''' <summary>
    ''' Considers only the name, card number, group name, optional field, custom identifier, site
    ''' name and the eight nullable date fields. Criteria holding only a Surname, a PIN, site IDs,
    ''' person IDs, a PersonType or a VisitType still report True.
    ''' </summary>
    Public Function IsEmpty() As Boolean
        Return (String.IsNullOrEmpty(_name) AndAlso _
       String.IsNullOrEmpty(_cardNumber) AndAlso _
       String.IsNullOrEmpty(_groupName) AndAlso _
       String.IsNullOrEmpty(_optionalField) AndAlso _
       String.IsNullOrEmpty(_customPersonIdentifier) AndAlso _
       Not _lastUpdatedStartDate.HasValue AndAlso _
       Not _lastUpdatedEndDate.HasValue AndAlso _
       Not _assignedStartDate.HasValue AndAlso _
       Not _assignedEndDate.HasValue AndAlso _
       Not _removedStartDate.HasValue AndAlso _
       Not _removedEndDate.HasValue AndAlso _
       Not _expiryStartDate.HasValue AndAlso _
       Not _expiryEndDate.HasValue AndAlso _
       String.IsNullOrEmpty(_siteName))
    End Function


    ''' <summary>
    ''' The public form clears every filter before applying the saved defaults, whereas the
    ''' constructor's call does not clear.
    ''' </summary>
    Public Sub SetToDefaultCriteria()
        SetToDefaultCriteria(True)
    End Sub

    ''' <summary>
    ''' Each saved entry is routed through the matching public setter, so notifications fire and the
    ''' modified flag goes True. The flag is set back to False once all defaults are applied.
    ''' Unknown field names are ignored.
    ''' </summary>
    Private Sub SetToDefaultCriteria(ByVal clearSearchCriteriaFirst As Boolean)
        ' Clearing runs before the principal check, so a SecurityException from that check leaves
        ' the criteria already cleared.
        If clearSearchCriteriaFirst Then Me.ClearSearchCriteria()
        'Check permission
        If Thread.CurrentPrincipal Is Nothing OrElse Not (TypeOf Thread.CurrentPrincipal Is ValvivioPrincipal) Then Throw New SecurityException()
        'Set defaults
        With CType(Thread.CurrentPrincipal, ValvivioPrincipal)
            If Not .Preferences.DefaultSearchCriteria Is Nothing Then
                ' Entries are applied in stored order. If the same field appears twice, the later
                ' value wins. An exception from any entry stops the loop, and every entry after it
                ' is skipped.
                For Each criterion As SearchCriterion In .Preferences.DefaultSearchCriteria
                    Select Case criterion.SearchField
                        Case "GroupName"
                            Me.GroupName = criterion.SearchValue
                        Case "OptionalField"
                            Me.OptionalField = criterion.SearchValue
                        Case "PersonType"
                            ' The saved value must be a GUID string or empty. An empty value
                            ' leaves PersonType as Nothing. A badly formed value makes the Guid
                            ' constructor throw FormatException, and the remaining defaults are
                            ' not applied. An ID not found in
                            ' ApplicationSettings.PersonTypes leaves PersonType as Nothing.
                            If String.IsNullOrEmpty(criterion.SearchValue) Then
                                Me.PersonType = Nothing
                            Else
                                Dim PersonTypeID As New Guid(criterion.SearchValue)
                                Me.PersonType = ApplicationSettings.PersonTypes.FirstOrDefault(Function(x As PersonType) Object.Equals(x.ID, PersonTypeID))
                            End If
                        Case "VisitType"
                            ' Matches the names SetAsUserPreferences writes through
                            ' VisitType.ToString. For example, "Departed" becomes
                            ' VisitStatus.Departed, while the empty string saved for an unset
                            ' VisitType, or any unrecognised text, becomes Nothing.
                            Select Case criterion.SearchValue
                                Case "Arrived"
                                    Me.VisitType = VisitStatus.Arrived
                                Case "Cancelled"
                                    Me.VisitType = VisitStatus.Cancelled
                                Case "DelayedArrival"
                                    Me.VisitType = VisitStatus.DelayedArrival
                                Case "Departed"
                                    Me.VisitType = VisitStatus.Departed
                                Case "Expected"
                                    Me.VisitType = VisitStatus.Expected
                                Case Else
                                    Me.VisitType = Nothing
                            End Select
                        Case "CardNumber"
                            Me.CardNumber = criterion.SearchValue
                        Case "PINNumber"
                            ' Goes through the PIN setter's licence and role checks, so a saved
                            ' PIN is applied only when those checks pass.
                            Me.PINNumber = criterion.SearchValue
                        Case "SiteName"
                            Me.SiteName = criterion.SearchValue
                        Case "AnyActiveType"
                            ' "All", as saved from ActiveType.All.ToString, reaches Case Else and
                            ' so also yields ActiveType.All.
                            Select Case criterion.SearchValue
                                Case "ActiveOnly"
                                    Me.AnyActiveType = ActiveType.ActiveOnly
                                Case "InactiveOnly"
                                    Me.AnyActiveType = ActiveType.InactiveOnly
                                Case Else
                                    Me.AnyActiveType = ActiveType.All
                            End Select
                        Case "TodaysVisitsOnly"
                            ' Compared without regard to case. The "True" that
                            ' SetAsUserPreferences writes therefore loads as True, and any other
                            ' text loads as False.
                            Me.TodaysVisitsOnly = String.Compare(criterion.SearchValue, "true", True) = 0
                        Case "SortOn"
                            Me.SortOn = criterion.SearchValue
                        Case "SortDirection"
                            Me.SortDirection = criterion.SearchValue
                        Case "LastUpdatedStartDate"
                            ' CDate throws InvalidCastException for an empty or unparsable string,
                            ' which stops the remaining defaults from being applied. A parsed
                            ' value is then converted by the setter like any other date.
                            Me.LastUpdatedStartDate = CDate(criterion.SearchValue)
                        Case "LastUpdatedEndDate"
                            Me.LastUpdatedEndDate = CDate(criterion.SearchValue)
                        Case "SearchPeopleOnly"
                            ' The saved value is ignored: these two entries always reset their
                            ' flag to False.
                            Me.SearchPeopleOnly = False
                        Case "PeopleWithoutCredentials"
                            Me.PeopleWithoutCredentials = False
                    End Select
                Next
            End If

            'Check if person is visitor user
            If .IsInRole("ViewVisitorsOnly") Then
                ' For visitor-only users, the saved default is narrowed: AnyVisitorPersonType is
                ' set, and a saved PersonType whose IsVisitor is False is removed. A visitor
                ' PersonType or Nothing is kept.
                Me.AnyVisitorPersonType = True
                If Not Me._personType Is Nothing Then
                    If Me._personType.IsVisitor = False Then
                        Me.PersonType = Nothing
                    End If
                End If
            End If
        End With

        'Reset flag
        _wasModified = False

    End Sub

    ''' <summary>
    ''' Goes through the setters, so every affected property notifies, and then the modified flag is
    ''' reset. IncludeDeletedPeople, IncludeOnlyDeletedPeople, WorkingSite, Group,
    ''' AnyEmployeePersonType, AnyVisitorPersonType and ReturnOnlyIDs are not touched and keep their
    ''' current values.
    ''' </summary>
    Public Sub ClearSearchCriteria()
        Me.Name = String.Empty
        Me.Surname = String.Empty
        Me.GivenName = String.Empty
        Me.MiddleName = String.Empty
        Me.CardNumber = String.Empty
        ' Goes through the guarded PIN setter, so the stored PIN is cleared only under the same
        ' licence and role conditions as any other assignment.
        Me.PINNumber = String.Empty
        Me.GroupName = String.Empty
        Me.OptionalField = String.Empty
        ' The lists are emptied in place rather than replaced.
        If _siteIDs IsNot Nothing Then _siteIDs.Clear()
        Me.SiteName = String.Empty
        Me.PersonType = Nothing
        ' The PersonType setter has already raised this notification, so listeners receive it
        ' twice. The same happens for PersonTypeID on the next two lines.
        Me.OnPropertyChanged(PersonTypePropertyChangedArgs)
        Me.PersonTypeID = Nothing
        Me.OnPropertyChanged(PersonTypeIDPropertyChangedArgs)
        Me.AnyActiveType = ActiveType.All
        Me.NoSite = False
        If _person_IDs IsNot Nothing Then _person_IDs.Clear()
        Me.SelectedDates = False
        ' Both values come from the local clock at the moment of the call. For example, a call on
        ' 31 August gives a StartDate of 28 or 29 February, because AddMonths clamps the day to
        ' the target month's length.
        Me.StartDate = Now.AddMonths(-6)
        Me.EndDate = Now()
        Me.ExpiryStartDate = Nothing
        Me.ExpiryEndDate = Nothing
        Me.TodaysVisitsOnly = False
        Me.SortOn = "Surname"
        Me.SortDirection = "ASC"
        Me.AnyActiveType = ActiveType.All
        Me.VisitType = Nothing
        Me.LastUpdatedStartDate = Nothing
        Me.LastUpdatedEndDate = Nothing
        Me.AssignedStartDate = Nothing
        Me.AssignedEndDate = Nothing
        Me.RemovedStartDate = Nothing
        Me.RemovedEndDate = Nothing
        Me.SearchPeopleOnly = False
        Me.PeopleWithoutCredentials = False
        ' If a setter refuses, for example ExactMatchCustomPersonIdentifier changing from True
        ' while the feature is disabled, the catch writes the field directly so that clearing
        ' still completes.
        Try : Me.CustomPersonIdentifier = String.Empty : Catch ex As Exception : _customPersonIdentifier = String.Empty : End Try
        Try : Me.ExactMatchCustomPersonIdentifier = False : Catch ex As Exception : _exactMatchCustomPersonIdentifier = False : End Try
        'Reset flag
        _wasModified = False
    End Sub

    ''' <summary>
    ''' Copies backing fields directly, so no notifications fire, the PIN checks are skipped and
    ''' stored UTC dates are not converted a second time. The lists are copied, but PersonType,
    ''' Group and WorkingSite references are shared with the source.
    ''' </summary>
    Public Function Clone() As Object Implements ICloneable.Clone
        ' Passing True stops the copy from loading the user's defaults, which it would only
        ' overwrite.
        Dim criteria As New PersonSearchCriteria(True)
        criteria._name = _name
        criteria._surname = _surname
        criteria._givenName = _givenName
        criteria._middleName = _middleName
        criteria._cardNumber = _cardNumber
        criteria._pinNumber = _pinNumber
        criteria._groupName = _groupName
        criteria._optionalField = _optionalField
        ' The list is copied, so this object and the clone each hold their own site-ID
        ' list. Clear or Dispose on one leaves the other's IDs in place. The same holds for
        ' Person_IDs.
        criteria._siteIDs = If(_siteIDs IsNot Nothing, New List(Of Guid)(_siteIDs), Nothing)
        criteria._siteName = _siteName
        criteria._personType = _personType
        criteria._personTypeID = _personTypeID
        criteria._anyActiveType = _anyActiveType
        criteria._group = _group
        criteria._visitType = _visitType
        criteria._todaysVisitsOnly = _todaysVisitsOnly
        criteria._sortOn = _sortOn
        criteria._workingSite = _workingSite
        criteria._noSite = _noSite
        criteria._includeDeletedPeople = _includeDeletedPeople
        criteria._includeOnlyDeletedPeople = _includeOnlyDeletedPeople
        criteria._anyEmployeePersonType = _anyEmployeePersonType
        criteria._anyVisitorPersonType = _anyVisitorPersonType
        criteria._person_IDs = If(_person_IDs IsNot Nothing, New List(Of Guid)(_person_IDs), Nothing)
        criteria._selectedDates = _selectedDates
        criteria._startDate = _startDate
        criteria._endDate = _endDate
        criteria._expiryStartDate = _expiryStartDate
        criteria._expiryEndDate = _expiryEndDate
        ' The copy always starts as modified, even when the source's WasModified is False.
        criteria._wasModified = True
        criteria._sortDirection = _sortDirection
        criteria._lastUpdatedStartDate = _lastUpdatedStartDate
        criteria._lastUpdatedEndDate = _lastUpdatedEndDate
        criteria._assignedStartDate = _assignedStartDate
        criteria._assignedEndDate = _assignedEndDate
        criteria._removedStartDate = _removedStartDate
        criteria._removedEndDate = _removedEndDate
        criteria._searchPeopleOnly = _searchPeopleOnly
        criteria._peopleWithoutCredentials = _peopleWithoutCredentials
        ' These two go through their setters. If the feature is disabled and a setter throws, the
        ' copy keeps its constructor default: Nothing for the identifier and False for the
        ' exact-match flag.
        Try : criteria.CustomPersonIdentifier = _customPersonIdentifier : Catch ex As Exception : End Try
        Try : criteria.ExactMatchCustomPersonIdentifier = _exactMatchCustomPersonIdentifier : Catch ex As Exception : End Try

        Return criteria
    End Function

    ''' <summary>
    ''' CType throws InvalidCastException if the principal is not a ValvivioPrincipal. Ten fields
    ''' are saved, in the text forms SetToDefaultCriteria parses. PIN, the LastUpdated dates,
    ''' SearchPeopleOnly and PeopleWithoutCredentials are recognised on load but are not written
    ''' here.
    ''' </summary>
    Public Sub SetAsUserPreferences()
        With CType(Threading.Thread.CurrentPrincipal, ValvivioPrincipal).Preferences
            .DefaultSearchCriteria.AddOrUpdate("GroupName", Me.GroupName)
            .DefaultSearchCriteria.AddOrUpdate("OptionalField", Me.OptionalField)
            ' Saves only the type's ID. On load, the ID is looked up again in
            ' ApplicationSettings.PersonTypes, so an ID no longer listed there loads as Nothing.
            .DefaultSearchCriteria.AddOrUpdate("PersonType", If(Me.PersonType IsNot Nothing, Me.PersonType.ID.ToString(), String.Empty))
            ' A nullable with no value gives an empty string from ToString, and that empty string
            ' loads back as Nothing.
            .DefaultSearchCriteria.AddOrUpdate("VisitType", Me.VisitType.ToString)
            .DefaultSearchCriteria.AddOrUpdate("CardNumber", Me.CardNumber)
            .DefaultSearchCriteria.AddOrUpdate("SiteName", Me.SiteName)
            .DefaultSearchCriteria.AddOrUpdate("AnyActiveType", Me.AnyActiveType.ToString)
            .DefaultSearchCriteria.AddOrUpdate("TodaysVisitsOnly", Me.TodaysVisitsOnly.ToString)
            .DefaultSearchCriteria.AddOrUpdate("SortOn", Me.SortOn)
            .DefaultSearchCriteria.AddOrUpdate("SortDirection", Me.SortDirection)
        End With
        'Reset flag
        _wasModified = False
    End Sub

#End Region

#Region "IPropertyChanged implementation"

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' Does not raise the event inline. It passes a closure over Me and e to
    ''' MTDispatchHelper.BeginInvoke, which then raises PropertyChanged. Overrides can change how
    ''' notifications are delivered for every setter at once.
    ''' </summary>
    Protected Overridable Sub OnPropertyChanged(ByVal e As PropertyChangedEventArgs)
        MTDispatchHelper.BeginInvoke(Sub() RaiseEvent PropertyChanged(Me, e))
    End Sub

#End Region

#Region "IDisposable Support"
    ''' <summary>
    ''' Set at the end of Dispose, so a second call skips the cleanup. No property checks this flag,
    ''' and the object stays usable after disposal.
    ''' </summary>
    Private disposedValue As Boolean

    ''' <summary>
    ''' Lists are emptied in place before their references are dropped. The disposed flag is set
    ''' even when disposing is False.
    ''' </summary>
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
                _personType = Nothing
                _personTypeID = Nothing
                ' The site list is emptied in place but kept, so a caller still holding the list
                ' returned by SiteIDs sees it empty. The person-ID list is emptied and then
                ' dropped, so its getter creates a new one.
                If _siteIDs IsNot Nothing Then _siteIDs.Clear()
                If _group IsNot Nothing Then _group = Nothing
                If _workingSite IsNot Nothing Then _workingSite = Nothing
                If _person_IDs IsNot Nothing Then _person_IDs.Clear() : _person_IDs = Nothing
            End If
        End If
        Me.disposedValue = True
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Calls the cleanup with disposing set to True and then SuppressFinalize, following the
        ' standard dispose pattern.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region

End Class
