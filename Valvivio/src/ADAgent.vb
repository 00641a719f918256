Imports System.ComponentModel
Imports System.DirectoryServices
Imports System.Security.Principal

''' <summary>
''' The Active Directory agent settings, and the sync that brings the members of the sync group
''' into the database as people with their credential, sites and groups.
''' </summary>
Public Class ADAgent
    Inherits UniqueBase

    Private Const AccountDisabledFlag As Integer = &H2

    Private _savedSystemTransaction As SystemTransaction

    Protected Friend Sub New(ByVal row As DataRow)
        MyBase.New(row)
    End Sub

#Region " Settings "
    Private Function Value(column As String) As Object
        Dim v = _row(column, If(_row.RowState = DataRowState.Deleted, DataRowVersion.Original, DataRowVersion.Default))
        Return If(IsDBNull(v), Nothing, v)
    End Function

    Private Sub SetValue(column As String, oldValue As Object, newValue As Object)
        _propertyHistory.Add(column, oldValue, Me)
        _row(column) = newValue
        OnPropertyChanged(New PropertyChangedEventArgs(column))
    End Sub

    ''' <summary>The directory attribute that holds a user's credential number.</summary>
    Public Property CredentialProperty As String
        Get
            Return CStr(If(Value("CredentialProperty"), String.Empty))
        End Get
        Set(value As String)
            SetValue("CredentialProperty", CredentialProperty, value)
        End Set
    End Property

    ''' <summary>The directory attribute that names a user's sites.</summary>
    Public Property SiteProperty As String
        Get
            Return CStr(If(Value("SiteProperty"), String.Empty))
        End Get
        Set(value As String)
            SetValue("SiteProperty", SiteProperty, value)
        End Set
    End Property

    ''' <summary>The directory group whose members are synced.</summary>
    Public Property SyncGroup As String
        Get
            Return CStr(If(Value("SyncGroup"), String.Empty))
        End Get
        Set(value As String)
            SetValue("SyncGroup", SyncGroup, value)
        End Set
    End Property

    Public Property SyncEnabled As Boolean
        Get
            Return CBool(If(Value("SyncEnabled"), False))
        End Get
        Set(value As Boolean)
            SetValue("SyncEnabled", SyncEnabled, value)
        End Set
    End Property

    Public Property UseGlobalCatalog As Boolean
        Get
            Return CBool(If(Value("UseGlobalCatalog"), False))
        End Get
        Set(value As Boolean)
            SetValue("UseGlobalCatalog", UseGlobalCatalog, value)
        End Set
    End Property

    Public Property SyncAccessToAllCredentials As Boolean
        Get
            Return CBool(If(Value("SyncAccessToAllCredentials"), False))
        End Get
        Set(value As Boolean)
            SetValue("SyncAccessToAllCredentials", SyncAccessToAllCredentials, value)
        End Set
    End Property

    ''' <summary>The type given to the credentials the sync creates.</summary>
    Public Property CredentialType As Enums.CredentialType
        Get
            Return CType(CInt(If(Value("CredentialType"), 0)), Enums.CredentialType)
        End Get
        Set(value As Enums.CredentialType)
            SetValue("CredentialType", CredentialType, CInt(value))
        End Set
    End Property

    ''' <summary>What happens to a person's other credentials when the directory number changes.</summary>
    Public Property OnCredentialChange As Enums.ADCredentialChangedOption
        Get
            Return CType(CInt(If(Value("OnCredentialChange"), 0)), Enums.ADCredentialChangedOption)
        End Get
        Set(value As Enums.ADCredentialChangedOption)
            SetValue("OnCredentialChange", OnCredentialChange, CInt(value))
        End Set
    End Property

    ''' <summary>The most groups a synced credential may have on a site.</summary>
    Public ReadOnly Property MaxGroups As Integer
        Get
            Return CredentialSettingsBySite.MaxGroups
        End Get
    End Property

    Public Overrides ReadOnly Property WasModified As Boolean
        Get
            Return _row.RowState <> DataRowState.Unchanged
        End Get
    End Property
#End Region

#Region " Directory "
    Private Shared ReadOnly AttributeNames As New Dictionary(Of Enums.ADAgentProperties, String) From {
        {Enums.ADAgentProperties.GivenName, "givenName"}, {Enums.ADAgentProperties.Surname, "sn"},
        {Enums.ADAgentProperties.FullName, "displayName"}, {Enums.ADAgentProperties.AccountName, "sAMAccountName"},
        {Enums.ADAgentProperties.Email, "mail"}, {Enums.ADAgentProperties.UserPrincipalName, "userPrincipalName"},
        {Enums.ADAgentProperties.WorkNumber, "telephoneNumber"}, {Enums.ADAgentProperties.StreetAddress, "streetAddress"},
        {Enums.ADAgentProperties.City, "l"}, {Enums.ADAgentProperties.Province, "st"},
        {Enums.ADAgentProperties.PostalCode, "postalCode"}, {Enums.ADAgentProperties.Country, "co"},
        {Enums.ADAgentProperties.HomePhone, "homePhone"}, {Enums.ADAgentProperties.Mobile, "mobile"},
        {Enums.ADAgentProperties.Info, "info"}, {Enums.ADAgentProperties.Title, "title"},
        {Enums.ADAgentProperties.Department, "department"}, {Enums.ADAgentProperties.Company, "company"}}

    ''' <summary>
    ''' The attribute a property is read from: the fixed directory name, the configured credential
    ''' or site attribute, or the given name for a custom (optional field) property.
    ''' </summary>
    Private Function AttributeName(ByVal propertyType As Enums.ADAgentProperties, ByVal customName As String) As String
        Select Case propertyType
            Case Enums.ADAgentProperties.CredentialNumber : Return CredentialProperty
            Case Enums.ADAgentProperties.SiteID : Return SiteProperty
            Case Enums.ADAgentProperties.Custom : Return customName
            Case Else : Return AttributeNames(propertyType)
        End Select
    End Function

    ''' <summary>
    ''' A user's value of a property, as text; Nothing when the user has none. The SID is given in
    ''' its "S-1-5-..." form.
    ''' </summary>
    Public Function GetPropertyInfo(ByVal propertyType As Enums.ADAgentProperties, ByVal user As DirectoryEntry, Optional ByVal customName As String = Nothing) As String
        If user Is Nothing Then Return Nothing
        If propertyType = Enums.ADAgentProperties.SID Then
            Dim sid = user.Properties("objectSid").Value
            Return If(TypeOf sid Is Byte(), New SecurityIdentifier(DirectCast(sid, Byte()), 0).Value, Nothing)
        End If
        Dim name = AttributeName(propertyType, customName)
        If String.IsNullOrEmpty(name) OrElse Not user.Properties.Contains(name) Then Return Nothing
        Dim values = user.Properties(name)
        If values.Count = 0 Then Return Nothing
        Return String.Join(";", values.Cast(Of Object).Select(Function(v) v.ToString))
    End Function

    ''' <summary>False when the user's account is disabled in the directory.</summary>
    Public Function IsAccountActive(ByVal user As DirectoryEntry) As Boolean
        Dim control = user.Properties("userAccountControl").Value
        If control Is Nothing Then Return True
        Return (CInt(control) And AccountDisabledFlag) = 0
    End Function

    ''' <summary>The names (CN) of the directory groups the user belongs to.</summary>
    Public Function GetGroups(ByVal user As DirectoryEntry) As IEnumerable(Of String)
        Dim result As New List(Of String)
        If Not user.Properties.Contains("memberOf") Then Return result
        For Each dn In user.Properties("memberOf")
            Dim first = dn.ToString.Split(","c)(0)
            result.Add(If(first.StartsWith("CN=", StringComparison.OrdinalIgnoreCase), first.Substring(3), first))
        Next
        Return result
    End Function

    Private Function SearchRoot() As DirectoryEntry
        Return New DirectoryEntry(If(UseGlobalCatalog, "GC:", "LDAP:") & "//" & Environment.UserDomainName)
    End Function

    ''' <summary>The directory user with the given SID; Nothing when the directory has none.</summary>
    Public Function FindUserBySID(ByVal sid As String) As DirectoryEntry
        Try
            Using searcher As New DirectorySearcher(SearchRoot(), String.Format("(objectSid={0})", sid))
                Dim found = searcher.FindOne()
                Return If(found Is Nothing, Nothing, found.GetDirectoryEntry())
            End Using
        Catch ex As Exception
            ErrorManagement.LogError(ex.ToString)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Syncs every member of the sync group: a new member becomes a person (with the directory's
    ''' credential and sites); a known one has its details, sites, credential and optional fields
    ''' brought up to date. People whose directory account is gone are deleted afterwards.
    ''' </summary>
    Public Sub FindAllValvivioGroupUsers()
        If Not SyncEnabled OrElse String.IsNullOrWhiteSpace(SyncGroup) Then Return
        Dim members As New List(Of DirectoryEntry)
        Try
            Using root = SearchRoot()
                Dim groupDN As String = Nothing
                Using groupSearcher As New DirectorySearcher(root, String.Format("(&(objectClass=group)(cn={0}))", SyncGroup))
                    Dim group = groupSearcher.FindOne()
                    If group Is Nothing Then Return
                    groupDN = group.Properties("distinguishedName")(0).ToString
                End Using
                Using userSearcher As New DirectorySearcher(root, String.Format("(&(objectCategory=person)(objectClass=user)(memberOf={0}))", groupDN))
                    userSearcher.PageSize = 500
                    For Each result As SearchResult In userSearcher.FindAll()
                        members.Add(result.GetDirectoryEntry())
                    Next
                End Using
            End Using
        Catch ex As Exception
            ErrorManagement.LogError(ex.ToString)
            Return
        End Try

        For Each user In members
            Try
                SyncUser(user)
            Catch ex As Exception
                ErrorManagement.LogError(String.Format("{0}{1}{2}", GetPropertyInfo(Enums.ADAgentProperties.SID, user), Environment.NewLine, ex))
            End Try
        Next
        DAL.ADAgent.DeletePeople()
    End Sub

    Private Sub SyncUser(ByVal user As DirectoryEntry)
        Dim credentialNumber = GetPropertyInfo(Enums.ADAgentProperties.CredentialNumber, user)
        Dim siteValue = GetPropertyInfo(Enums.ADAgentProperties.SiteID, user)
        Dim siteLinks As IEnumerable(Of String) = If(String.IsNullOrWhiteSpace(siteValue), New List(Of String), siteValue.Split(";"c).Select(Function(s) s.Trim).Where(Function(s) s.Length > 0).ToList)
        Dim personID = DAL.ADAgent.ADToDBPersonCompare(Me, user)
        If personID = Guid.Empty Then
            Using connection = DAL.Common.GetNewConnection()
                connection.Open()
                Using transaction = connection.BeginTransaction
                    personID = DAL.ADAgent.CreateNewPersonWithSID(Me, user, transaction)
                    DAL.ADAgent.AddToSites(personID, user, siteLinks, transaction)
                    If Not String.IsNullOrWhiteSpace(credentialNumber) Then DAL.ADAgent.CreateCredential(Me, personID, credentialNumber, user, transaction)
                    transaction.Commit()
                End Using
            End Using
            If Not String.IsNullOrWhiteSpace(credentialNumber) Then DAL.ADAgent.GroupsForNewlyCreatedCredentialsPublic(Me, personID, credentialNumber, user)
        Else
            DAL.ADAgent.ADToDBAddSiteEnrollment(Me, personID, user, siteLinks)
            DAL.ADAgent.ADToDBRemoveSiteEnrollment(Me, personID, user, siteLinks)
            If String.IsNullOrWhiteSpace(credentialNumber) Then
                DAL.ADAgent.UpdateIntegratedPerson(Me, personID, user, siteLinks)
            Else
                DAL.ADAgent.UpdateIntegratedPerson(Me, personID, user, credentialNumber, siteLinks)
            End If
        End If
        DAL.ADAgent.ADToDBOptionalFields(Me, personID, user)
    End Sub
#End Region

#Region " Save "
    Friend Sub Save(ByVal transaction As DbTransaction)
        If _row.RowState = DataRowState.Unchanged Then Return
        PreSave()
        If _row.RowState = DataRowState.Detached Then DAL.ADAgent.Add(_row)
        DAL.ADAgent.Save(_row, transaction)
        If _propertyHistory.Count > 0 Then
            _savedSystemTransaction = PropertyHistory.CreateSystemTransaction(Enums.SystemTransactionType.Updated, New List(Of Object)({Me}), _propertyHistory, Nothing, "", Utils.GetResource("ADAgent"))
            _savedSystemTransaction.Save(transaction)
        End If
    End Sub

    Friend Sub AcceptChanges()
        If _row.RowState <> DataRowState.Detached Then DAL.ADAgent.AcceptChanges(_row)
        If _savedSystemTransaction IsNot Nothing Then _savedSystemTransaction.AcceptChanges()
        _savedSystemTransaction = Nothing
        _propertyHistory.Clear()
    End Sub

    Public Overrides Sub RejectChanges()
        MyBase.RejectChanges()
        If _savedSystemTransaction IsNot Nothing Then _savedSystemTransaction.RejectChanges()
        _savedSystemTransaction = Nothing
        _propertyHistory.Clear()
        RaisePropertyChangedEvents()
    End Sub

    Public Sub Refresh(Optional ByVal keepChanges As Boolean = False)
        Dim maxRowVersion = DAL.ADAgent.GetMaxRowVersion()
        DAL.ADAgent.Populate(keepChanges, If(keepChanges AndAlso WasModified, New List(Of Guid)({ID}), Nothing))
        CheckForChanges(maxRowVersion)
    End Sub

    Protected Friend Overrides Sub Delete()
        DAL.ADAgent.Delete(_row)
    End Sub

    Protected Friend Overrides Sub CheckForChanges(ByVal maxRowVersion As Long)
        If OriginalRowVersion > maxRowVersion Then RaisePropertyChangedEvents()
    End Sub
#End Region

End Class
