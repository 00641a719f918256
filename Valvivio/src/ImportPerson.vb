''' <summary>
''' Holds people, their credentials, per-site group assignments and optional fields as in-memory
''' objects for an import, with no database access of their own. An ImportPerson starts with empty
''' Credentials and OptionalFields lists. Each ImportCredential and ImportOptionalField takes its
''' owning person as Parent, and each ImportCredentialSiteGroups takes its credential. No
''' constructor adds the child to the parent's list, so callers must set both sides.
''' ImportCredential computes its alternate number forms from Credential helpers when it is built.
''' ImportEPlexDoor tracks a door's credential count and access group IDs.
''' </summary>
Public Class ImportPerson
    Public Property ID As Guid = Guid.NewGuid
    Public Property GivenName As String
    Public Property Surname As String
    Public Property MiddleName As String
    Public Property PersonType As PersonType
    Public Property FullName As String
    Public Property IsActive As Boolean
    Public Property ExtendedEntry As Boolean
    Public Property Email As String
    Public Property PhotoPath As String
    Public Property PhotoName As String
    Public Property PhotoExtension As Valvivio.Enums.ImageExtension
    Public Property Photo As Byte()
    Public Property Comment As String
    Public Property CustomPersonID As String
    Public Property Sites As List(Of Site)

    ' Credentials
    Public Property Credentials As List(Of ImportCredential)

    ' Optional Fields
    Public Property OptionalFields As List(Of ImportOptionalField)

    ''' <summary>
    ''' Only given name, surname, the accessibility flag, person type and sites are required; the
    ''' person defaults to active and the photo extension to jpg. The accessibility argument is
    ''' stored in ExtendedEntry, and PhotoPath and PhotoName are left unset.
    ''' </summary>
    Public Sub New(importGivenName As String, importSurname As String, importAccessibility As Boolean, importPersonType As PersonType, importSites As List(Of Site), Optional importIsActive As Boolean = True, Optional importMiddleName As String = Nothing, Optional importEmail As String = Nothing, Optional importPhoto As Byte() = Nothing, Optional importPhotoExtension As Enums.ImageExtension = Enums.ImageExtension.jpg, Optional importComment As String = Nothing, Optional importCustomPersonID As String = Nothing)
        GivenName = importGivenName
        Surname = importSurname
        MiddleName = importMiddleName
        PersonType = importPersonType
        ' The middle name is used only when the MiddleNameEnabled setting is on and the middle
        ' name has non-whitespace text, and each apostrophe is doubled. For example, Mary, Ann,
        ' O'Neil gives "Mary Ann O''Neil", or "Mary O''Neil" with the setting off.
        If Not ApplicationSettings.AppSettings.MiddleNameEnabled OrElse String.IsNullOrWhiteSpace(MiddleName) Then
            FullName = $"{Replace(GivenName, "'", "''")} {Replace(Surname, "'", "''")}"
        Else
            FullName = $"{Replace(GivenName, "'", "''")} {Replace(MiddleName, "'", "''")} {Replace(Surname, "'", "''")}"
        End If
        IsActive = importIsActive
        ExtendedEntry = importAccessibility
        Email = importEmail
        Photo = importPhoto
        PhotoExtension = importPhotoExtension
        Comment = importComment
        CustomPersonID = importCustomPersonID

        ' Sites Enrolled
        Sites = importSites

        ' Credentials
        Credentials = New List(Of ImportCredential)

        ' Optional Fields
        OptionalFields = New List(Of ImportOptionalField)
    End Sub
End Class

Public Class ImportCredential
    Public Property Parent As ImportPerson
    Public Property ID As Guid = Guid.NewGuid
    Public Property Type As Enums.CredentialType
    Public Property CardFormat As CardFormat
    Public Property Number As String
    Public Property PIN As Integer
    Public Property Name As String
    Public Property FullName As String
    Public Property IsActive As Boolean
    Public Property HasLockdownAccess As Boolean
    Public Property HexNumber As String
    Public Property EPlexHexNumber As String
    Public Property BestNumber As String
    Public Property IsTemporary As Boolean
    Public Property LimitedUses As Integer?
    Public Property OriginalLimitedUses As Integer?
    Public Property ValidFrom As Date?
    Public Property ValidTo As Date?
    Public Property EnablePresent2DoorToggle As Boolean?
    Public Property DeadboltOverrideEnabled As Boolean?
    Public Property Sites As List(Of Site)

    Public Property CredentialSiteGroups As List(Of ImportCredentialSiteGroups)

    ''' <summary>
    ''' Unlike ImportPerson, every argument is required here. HexNumber is stored as the caller
    ''' supplies it and is not derived from Number.
    ''' </summary>
    Public Sub New(importParent As ImportPerson, importCredentialType As Enums.CredentialType, importCardFormat As CardFormat, importNumber As String, importHexNumber As String, importPin As Integer, importCredentialDescription As String, importIsActive As Boolean, importHasLockdownAccess As Boolean, importSites As List(Of Site), importIsTemporary As Boolean, importLimitedUses As Integer?, importValidFrom As Date?, importValidTo As Date?, enableDoorToggle As Boolean?, deadboltOverride As Boolean?)
        Parent = importParent
        Type = importCredentialType
        Number = importNumber
        PIN = importPin
        Name = importCredentialDescription
        IsActive = importIsActive
        HasLockdownAccess = importHasLockdownAccess
        HexNumber = importHexNumber
        Sites = importSites

        CardFormat = importCardFormat

        EnablePresent2DoorToggle = enableDoorToggle

        DeadboltOverrideEnabled = deadboltOverride

        ' Both derived numbers read Number, Type and CardFormat, so those properties must be
        ' assigned first; moving these calls earlier would pass Nothing or default values.
        EPlexHexNumber = Credential.FormatCredentialToEplexHex(Number, Type, CardFormat)

        BestNumber = Credential.FormatCredentialToBestNumber(Number, Type, CardFormat)
        ' A blank or whitespace-only result becomes Nothing, so later code has a single "no
        ' number" case to test.
        If String.IsNullOrWhiteSpace(BestNumber) Then
            BestNumber = Nothing
        End If

        IsTemporary = importIsTemporary
        ' Each optional limit is copied only when present; otherwise the property keeps its
        ' Nothing default. OriginalLimitedUses is not set by this constructor.
        If importLimitedUses.HasValue Then
            LimitedUses = importLimitedUses
        End If
        If importValidFrom.HasValue Then
            ValidFrom = importValidFrom
        End If
        If importValidTo.HasValue Then
            ValidTo = importValidTo
        End If
        ' With no description, FullName is the bare number, unchanged. Otherwise it is "number -
        ' description" with every apostrophe doubled, so 1234 and Bob's card gives "1234 - Bob''s
        ' card".
        If String.IsNullOrWhiteSpace(Name) Then
            FullName = Number
        Else
            FullName = $"{Number} - {Name}"
            FullName = Replace(FullName, "'", "''")
        End If

        ' Sites and Groups
        CredentialSiteGroups = New List(Of ImportCredentialSiteGroups)
    End Sub

    ''' <summary>
    ''' Holds no import state: it passes the site's ID, the groups and the credential count to
    ''' DAL.EPlexDoor.BlockLoadOverLocks and returns that list unchanged.
    ''' </summary>
    Public Shared Function CheckIfLocksWillGoOver(site As Site, grps As List(Of Group), NumberOfCredentials As Integer) As List(Of String)
        Return DAL.EPlexDoor.BlockLoadOverLocks(site.ID, grps, NumberOfCredentials)
    End Function
End Class

Public Class ImportCredentialSiteGroups
    Public Property Parent As ImportCredential
    Public Property Site As Site
    Public Property AssignedGroups As List(Of Group)

    ''' <summary>
    ''' The argument order (site, credential, groups) differs from the property order. The groups
    ''' list is kept by reference, so later changes by the caller show up here.
    ''' </summary>
    Public Sub New(importSite As Site, importCredential As ImportCredential, importGroups As List(Of Group))
        Site = importSite
        Parent = importCredential
        AssignedGroups = importGroups
    End Sub
End Class

Public Class ImportOptionalField
    Public Property Parent As ImportPerson
    Public Property ID As Guid
    Public Property Name As String
    Public Property Value As String

    ''' <summary>
    ''' The ID is supplied by the caller rather than generated, unlike the Guid.NewGuid defaults on
    ''' ImportPerson and ImportCredential.
    ''' </summary>
    Public Sub New(importParent As ImportPerson, optionalFieldID As Guid, optionalFieldName As String, optionalFieldValue As String)
        Parent = importParent
        ID = optionalFieldID
        Name = optionalFieldName
        Value = optionalFieldValue
    End Sub
End Class

''' <summary>
''' Site, ID and name are fixed by the constructor, while TotalCredentialCount can be reassigned
''' afterwards.
''' </summary>
Public Class ImportEPlexDoor ' This is just a repesentation of an EPlexDoor and is not stored in the database
    Private _site_ID As Guid
    Private _id As Guid
    Private _name As String
    Private _totalCredentialCount As Integer
    Private _accessGroups As New List(Of Guid)

    Public ReadOnly Property Site_ID As Guid
        Get
            Return _site_ID
        End Get
    End Property

    Public ReadOnly Property ID As Guid
        Get
            Return _id
        End Get
    End Property

    Public ReadOnly Property Name As String
        Get
            Return _name
        End Get
    End Property

    Public Property TotalCredentialCount As Integer
        Get
            Return _totalCredentialCount
        End Get
        Set(value As Integer)
            _totalCredentialCount = value
        End Set
    End Property

    ''' <summary>
    ''' Returns the live list rather than a copy, so callers can change it as well as
    ''' AddAccessGroup.
    ''' </summary>
    Public ReadOnly Property AccessGroups() As List(Of Guid)
        Get
            Return _accessGroups
        End Get
    End Property

    ''' <summary>
    ''' Appends without checking, so adding the same group twice stores it twice.
    ''' </summary>
    Public Sub AddAccessGroup(Group_ID As Guid)
        _accessGroups.Add(Group_ID)
    End Sub

    ''' <summary>
    ''' The access group list always starts empty; CredCount only seeds the initial total.
    ''' </summary>
    Public Sub New(site_ID As Guid, EPD_ID As Guid, EPD_Name As String, CredCount As Integer)
        _site_ID = site_ID
        _id = EPD_ID
        _name = EPD_Name
        _totalCredentialCount = CredCount
    End Sub
End Class
