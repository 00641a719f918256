''' <summary>
''' Describes bulk-edit requests as plain data: each setting pairs a property name with a new Value,
''' and container classes group these settings with the credential IDs, people or person IDs they
''' apply to, plus a FullUpload flag. CredentialGroupsUpdateSetting always targets "Groups", starts
''' its Value at False and exposes it as AddGroup, so Value must stay a Boolean or that getter's
''' DirectCast fails. Optional field edits carry a field ID, text value and edit flag, and the
''' shorter constructor leaves Site as Nothing. Constructors store caller lists without copying
''' them, and lock checks and people lookups are passed on to DAL.EPlexDoor and PersonPool.
''' </summary>
Public MustInherit Class BulkUpdateSetting

    Public Property PropertyToUpdate() As String

    Public Sub New(ByVal propertyName As String)
        Me.PropertyToUpdate = propertyName
    End Sub

End Class

Public Class CredentialBulkUpdateSettings
    Public Property CredentialIDs As List(Of Guid)
    Public Property UpdateSettings As List(Of CredentialUpdateSetting)
    Public Property FullUpload As Boolean

    Public Sub New()
        Me.CredentialIDs = New List(Of Guid)
        Me.UpdateSettings = New List(Of CredentialUpdateSetting)
    End Sub

    Public Sub New(ByVal credentialIDs As List(Of Guid), FullUpload As Boolean)
        Me.CredentialIDs = credentialIDs
        Me.UpdateSettings = New List(Of CredentialUpdateSetting)
        Me.FullUpload = FullUpload
    End Sub
End Class

Public Class CredentialUpdateSetting
    Inherits BulkUpdateSetting

    Public Property Value As Object

    Public Sub New(ByVal propertyName As String, ByVal newValue As Object)
        MyBase.New(propertyName)
        Me.Value = newValue
    End Sub

End Class

Public Class CredentialGroupsUpdateSetting
    Inherits CredentialUpdateSetting

    Private _site As Site
    Private ReadOnly _groupIDs As List(Of Guid)

    Public Property Site As Site
        Get
            Return _site
        End Get
        Set(ByVal value As Site)
            _site = value
        End Set
    End Property

    Public ReadOnly Property GroupIDs As List(Of Guid)
        Get
            Return _groupIDs
        End Get
    End Property

    Public Property AddGroup As Boolean
        Get
            Return DirectCast(Value, Boolean)
        End Get
        Set(value As Boolean)
            Me.Value = value
        End Set
    End Property

    Public Sub New(ByVal s As Site)
        MyBase.New("Groups", False)
        _site = s
        _groupIDs = New List(Of Guid)
    End Sub

    Public Sub New(ByVal s As Site, ByVal gIDs As List(Of Guid))
        MyBase.New("Groups", False)
        _site = s
        _groupIDs = gIDs
    End Sub

    Public Sub New(ByVal s As Site, ByVal gIDs As List(Of Guid), ByVal addGroup As Boolean)
        MyBase.New("Groups", False)
        _site = s
        _groupIDs = gIDs
        Value = addGroup
    End Sub

    Public Shared Function CheckIfLocksWillGoOver(Site_ID As Guid, Group_IDs As List(Of Guid), Credential_IDs As List(Of Guid)) As Object
        Return DAL.EPlexDoor.BulkUpdateOverLocks(Site_ID, Group_IDs, Credential_IDs)
    End Function

End Class

Public Class PersonBulkUpdateSettings

    Public Property People As List(Of Person)
    Public Property UpdateSettings As List(Of PersonUpdateSetting)
    Public Property FullUpload As Boolean


    Public Sub New()
        Me.People = New List(Of Person)
        Me.UpdateSettings = New List(Of PersonUpdateSetting)
    End Sub

    Public Sub New(ByVal people As List(Of Person), fullUpload As Boolean)
        Me.People = people
        Me.UpdateSettings = New List(Of PersonUpdateSetting)
        Me.FullUpload = fullUpload
    End Sub

End Class

Public Class PersonUpdateSetting
    Inherits BulkUpdateSetting

    Public Property Value As Object

    Public Sub New(ByVal propertyName As String, ByVal newValue As Object)
        MyBase.New(propertyName)
        Me.Value = newValue
    End Sub

End Class

Public Class OptionalFieldsBulkUpdateSettings

    Public Property PersonIDs As List(Of Guid)
    Public Property CommonOptionalFieldsUpdateSettings As List(Of OptionalFieldsUpdateSettings)
    Public Property SiteOptionalFieldsUpdateSettings As List(Of OptionalFieldsUpdateSettings)

    Public Sub New(ByVal ids As List(Of Guid), commonFields As List(Of OptionalFieldsUpdateSettings), siteFields As List(Of OptionalFieldsUpdateSettings))
        Me.PersonIDs = ids
        Me.CommonOptionalFieldsUpdateSettings = commonFields
        Me.SiteOptionalFieldsUpdateSettings = siteFields
    End Sub

End Class

Public Class OptionalFieldsUpdateSettings

    Public Property Site As Site
    Public Property OptionalFieldID As Guid
    Public Property FieldValue As String
    Public Property EditValue As Boolean

    ''' <summary>
    ''' Constructor for adding update settings to OptionalFieldsBulkUpdateSettings object
    ''' </summary>
    ''' <param name="selectedSite">The selected site</param>
    ''' <param name="id">The optionalfield id</param>
    ''' <param name="newValue">The new value for the field</param>
    ''' <param name="isEditing">Boolean </param>
    Public Sub New(selectedSite As Site, ByVal id As Guid, ByVal newValue As String, ByVal isEditing As Boolean)
        Me.Site = selectedSite
        Me.OptionalFieldID = id
        Me.FieldValue = newValue
        Me.EditValue = isEditing
    End Sub

    Public Sub New(ByVal id As Guid, ByVal newValue As String, ByVal isEditing As Boolean)
        Me.OptionalFieldID = id
        Me.FieldValue = newValue
        Me.EditValue = isEditing
    End Sub

End Class

'Bulk Update Helper Class
Public Class BulkUpdate

    Public Shared Function GetPeople(ByVal psc As PersonSearchCriteria) As List(Of Person)
        Dim people As New List(Of Person)
        people.AddRange(PersonPool.GetPeople(psc))
        Return people
    End Function

End Class
