' Represents one person as a data-bound entity over a single DataRow, and keeps that row, its
' child lists and the database in step. Property setters check the deletion state and validation
' attributes, record the old value in _propertyHistory, write the row and raise change
' notifications. OnPropertyChanged and the child-list handlers turn those notifications into the
' _wasModified, _updateCredentials and _allPersonCredentialsDirty flags. Save validates, then
' writes the row and each role-permitted child list in one database transaction, records a system
' transaction and syncs enrolled Jalvaro sites before it commits. Refresh, CheckForChanges and
' PersonModified compare row versions and re-raise change events while IsRefreshing is set, so
' reloaded data does not count as a local edit.
Imports System.Collections.Specialized
Imports System.ComponentModel
Imports System.ComponentModel.DataAnnotations
Imports System.Data.Common
Imports System.Runtime.Serialization
Imports System.Text
Imports System.Threading

''' <summary>
''' Only members marked DataMember are serialized, in the order given by their Order values.
''' Accessibility is serialized under the contract name "ExtendedEntry". Photos, Visits, Name, SID,
''' ADlink and DefaultPhoto are not part of the contract.
''' </summary>
<DataContract>
Public Class Person
    Inherits UniqueBase

#Region "Custom Events"

    Friend Event NewItemWasAccepted(ByVal sender As Object)
    ''' <summary>
    ''' Raised at the end of RejectChanges while IsNew is true, with this person as the sender.
    ''' </summary>
    Friend Event NewItemWasRejected(ByVal sender As Object)

    ''' <summary>
    ''' Holds the audit transaction that Save builds from _propertyHistory. AcceptChanges,
    ''' RejectChanges and a version-changing Refresh dispose it. A later Save rejects any earlier
    ''' one before it creates a replacement.
    ''' </summary>
    Private _savedSystemTransaction As SystemTransaction = Nothing
    ''' <summary>
    ''' Snapshot of the base OriginalRowVersion, taken at construction, after AcceptChanges and
    ''' after each Refresh. CheckForChanges and PersonModified compare against it to decide whether
    ''' the stored row has moved since it was last seen.
    ''' </summary>
    Private _currentRowVersion As Long = 0

#End Region

#Region "Field Members"

    ''' <summary>
    ''' Set only when the row lives in a table of its own: a row created by CreateDirect or loaded
    ''' by ID. IsDetached and IsInCommonTable are derived from it. It is passed to DAL.Person.Save
    ''' and disposed with the person.
    ''' </summary>
    Private _directTable As DataTable
    ''' <summary>
    ''' Set by the two creating constructors and cleared after a committed Save. IsDeleted relies on
    ''' it to tell a new, not-yet-stored detached row apart from a row that has been removed from
    ''' its table.
    ''' </summary>
    Private _isNew As Boolean
    Private _defaultPhoto As ValvivioImage
    ''' <summary>
    ''' Each event-args instance is built once per type and reused for every notification.
    ''' OnPropertyChanged and other handlers match on these PropertyName strings, so each one must
    ''' stay equal to the property it announces.
    ''' </summary>
    Protected Shared ReadOnly AccessibilityEventArgs As New PropertyChangedEventArgs("Accessibility")
    Protected Shared ReadOnly GivenNameEventArgs As New PropertyChangedEventArgs("GivenName")
    Protected Shared ReadOnly IsActiveEventArgs As New PropertyChangedEventArgs("IsActive")
    Protected Shared ReadOnly MiddleNameEventArgs As New PropertyChangedEventArgs("MiddleName")
    Protected Shared ReadOnly DefaultPhotoEventArgs As New PropertyChangedEventArgs("DefaultPhoto")
    Protected Shared ReadOnly SurnameEventArgs As New PropertyChangedEventArgs("Surname")
    Protected Shared ReadOnly TypeEventArgs As New PropertyChangedEventArgs("Type")
    Protected Shared ReadOnly CommentEventArgs As New PropertyChangedEventArgs("Comment")
    Protected Shared ReadOnly EmailEventArgs As New PropertyChangedEventArgs("Email")
    Protected Shared ReadOnly NameEventArgs As New PropertyChangedEventArgs("Name")
    Protected Shared ReadOnly SIDEventArgs As New PropertyChangedEventArgs("SID")
    Protected Shared ReadOnly ADlinkEventArgs As New PropertyChangedEventArgs("ADlink")
    Protected Shared ReadOnly IsDeletedEventArgs As New PropertyChangedEventArgs("IsDeleted")
    Protected Shared ReadOnly CustomUniqueIdentifierEventArgs As New PropertyChangedEventArgs("CustomUniqueIdentifier")

    ''' <summary>
    ''' Cache of the resolved PersonType. Whenever the row may have changed (RejectChanges,
    ''' CheckForChanges, PersonModified), it is reset to Nothing so that the next read of Type looks
    ''' it up again by PersonType_ID.
    ''' </summary>
    Private _type As PersonType
    Private _visits As VisitList
    Private _commonFields As PersonOptionalFieldList
    Private _credentials As CredentialList
    Private _enrolledSites As PersonSettingsBySiteList
    Private _siteFields As PersonOptionalFieldList
    Private _photos As ValvivioImageList

    ''' <summary>
    ''' Set by property changes and by child-list events outside a refresh. Save reads it through
    ''' WasModified to mark an Unchanged row as Modified, so the row is written even when only child
    ''' lists changed.
    ''' </summary>
    Protected Friend _wasModified As Boolean
    ''' <summary>
    ''' Latched to True by ModifiedRowDeletedID or by the RowWasDeletedInDatabase getter. Only
    ''' AcceptChanges clears it.
    ''' </summary>
    Private _rowWasDeletedInDatabase As Boolean
    ''' <summary>
    ''' Set by OnPropertyChanged when Accessibility, GivenName, Surname or IsActive change. Save
    ''' passes it to _credentials.Save and, for a direct save of a modified row, uses it to trigger
    ''' UpdateAllPersonCredentialPackages.
    ''' </summary>
    Private _updateCredentials As Boolean
    ''' <summary>
    ''' Set when IsActive or Type change, or when the Type setter sees a different EPlex person
    ''' type. It makes Save mark every EPlex group of the person's credentials dirty, instead of
    ''' only the groups of modified credentials.
    ''' </summary>
    Private _allPersonCredentialsDirty As Boolean

#End Region

#Region "Event members"

    ''' <summary>
    ''' Raised by CredentialAddedToSite after a credential's site has caused the person to be
    ''' enrolled automatically in that site.
    ''' </summary>
    Public Event EnrolledByCredentialInSiteEvent(person As Person, site As Site)

#End Region

#Region "Properties"

    ''' <summary>
    ''' True when the row belongs to the shared person table, that is, when there is no
    ''' _directTable. It is always the opposite of IsDetached.
    ''' </summary>
    Friend ReadOnly Property IsInCommonTable As Boolean
        Get
            Return _directTable Is Nothing
        End Get
    End Property

    ''' <summary>
    ''' Once True, this stays True until AcceptChanges. The Deleted column is read only when the row
    ''' is neither Detached nor Deleted, because AndAlso evaluates the column read last and a
    ''' deleted row's current values cannot be read.
    ''' </summary>
    Protected ReadOnly Property RowWasDeletedInDatabase As Boolean
        Get
            If Not _rowWasDeletedInDatabase Then
                If Not _row.RowState = DataRowState.Detached And Not _row.RowState = DataRowState.Deleted AndAlso CBool(_row!Deleted) Then
                    _rowWasDeletedInDatabase = True
                End If
            End If
            Return _rowWasDeletedInDatabase
        End Get
    End Property

    Public ReadOnly Property IsDetached As Boolean
        Get
            Return _directTable IsNot Nothing
        End Get
    End Property

    ''' <summary>
    ''' Required, and serialized as "ExtendedEntry". The setter follows the order most setters use:
    ''' refuse on IsDeleted, validate, record the old value, write the row, then notify.
    ''' OnPropertyChanged then also sets _updateCredentials for this property.
    ''' </summary>
    <Required(ErrorMessageResourceName:="RequiredAccessibility", ErrorMessageResourceType:=GetType(My.Resources.DataValidation))>
    <DataMember(Order:=6, Name:="ExtendedEntry")>
    Public Property Accessibility As Boolean
        Get
            Return CBool(_row!Accessibility)
        End Get
        Set(value As Boolean)
            If IsDeleted Then Throw New InvalidOperationException("You cannot edit a deleted person.")
            Validator.ValidateProperty(value, AccessibilityValidationContext)
            ' The old value is read through the getter before the row is written, so the history
            ' entry holds the value being replaced.
            _propertyHistory.Add("Accessibility", Accessibility, Me, False, "", True, Nothing)
            _row!Accessibility = CBool(value)
            OnPropertyChanged(AccessibilityEventArgs)
        End Set
    End Property
    ''' <summary>
    ''' Built once per instance with MemberName set, so Validator.ValidateProperty finds the
    ''' validation attributes declared on the Accessibility property.
    ''' </summary>
    Private AccessibilityValidationContext = New ValidationContext(Me, Nothing, Nothing) With {.MemberName = "Accessibility"}

    ''' <summary>
    ''' The getter resolves in this order: the cached _defaultPhoto, then Photos.DefaultImage if the
    ''' photo list exists, then a database lookup by ID. A Nothing result is not cached, so later
    ''' reads repeat the lookup.
    ''' </summary>
    Public Property DefaultPhoto As ValvivioImage
        Get
            If _defaultPhoto Is Nothing Then
                If _photos Is Nothing Then
                    If IsDetached Then
                        ' A detached person looks up its image in its own DataSet with the
                        ' "ValvivioImage" and "ImageLookup" tables. The DataSet is created on
                        ' first use, reused afterwards and disposed in Dispose. Persons in the
                        ' shared table pass Nothing instead.
                        If _detachedDefaultImageTables Is Nothing Then
                            _detachedDefaultImageTables = New DataSet
                            _detachedDefaultImageTables.Tables.Add("ValvivioImage")
                            _detachedDefaultImageTables.Tables.Add("ImageLookup")
                        End If
                        _defaultPhoto = DAL.JoinImageLookup.GetImage(ID, _detachedDefaultImageTables)
                    Else
                        _defaultPhoto = DAL.JoinImageLookup.GetImage(ID, Nothing)
                    End If
                Else
                    _defaultPhoto = Photos.DefaultImage
                End If
            End If
            Return _defaultPhoto
        End Get
        Set(value As ValvivioImage)
            If IsDeleted Then Throw New InvalidOperationException("You cannot edit a deleted person.")
            ' Without Edit-People, the photo list decides whether this change is allowed. It
            ' receives the new image's ID, or Guid.Empty when the photo is being cleared. Reading
            ' Photos here creates the list if it does not exist yet.
            If Not Thread.CurrentPrincipal.IsInRole("Edit-People") Then
                If Not Photos.CheckChangePersonDefaultPhotoWithAddPermissions(If(value Is Nothing, Guid.Empty, value.ID)) Then
                    Throw New ValidationException(String.Format(Utils.GetDataValidationResource("NoPermissionToEdit"), "EditPeople"))
                End If
            End If
            ' Acts only on a real change: different IDs, or exactly one side Nothing. If both are
            ' Nothing, or a different instance carries the same ID, nothing is written, no event
            ' is raised and _wasModified stays as it is.
            If (_defaultPhoto IsNot Nothing AndAlso value IsNot Nothing AndAlso
                Not Object.Equals(_defaultPhoto.ID, value.ID)) OrElse
                (_defaultPhoto Is Nothing AndAlso value IsNot Nothing) OrElse
                (_defaultPhoto IsNot Nothing AndAlso value Is Nothing) Then

                _wasModified = True
                ' _defaultPhoto is assigned before Photos.DefaultImage. If that assignment raises
                ' DefaultImageChanged, PersonDefaultImageHasChanged compares against the new image
                ' rather than the old one.
                _defaultPhoto = value
                Photos.DefaultImage = value
                OnPropertyChanged(DefaultPhotoEventArgs)
            End If
        End Set
    End Property

    ''' <summary>
    ''' Required, at most 50 characters, and the first required member of the data contract. Name is
    ''' built from it, so the setter raises change notifications for both GivenName and Name.
    ''' </summary>
    <Required(ErrorMessageResourceName:="RequiredGivenName", ErrorMessageResourceType:=GetType(My.Resources.DataValidation))>
    <StringLength(50, ErrorMessageResourceName:="LengthGivenName", ErrorMessageResourceType:=GetType(My.Resources.DataValidation))>
    <DataMember(Name:="GivenName", Order:=0, IsRequired:=True)>
    Public Property GivenName As String
        Get
            Return CStr(_row!GivenName)
        End Get
        Set(value As String)
            If IsDeleted Then Throw New InvalidOperationException("You cannot edit a deleted person.")
            ' ValidateProperty throws ValidationException for a failing attribute before anything
            ' is recorded or written. A 51-character name, for example, leaves both the row and
            ' the history untouched.
            Validator.ValidateProperty(value, GivenNameValidationContext)
            _propertyHistory.Add("GivenName", GivenName, Me, False, "", True, Nothing)
            ' The value is not compared with the current one, so assigning the same text still
            ' adds a history entry and raises the change events.
            _row!GivenName = CStr(value)
            OnPropertyChanged(GivenNameEventArgs)
            OnPropertyChanged(NameEventArgs)
        End Set
    End Property
    Private GivenNameValidationContext = New ValidationContext(Me, Nothing, Nothing) With {.MemberName = "GivenName"}

    ''' <summary>
    ''' OnPropertyChanged treats IsActive as affecting credentials in two ways: a change sets both
    ''' _updateCredentials and _allPersonCredentialsDirty. Save also reads IsActive to choose
    ''' between pushing the person to Jalvaro sites and removing them.
    ''' </summary>
    <Required(ErrorMessageResourceName:="RequiredPersonIsActive", ErrorMessageResourceType:=GetType(My.Resources.DataValidation))>
    <DataMember(Name:="IsActive", Order:=5)>
    Public Property IsActive As Boolean
        Get
            Return CBool(_row!IsActive)
        End Get
        Set(value As Boolean)
            If IsDeleted Then Throw New InvalidOperationException("You cannot edit a deleted person.")
            Validator.ValidateProperty(value, IsActiveValidationContext)
            _propertyHistory.Add("IsActive", IsActive, Me, True, "", True, Nothing)
            _row!IsActive = CBool(value)
            OnPropertyChanged(IsActiveEventArgs)
        End Set
    End Property
    Private IsActiveValidationContext = New ValidationContext(Me, Nothing, Nothing) With {.MemberName = "IsActive"}

    <StringLength(50, ErrorMessageResourceName:="LengthMiddleName", ErrorMessageResourceType:=GetType(My.Resources.DataValidation))>
    <DataMember(Name:="MiddleName", Order:=1, EmitDefaultValue:=False)>
    Public Property MiddleName As String
        Get
            ' ToString is used instead of CStr, so a DBNull middle name reads as an empty string
            ' rather than throwing.
            Return _row!MiddleName.ToString()
        End Get
        Set(value As String)
            If IsDeleted Then Throw New InvalidOperationException("You cannot edit a deleted person.")
            Validator.ValidateProperty(value, MiddleNameValidationContext)
            _propertyHistory.Add("MiddleName", MiddleName, Me, False, "", True, Nothing)
            _row!MiddleName = CStr(value)
            OnPropertyChanged(MiddleNameEventArgs)
            ' Name is raised as well, because the middle name can appear in Name when the
            ' middle-name setting is enabled.
            OnPropertyChanged(NameEventArgs)
        End Set
    End Property
    Private MiddleNameValidationContext = New ValidationContext(Me, Nothing, Nothing) With {.MemberName = "MiddleName"}

    <Required(ErrorMessageResourceName:="RequiredSurname", ErrorMessageResourceType:=GetType(My.Resources.DataValidation))>
    <StringLength(50, ErrorMessageResourceName:="LengthSurname", ErrorMessageResourceType:=GetType(My.Resources.DataValidation))>
    <DataMember(Name:="Surname", Order:=2, IsRequired:=True)>
    Public Property Surname As String
        Get
            ' CStr on a DBNull value would throw. Both creating constructors set Surname to an
            ' empty string, so new rows are never read as DBNull here.
            Return CStr(_row!Surname)
        End Get
        Set(value As String)
            If IsDeleted Then Throw New InvalidOperationException("You cannot edit a deleted person.")
            Validator.ValidateProperty(value, SurnameValidationContext)
            _propertyHistory.Add("Surname", Surname, Me, False, "", True, Nothing)
            _row!Surname = CStr(value)
            OnPropertyChanged(SurnameEventArgs)
            OnPropertyChanged(NameEventArgs)
        End Set
    End Property
    Private SurnameValidationContext = New ValidationContext(Me, Nothing, Nothing) With {.MemberName = "Surname"}

    ''' <summary>
    ''' The getter looks the ID up in ApplicationSettings.PersonTypes. On a miss it refreshes that
    ''' collection once and tries again. It still returns Nothing when the ID is not found, or when
    ''' PersonTypes is Nothing.
    ''' </summary>
    <DataMember(Name:="Type", Order:=4)>
    Public Property Type As PersonType
        Get
            If _type Is Nothing AndAlso ApplicationSettings.PersonTypes IsNot Nothing Then
                _type = ApplicationSettings.PersonTypes.FirstOrDefault(Function(x) Object.Equals(x.ID, _row!PersonType_ID))
                If _type Is Nothing Then
                    ' If the person type is not found in the current collection of personal types, refresh the collection
                    ' to see if we can find the type in there
                    ApplicationSettings.PersonTypes.Refresh(True)
                    _type = ApplicationSettings.PersonTypes.FirstOrDefault(Function(x) Object.Equals(x.ID, _row!PersonType_ID))
                End If
            End If
            Return _type
        End Get
        Set(value As PersonType)
            If IsDeleted Then Throw New InvalidOperationException("You cannot edit a deleted person.")
            ' A principal in the VisitorUser role may only assign person types flagged as visitor
            ' types.
            If Thread.CurrentPrincipal.IsInRole("VisitorUser") AndAlso Not value.IsVisitor Then Throw New ValidationException(Utils.GetDataValidationResource("MustBeVisitorType"))
            ' Any change of EPlex person type marks all credentials dirty. Differing types can
            ' never both be NotUsed, so the inner check holds whenever the outer one does.
            ' OnPropertyChanged also sets the same flag for any Type change made outside a
            ' refresh.
            If value.EPlexPersonType <> Me.Type.EPlexPersonType Then
                If value.EPlexPersonType <> Enums.EPlexPersonTypes.NotUsed OrElse Me.Type.EPlexPersonType <> Enums.EPlexPersonTypes.NotUsed Then
                    _allPersonCredentialsDirty = True
                End If
            End If
            ' The history records the old type, because Me.Type is read here before _type and the
            ' PersonType_ID column are overwritten.
            _propertyHistory.Add("Type", Me.Type, Me, False, "", True, Nothing)

            _type = value
            _row!PersonType_ID = value.ID
            OnPropertyChanged(TypeEventArgs)
        End Set
    End Property

    Private _detachedDefaultImageTables As DataSet

    ''' <summary>
    ''' Created on first access, with its change handlers wired so that edits mark the person
    ''' modified. Validate, Save, AcceptChanges and RejectChanges all skip child lists that were
    ''' never created, so unused lists are never loaded or saved.
    ''' </summary>
    <DataMember(Name:="CommonFields", Order:=8, EmitDefaultValue:=False)>
    Public ReadOnly Property CommonFields As PersonOptionalFieldList
        Get
            If _commonFields Is Nothing Then
                _commonFields = New PersonOptionalFieldList(Me)
                AddHandler _commonFields.CollectionChanged, AddressOf ChildCollectionChangedHandler
                AddHandler _commonFields.ChildPropertyChanged, AddressOf ChildItemPropertyChangedHandler
            End If
            Return _commonFields
        End Get
    End Property

    ''' <summary>
    ''' Besides the usual change handlers, the credential list reports credentials added to a site,
    ''' so that CredentialAddedToSite can enrol the person there. It also reports new credentials,
    ''' so that CredentialCollectionHasChanged can trim their sites to the person's enrollments.
    ''' </summary>
    <DataMember(Name:="Credentials", Order:=10, EmitDefaultValue:=False)>
    Public ReadOnly Property Credentials As CredentialList
        Get
            If _credentials Is Nothing Then
                _credentials = New CredentialList(Me)
                AddHandler _credentials.CredentialAddedToSiteEvent, AddressOf CredentialAddedToSite
                AddHandler _credentials.CollectionChanged, AddressOf CredentialCollectionHasChanged
                AddHandler _credentials.ChildCollectionChanged, AddressOf ChildCollectionChangedHandler
                AddHandler _credentials.ChildPropertyChanged, AddressOf ChildItemPropertyChangedHandler
            End If
            Return _credentials
        End Get
    End Property

    ''' <summary>
    ''' Returns a new filtered copy on each call, so adding to or removing from the result does not
    ''' change the person; use EnrollInSite or RemoveFromSite. Only sites that pass
    ''' ValvivioPrincipal.EnrolledSitesFilter are included.
    ''' </summary>
    <DataMember(Name:="EnrolledSites", Order:=9, EmitDefaultValue:=False)>
    Public ReadOnly Property EnrolledSites As IEnumerable(Of PersonSettingsBySite)
        Get
            Dim EnrolledSitesCopy, FilteredSiteEnrollments As List(Of PersonSettingsBySite)
            FilteredSiteEnrollments = Nothing
            SyncLock LoadedEnrolledSites
                EnrolledSitesCopy = Nothing
                Dim attempts As Integer = 0
                ' Copying is tried up to ten times under the lock. Each failure is logged as a
                ' warning. If all ten attempts fail, the property returns Nothing.
                While attempts < 10 And EnrolledSitesCopy Is Nothing
                    Try
                        EnrolledSitesCopy = LoadedEnrolledSites.ToList
                    Catch ex As Exception
                        ErrorManagement.LogWarning("A problem occurred accessing the person's enrolled sites.")
                        attempts += 1
                    End Try
                End While

                If EnrolledSitesCopy IsNot Nothing Then
                    '  If the user isn't permitted to see the site, don't return it in the list so the clients can't
                    '  accidently mess with a site they shouldn't see
                    FilteredSiteEnrollments = EnrolledSitesCopy.Where(Function(x) ValvivioPrincipal.EnrolledSitesFilter(x.Site)).ToList
                End If
            End SyncLock
            Return FilteredSiteEnrollments
        End Get
    End Property


    ''' <summary>
    ''' Unfiltered list of every enrollment, including sites the current principal cannot see.
    ''' Internal checks such as HasSettingsForSite and the credential trimming use this list, not
    ''' EnrolledSites.
    ''' </summary>
    Protected Friend ReadOnly Property LoadedEnrolledSites As PersonSettingsBySiteList
        Get
            If _enrolledSites Is Nothing Then
                _enrolledSites = New PersonSettingsBySiteList(Me)
                AddHandler _enrolledSites.CollectionChanged, AddressOf EnrolledSitesCollectionChangedHandler
                AddHandler _enrolledSites.ChildCollectionChanged, AddressOf ChildCollectionChangedHandler
                AddHandler _enrolledSites.ChildPropertyChanged, AddressOf ChildItemPropertyChangedHandler
            End If
            Return _enrolledSites
        End Get
    End Property

    ''' <summary>
    ''' Sets IsRefreshing only if it was not already set, and clears it only in that case. A call
    ''' made during a larger refresh therefore does not end that refresh early, and the
    ''' EnrolledSites notification does not set _wasModified.
    ''' </summary>
    Friend Sub RefreshSites()
        Dim previouslyRefreshing As Boolean = False
        If IsRefreshing Then
            previouslyRefreshing = True
        Else
            IsRefreshing = True
        End If
        OnPropertyChanged(New PropertyChangedEventArgs(NameOf(EnrolledSites)))
        If _credentials IsNot Nothing Then
            _credentials.RefreshSites()
        End If
        If Not previouslyRefreshing Then
            IsRefreshing = False
        End If
    End Sub

    ''' <summary>
    ''' Besides the collection and item handlers, the photo list reports default-image changes, so
    ''' that _defaultPhoto follows the list's DefaultImage.
    ''' </summary>
    Public ReadOnly Property Photos As ValvivioImageList
        Get
            If _photos Is Nothing Then
                _photos = New ValvivioImageList(Me)
                AddHandler _photos.CollectionChanged, AddressOf PersonPhotosCollectionHasChanged
                AddHandler _photos.ChildPropertyChanged, AddressOf ChildItemPropertyChangedHandler
                AddHandler _photos.DefaultImageChanged, AddressOf PersonDefaultImageHasChanged
            End If
            Return _photos
        End Get
    End Property

    Public ReadOnly Property Visits As VisitList
        Get
            If _visits Is Nothing Then
                _visits = New VisitList(Me)
                AddHandler _visits.ChildCollectionChanged, AddressOf ChildCollectionChangedHandler
                AddHandler _visits.ChildPropertyChanged, AddressOf ChildItemPropertyChangedHandler
            End If
            Return _visits
        End Get
    End Property

    ''' <summary>
    ''' Built from the row on each read. The middle name is included only when the setting is
    ''' enabled and the name is not blank. The custom identifier is prefixed in parentheses when
    ''' enabled and marked for display; for example, Ann, Lee and X7 give "(X7) Ann Lee".
    ''' </summary>
    Public ReadOnly Property Name As String
        Get
            If Not ApplicationSettings.AppSettings.MiddleNameEnabled OrElse String.IsNullOrWhiteSpace(MiddleName) Then
                ' Assigning to Name uses the function-name return variable that Visual Basic gives
                ' property getters. Its final value is the result.
                Name = $"{GivenName} {Surname}"
            Else
                Name = $"{GivenName} {MiddleName} {Surname}"
            End If
            If ApplicationSettings.AppSettings.CustomPersonIdentifier.IsEnabled AndAlso ApplicationSettings.AppSettings.CustomPersonIdentifier.DisplayInObjectName AndAlso
                Not String.IsNullOrEmpty(CustomUniqueIdentifier) Then
                Name = $"({CustomUniqueIdentifier}) {Name}"
            End If
        End Get
    End Property

    ''' <summary>
    ''' Reports only the person's own flag. Child lists affect it only through the handlers that set
    ''' _wasModified.
    ''' </summary>
    Public Overrides ReadOnly Property WasModified As Boolean
        Get
            Return _wasModified
        End Get
    End Property

    <DataMember(Name:="Comment", Order:=7, EmitDefaultValue:=False)>
    Public Property Comment As String
        Get
            ' The column holds UTF-8 bytes, not text. DBNull reads as an empty string.
            If Not IsDBNull(_row!Comment) Then
                Return Encoding.UTF8.GetString(DirectCast(_row!Comment, Byte()))
            End If
            Return String.Empty
        End Get
        Set(value As String)
            If IsDeleted Then Throw New InvalidOperationException("You cannot edit a deleted person.")
            ' Unlike other setters, no validation runs here, and the history entry stores Nothing
            ' in place of the previous comment.
            _propertyHistory.Add("Comment", Nothing, Me, False, "", False, Nothing)
            If Not String.IsNullOrEmpty(value) Then
                ' Empty or Nothing is stored as DBNull, so clearing the comment and never setting
                ' it look the same when read back.
                _row!Comment = Encoding.UTF8.GetBytes(value)
            Else
                _row!Comment = DBNull.Value
            End If
            OnPropertyChanged(CommentEventArgs)
        End Set
    End Property

    ''' <summary>
    ''' At most 255 characters and must match the pattern. The regular-expression attribute must
    ''' match the whole value and accepts Nothing or an empty string. Validation runs on the raw
    ''' value, before blank input is converted to DBNull.
    ''' </summary>
    <StringLength(255, ErrorMessageResourceName:="LengthEmails", ErrorMessageResourceType:=GetType(My.Resources.DataValidation))>
    <DataType(DataType.EmailAddress, ErrorMessageResourceName:="DataTypeEmail", ErrorMessageResourceType:=GetType(My.Resources.DataValidation))>
    <RegularExpression("\w+([-+.']\w+)*@\w+([-.]\w+)*", ErrorMessageResourceName:="DataTypeEmail", ErrorMessageResourceType:=GetType(My.Resources.DataValidation))>
    <DataMember(Name:="Email", Order:=3, EmitDefaultValue:=False)>
    Public Property Email As String
        Get
            Return CStr(If(IsDBNull(_row!Email), String.Empty, _row!Email))
        End Get
        Set(value As String)
            If IsDeleted Then Throw New InvalidOperationException("You cannot edit a deleted person.")
            Validator.ValidateProperty(value, EmailValidationContext)
            _propertyHistory.Add("Email", Me.Email, Me, False, "", True, Nothing)
            If value Is Nothing OrElse String.IsNullOrWhiteSpace(value) Then
                _row!Email = DBNull.Value
            Else
                _row!Email = CStr(value)
            End If
            OnPropertyChanged(EmailEventArgs)
        End Set
    End Property
    Private EmailValidationContext = New ValidationContext(Me, Nothing, Nothing) With {.MemberName = "Email"}

    ''' <summary>
    ''' A Deleted row counts as deleted. So does a detached row that is not new, such as one removed
    ''' from its table after being loaded. Otherwise the stored Deleted column decides.
    ''' </summary>
    Public ReadOnly Property IsDeleted As Boolean
        Get
            If _row.RowState = DataRowState.Deleted OrElse (Not _isNew AndAlso _row.RowState = DataRowState.Detached) Then
                Return True
            Else
                Return DirectCast(_row!Deleted, Boolean)
            End If
        End Get
    End Property

    ''' <summary>
    ''' Assigning Nothing clears the SID and sets ADlink to False. Any other value, including an
    ''' empty string, must not already belong to another person by SIDExists, and sets ADlink to
    ''' True. The ADlink setter adds its own history entry and change event.
    ''' </summary>
    Public Property SID As String
        Get
            Return CStr(If(IsDBNull(_row!SID), Nothing, _row!SID))
        End Get
        Set(value As String)
            If IsDeleted Then Throw New InvalidOperationException("You cannot edit a deleted person.")
            _propertyHistory.Add("SID", Me.SID, Me, False, "", True, Nothing)
            If value Is Nothing Then
                _row!SID = DBNull.Value
                ADlink = False
            Else
                If DAL.ADAgent.SIDExists(CStr(value), ID) Then
                    Throw New ValidationException(Utils.GetDataValidationResource("SIDAlreadyUsed"))
                End If
                _row!SID = CStr(value)
                ADlink = True
            End If
            OnPropertyChanged(SIDEventArgs)
        End Set
    End Property

    Public Property ADlink As Boolean
        Get
            Return CBool(_row!ADLinked)
        End Get
        Set(value As Boolean)
            If IsDeleted Then Throw New InvalidOperationException("You cannot edit a deleted person.")
            _propertyHistory.Add("ADlink", ADlink, Me, False, "", True, Nothing)
            _row!ADLinked = CBool(value)
            OnPropertyChanged(ADlinkEventArgs)
        End Set
    End Property

    ''' <summary>
    ''' At most 255 characters. The setter applies this order: the feature must be enabled,
    ''' attributes must validate, Nothing becomes empty, a required identifier must be present, then
    ''' a uniqueness check against the database. The value is stored trimmed, and blank input is
    ''' stored as DBNull.
    ''' </summary>
    <DataMember(Name:="CustomUniqueIdentifier", Order:=11)>
    <StringLength(255, ErrorMessageResourceName:="LengthCustomUniqueIdentifier", ErrorMessageResourceType:=GetType(My.Resources.DataValidation))>
    Public Property CustomUniqueIdentifier As String
        Get
            Return CStr(If(IsDBNull(_row!CustomID), String.Empty, _row!CustomID))
        End Get
        Set(value As String)
            If Not ApplicationSettings.AppSettings.CustomPersonIdentifier.IsEnabled Then Throw New ArgumentException(Utils.GetResource("CustomUniqueIdentifierNotEnabled"))
            Validator.ValidateProperty(value, CustomUniqueIdentifierValidationContext)
            If value Is Nothing Then value = String.Empty
            If ApplicationSettings.AppSettings.CustomPersonIdentifier.IsRequired AndAlso String.IsNullOrEmpty(value) Then Throw New ArgumentException(Utils.GetResource("CustomUniqueIdentifierRequired"))
            Dim originalText As String = String.Empty
            ' A new row has no Original version, so originalText stays empty and any non-empty
            ' value is checked against the database.
            If _row.HasVersion(DataRowVersion.Original) AndAlso Not IsDBNull(_row("CustomID", DataRowVersion.Original)) Then originalText = CStr(_row("CustomID", DataRowVersion.Original))
            ' The comparison ignores case, so re-entering the stored value in a different case
            ' (for example "abc" over a stored "ABC") skips the database lookup.
            If String.Compare(value.Trim(), originalText, True) <> 0 AndAlso
                DAL.Person.CustomPersonIDExists(value) Then Throw New ArgumentException(Utils.GetResource("CustomUniqueIdentifierAlreadyUsed"))
            _propertyHistory.Add("CustomUniqueIdentifier", Me.CustomUniqueIdentifier, Me, True, "", True, Nothing)
            _row!CustomID = If(Not String.IsNullOrEmpty(value.Trim), value.Trim, DBNull.Value)
            OnPropertyChanged(CustomUniqueIdentifierEventArgs)
            OnPropertyChanged(NameEventArgs)
        End Set
    End Property
    Private CustomUniqueIdentifierValidationContext = New ValidationContext(Me, Nothing, Nothing) With {.MemberName = "CustomUniqueIdentifier"}


    ''' <summary>
    ''' Per-property error lookup that returns an empty string when there is no error. Only
    ''' CustomUniqueIdentifier is checked here; every other name goes to the base class. That check
    ''' may query the database each time it is read, whenever the value differs from the stored
    ''' original.
    ''' </summary>
    Default Public Overrides ReadOnly Property Item(propertyName As String) As String
        Get
            Dim errStr As String = String.Empty
            Select Case propertyName
                Case "CustomUniqueIdentifier"
                    If ApplicationSettings.AppSettings.CustomPersonIdentifier.IsEnabled Then
                        If ApplicationSettings.AppSettings.CustomPersonIdentifier.IsRequired AndAlso String.IsNullOrEmpty(CustomUniqueIdentifier) Then
                            errStr = Utils.GetResource("CustomUniqueIdentifierRequired")
                        End If
                        Dim originalText As String = String.Empty
                        If _row.HasVersion(DataRowVersion.Original) AndAlso Not IsDBNull(_row("CustomID", DataRowVersion.Original)) Then originalText = CStr(_row("CustomID", DataRowVersion.Original))
                        ' If both checks fail, the duplicate message is the one returned, because
                        ' it is assigned last.
                        If String.Compare(CustomUniqueIdentifier, originalText, True) <> 0 AndAlso
                           DAL.Person.CustomPersonIDExists(CustomUniqueIdentifier) Then
                            errStr = Utils.GetResource("CustomUniqueIdentifierAlreadyUsed")
                        End If
                    End If
                Case Else
                    errStr = MyBase.Item(propertyName)
            End Select
            Return errStr
        End Get
    End Property

#End Region

#Region "Constructors"
    ''' <summary>
    ''' Wraps an existing row from the shared table. Both DAL.Person events are subscribed so that
    ''' deletion and modification notices reach this instance. Dispose removes those subscriptions.
    ''' </summary>
    Protected Friend Sub New(ByVal row As DataRow)
        MyBase.New(row)
        AddHandler DAL.Person.ModifiedPersonRemovedID, AddressOf ModifiedRowDeletedID
        AddHandler DAL.Person.PersonModified, AddressOf PersonModified
        _currentRowVersion = OriginalRowVersion
    End Sub

    ''' <summary>
    ''' Creates a new person in a shared-table row and fills every column the getters read with
    ''' CBool or CStr, so that none of them reads DBNull. The default type is PersonTypes entry 1
    ''' for VisitorUser principals and entry 0 for everyone else.
    ''' </summary>
    Protected Friend Sub New()
        MyBase.New(DAL.Person.Create())
        _row!GivenName = String.Empty
        _row!MiddleName = String.Empty
        _row!Surname = String.Empty
        _row!Accessibility = False
        _row!IsActive = True
        _row!PersonType_ID = ApplicationSettings.PersonTypes(If(Thread.CurrentPrincipal.IsInRole("VisitorUser"), 1, 0)).ID
        _row!Deleted = False
        _row!ADLinked = False
        ' All child lists are created up front here, instead of lazily, and are then given the
        ' same handlers the lazy getters would attach.
        _photos = New ValvivioImageList(Me)
        _commonFields = New PersonOptionalFieldList(Me)
        _credentials = New CredentialList(Me)

        _enrolledSites = New PersonSettingsBySiteList(Me)
        ' This direct cast throws if the current principal is not a ValvivioPrincipal.
        If DirectCast(Thread.CurrentPrincipal, ValvivioPrincipal).Preferences.NewPersonAddedToAllSites Then
            For Each site In DirectCast(Thread.CurrentPrincipal, ValvivioPrincipal).Sites
                EnrollInSite(site)
            Next
        End If

        _visits = New VisitList(Me)
        ' Handlers are attached only after the initial enrollments. Those additions therefore do
        ' not pass through EnrolledSitesCollectionChangedHandler and do not set _wasModified.
        AddHandler DAL.Person.ModifiedPersonRemovedID, AddressOf ModifiedRowDeletedID
        AddHandler DAL.Person.PersonModified, AddressOf PersonModified
        AddHandler _commonFields.CollectionChanged, AddressOf ChildCollectionChangedHandler
        AddHandler _commonFields.ChildPropertyChanged, AddressOf ChildItemPropertyChangedHandler
        AddHandler _credentials.CredentialAddedToSiteEvent, AddressOf CredentialAddedToSite
        AddHandler _credentials.CollectionChanged, AddressOf CredentialCollectionHasChanged
        AddHandler _credentials.ChildCollectionChanged, AddressOf ChildCollectionChangedHandler
        AddHandler _credentials.ChildPropertyChanged, AddressOf ChildItemPropertyChangedHandler
        AddHandler _enrolledSites.CollectionChanged, AddressOf EnrolledSitesCollectionChangedHandler
        AddHandler _enrolledSites.ChildCollectionChanged, AddressOf ChildCollectionChangedHandler
        AddHandler _enrolledSites.ChildPropertyChanged, AddressOf ChildItemPropertyChangedHandler
        AddHandler _photos.CollectionChanged, AddressOf PersonPhotosCollectionHasChanged
        AddHandler _photos.ChildPropertyChanged, AddressOf ChildItemPropertyChangedHandler
        AddHandler _photos.DefaultImageChanged, AddressOf PersonDefaultImageHasChanged
        AddHandler _visits.ChildCollectionChanged, AddressOf ChildCollectionChangedHandler
        AddHandler _visits.ChildPropertyChanged, AddressOf ChildItemPropertyChangedHandler
        _isNew = True
    End Sub

    ''' <summary>
    ''' Creates a new person in its own table from the given values. _isNew and the Deleted column
    ''' are set before any setter runs, because every setter refuses to run when IsDeleted is true,
    ''' and IsDeleted treats a detached row that is not new as deleted.
    ''' </summary>
    Protected Friend Sub New(ByVal givenName As String, ByVal surname As String, ByVal personType As PersonType,
                             ByVal active As Boolean, ByVal extendedEntry As Boolean, ByVal email As String,
                             ByVal middleName As String, ByVal comment As String, ByVal overrideSites() As Site)
        MyBase.New(DAL.Person.CreateDirect())
        _isNew = True
        _directTable = _row.Table
        _row!Deleted = False
        _row!ADLinked = False
        _row!GivenName = String.Empty
        _row!MiddleName = String.Empty
        _row!Surname = String.Empty
        _row!Accessibility = False
        _row!IsActive = True
        _row!PersonType_ID = ApplicationSettings.PersonTypes(If(Thread.CurrentPrincipal.IsInRole("VisitorUser"), 1, 0)).ID
        ' These values go through the full setters, including validation, history and change
        ' notification. An invalid name therefore throws from the constructor, and a successful
        ' one sets _wasModified.
        Me.GivenName = givenName
        Me.Surname = surname
        Me.Type = personType

        ' Optional values are applied only when they differ from the defaults already in the row:
        ' a non-empty middle name, email or comment, extended entry turned on, or an inactive
        ' state.
        If Not String.IsNullOrEmpty(middleName) Then Me.MiddleName = middleName

        If extendedEntry Then Me.Accessibility = extendedEntry

        If Not active Then Me.IsActive = active

        If Not String.IsNullOrEmpty(email) Then Me.Email = email
        If Not String.IsNullOrEmpty(comment) Then Me.Comment = comment

        AddHandler DAL.Person.ModifiedPersonRemovedID, AddressOf ModifiedRowDeletedID
        AddHandler DAL.Person.PersonModified, AddressOf PersonModified

        ' A non-empty overrideSites list replaces the principal's add-to-all-sites preference.
        ' Each site must still pass the filter in EnrollInSite.
        If overrideSites Is Nothing OrElse overrideSites.Count = 0 Then
            If DirectCast(Thread.CurrentPrincipal, ValvivioPrincipal).Preferences.NewPersonAddedToAllSites Then
                For Each site In DirectCast(Thread.CurrentPrincipal, ValvivioPrincipal).Sites
                    EnrollInSite(site)
                Next
            End If
        Else
            For Each site In overrideSites
                EnrollInSite(site)
            Next
        End If
        _isNew = True ' Make sure this one is set to true before we return
    End Sub

    ''' <summary>
    ''' Loads one person by ID into a table of its own, which makes the person detached. Child lists
    ''' are left to be created lazily.
    ''' </summary>
    Protected Friend Sub New(ByVal id As Guid)
        MyBase.New(DAL.Person.GetPersonRowFromDb(id))
        _directTable = _row.Table
        AddHandler DAL.Person.ModifiedPersonRemovedID, AddressOf ModifiedRowDeletedID
        AddHandler DAL.Person.PersonModified, AddressOf PersonModified
        _currentRowVersion = OriginalRowVersion
    End Sub

#End Region

#Region "Functions"

    ''' <summary>
    ''' Throws ArgumentException for a site that the current principal's filter hides. The new
    ''' enrollment is added to the unfiltered list.
    ''' </summary>
    Public Sub EnrollInSite(ByVal site As Site)
        If Not ValvivioPrincipal.EnrolledSitesFilter(site) Then Throw New ArgumentException("You must be working with the site that you are adding the person to.", NameOf(site))
        LoadedEnrolledSites.Add(site)
    End Sub

    Public Function RemoveFromSite(ByVal site As Site) As Boolean
        If Not ValvivioPrincipal.EnrolledSitesFilter(site) Then Throw New ArgumentException("You must be working with the site that you are removing the person from.", NameOf(site))

        ' Returns the list's own result for the removal. Removing the site also triggers
        ' EnrolledSitesCollectionChangedHandler, which removes that site from each credential.
        Return LoadedEnrolledSites.Remove(site)
    End Function

    ''' <summary>
    ''' Removes the site without checking the principal's site filter.
    ''' </summary>
    Public Sub BulkRemoveFromSite(ByVal site As Site)
        LoadedEnrolledSites.Remove(site)
    End Sub

    ''' <summary>
    ''' Scans the unfiltered enrollments with Object.Equals, so hidden sites are found too.
    ''' </summary>
    Public Function HasSettingsForSite(ByVal site As Site) As Boolean
        For Each enrollment In LoadedEnrolledSites
            If Object.Equals(site, enrollment.Site) Then Return True
        Next
        Return False
    End Function

    ''' <summary>
    ''' The list passed in is cleared first, so any errors the caller already held are lost. A
    ''' Nothing list is replaced by a local one, whose contents the caller cannot see; only the
    ''' Boolean result reaches it. Child lists are checked only when created and when the principal
    ''' has the matching role.
    ''' </summary>
    Public Overrides Function Validate(validationErrors As List(Of ValvivioValidationError)) As Boolean
        If validationErrors Is Nothing Then
            validationErrors = New List(Of ValvivioValidationError)
        Else
            validationErrors.Clear()
        End If
        MyBase.Validate(validationErrors)
        ' The custom-identifier check runs for Edit-People, or for Add-People while the person is
        ' new.
        If Thread.CurrentPrincipal.IsInRole("Edit-People") OrElse (Thread.CurrentPrincipal.IsInRole("Add-People") AndAlso IsNew) Then
            Dim customIdentifierError As String = Item("CustomUniqueIdentifier")
            If Not String.IsNullOrEmpty(customIdentifierError) Then validationErrors.Add(New ValvivioValidationError(Me, {"CustomUniqueIdentifier"}, customIdentifierError))
        End If
        If _credentials IsNot Nothing AndAlso (Thread.CurrentPrincipal.IsInRole("Edit-Credentials") OrElse (Thread.CurrentPrincipal.IsInRole("Add-Credentials") AndAlso IsNew)) Then
            _credentials.Validate(validationErrors)
        End If
        If _commonFields IsNot Nothing AndAlso Thread.CurrentPrincipal.IsInRole("Edit-OptionalFieldValues") Then _commonFields.Validate(validationErrors)
        If _enrolledSites IsNot Nothing AndAlso (Thread.CurrentPrincipal.IsInRole("Edit-People") OrElse (Thread.CurrentPrincipal.IsInRole("Add-People") AndAlso IsNew)) Then _enrolledSites.Validate(validationErrors)
        If _visits IsNot Nothing AndAlso (Thread.CurrentPrincipal.IsInRole("Add-Visits") OrElse Thread.CurrentPrincipal.IsInRole("Edit-Visits")) Then _visits.Validate(validationErrors)
        Return validationErrors.Count = 0
    End Function

    Friend Sub SaveDeletedPerson()
        ' Requires a row already marked Deleted, as Delete leaves it.
        If _row.RowState <> DataRowState.Deleted Then Throw New InvalidOperationException("This function can only be used to delete people")

        ' AndAlso binds tighter than OrElse here. So the call is refused without a
        ' ValvivioPrincipal, or without Delete-People, or when a visitor-only role tries to delete
        ' a person whose type is not a visitor type.
        If Not TypeOf Thread.CurrentPrincipal Is ValvivioPrincipal OrElse Not Thread.CurrentPrincipal.IsInRole("Delete-People") OrElse
            (Thread.CurrentPrincipal.IsInRole("ViewVisitorsOnly") Or Thread.CurrentPrincipal.IsInRole("EditVisitorsOnly")) AndAlso
            Not Type.IsVisitor Then Throw New Security.SecurityException(Utils.GetDataValidationResource("NoDeletePermission"))

        ' If another session has already deleted the person, the row is refreshed and nothing is
        ' written.
        If DAL.Person.PersonHasBeenDeleted(ID) Then
            Refresh(False)
            Return
        End If

        Dim saveSuccessful As Boolean = False

        ' When the database is marked unreachable, the method returns without deleting anything
        ' and without raising an error.
        If DAL.DbExtensions.DatabaseState.CanConnect Then
            Try
                Using DbConn As DbConnection = DAL.Common.GetNewConnection()
                    DbConn.Open()
                    Using DbTran As DbTransaction = DbConn.BeginTransaction()
                        Try

                            ' The deletion is written on the transaction before any external
                            ' calls, so a failure in those calls rolls back the database delete as
                            ' well.
                            DAL.Person.Save(_row, DbTran)

                            ' Removes the person from every visible enrolled site that has Jalvaro
                            ' settings with an API URL and a certificate. A failed removal throws
                            ' and rolls the transaction back. The rollback covers only the
                            ' database work.
                            For Each siteEnrollment In EnrolledSites.Where(Function(es) es.Site.JalvaroSettings IsNot Nothing AndAlso
                                Not String.IsNullOrWhiteSpace(es.Site.JalvaroSettings.APIUrl) AndAlso es.Site.JalvaroSettings.Certificate IsNot Nothing)
                                If Not Jalvaro.Endpoints.DeleteAccessUser(siteEnrollment.Site.JalvaroSettings, ID) Then Throw New Exception($"Failed to delete {Name} from Jalvaro site {siteEnrollment.Site.Name}")
                            Next

                            DbTran.Commit()
                            saveSuccessful = True
                        Catch ex1 As DBConcurrencyException
                            ' After a rollback, the person and all child lists are reloaded
                            ' without local changes before the error is raised, so the object
                            ' matches the stored state.
                            DbTran.Rollback()

                            Refresh(False)
                            RefreshChildren(False)
                            Throw New ValvivioConcurrencyException()
                        Catch ex As SqlClient.SqlException
                            DbTran.Rollback()

                            Refresh(False)
                            RefreshChildren(False)

                            ErrorManagement.LogError(ex.ToString())
                            Throw New Exception("Error encountered saving person", ex)
                        Catch ex As Exception
                            ErrorManagement.LogError($"{ex.ToString}{Environment.NewLine}{ex.StackTrace}{Environment.NewLine}")
                            DbTran.Rollback()

                            Refresh(False)
                            RefreshChildren(False)

                            Throw New Exception("Error encountered saving person", ex)
                        End Try
                    End Using
                End Using
            Catch ex As SqlClient.SqlException
                ' A SQL error from opening the connection or the transaction marks the database
                ' unreachable and returns without throwing.
                ErrorManagement.LogError(ex.ToString)
                DAL.DbExtensions.DatabaseState.CanConnect = False
                Return
            End Try
            If saveSuccessful Then
                ' Only after a committed delete are the changes accepted and the object disposed.
                AcceptChanges()
                Dispose(True)
            End If
        End If

    End Sub

    Public Sub Save()
        Save(False)
    End Sub

    Public Sub Save(directSave As Boolean)
        If IsDeleted Then Throw New InvalidOperationException("You cannot edit a deleted person.")
        If Not TypeOf Thread.CurrentPrincipal Is ValvivioPrincipal Then Throw New Security.SecurityException(Utils.GetDataValidationResource("NoFeaturePermission"))
        ' Any one of these roles is enough to save. The check allows Delete-People only for a
        ' modified row whose Deleted column is True, and ViewVisitorsOnly only for persons of a
        ' visitor type.
        Dim sufficientPermission = (Thread.CurrentPrincipal.IsInRole("Edit-People") OrElse (Thread.CurrentPrincipal.IsInRole("Add-People") AndAlso IsNew) OrElse
                                    (Thread.CurrentPrincipal.IsInRole("Delete-People") AndAlso _row.RowState = DataRowState.Modified And _row("Deleted") = True) OrElse
                                    Thread.CurrentPrincipal.IsInRole("Add-Visits") OrElse Thread.CurrentPrincipal.IsInRole("Edit-Visits") OrElse
                                    Thread.CurrentPrincipal.IsInRole("Add-Credentials") OrElse Thread.CurrentPrincipal.IsInRole("Edit-Credentials") OrElse
                                    Thread.CurrentPrincipal.IsInRole("Add-PersonPhotos") OrElse Thread.CurrentPrincipal.IsInRole("Delete-PersonPhotos") OrElse
                                    Thread.CurrentPrincipal.IsInRole("Edit-OptionalFieldValues") OrElse (Thread.CurrentPrincipal.IsInRole("ViewVisitorsOnly") AndAlso Me.Type.IsVisitor))

        If Not sufficientPermission Then
            Throw New Security.SecurityException(Utils.GetDataValidationResource("NoFeaturePermission"))
        End If

        ' A direct save skips the deleted-in-database check and, at the end, the Refresh. On a
        ' modified row it also enables the credential package update.
        If Not directSave AndAlso DAL.Person.PersonHasBeenDeleted(ID) Then
            Refresh(False)
            Return
        End If

        If _validationErrors Is Nothing Then _validationErrors = New List(Of ValvivioValidationError)
        ' The shared _validationErrors list is reused. If Validate fails, the error thrown carries
        ' that same list.
        If Not Validate(_validationErrors) Then
            Throw New ValvivioValidationException(_validationErrors)
        End If

        ' Marking the unchanged row as Modified makes DAL.Person.Save write it when only child
        ' lists or the default photo changed.
        If WasModified AndAlso _row.RowState = DataRowState.Unchanged Then _row.SetModified()

        MyBase.PreSave()

        Dim saveSuccessful As Boolean = False

        If DAL.DbExtensions.DatabaseState.CanConnect Then
            Try
                Using DbConn As DbConnection = DAL.Common.GetNewConnection()
                    DbConn.Open()
                    Using DbTran As DbTransaction = DbConn.BeginTransaction()
                        Try
                            ' An EditVisitorsOnly principal working on a person whose type is not
                            ' a visitor type can save only visits. The row and the other lists are
                            ' left alone, and the changes are rejected after commit.
                            If Thread.CurrentPrincipal.IsInRole("EditVisitorsOnly") AndAlso Not Me.Type.IsVisitor Then
                                If _visits IsNot Nothing Then
                                    If Thread.CurrentPrincipal.IsInRole("Add-Visits") OrElse
                                       Thread.CurrentPrincipal.IsInRole("Edit-Visits") Then
                                        _visits.Save(DbTran)
                                    Else
                                        _visits.RejectChanges()
                                    End If
                                End If
                            Else

                                Dim saveTransType As Enums.SystemTransactionType
                                ' The audit type follows the row state at this point: only a
                                ' Detached row counts as Created, and every state other than
                                ' Detached or Deleted counts as Updated.
                                If _row.RowState = DataRowState.Detached Then
                                    saveTransType = Enums.SystemTransactionType.Created
                                ElseIf _row.RowState = DataRowState.Deleted Then
                                    saveTransType = Enums.SystemTransactionType.Deleted
                                Else
                                    saveTransType = Enums.SystemTransactionType.Updated
                                End If

                                If Me.IsDeleted Then
                                    DAL.ServerPackage.PersonDeleteCredentialPackages(Me, DbTran)
                                End If

                                ' The person row is written first. Then each child list is written
                                ' on the same transaction when the principal holds a matching
                                ' role; otherwise its pending changes are rejected, not kept.
                                DAL.Person.Save(_row, DbTran, _directTable)

                                If _enrolledSites IsNot Nothing Then
                                    If Thread.CurrentPrincipal.IsInRole("Edit-People") OrElse
                                        (Thread.CurrentPrincipal.IsInRole("Add-People") AndAlso IsNew) OrElse
                                        Thread.CurrentPrincipal.IsInRole("Edit-OptionalFieldValues") Then
                                        _enrolledSites.Save(DbTran)
                                    Else
                                        _enrolledSites.RejectChanges()
                                    End If
                                End If

                                If _credentials IsNot Nothing Then
                                    If Thread.CurrentPrincipal.IsInRole("Add-Credentials") OrElse
                                        Thread.CurrentPrincipal.IsInRole("Edit-Credentials") OrElse
                                        Thread.CurrentPrincipal.IsInRole("Delete-Credentials") Then
                                        ' Only credentials without a card format or in Wiegand
                                        ' format are considered. When all credentials are dirty,
                                        ' every EPlex group assigned in any of their site settings
                                        ' is marked, and Group By passes each group once even if
                                        ' several credentials share it.
                                        If _allPersonCredentialsDirty Then
                                            DAL.DeviceStatus.MarkEPlexDoorDirty(
                                                DbTran,
                                                (From ac In Credentials.Where(Function(c) c.CardFormat Is Nothing OrElse c.CardFormat.FormatType = Enums.CardFormatTypes.Wiegand)
                                                 From csbs In ac.SettingsBySite
                                                 From csg In csbs.AssignedGroups.Where(Function(x) x.IsEPlex)
                                                 Group csg By csg Into grp = Group
                                                 Select csg).ToList,
                                                Nothing
                                            )
                                        Else
                                            ' Otherwise, two smaller sets are marked: the IDs of
                                            ' modified credentials that are not new, and the EPlex
                                            ' groups from modified site settings only. Both run
                                            ' before _credentials.Save, so the modified and new
                                            ' flags still describe the pending edits.
                                            DAL.DeviceStatus.MarkEPlexDoorDirty(
                                                DbTran,
                                                (From ac In Credentials
                                                 Where (ac.CardFormat Is Nothing OrElse ac.CardFormat.FormatType = Enums.CardFormatTypes.Wiegand) AndAlso ac.WasModified AndAlso Not ac.IsNew
                                                 Select ac.ID).ToList
                                            )

                                            DAL.DeviceStatus.MarkEPlexDoorDirty(
                                                    DbTran,
                                                    (From ac In Credentials.Where(Function(c) c.CardFormat Is Nothing OrElse c.CardFormat.FormatType = Enums.CardFormatTypes.Wiegand)
                                                     From csbs In ac.SettingsBySite.Where(Function(x) x.WasModified)
                                                     From csg In csbs.AssignedGroups.Where(Function(x) x.IsEPlex)
                                                     Group csg By csg Into grp = Group
                                                     Select csg).ToList,
                                                    Nothing
                                                )
                                        End If
                                        _credentials.Save(DbTran, _updateCredentials)
                                    Else
                                        _credentials.RejectChanges()
                                    End If
                                End If

                                If _commonFields IsNot Nothing Then
                                    ' AndAlso binds tighter than OrElse, so the fields are saved
                                    ' for Edit-OptionalFieldValues, or for
                                    ' View-OptionalFieldValues together with Add-People on a new
                                    ' person.
                                    If Thread.CurrentPrincipal.IsInRole("Edit-OptionalFieldValues") OrElse
                                        Thread.CurrentPrincipal.IsInRole("View-OptionalFieldValues") AndAlso
                                        Thread.CurrentPrincipal.IsInRole("Add-People") AndAlso IsNew Then
                                        _commonFields.Save(DbTran)
                                    Else
                                        _commonFields.RejectChanges()
                                    End If
                                End If

                                If _visits IsNot Nothing Then
                                    If Thread.CurrentPrincipal.IsInRole("Add-Visits") OrElse
                                       Thread.CurrentPrincipal.IsInRole("Edit-Visits") Then
                                        _visits.Save(DbTran)
                                    Else
                                        _visits.RejectChanges()
                                    End If
                                End If

                                If _photos IsNot Nothing Then
                                    If Thread.CurrentPrincipal.IsInRole("Add-PersonPhotos") OrElse
                                            Thread.CurrentPrincipal.IsInRole("Delete-PersonPhotos") OrElse
                                            Thread.CurrentPrincipal.IsInRole("Edit-PersonPhotos") OrElse
                                            Thread.CurrentPrincipal.IsInRole("Edit-People") Then
                                        _photos.Save(DbTran)
                                    Else
                                        _photos.RejectChanges()
                                    End If
                                End If

                                ' An audit transaction left from an earlier Save that never
                                ' reached AcceptChanges is rejected before a new one is built.
                                ' This keeps two audit records from being created for the same
                                ' edits.
                                If _savedSystemTransaction IsNot Nothing Then
                                    _savedSystemTransaction.RejectChanges()
                                End If
                                ' A system transaction is recorded only when the row has pending
                                ' changes and at least one property change is in the history.
                                If _row.RowState <> DataRowState.Unchanged AndAlso _propertyHistory.Count > 0 Then
                                    _savedSystemTransaction = PropertyHistory.CreateSystemTransaction(
                                                                saveTransType, New List(Of Object)({Me}), _propertyHistory, Nothing, "", "")
                                    _savedSystemTransaction.Save(DbTran)
                                End If

                                ' Don't update the credentials if the package updates have already been pushed
                                If directSave Then
                                    ' Only a modified row with credential-affecting changes pushes
                                    ' updates to all of the person's credential packages.
                                    If _row.RowState = DataRowState.Modified AndAlso _updateCredentials Then DAL.ServerPackage.UpdateAllPersonCredentialPackages(ID, DbTran, "U")
                                End If
                                ' Add/update Jalvaro access user
                                If Not IsDeleted AndAlso IsActive Then
                                    ' An active person who is not deleted is created or updated on
                                    ' each visible enrolled site with a complete Jalvaro
                                    ' configuration. Any failure throws and rolls back the whole
                                    ' database transaction.
                                    For Each siteEnrollment In EnrolledSites.Where(Function(es) es.Site.JalvaroSettings IsNot Nothing AndAlso
                                        Not String.IsNullOrWhiteSpace(es.Site.JalvaroSettings.APIUrl) AndAlso es.Site.JalvaroSettings.Certificate IsNot Nothing)
                                        If Not Jalvaro.Endpoints.CreateUpdateAccess(Me, siteEnrollment.Site) Then Throw New Exception($"Failed to update {Name} to Jalvaro site {siteEnrollment.Site.Name}")
                                    Next
                                Else
                                    ' Inactive or deleted persons are removed from those same
                                    ' sites instead.
                                    For Each siteEnrollment In EnrolledSites.Where(Function(es) es.Site.JalvaroSettings IsNot Nothing AndAlso
                                        Not String.IsNullOrWhiteSpace(es.Site.JalvaroSettings.APIUrl) AndAlso es.Site.JalvaroSettings.Certificate IsNot Nothing)
                                        If Not Jalvaro.Endpoints.DeleteAccessUser(siteEnrollment.Site.JalvaroSettings, ID) Then Throw New Exception($"Failed to delete {Name} from Jalvaro site {siteEnrollment.Site.Name}")
                                    Next
                                End If
                            End If
                            DbTran.Commit()
                            saveSuccessful = True
                            ' Cleared only after a successful commit, so a failed save leaves the
                            ' person new.
                            _isNew = False
                        Catch ex1 As DBConcurrencyException
                            DbTran.Rollback()

                            Throw New ValvivioConcurrencyException()
                        Catch ex As SqlClient.SqlException
                            ' Rolls back before translating the error. The three listed SQL error
                            ' numbers become ValvivioConcurrencyException; every other SQL error
                            ' is logged and wrapped with the saving-error message.
                            DbTran.Rollback()

                            ' Check for concurrency exception
                            If ex.Number = 2627 Or ex.Number = 2601 Or ex.Number = 547 Then
                                Throw New ValvivioConcurrencyException()
                            End If
                            ErrorManagement.LogError(ex.ToString)
                            Throw New Exception(Utils.GetResource("ErrorEncounteredSaving"), ex)
                        Catch ex As Exception
                            ErrorManagement.LogError($"{ex.ToString}{Environment.NewLine}{ex.StackTrace}{Environment.NewLine}")
                            DbTran.Rollback()

                            Throw New Exception(Utils.GetResource("ErrorEncounteredSaving"), ex)
                        End Try

                    End Using
                End Using
            Catch ex As SqlClient.SqlException
                ' Reached by SQL errors not caught inside the transaction block, such as a failure
                ' to open the connection. The database is then marked unreachable and the method
                ' returns without an exception, leaving every change pending.
                ErrorManagement.LogError(ex.ToString)
                DAL.DbExtensions.DatabaseState.CanConnect = False
                Return
            End Try
            If saveSuccessful Then
                ' Commits the local state only after the database commit. Visitor-only principals
                ' then have their changes to a person of another type discarded, and a normal save
                ' reloads from the database.
                AcceptChanges()
                If (Thread.CurrentPrincipal.IsInRole("ViewVisitorsOnly") Or Thread.CurrentPrincipal.IsInRole("EditVisitorsOnly")) AndAlso Not Me.Type.IsVisitor Then RejectChanges()
                If Not directSave Then Refresh(False)
            End If
        End If

    End Sub

    ''' <summary>
    ''' Saves only the credentials and site enrollments, together with the person row. It requires a
    ''' ValvivioPrincipal with at least one of the Edit-, Add- or Delete-Credentials roles.
    ''' </summary>
    Public Sub SaveCredentials()
        ' Make sure that the user has at least one permission to add or update credentials
        If Not TypeOf Thread.CurrentPrincipal Is ValvivioPrincipal OrElse
            Not (Thread.CurrentPrincipal.IsInRole("Edit-Credentials") Or Thread.CurrentPrincipal.IsInRole("Add-Credentials") Or
            Thread.CurrentPrincipal.IsInRole("Delete-Credentials")) Then
            Throw New Security.SecurityException(Utils.GetDataValidationResource("NoFeaturePermission"))
        End If

        ' Returns at once if the credential list was never created, because there is nothing to
        ' save.
        If _credentials Is Nothing Then Return
        If _validationErrors Is Nothing Then _validationErrors = New List(Of ValvivioValidationError)
        If Not _credentials.Validate(_validationErrors) Then
            Throw New ValvivioValidationException(_validationErrors)
        End If

        ' Either branch leaves the row marked Modified so that it is written. In the second
        ' branch, pending edits to the person's own fields are rolled back first, so they are not
        ' saved here.
        If WasModified AndAlso _row.RowState = DataRowState.Unchanged Then
            _row.SetModified()
        Else
            _row.RejectChanges()
            _row.SetModified()
        End If

        MyBase.PreSave()

        Dim saveSuccessful As Boolean = False

        If DAL.DbExtensions.DatabaseState.CanConnect Then
            Try
                Using DbConn As DbConnection = DAL.Common.GetNewConnection()
                    DbConn.Open()
                    Using DbTran As DbTransaction = DbConn.BeginTransaction()
                        Try
                            If _credentials IsNot Nothing Then
                                ' The credentials are saved with the credential-update flag forced
                                ' to True.
                                _credentials.Save(DbTran, True)
                            End If

                            ' Credential packages are queued only for credentials that report no
                            ' modification after their list was saved.
                            For Each cred In Credentials
                                If Not cred.WasModified Then
                                    DAL.ServerPackage.CredentialPackages(cred, DbTran, "U")
                                End If
                            Next

                            If _enrolledSites IsNot Nothing Then _enrolledSites.Save(DbTran)

                            ' The person row is written last, after the credentials and
                            ' enrollments.
                            DAL.Person.Save(_row, DbTran)

                            DbTran.Commit()
                            saveSuccessful = True

                        Catch ex1 As DBConcurrencyException
                            DbTran.Rollback()

                            Throw New ValvivioConcurrencyException()

                        Catch ex As SqlClient.SqlException
                            DbTran.Rollback()

                            ' Check for concurrency exception
                            If ex.Number = 2627 Or ex.Number = 2601 Or ex.Number = 547 Then
                                Throw New ValvivioConcurrencyException()
                            End If
                            ErrorManagement.LogError(ex.ToString)
                            Throw New Exception(Utils.GetResource("ErrorEncounteredSaving"), ex)

                        Catch ex As Exception
                            ErrorManagement.LogError($"{ex.ToString}{Environment.NewLine}{ex.StackTrace}{Environment.NewLine}")
                            DbTran.Rollback()

                            Throw New Exception(Utils.GetResource("ErrorEncounteredSaving"), ex)

                        End Try
                    End Using
                End Using
            Catch ex As SqlClient.SqlException
                ErrorManagement.LogError(ex.ToString)
                DAL.DbExtensions.DatabaseState.CanConnect = False
                Return
            End Try

            If saveSuccessful Then
                ' Only the credential and enrollment lists are accepted and reloaded. The person's
                ' flags and _propertyHistory are left as they were.
                _credentials.AcceptChanges()
                _credentials.Refresh(False)

                If _enrolledSites IsNot Nothing Then
                    _enrolledSites.AcceptChanges()
                    _enrolledSites.Refresh(False)
                End If
            End If
        End If
    End Sub

    Friend Sub AcceptChanges()
        ' Commits the row and each created child list, then clears the change flags, history,
        ' audit transaction and validation errors. The row-version snapshot is taken afresh, so
        ' the next CheckForChanges compares against the state just saved.
        _row.AcceptChanges()
        _rowWasDeletedInDatabase = False
        If _enrolledSites IsNot Nothing Then _enrolledSites.AcceptChanges()
        If _credentials IsNot Nothing Then _credentials.AcceptChanges()
        If _commonFields IsNot Nothing Then _commonFields.AcceptChanges()
        If _visits IsNot Nothing Then _visits.AcceptChanges()
        If _photos IsNot Nothing Then _photos.AcceptChanges()
        _wasModified = False
        _updateCredentials = False
        _allPersonCredentialsDirty = False
        _propertyHistory.Clear()
        If _savedSystemTransaction IsNot Nothing Then
            _savedSystemTransaction.AcceptChanges()
            _savedSystemTransaction.Dispose()
            _savedSystemTransaction = Nothing
        End If
        If _validationErrors IsNot Nothing Then _validationErrors.Clear()
        _currentRowVersion = OriginalRowVersion
    End Sub

    Public Overrides Sub RejectChanges()
        ' Row-level rollback runs only for a row with pending changes. A new detached row and an
        ' unchanged row skip it, but their child lists and flags are still reset below.
        If _row.RowState <> DataRowState.Detached And _row.RowState <> DataRowState.Unchanged Then
            MyBase.RejectChanges()

            ' Clearing the type cache makes Type re-read the restored PersonType_ID on its next
            ' read.
            _type = Nothing

            RaisePropertyChangedEvents()
        End If

        If _enrolledSites IsNot Nothing Then _enrolledSites.RejectChanges()
        If _credentials IsNot Nothing Then _credentials.RejectChanges()
        If _commonFields IsNot Nothing Then _commonFields.RejectChanges()
        If _visits IsNot Nothing Then _visits.RejectChanges()
        If _photos IsNot Nothing Then
            _photos.RejectChanges()
            ' Force the default image to be reset to the right image
            _defaultPhoto = Photos.DefaultImage
            OnPropertyChanged(DefaultPhotoEventArgs)
        End If
        _wasModified = False
        _updateCredentials = False
        _allPersonCredentialsDirty = False

        _propertyHistory.Clear()
        If _savedSystemTransaction IsNot Nothing Then
            _savedSystemTransaction.RejectChanges()
            _savedSystemTransaction.Dispose()
            _savedSystemTransaction = Nothing
        End If
        If _validationErrors IsNot Nothing Then _validationErrors.Clear()
        ' Uses the base IsNew, letting the owner of a new person learn that it was abandoned.
        If IsNew Then RaiseEvent NewItemWasRejected(Me)
    End Sub

    Public Sub Refresh(ByVal keepChanges As Boolean)
        If DAL.DbExtensions.DatabaseState.CanConnect Then
            ' The version seen before reloading is kept so the refresh can tell whether the stored
            ' row actually changed.
            Dim savedMaxRowVersion As Long = _currentRowVersion

            IsRefreshing = True
            ' IsRefreshing stays set while the row reloads and while CheckForChanges raises its
            ' events, so none of them mark the person modified.
            If DAL.Person.RefreshPerson(ID, keepChanges) Then
                CheckForChanges(savedMaxRowVersion, keepChanges)
            End If
            IsRefreshing = False

            _currentRowVersion = OriginalRowVersion
            LastRefreshed = Now

            ' Local pending state is discarded only when changes are not kept and the row version
            ' moved. For example, a version going from 10 to 12 clears the history and flags,
            ' while 10 staying 10 leaves them untouched.
            If Not keepChanges AndAlso savedMaxRowVersion <> OriginalRowVersion Then
                _propertyHistory.Clear()
                If _savedSystemTransaction IsNot Nothing Then
                    _savedSystemTransaction.RejectChanges()
                    _savedSystemTransaction.Dispose()
                    _savedSystemTransaction = Nothing
                End If
                _wasModified = False
                _updateCredentials = False
                _allPersonCredentialsDirty = False
            End If
        End If
    End Sub

    Private Sub RefreshChildren(ByVal keepChanges As Boolean)
        ' Ends the refresh only if this call started it, so the refresh flag survives calls nested
        ' inside Refresh or PersonModified.
        Dim previouslyRefreshing As Boolean = False
        If IsRefreshing Then
            previouslyRefreshing = True
        Else
            IsRefreshing = True
        End If
        If _enrolledSites IsNot Nothing Then _enrolledSites.Refresh(keepChanges)
        If _credentials IsNot Nothing Then _credentials.Refresh(keepChanges)
        If _commonFields IsNot Nothing Then _commonFields.Refresh(keepChanges)
        If _visits IsNot Nothing Then _visits.Refresh(keepChanges)
        If _photos IsNot Nothing Then _photos.Refresh(keepChanges)

        If Not previouslyRefreshing Then
            IsRefreshing = False
        End If
    End Sub

    Protected Friend Overloads Sub CheckForChanges(ByVal previousMaxRowVersion As Long, ByVal keepChanges As Boolean)
        ' Acts only when the row version differs from the one given: it clears the type cache,
        ' re-announces every property and refreshes all child lists.
        If OriginalRowVersion <> previousMaxRowVersion Then
            Dim hadModifications As Boolean = _wasModified

            _type = Nothing

            ' We've been told to refresh, so do so.
            RaisePropertyChangedEvents()
            RefreshChildren(keepChanges)

            _currentRowVersion = OriginalRowVersion

            ' _wasModified is restored afterwards, so the re-announced events and child refreshes
            ' do not turn into a local modification.
            _wasModified = hadModifications
        End If
    End Sub

    ''' <summary>
    ''' This function should be implemented by classes in the hierarchy to determine whether or not any changes
    ''' have occured.
    ''' </summary>
    ''' <remarks>In this class, the base implementation is relied upon to check all data objects in the class heirarchy before
    ''' determining if any events need to be raise.</remarks>
    Protected Friend Overrides Sub CheckForChanges(ByVal previousMaxRowVersion As Long)
        ' Calls made through the base signature always keep local changes.
        CheckForChanges(previousMaxRowVersion, True)
    End Sub

    Protected Overrides Sub RaisePropertyChangedEvents()
        ' Re-announces every persisted property, plus LastUpdate, so bindings re-read them all. If
        ' raised outside a refresh, these events also set the change flags through
        ' OnPropertyChanged.
        MyBase.RaisePropertyChangedEvents()
        OnPropertyChanged(New PropertyChangedEventArgs("LastUpdate"))

        OnPropertyChanged(AccessibilityEventArgs)

        OnPropertyChanged(GivenNameEventArgs)

        OnPropertyChanged(IsActiveEventArgs)

        OnPropertyChanged(MiddleNameEventArgs)

        OnPropertyChanged(DefaultPhotoEventArgs)

        OnPropertyChanged(SurnameEventArgs)

        OnPropertyChanged(TypeEventArgs)

        OnPropertyChanged(CommentEventArgs)

        OnPropertyChanged(EmailEventArgs)

        OnPropertyChanged(NameEventArgs)

        OnPropertyChanged(SIDEventArgs)

        OnPropertyChanged(ADlinkEventArgs)

        OnPropertyChanged(CustomUniqueIdentifierEventArgs)
    End Sub

    Public Function ScheduleVisit() As Visit
        If Not Thread.CurrentPrincipal.IsInRole("Add-Visits") OrElse Not TypeOf Thread.CurrentPrincipal Is ValvivioPrincipal Then Throw New Security.SecurityException(Utils.GetResource("NoAddVisit"))
        ' The visit is linked both ways, added to the person's visits and given the person as an
        ' attendee. Nothing is stored until Save.
        Dim newVisit As New Visit
        Me.Visits.Add(newVisit)
        newVisit.Attendees.Add(Me)
        Return newVisit
    End Function

    Protected Friend Overrides Sub Delete()
        ' Marks the row for deletion through the data layer and removes every credential.
        ' SaveDeletedPerson then requires this deleted row state.
        DAL.Person.Delete(_row)
        Credentials.RemoveAll()
    End Sub

    Public Overrides Function ToString() As String
        Return Name
    End Function

#End Region

#Region "Event Handlers"

    Private Sub PersonModified(ByVal modifiedPersonID As Guid)
        ' The DAL event is shared by every person, so each instance ignores notices for other IDs.
        If Object.Equals(ID, modifiedPersonID) Then
            IsRefreshing = True
            Dim hadModifications As Boolean = _wasModified

            _type = Nothing

            ' We've been told to refresh, so do so.
            RaisePropertyChangedEvents()
            ' Passes _wasModified as keepChanges, so a reload for a person with local edits keeps
            ' those edits.
            CheckForChanges(_currentRowVersion, _wasModified)
            _currentRowVersion = OriginalRowVersion

            ' Restores the modification flag the re-announced events would otherwise leave set.
            _wasModified = hadModifications
            IsRefreshing = False
        End If
    End Sub

    ''' <summary>
    ''' Only announces IsDeleted. The getter recomputes the value from the row state.
    ''' </summary>
    Friend Sub DeletedFromDatabase()
        OnPropertyChanged(IsDeletedEventArgs)
    End Sub

    Public Function InSiteNotSeenByUser() As Boolean
        Return DAL.JoinPersonSettingsBySite.InSiteNotSeenByUser(Me.ID)
    End Function

    Private Sub CredentialAddedToSite(ByVal credential As Credential, ByVal site As Site)
        ' Changes made while refreshing are not counted as local edits.
        If Not IsRefreshing Then _wasModified = True
        ' Enrols the person in a site the first time one of their credentials is added there.
        ' EnrollInSite throws if the principal's filter hides that site.
        If site IsNot Nothing AndAlso Not HasSettingsForSite(site) Then
            ' Add a new enrollment with the default settings
            EnrollInSite(site)
            RaiseEvent EnrolledByCredentialInSiteEvent(Me, site)
        End If
    End Sub

    Private Sub PersonPhotosCollectionHasChanged(sender As Object, e As System.Collections.Specialized.NotifyCollectionChangedEventArgs)
        ' Aligns _defaultPhoto with the list's DefaultImage whenever the two differ by ID or by
        ' presence, and raises DefaultPhoto only in that case. The same comparison is used in
        ' PersonDefaultImageHasChanged.
        If (_defaultPhoto IsNot Nothing And Photos.DefaultImage Is Nothing) OrElse (_defaultPhoto Is Nothing And Photos.DefaultImage IsNot Nothing) OrElse
                (_defaultPhoto IsNot Nothing AndAlso Photos.DefaultImage IsNot Nothing AndAlso
                Not Object.Equals(_defaultPhoto.ID, Photos.DefaultImage.ID)) Then
            _defaultPhoto = Photos.DefaultImage
            OnPropertyChanged(DefaultPhotoEventArgs)
        End If
        If Not IsRefreshing Then _wasModified = True
    End Sub

    Private Sub PersonDefaultImageHasChanged(sender As Object)
        If (_defaultPhoto IsNot Nothing And Photos.DefaultImage Is Nothing) OrElse (_defaultPhoto Is Nothing And Photos.DefaultImage IsNot Nothing) OrElse
                (_defaultPhoto IsNot Nothing AndAlso Photos.DefaultImage IsNot Nothing AndAlso
                Not Object.Equals(_defaultPhoto.ID, Photos.DefaultImage.ID)) Then
            _defaultPhoto = Photos.DefaultImage
            OnPropertyChanged(DefaultPhotoEventArgs)
        End If
    End Sub

    Private Sub CredentialCollectionHasChanged(sender As Object, e As System.Collections.Specialized.NotifyCollectionChangedEventArgs)
        If e.Action = Specialized.NotifyCollectionChangedAction.Add Then
            ' When a credential is added, then make sure that it's settings by site match the person's,
            ' remove any that are not there
            Dim sitesToRemove As New List(Of Site)
            ' Treats the last item in the list as the credential just added.
            Dim newCred As Credential = Credentials(Credentials.Count - 1)
            For Each ad In newCred.SettingsBySite
                ' Collects sites where the new credential has settings but the person has no
                ' enrollment. For example, a credential set up for sites A and B on a person
                ' enrolled only in A loses B.
                If LoadedEnrolledSites.ToList.Find(Function(personEnrollment) personEnrollment.Site = ad.Site) Is Nothing Then sitesToRemove.Add(ad.Site)
            Next

            ' Removal happens after the scan, because removing while iterating SettingsBySite
            ' would change the collection being enumerated.
            For Each site As Site In sitesToRemove
                newCred.RemoveFromSite(site)
            Next

        End If

        If Not IsRefreshing Then _wasModified = True
    End Sub

    Private Sub ChildCollectionChangedHandler(ByVal sender As Object, ByVal e As System.Collections.Specialized.NotifyCollectionChangedEventArgs)
        ' Any structural change in the child lists counts as a modification, except during a
        ' refresh.
        If Not IsRefreshing Then _wasModified = True
    End Sub

    Private Sub EnrolledSitesCollectionChangedHandler(ByVal sender As Object, ByVal e As System.Collections.Specialized.NotifyCollectionChangedEventArgs)
        If Not IsRefreshing Then
            _wasModified = True
            ' Removing a person's site enrollment also removes that site from each credential that
            ' holds settings for it, keeping credentials inside the person's sites.
            If e.Action = Specialized.NotifyCollectionChangedAction.Remove AndAlso _credentials IsNot Nothing Then
                ' Removing a site, remove it from the credentials first
                For Each enrollment As PersonSettingsBySite In e.OldItems
                    For Each credential In Credentials
                        If enrollment.Site IsNot Nothing AndAlso
                            credential.HasSettingsForSite(enrollment.Site) Then
                            credential.RemoveFromSite(enrollment.Site)
                        End If
                    Next
                Next
            End If
        End If

        ' RefreshSites runs even during a refresh, so EnrolledSites is always re-announced and the
        ' credentials re-read their sites.
        Me.RefreshSites()
    End Sub

    Private Sub ChildItemPropertyChangedHandler(ByVal sender As Object, ByVal e As System.ComponentModel.PropertyChangedEventArgs)
        ' Bookkeeping properties (LastRefreshed, LastUpdated, IssueCode, LastEncoded) changing on
        ' a child do not mark the person modified.
        If Not IsRefreshing AndAlso
            e.PropertyName <> "LastRefreshed" AndAlso e.PropertyName <> "LastUpdated" AndAlso
            e.PropertyName <> "IssueCode" AndAlso e.PropertyName <> "LastEncoded" Then
            _wasModified = True
        End If

    End Sub

    Private Sub ModifiedRowDeletedID(PersonID As Guid)
        ' Latches the deleted flag for this person only. RowWasDeletedInDatabase then reports True
        ' until AcceptChanges.
        If Object.Equals(ID, PersonID) Then _rowWasDeletedInDatabase = True
    End Sub

    Protected Overrides Sub OnPropertyChanged(ByVal e As System.ComponentModel.PropertyChangedEventArgs)
        ' Outside a refresh, any property change other than LastRefreshed or LastUpdated marks the
        ' person modified. Name-, accessibility- and activity-related changes also flag the
        ' credentials for update.
        If Not IsRefreshing AndAlso Not (e.PropertyName = "LastRefreshed" Or e.PropertyName = "LastUpdated") Then
            If e.PropertyName = "Accessibility" Or e.PropertyName = "GivenName" Or
               e.PropertyName = "Surname" Or e.PropertyName = "IsActive" Then
                _updateCredentials = True
            End If

            ' IsActive and Type affect every credential's EPlex door data, so Save will mark all
            ' groups dirty.
            If e.PropertyName = "IsActive" Or e.PropertyName = "Type" Then
                _allPersonCredentialsDirty = True
            End If
            _wasModified = True
        ElseIf Not IsRefreshing AndAlso e.PropertyName = "LastRefreshed" Then
            ' Handle the specific case that a refresh has been requested, or performed.
            ' If it has been requested, then whack our data in the database
            IsRefreshing = True
            ' A LastRefreshed notice outside a refresh checks for stored changes, keeping local
            ' edits if there are any, under the refresh flag.
            CheckForChanges(_currentRowVersion, _wasModified)
            IsRefreshing = False
        End If
        ' Every notification, whichever branch it took, is still passed to the base class.
        MyBase.OnPropertyChanged(e)

    End Sub

#End Region

#Region "IDisposable Support"
    ''' <summary>
    ''' Raised once per managed disposal, after all child lists and subscriptions have been
    ''' released.
    ''' </summary>
    Public Event Disposed()

    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' Handlers are removed before each list is disposed or cleared, so events raised during
        ' teardown cannot call back into this person. The credential and site-field lists are
        ' cleared, not disposed.
        If Not Me.disposedValue Then
            If disposing Then
                ' dispose managed state (managed objects).
                If _commonFields IsNot Nothing Then
                    RemoveHandler _commonFields.CollectionChanged, AddressOf ChildCollectionChangedHandler
                    RemoveHandler _commonFields.ChildPropertyChanged, AddressOf ChildItemPropertyChangedHandler
                    _commonFields.Dispose()
                    _commonFields = Nothing
                End If
                If _siteFields IsNot Nothing Then
                    RemoveHandler _siteFields.CollectionChanged, AddressOf ChildCollectionChangedHandler
                    RemoveHandler _siteFields.ChildPropertyChanged, AddressOf ChildItemPropertyChangedHandler
                    _siteFields.Clear()
                    _siteFields = Nothing
                End If
                If _credentials IsNot Nothing Then
                    RemoveHandler _credentials.CredentialAddedToSiteEvent, AddressOf CredentialAddedToSite
                    RemoveHandler _credentials.CollectionChanged, AddressOf CredentialCollectionHasChanged
                    RemoveHandler _credentials.ChildCollectionChanged, AddressOf ChildCollectionChangedHandler
                    RemoveHandler _credentials.ChildPropertyChanged, AddressOf ChildItemPropertyChangedHandler
                    _credentials.Clear()
                    _credentials = Nothing
                End If
                If _enrolledSites IsNot Nothing Then
                    RemoveHandler _enrolledSites.CollectionChanged, AddressOf EnrolledSitesCollectionChangedHandler
                    RemoveHandler _enrolledSites.ChildCollectionChanged, AddressOf ChildCollectionChangedHandler
                    RemoveHandler _enrolledSites.ChildPropertyChanged, AddressOf ChildItemPropertyChangedHandler
                    _enrolledSites.Dispose()
                    _enrolledSites = Nothing
                End If
                If _photos IsNot Nothing Then
                    RemoveHandler _photos.CollectionChanged, AddressOf PersonPhotosCollectionHasChanged
                    RemoveHandler _photos.ChildPropertyChanged, AddressOf ChildItemPropertyChangedHandler
                    RemoveHandler _photos.DefaultImageChanged, AddressOf PersonDefaultImageHasChanged
                    _photos.Dispose()
                    _photos = Nothing
                End If
                If _visits IsNot Nothing Then
                    RemoveHandler _visits.ChildCollectionChanged, AddressOf ChildCollectionChangedHandler
                    RemoveHandler _visits.ChildPropertyChanged, AddressOf ChildItemPropertyChangedHandler
                    _visits.Dispose()
                    _visits = Nothing
                End If
                ' Unsubscribes from the shared DAL events that every constructor subscribed to.
                RemoveHandler DAL.Person.ModifiedPersonRemovedID, AddressOf ModifiedRowDeletedID
                RemoveHandler DAL.Person.PersonModified, AddressOf PersonModified
                If _type IsNot Nothing Then _type = Nothing
                If _savedSystemTransaction IsNot Nothing Then
                    _savedSystemTransaction.Dispose()
                    _savedSystemTransaction = Nothing
                End If
                AccessibilityValidationContext = Nothing
                GivenNameValidationContext = Nothing
                IsActiveValidationContext = Nothing
                MiddleNameValidationContext = Nothing
                SurnameValidationContext = Nothing
                EmailValidationContext = Nothing
                ' The own table and the image DataSet are disposed only when this person created
                ' them as a detached person.
                If _directTable IsNot Nothing Then
                    _directTable.Dispose()
                End If
                If _detachedDefaultImageTables IsNot Nothing Then
                    _detachedDefaultImageTables.Dispose()
                End If
                RaiseEvent Disposed()
            End If
        End If
        ' The base class is disposed on every call, even when this instance was already disposed;
        ' disposedValue is set only afterwards.
        MyBase.Dispose(disposing)
        Me.disposedValue = True
    End Sub

#End Region

End Class
