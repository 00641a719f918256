' Holds one principal's user preferences, loaded from and saved to the preference columns of a
' single data row that the base class keeps in _row. The constructor fetches the row through the
' data layer, and LoadValuesFromXML resets every field to a default and then deserializes two XML
' blobs: the main preferences and the remembered preferences, which can replace the preview
' optional fields. Setters validate, update a field, raise PropertyChanged through a dispatcher
' and mark the object modified. Each Save method writes one blob in its own transaction and stops
' trying once DatabaseState.CanConnect is False. Changes to the preview optional field list are
' saved as remembered preferences straight away.
Imports System.IO
Imports Valvivio.SerializerClasses
Imports System.Xml.Serialization
Imports System.ComponentModel
Imports System.ComponentModel.DataAnnotations
Imports Valvivio.Enums
Imports System.Data.SqlClient
Imports System.Security
Imports System.Globalization
Imports Valvivio.DAL

Public Class ValvivioPrincipalPreferences
    Inherits Base
    Implements INotifyPropertyChanged

#Region " Fields - Private "
    ''' <summary>
    ''' Nullable so that "no preferred device" can be stored and loaded; a device type that cannot
    ''' be parsed from the XML leaves this as Nothing.
    ''' </summary>
    Dim _preferredVideoDeviceType As VideoDeviceManufacturerEnum?
    Dim _cardTemplateFrontID As String
    Dim _cardTemplateBackID As String
    Dim _visitCardTemplateFrontID As String
    Dim _visitCardTemplateBackID As String
    Dim _videoDeviceUserName As String
    ''' <summary>
    ''' Kept as a SecureString in memory; it is converted to and from plain text only when the XML
    ''' is loaded or serialized.
    ''' </summary>
    Dim _videoDevicePassword As SecureString
    Dim _previewOptionalFields As PreviewOptionalFieldList
    Dim _muteAlarmSound As Boolean
    Dim _defaultUsersSelectedOnCreateSite As CreateSiteDefaultSelectedUsers
    Dim _preferredCulture As CultureInfo
    Dim _defaultSearchCriteria As SearchCriteria
    ''' <summary>
    ''' Both of these start as True at construction and are set to True again among the defaults in
    ''' LoadValuesFromXML, so a stored False is the only way to turn them off.
    ''' </summary>
    Dim _newPersonAddedToAllSites As Boolean = True
    Dim _autoEnrollCredToAllPersonsSites As Boolean = True
    Dim _useAdvancedSearch As Boolean
    Dim _preferredSites As List(Of Site)
    Dim _corporateID As String
    Dim _multiSyncType As EPlexSyncTypes
    Dim _multiSyncTimeout As Integer
    ''' <summary>
    ''' Dirty flag set by most setters. It is cleared at the end of LoadValuesFromXML and after a
    ''' successful SavePreferences or SaveEmptyPreferences, but not by SaveRememberedPreferences or
    ''' SaveStatusLayout.
    ''' </summary>
    Dim _wasModified As Boolean
    Dim _bypassPasswordResetRequirement As Boolean
    Dim _enableManualPeopleSearch As Boolean
#End Region

#Region " Validation Stuff "
    Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' These are per-instance contexts bound to Me. MemberName must match the property name, or
    ''' Validator.ValidateProperty will not find the attributes declared on that property.
    ''' </summary>
    Dim PreferredVideoDeviceTypeValidationContext = New ValidationContext(Me, serviceProvider:=Nothing, items:=Nothing) With {.MemberName = "PreferredVideoDeviceType"}
    Dim VideoDevicePasswordValidationContext = New ValidationContext(Me, serviceProvider:=Nothing, items:=Nothing) With {.MemberName = "VideoDevicePassword"}
    Dim VideoDeviceUserNameValidationContext = New ValidationContext(Me, serviceProvider:=Nothing, items:=Nothing) With {.MemberName = "VideoDeviceUserName"}
    Dim CorporateIDValidationContext = New ValidationContext(Me, serviceProvider:=Nothing, items:=Nothing) With {.MemberName = "CorporateID"}

    ''' <summary>
    ''' These are shared, immutable event args, reused on every raise so that a notification does
    ''' not allocate a new object.
    ''' </summary>
    Protected Shared ReadOnly PreferredVideoDeviceTypeEventArgs As PropertyChangedEventArgs = New PropertyChangedEventArgs("PreferredVideoDeviceType")
    Protected Shared ReadOnly VideoDeviceUserNameEventArgs As PropertyChangedEventArgs = New PropertyChangedEventArgs("VideoDeviceUserName")
    Protected Shared ReadOnly CardTemplateFrontIDEventArgs As PropertyChangedEventArgs = New PropertyChangedEventArgs("CardTemplateFrontID")
    Protected Shared ReadOnly CardTemplateBackIDEventArgs As PropertyChangedEventArgs = New PropertyChangedEventArgs("CardTemplateBackID")
    Protected Shared ReadOnly VisitCardTemplateFrontIDEventArgs As PropertyChangedEventArgs = New PropertyChangedEventArgs("VisitCardTemplateFrontID")
    Protected Shared ReadOnly VisitCardTemplateBackIDEventArgs As PropertyChangedEventArgs = New PropertyChangedEventArgs("VisitCardTemplateBackID")
    Protected Shared ReadOnly VideoDevicePasswordEventArgs As PropertyChangedEventArgs = New PropertyChangedEventArgs("VideoDevicePassword")
    Protected Shared ReadOnly SerializedStatusLayoutEventArgs As PropertyChangedEventArgs = New PropertyChangedEventArgs("SerializedStatusLayout")
    Protected Shared ReadOnly DynamicallySetPreferencesEventArgs As PropertyChangedEventArgs = New PropertyChangedEventArgs("DynamicallySetPreferences")
    Protected Shared ReadOnly NewPersonAddedToAllSitesEventArgs As PropertyChangedEventArgs = New PropertyChangedEventArgs("NewPersonAddedToAllSites")
    Protected Shared ReadOnly AutoEnrollCredToAllPersonsSitesEventArgs As PropertyChangedEventArgs = New PropertyChangedEventArgs("AutoEnrollCredToAllPersonsSites")
    Protected Shared ReadOnly UseAdvancedSearchEventArgs As PropertyChangedEventArgs = New PropertyChangedEventArgs("UseAdvancedSearch")
    Protected Shared ReadOnly DefaultUsersSelectedOnCreateSiteEventArgs As PropertyChangedEventArgs = New PropertyChangedEventArgs("DefaultUsersSelectedOnCreateSite")
    Protected Shared ReadOnly CorporateIDEventArgs As PropertyChangedEventArgs = New PropertyChangedEventArgs("CorporateID")
    Protected Shared ReadOnly MultiSyncTypeEventArgs As PropertyChangedEventArgs = New PropertyChangedEventArgs("MultiSyncType")
    Protected Shared ReadOnly MultiSyncTimeoutEventArgs As PropertyChangedEventArgs = New PropertyChangedEventArgs("MultiSyncTimeout")
    Protected Shared ReadOnly BypassPasswordResetRequirementEventArgs As PropertyChangedEventArgs = New PropertyChangedEventArgs("BypassPasswordResetRequirement")
    Protected Shared ReadOnly EnableManualPeopleSearchEventArgs As PropertyChangedEventArgs = New PropertyChangedEventArgs("EnableManualPeopleSearch")

#End Region

#Region " Properties - Public "

    ''' <summary>
    ''' This returns only the local dirty flag. It says nothing about the underlying DataRow's
    ''' RowState.
    ''' </summary>
    Public Overrides ReadOnly Property WasModified As Boolean
        Get
            Return _wasModified
        End Get
    End Property

    ''' <summary>
    ''' Created lazily and never replaced, so callers can hold on to the returned list.
    ''' LoadValuesFromXML clears it in place and refills it with sites the current principal is
    ''' enrolled in.
    ''' </summary>
    Public ReadOnly Property PreferredSites As List(Of Site)
        Get
            If _preferredSites Is Nothing Then
                _preferredSites = New List(Of Site)
            End If
            Return _preferredSites
        End Get
    End Property
    Public Property NewPersonAddedToAllSites() As Boolean
        Get
            Return _newPersonAddedToAllSites
        End Get
        Set(ByVal value As Boolean)
            _newPersonAddedToAllSites = value
            OnPropertyChanged(NewPersonAddedToAllSitesEventArgs)
            _wasModified = True
        End Set
    End Property
    Public Property AutoEnrollCredToAllPersonsSites As Boolean
        Get
            Return _autoEnrollCredToAllPersonsSites
        End Get
        Set(ByVal value As Boolean)
            _autoEnrollCredToAllPersonsSites = value
            OnPropertyChanged(AutoEnrollCredToAllPersonsSitesEventArgs)
            _wasModified = True
        End Set
    End Property
    Public Property UseAdvancedSearch() As Boolean
        Get
            Return _useAdvancedSearch
        End Get
        Set(ByVal value As Boolean)
            _useAdvancedSearch = value
            OnPropertyChanged(UseAdvancedSearchEventArgs)
            _wasModified = True
        End Set
    End Property
    Public Property HealthProblemsMuteAlarmSound() As Boolean
        Get
            Return _muteAlarmSound
        End Get
        Set(ByVal value As Boolean)
            _muteAlarmSound = value
            _wasModified = True
        End Set
    End Property

    ''' <summary>
    ''' EnumDataType rejects a value that is not a defined member of the enum, so a cast such as
    ''' CType(999, VideoDeviceManufacturerEnum) fails validation. Nothing passes.
    ''' </summary>
    <EnumDataType(GetType(VideoDeviceManufacturerEnum), ErrorMessageResourceName:="EnumVideoDevice", ErrorMessageResourceType:=GetType(My.Resources.DataValidation))>
    Public Property PreferredVideoDeviceType() As VideoDeviceManufacturerEnum?
        Get
            Return _preferredVideoDeviceType
        End Get
        Set(ByVal value As VideoDeviceManufacturerEnum?)
            ' ValidateProperty throws a ValidationException before the field is assigned, so a
            ' rejected value leaves the old value and the dirty flag unchanged.
            Validator.ValidateProperty(value, PreferredVideoDeviceTypeValidationContext)
            _preferredVideoDeviceType = value
            OnPropertyChanged(PreferredVideoDeviceTypeEventArgs)
            _wasModified = True
        End Set
    End Property

    <StringLength(50, ErrorMessageResourceName:="LengthPassword", ErrorMessageResourceType:=GetType(My.Resources.DataValidation))>
    Public Property VideoDevicePassword() As SecureString
        Get
            Return _videoDevicePassword
        End Get
        Set(ByVal value As SecureString)
            Validator.ValidateProperty(value, VideoDevicePasswordValidationContext)
            _videoDevicePassword = value
            OnPropertyChanged(VideoDevicePasswordEventArgs)
            _wasModified = True
        End Set
    End Property

    <StringLength(50, ErrorMessageResourceName:="LengthUser", ErrorMessageResourceType:=GetType(My.Resources.DataValidation))>
    Public Property VideoDeviceUserName() As String
        Get
            Return _videoDeviceUserName
        End Get
        Set(ByVal value As String)
            ' A name longer than 50 characters throws here, using the LengthUser resource message,
            ' and the stored name is kept.
            Validator.ValidateProperty(value, VideoDeviceUserNameValidationContext)
            _videoDeviceUserName = value
            OnPropertyChanged(VideoDeviceUserNameEventArgs)
            _wasModified = True
        End Set
    End Property
    Public Property CardTemplateFrontID() As String
        Get
            Return _cardTemplateFrontID
        End Get
        Set(ByVal value As String)
            _cardTemplateFrontID = value
            OnPropertyChanged(CardTemplateFrontIDEventArgs)
            _wasModified = True
        End Set
    End Property
    Public Property CardTemplateBackID() As String
        Get
            Return _cardTemplateBackID
        End Get
        Set(ByVal value As String)
            _cardTemplateBackID = value
            OnPropertyChanged(CardTemplateBackIDEventArgs)
            _wasModified = True
        End Set
    End Property
    Public Property VisitCardTemplateFrontID() As String
        Get
            Return _visitCardTemplateFrontID
        End Get
        Set(ByVal value As String)
            _visitCardTemplateFrontID = value
            OnPropertyChanged(VisitCardTemplateFrontIDEventArgs)
            _wasModified = True
        End Set
    End Property
    Public Property VisitCardTemplateBackID() As String
        Get
            Return _visitCardTemplateBackID
        End Get
        Set(ByVal value As String)
            _visitCardTemplateBackID = value
            OnPropertyChanged(VisitCardTemplateBackIDEventArgs)
            _wasModified = True
        End Set
    End Property
    ''' <summary>
    ''' On first access the list is created and the change handler is attached. From then on every
    ''' add, remove or clear saves the remembered preferences to the database.
    ''' </summary>
    Public ReadOnly Property PreviewOptionalFields() As PreviewOptionalFieldList
        Get
            If _previewOptionalFields Is Nothing Then
                _previewOptionalFields = New PreviewOptionalFieldList
                AddHandler _previewOptionalFields.CollectionChanged, AddressOf PreviewOptionalFields_CollectionChanged
            End If
            Return _previewOptionalFields
        End Get
    End Property
    Public Property PreferredCulture As CultureInfo
        Get
            Return _preferredCulture
        End Get
        Set(ByVal value As CultureInfo)
            _preferredCulture = value
            _wasModified = True
        End Set
    End Property
    ''' <summary>
    ''' Created lazily like PreferredSites. A stored criteria set in the XML replaces this instance
    ''' during a load instead of being copied into it.
    ''' </summary>
    Public ReadOnly Property DefaultSearchCriteria As SearchCriteria
        Get
            If _defaultSearchCriteria Is Nothing Then
                _defaultSearchCriteria = New SearchCriteria
            End If
            Return _defaultSearchCriteria
        End Get
    End Property
    Public Property DefaultUsersSelectedOnCreateSite As CreateSiteDefaultSelectedUsers
        Get
            Return _defaultUsersSelectedOnCreateSite
        End Get
        Set(ByVal value As CreateSiteDefaultSelectedUsers)
            _defaultUsersSelectedOnCreateSite = value
            OnPropertyChanged(DefaultUsersSelectedOnCreateSiteEventArgs)
        End Set
    End Property

    ''' <summary>
    ''' Checked in two stages: first at most 6 characters through the attribute, then the text must
    ''' parse as hexadecimal. Six hex digits (at most FFFFFF) always fit in an Integer.
    ''' </summary>
    <StringLength(6, ErrorMessageResourceName:="LengthCorporateID", ErrorMessageResourceType:=GetType(My.Resources.DataValidation))>
    Public Property CorporateID As String
        Get
            Return _corporateID
        End Get
        Set(value As String)
            Validator.ValidateProperty(value, CorporateIDValidationContext)
            Dim int As Integer
            ' In VB, Nothing compares equal to String.Empty, so both Nothing and "" skip the hex
            ' check. For example, "1a2B" parses and is stored as "1A2B", while "0x12" or "12G"
            ' throws an ArgumentException with the InvalidCorporateID message.
            If value <> String.Empty Then
                If Integer.TryParse(value, NumberStyles.AllowHexSpecifier, NumberFormatInfo.CurrentInfo, int) = False Then
                    Throw New ArgumentException(GetResource("InvalidCorporateID"))
                End If
            End If
            ' Upper-casing happens after validation, so the stored value is always in the
            ' canonical upper-case form. Nothing is stored as Nothing.
            If value IsNot Nothing Then value = value.ToUpper
            _corporateID = value
            OnPropertyChanged(CorporateIDEventArgs)
            _wasModified = True
        End Set
    End Property

    Public Property MultiSyncType As EPlexSyncTypes
        Get
            Return _multiSyncType
        End Get
        Set(value As EPlexSyncTypes)
            _multiSyncType = value
            OnPropertyChanged(MultiSyncTypeEventArgs)
            _wasModified = True
        End Set
    End Property

    Public Property MultiSyncTimeout As Integer
        Get
            Return _multiSyncTimeout
        End Get
        Set(value As Integer)
            _multiSyncTimeout = value
            OnPropertyChanged(MultiSyncTimeoutEventArgs)
            _wasModified = True
        End Set
    End Property

    Public Property BypassPasswordResetRequirement As Boolean
        Get
            Return _bypassPasswordResetRequirement
        End Get
        Set(value As Boolean)
            _bypassPasswordResetRequirement = value
            OnPropertyChanged(BypassPasswordResetRequirementEventArgs)
            _wasModified = True
        End Set
    End Property

    Public Property EnableManualPeopleSearch As Boolean
        Get
            Return _enableManualPeopleSearch
        End Get
        Set(value As Boolean)
            _enableManualPeopleSearch = value
            OnPropertyChanged(EnableManualPeopleSearchEventArgs)
            _wasModified = True
        End Set
    End Property

    ''' <summary>
    ''' Reads and writes the StatusLayoutXML column of _row directly, with no backing field. DBNull
    ''' comes back as Nothing, and setting it does not mark the object modified.
    ''' </summary>
    Public Property SerializedStatusLayout() As Byte()
        Get
            If IsDBNull(_row("StatusLayoutXML")) Then
                Return Nothing
            Else
                Return DirectCast(_row("StatusLayoutXML"), Byte())
            End If
        End Get
        Set(value As Byte())
            _row("StatusLayoutXML") = value
            OnPropertyChanged(SerializedStatusLayoutEventArgs)
        End Set
    End Property

#End Region

#Region " Constructor "

    Protected Friend Sub New(parent As ValvivioPrincipal)
        ' The base constructor must receive the row before LoadValuesFromXML runs, because loading
        ' reads _row. Parent is assigned only afterwards, so the load code uses
        ' Thread.CurrentPrincipal rather than Parent to find the enrolled sites.
        MyBase.New(DAL.ValvivioPrincipalPreferences.GetPreferences(DirectCast(parent, ValvivioPrincipal).ID))
        LoadValuesFromXML()
        Me.Parent = parent
    End Sub

#End Region

#Region " Methods - Private "

    ''' <summary>
    ''' Reads a full snapshot from _row. It first resets every field to its default so that a reload
    ''' from RejectChanges or Refresh keeps nothing from the previous values, then applies
    ''' PreferencesXML and then RememberedPreferencesXML. It may write back to the database and
    ''' always ends with _wasModified = False.
    ''' </summary>
    Private Sub LoadValuesFromXML()

        'Defaults
        _preferredCulture = System.Threading.Thread.CurrentThread.CurrentUICulture
        _preferredVideoDeviceType = Nothing
        _useAdvancedSearch = False
        _newPersonAddedToAllSites = True
        _videoDeviceUserName = String.Empty
        _cardTemplateFrontID = Nothing
        _cardTemplateBackID = Nothing
        _visitCardTemplateFrontID = Nothing
        _visitCardTemplateBackID = Nothing
        _videoDevicePassword = String.Empty.ToSecureString
        _muteAlarmSound = False
        _autoEnrollCredToAllPersonsSites = True
        _defaultUsersSelectedOnCreateSite = CreateSiteDefaultSelectedUsers.AdministratorsAndMasters
        _corporateID = String.Empty
        _multiSyncType = EPlexSyncTypes.Full
        _multiSyncTimeout = 1
        _bypassPasswordResetRequirement = False
        _enableManualPeopleSearch = False
        ' The collections are cleared in place rather than replaced, so references already handed
        ' out through the public getters stay valid.
        If _preferredSites IsNot Nothing Then
            _preferredSites.Clear()
        End If
        If _defaultSearchCriteria IsNot Nothing Then
            _defaultSearchCriteria.Clear()
        End If
        If _previewOptionalFields IsNot Nothing Then
            ' The handler is detached around Clear. Otherwise clearing during a reload would fire
            ' CollectionChanged and save the remembered preferences halfway through loading.
            RemoveHandler _previewOptionalFields.CollectionChanged, AddressOf PreviewOptionalFields_CollectionChanged
            _previewOptionalFields.Clear()
            AddHandler _previewOptionalFields.CollectionChanged, AddressOf PreviewOptionalFields_CollectionChanged
        End If

        Dim optFieldsNeedSave As Boolean
        Dim preferredSitesNeededChanges As Boolean

        If Not IsDBNull(_row("PreferencesXML")) Then

            'Load Deserialized Data
            Dim deserializer As New XmlSerializer(GetType(SerializedValvivioPrincipalPreferences))
            ' The column holds the XML as a byte array. TryCast yields Nothing if the root element
            ' deserializes to some other type.
            Dim ms As New MemoryStream(DirectCast(_row("PreferencesXML"), Byte()))
            Dim serializedPreferences As SerializedValvivioPrincipalPreferences = TryCast(deserializer.Deserialize(ms), SerializedValvivioPrincipalPreferences)

            'Load properties from the serialized entity
            Dim videoDeviceType As VideoDeviceManufacturerEnum
            ' Enum.TryParse accepts names and numeric text; a number with no matching member, e.g.
            ' "999", still parses. Text that does not parse leaves the field at the default set
            ' above.
            If [Enum].TryParse(serializedPreferences.PreferredVideoDeviceType, videoDeviceType) Then
                _preferredVideoDeviceType = videoDeviceType
            End If
            ' The remaining values are copied straight into the fields and not through the
            ' setters, so the CorporateID hex check, the length attributes and per-property
            ' notifications are all skipped. RaisePropertyChangedEvents below sends the
            ' notifications afterwards.
            _useAdvancedSearch = serializedPreferences.UseAdvancedSearch
            _newPersonAddedToAllSites = serializedPreferences.NewPersonAddedToAllSites
            _videoDeviceUserName = serializedPreferences.VideoDeviceUserName
            _cardTemplateFrontID = serializedPreferences.CardTemplateFrontID
            _cardTemplateBackID = serializedPreferences.CardTemplateBackID
            _visitCardTemplateFrontID = serializedPreferences.VisitCardTemplateFrontID
            _visitCardTemplateBackID = serializedPreferences.VisitCardTemplateBackID
            _videoDevicePassword = serializedPreferences.VideoDevicePassword.ToSecureString
            _muteAlarmSound = serializedPreferences.HealthProblemSoundMuted
            _autoEnrollCredToAllPersonsSites = serializedPreferences.EnrollCredentialToAllPersonsSites
            _defaultUsersSelectedOnCreateSite = serializedPreferences.DefaultUsersSelectedOnCreateSite
            _corporateID = serializedPreferences.CorporateID
            _multiSyncType = serializedPreferences.MultiSyncType
            _multiSyncTimeout = serializedPreferences.MultiSyncTimeout
            _bypassPasswordResetRequirement = serializedPreferences.BypassPasswordResetRequirement
            _enableManualPeopleSearch = serializedPreferences.EnableManualPeopleSearch

            If _preferredSites IsNot Nothing Then
                _preferredSites.Clear()
            End If

            ' Keeps only the sites the current principal is enrolled in. For example, if three
            ' site IDs are stored and one is no longer enrolled, the list ends with two, and the
            ' flag causes SavePreferences to write back the shorter list.
            For Each siteID As Guid In serializedPreferences.PreferredSites
                Dim item As Site = (DirectCast(System.Threading.Thread.CurrentPrincipal, ValvivioPrincipal).EnrolledSites.FirstOrDefault(Function(x) Equals(x.ID, siteID)))
                If item IsNot Nothing Then
                    PreferredSites.Add(item)
                Else
                    'we try to reselect from sites the user has been enrolled to,
                    'otherwise the configuration could get stuck in a loop with invalid data
                    preferredSitesNeededChanges = True
                End If
            Next
            If serializedPreferences.PreferredCulture Is Nothing Then
                _preferredCulture = System.Threading.Thread.CurrentThread.CurrentUICulture
            Else
                ' GetCultureInfo takes the stored culture name. When no name was stored, the
                ' thread's UI culture is used as the fallback.
                _preferredCulture = CultureInfo.GetCultureInfo(serializedPreferences.PreferredCulture)
            End If
            If serializedPreferences.DefaultSearchCriteria IsNot Nothing Then
                _defaultSearchCriteria = New SearchCriteria(serializedPreferences.DefaultSearchCriteria)
            End If
            ' Optional fields are taken from the main preferences only when no list exists yet,
            ' that is on the first load. A non-empty stored list sets optFieldsNeedSave so that
            ' both blobs are rewritten further down.
            If _previewOptionalFields Is Nothing Then
                If serializedPreferences.PreviewOptionalFields IsNot Nothing AndAlso serializedPreferences.PreviewOptionalFields.Count > 0 Then
                    optFieldsNeedSave = True
                    _previewOptionalFields = New PreviewOptionalFieldList

                    For Each item As SerializedPreviewOptionalField In serializedPreferences.PreviewOptionalFields
                        Try
                            ' A Nothing site ID means a common optional field. Otherwise the field
                            ' is site-specific and is paired with the matching site from the
                            ' principal's enrolled sites.
                            If item.PreviewOptionalFieldSiteID Is Nothing Then
                                If ApplicationSettings.CommonOptionalFields IsNot Nothing Then
                                    _previewOptionalFields.Add(New PreviewOptionalField(ApplicationSettings.CommonOptionalFields.FirstOrDefault(item.PreviewOptionalFieldID)))
                                End If
                            Else
                                If ApplicationSettings.SiteOptionalFields IsNot Nothing Then
                                    _previewOptionalFields.Add(New PreviewOptionalField(ApplicationSettings.SiteOptionalFields.FirstOrDefault(item.PreviewOptionalFieldID), DirectCast(System.Threading.Thread.CurrentPrincipal, ValvivioPrincipal).EnrolledSites.FirstOrDefault(Function(x) x.ID.Equals(item.PreviewOptionalFieldSiteID))))
                                End If
                            End If

                        Catch ex As ArgumentNullException
                            'We don't add optional fields unless we have found a site to map them to 
                            Continue For
                        End Try
                    Next

                    ' The handler is attached only after the list is filled, so the adds above do
                    ' not each trigger a remembered-preferences save.
                    AddHandler _previewOptionalFields.CollectionChanged, AddressOf PreviewOptionalFields_CollectionChanged
                End If
            End If
            ' Fields were assigned directly, so bindings are told about all of the reloaded values
            ' at once.
            RaisePropertyChangedEvents()
        Else
            _preferredCulture = System.Threading.Thread.CurrentThread.CurrentUICulture

        End If

        'Remembered (Overwritten) Preferences
        If Not IsDBNull(_row("RememberedPreferencesXML")) Then
            Dim deserializer As New XmlSerializer(GetType(SerializedValvivioPrincipalRememberedPreferences))
            Dim ms As New MemoryStream(DirectCast(_row("RememberedPreferencesXML"), Byte()))
            Dim serializedRememberedPreferences As SerializedValvivioPrincipalRememberedPreferences = TryCast(deserializer.Deserialize(ms), SerializedValvivioPrincipalRememberedPreferences)

            ' Remembered preferences replace the list. A non-empty remembered list clears whatever
            ' came from the main XML and cancels the pending save, since the remembered copy
            ' already exists. An empty remembered list leaves the current entries in place.
            If _previewOptionalFields IsNot Nothing Then
                RemoveHandler _previewOptionalFields.CollectionChanged, AddressOf PreviewOptionalFields_CollectionChanged

                If serializedRememberedPreferences.PreviewOptionalFields IsNot Nothing AndAlso serializedRememberedPreferences.PreviewOptionalFields.Count > 0 Then
                    optFieldsNeedSave = False

                    _previewOptionalFields.Clear()
                End If
            Else
                _previewOptionalFields = New PreviewOptionalFieldList
            End If

            ' Entries are rebuilt the same way as in the main-preferences branch, and an
            ' ArgumentNullException skips only the failing entry.
            For Each item As SerializedPreviewOptionalField In serializedRememberedPreferences.PreviewOptionalFields
                Try
                    If item.PreviewOptionalFieldSiteID Is Nothing Then
                        If ApplicationSettings.CommonOptionalFields IsNot Nothing Then
                            _previewOptionalFields.Add(New PreviewOptionalField(ApplicationSettings.CommonOptionalFields.FirstOrDefault(item.PreviewOptionalFieldID)))
                        End If
                    Else
                        If ApplicationSettings.SiteOptionalFields IsNot Nothing Then
                            _previewOptionalFields.Add(New PreviewOptionalField(ApplicationSettings.SiteOptionalFields.FirstOrDefault(item.PreviewOptionalFieldID), DirectCast(System.Threading.Thread.CurrentPrincipal, ValvivioPrincipal).EnrolledSites.FirstOrDefault(Function(x) x.ID.Equals(item.PreviewOptionalFieldSiteID))))
                        End If
                    End If
                Catch ex As ArgumentNullException
                    'We don't add optional fields unless we have found a site to map them to 
                    Continue For
                End Try
            Next

            AddHandler _previewOptionalFields.CollectionChanged, AddressOf PreviewOptionalFields_CollectionChanged
        End If

        ' The remembered copy is written first, then the main preferences. Both Save methods
        ' return silently when CanConnect is False, so that load leaves the data as it was.
        If optFieldsNeedSave Then
            SaveRememberedPreferences()
            SavePreferences()
        End If

        If preferredSitesNeededChanges Then
            SavePreferences()
        End If

        'This step happens after the load from database
        If _row.RowState = DataRowState.Added Then
            Try
                SaveEmptyPreferences()
            Catch ex As Exception
                'Nothing to do on fail
                'We need to make sure no exceptions are thrown from the constructor, otherwise the object doesn't get built.
                ErrorManagement.LogError(ex.ToString)
                DAL.DatabaseState.CanConnect = False
            End Try
        End If
        ' Reset last, because loading and any write-backs above are not user edits.
        _wasModified = False
    End Sub

    ''' <summary>
    ''' Writes the initial record for a new row. It follows the same connection, transaction and
    ''' error pattern as SavePreferences.
    ''' </summary>
    Private Sub SaveEmptyPreferences()
        'Save the status of the database access - In case a previous save didn't do this
        If Not DatabaseState.CanConnect Then Exit Sub

        'If the user isn't on our domain this statement will throw an SQL exception
        Try
            Using conn As System.Data.Common.DbConnection = Common.GetNewConnection
                conn.Open()
                Using t As System.Data.Common.DbTransaction = conn.BeginTransaction()
                    Try
                        Valvivio.DAL.ValvivioPrincipalPreferences.SaveEmptyPreferences(_row, t)
                        t.Commit()
                        ' AcceptChanges runs only after Commit, so the row's Added or Modified
                        ' state is kept when the write fails and a later attempt can retry it.
                        Valvivio.DAL.Common.AcceptChanges(_row)
                        _wasModified = False
                    Catch ex As Exception
                        'log the error and throw
                        ErrorManagement.LogError(String.Format("{1}{0}{2}{0}", Environment.NewLine, ex.ToString, ex.StackTrace))
                        t.Rollback()
                        ' Any failure inside the transaction is rethrown as a plain Exception with
                        ' a localized message. A SqlException raised here therefore reaches the
                        ' caller and is not caught by the outer SqlException handler.
                        Throw New Exception(GetResource("ErrorEncounteredSaving"), ex)
                    End Try
                End Using
            End Using
        Catch ex As SqlException
            ErrorManagement.LogError(ex.ToString)
            DatabaseState.CanConnect = False
        End Try
    End Sub

#End Region

#Region " Methods - Public "

    Public Sub SavePreferences()
        'Save the status of the database access - In case a previous save didn't do this
        If Not DatabaseState.CanConnect Then Exit Sub

        'If the user isn't on our domain this statement will throw an SQL exception
        Try
            Using conn As System.Data.Common.DbConnection = Common.GetNewConnection
                conn.Open()

                Using t As System.Data.Common.DbTransaction = conn.BeginTransaction()

                    Try
                        ' Serializes the current field values into a new stream, and ToArray
                        ' copies the whole buffer no matter where the stream position is.
                        Valvivio.DAL.ValvivioPrincipalPreferences.SavePreferences(_row, SerializePreferences().ToArray, t)

                        t.Commit()
                        Valvivio.DAL.Common.AcceptChanges(_row)
                        ' A successful save clears the dirty flag. On failure the flag stays True.
                        _wasModified = False
                    Catch ex As Exception
                        'log the error and throw
                        ErrorManagement.LogError(String.Format("{1}{0}{2}{0}", Environment.NewLine, ex.ToString, ex.StackTrace))
                        t.Rollback()
                        Throw New Exception(GetResource("ErrorEncounteredSaving"), ex)
                    End Try
                End Using
            End Using
        Catch ex As SqlException
            'This method could be called when no internet connection is available, so don't do anything (problem should have already been logged)
            ErrorManagement.LogError(ex.ToString)
            DatabaseState.CanConnect = False
        End Try
    End Sub

    ''' <summary>
    ''' Saves only the remembered-preferences blob. It leaves _wasModified unchanged, so pending
    ''' edits to the main preferences are still reported as modified.
    ''' </summary>
    Public Sub SaveRememberedPreferences()
        'Save the status of the database access - In case a previous save didn't do this
        If Not DatabaseState.CanConnect Then Exit Sub

        'If the user isn't on our domain this statement will throw an SQL exception
        Try
            Using conn As System.Data.Common.DbConnection = Common.GetNewConnection
                conn.Open()

                Using t As System.Data.Common.DbTransaction = conn.BeginTransaction()

                    Try
                        ' This runs from the CollectionChanged handler as well as from explicit
                        ' calls, so every change to the preview optional field list ends up here.
                        Valvivio.DAL.ValvivioPrincipalPreferences.SaveRememberedPreferences(_row, SerializeRememberedPreferences().ToArray, t)

                        t.Commit()
                        Valvivio.DAL.Common.AcceptChanges(_row)
                    Catch ex As Exception
                        'log the error and throw
                        ErrorManagement.LogError(String.Format("{1}{0}{2}{0}", Environment.NewLine, ex.ToString, ex.StackTrace))
                        t.Rollback()
                        Throw New Exception(GetResource("ErrorEncounteredSaving"), ex)
                    End Try
                End Using
            End Using
        Catch ex As SqlException
            'This method could be called when no internet connection is available, so don't do anything (problem should have already been logged)
            ErrorManagement.LogError(ex.ToString)
            DatabaseState.CanConnect = False
        End Try
    End Sub

    ''' <summary>
    ''' Persists whatever bytes were last assigned to SerializedStatusLayout. A layout must be set
    ''' first: with a DBNull column the getter returns Nothing, ToArray throws, and the inner catch
    ''' reports it as a save error.
    ''' </summary>
    Public Sub SaveStatusLayout()
        'Save the status of the database access - In case a previous save didn't do this
        If Not DatabaseState.CanConnect Then Exit Sub

        'If the user isn't on our domain this statement will throw an SQL exception
        Try
            Using conn As System.Data.Common.DbConnection = Common.GetNewConnection
                conn.Open()

                Using t As System.Data.Common.DbTransaction = conn.BeginTransaction()

                    Try
                        Valvivio.DAL.ValvivioPrincipalPreferences.SaveStatusLayout(_row, SerializedStatusLayout.ToArray, t)

                        t.Commit()
                        Valvivio.DAL.Common.AcceptChanges(_row)
                    Catch ex As Exception
                        'log the error and throw
                        ErrorManagement.LogError(String.Format("{1}{0}{2}{0}", Environment.NewLine, ex.ToString, ex.StackTrace))
                        t.Rollback()
                        Throw New Exception(GetResource("ErrorEncounteredSaving"), ex)
                    End Try
                End Using
            End Using
        Catch ex As SqlException
            'This method could be called when no internet connection is available, so don't do anything (problem should have already been logged)
            ErrorManagement.LogError(ex.ToString)
            DatabaseState.CanConnect = False
        End Try
    End Sub

    Public Overrides Sub RejectChanges()

        'We want to avoid the possibility of attempting to detach and then immediately attach, which would result in that row appearing twice in the datatable.
        'This can come about as a consequence of is the OptionalDeviceFields collection, which causes a detach.
        If _row.Table.Rows.IndexOf(_row) = -1 Then
            _row.CancelEdit()
        End If
        MyBase.RejectChanges()
        ' A row left Detached by the base rejection has no columns to read. Otherwise the fields
        ' are reloaded so they match the restored row values.
        If _row.RowState <> DataRowState.Detached Then
            LoadValuesFromXML()
        End If
    End Sub

    Public Sub Refresh()
        DAL.ValvivioPrincipalPreferences.GetPreferences(Parent.ID)
        ' LoadValuesFromXML works on the current _row, resetting every field and reapplying
        ' whatever the preference columns contain.
        LoadValuesFromXML()
    End Sub

    Protected Friend Overrides Sub Delete()
        DAL.ValvivioPrincipalPreferences.Delete(_row)
    End Sub

    ''' <summary>
    ''' The stream is returned positioned at its end. Callers use ToArray; to read it with Read or
    ''' CopyTo, Position must first be set to 0.
    ''' </summary>
    Public Function SerializePreferences() As System.IO.MemoryStream

        Dim Serializer As New XmlSerializer(GetType(SerializedValvivioPrincipalPreferences))
        Dim Stream As New MemoryStream
        Serializer.Serialize(Stream, New SerializedValvivioPrincipalPreferences(Me))
        Return Stream

    End Function

    Public Function SerializeRememberedPreferences() As System.IO.MemoryStream

        Dim Serializer As New XmlSerializer(GetType(SerializedValvivioPrincipalRememberedPreferences))
        Dim Stream As New MemoryStream
        Serializer.Serialize(Stream, New SerializedValvivioPrincipalRememberedPreferences(Me))
        Return Stream

    End Function

    ''' <summary>
    ''' Attached only while the list is not being rebuilt, so it reacts to changes made by callers
    ''' and not to loading or disposal.
    ''' </summary>
    Private Sub PreviewOptionalFields_CollectionChanged(sender As Object, e As Specialized.NotifyCollectionChangedEventArgs)
        'Immediately store this preference so that it is there from when the application is next run.
        SaveRememberedPreferences()
    End Sub

    ''' <summary>
    ''' Used after a bulk load, when fields were assigned without going through the setters.
    ''' PreferredCulture and HealthProblemsMuteAlarmSound have no event args and are not notified.
    ''' </summary>
    Protected Overrides Sub RaisePropertyChangedEvents()
        OnPropertyChanged(AutoEnrollCredToAllPersonsSitesEventArgs)
        OnPropertyChanged(CardTemplateFrontIDEventArgs)
        OnPropertyChanged(CardTemplateBackIDEventArgs)
        OnPropertyChanged(VisitCardTemplateFrontIDEventArgs)
        OnPropertyChanged(VisitCardTemplateBackIDEventArgs)
        OnPropertyChanged(VideoDeviceUserNameEventArgs)
        OnPropertyChanged(VideoDevicePasswordEventArgs)
        OnPropertyChanged(NewPersonAddedToAllSitesEventArgs)
        OnPropertyChanged(UseAdvancedSearchEventArgs)
        OnPropertyChanged(DefaultUsersSelectedOnCreateSiteEventArgs)
        OnPropertyChanged(CorporateIDEventArgs)
        OnPropertyChanged(BypassPasswordResetRequirementEventArgs)
        OnPropertyChanged(EnableManualPeopleSearchEventArgs)
        OnPropertyChanged(MultiSyncTypeEventArgs)
        OnPropertyChanged(MultiSyncTimeoutEventArgs)
        OnPropertyChanged(PreferredVideoDeviceTypeEventArgs)
    End Sub

    Protected Friend Overrides Sub CheckForChanges(maxRowVersion As Long)
    End Sub

    Protected Sub OnPropertyChanged(e As PropertyChangedEventArgs)
        ' The event is raised inside a lambda given to MTDispatchHelper.BeginInvoke, not on the
        ' calling line. The shared args instance e is captured and passed to listeners.
        MTDispatchHelper.BeginInvoke(Sub() RaiseEvent PropertyChanged(Me, e))
    End Sub

#End Region

#Region " Events - Overriding "

    Protected Overrides Sub Dispose(disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then

                ' The handler is detached before Clear, so disposing does not trigger a
                ' remembered-preferences save.
                If _previewOptionalFields IsNot Nothing Then
                    RemoveHandler _previewOptionalFields.CollectionChanged, AddressOf PreviewOptionalFields_CollectionChanged

                    _previewOptionalFields.Clear()
                    _previewOptionalFields = Nothing
                End If

                If _preferredCulture IsNot Nothing Then
                    _preferredCulture.ClearCachedData()
                    _preferredCulture = Nothing
                End If


                If _defaultSearchCriteria IsNot Nothing Then
                    _defaultSearchCriteria.Clear()
                    _defaultSearchCriteria = Nothing
                End If


                If _validationErrors IsNot Nothing Then

                    _validationErrors.Clear()
                    _validationErrors = Nothing
                End If

                ReleasePropertyHistory()

                If Parent IsNot Nothing Then
                    ' The row is removed from its table only when the principal has no remaining
                    ' software connections. Otherwise it stays for the other users, and only
                    ' Parent is released.
                    If SoftwareConnections.PrincipalSoftwareConnectionsCount(DirectCast(Parent, ValvivioPrincipal).ID) = 0 Then
                        If _row IsNot Nothing Then
                            ' A row that is not in the table cannot be removed, so only its
                            ' pending edit is cancelled before the reference is dropped.
                            If _row.Table.Rows.IndexOf(_row) = -1 Then
                                _row.CancelEdit()
                            Else
                                _row.Table.Rows.Remove(_row)
                            End If

                            _row = Nothing
                        End If

                    End If

                    Parent = Nothing
                End If

            End If

        End If
        ' This is set even when disposing is False, so a later Dispose(True) skips the managed
        ' cleanup.
        Me.disposedValue = True
    End Sub

#End Region

End Class
