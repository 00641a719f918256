Imports System.Collections.Specialized
Imports System.ComponentModel

''' <summary>
''' The credentials of a person, joined to the person through JoinPersonCredentials. New
''' credentials are added at the end; removed ones are deleted with the person's next save.
''' </summary>
Public Class CredentialList
    Inherits HelperClasses.MTObservableCollection(Of Credential)

    Friend Event CredentialAddedToSiteEvent(ByVal credential As Credential, ByVal site As Site)
    Friend Event ChildPropertyChanged(ByVal sender As Object, ByVal e As PropertyChangedEventArgs)
    Friend Event ChildCollectionChanged(ByVal sender As Object, ByVal e As NotifyCollectionChangedEventArgs)

    Private ReadOnly _parent As Person
    Private ReadOnly addedRows As New Dictionary(Of Credential, DataRow)
    Private ReadOnly deletedRows As New Dictionary(Of Credential, DataRow)

    Protected Friend Sub New(ByVal person As Person)
        MyBase.New(If(person.IsNew, Enumerable.Empty(Of Credential)(), DAL.JoinPersonCredentials.GetCredentials(person)))
        _parent = person
        For Each c In Items
            Hook(c)
        Next
    End Sub

    Private Sub Hook(c As Credential)
        AddHandler c.PropertyChanged, AddressOf CredentialPropertyChanged
        AddHandler c.AddedToSite, AddressOf CredentialAddedToSite
        AddHandler c.SettingsBySite.ChildPropertyChanged, AddressOf CredentialPropertyChanged
        AddHandler c.SettingsBySite.ChildCollectionChanged, AddressOf SettingsCollectionChanged
        AddHandler c.SettingsBySite.CollectionChanged, AddressOf SettingsCollectionChanged
    End Sub

    ''' <summary>
    ''' Adds a new credential of the given type, enrolled in each site of the person.
    ''' </summary>
    Public Function Create(ByVal type As Enums.CredentialType, Optional ByVal cardFormat As CardFormat = Nothing) As Credential
        Dim credential As New Credential(_parent, type, cardFormat)
        For Each enrollment In _parent.LoadedEnrolledSites.ToList
            If enrollment.Site IsNot Nothing Then credential.SettingsBySite.Create(enrollment.Site)
        Next
        Add(credential)
        Return credential
    End Function

    ''' <summary>
    ''' Adds a BEST guest credential for a room, from one row of the GetBESTGuestRooms search: the
    ''' room's guest card number (BESTCardNumber) in the room's card format (CardFormatID), enrolled
    ''' in the given site.
    ''' </summary>
    Public Function CreateBESTGuest(ByVal guestDoorEntry As DataRow, ByVal site As Site) As Credential
        Dim cardFormat As CardFormat = Nothing
        If Not IsDBNull(guestDoorEntry("CardFormatID")) Then
            cardFormat = ApplicationSettings.CardFormats.FirstOrDefault(Function(f) f.ID = CType(guestDoorEntry("CardFormatID"), Guid))
        End If
        Dim bestNumber As String = CStr(guestDoorEntry("BESTCardNumber"))
        Dim number As String = bestNumber
        If cardFormat IsNot Nothing Then
            DAL.CreateReport.ConstructCardNumber(number, CStr(cardFormat.FacilityCode), bestNumber, cardFormat.FacilityCodeLength, cardFormat.CardNumberLength)
        End If
        Dim credential As Credential = Create(Enums.CredentialType.BEST, cardFormat)
        credential.Number = number
        credential.AddToSite(site)
        Return credential
    End Function

    ''' <summary>
    ''' Adds a new credential of the given type with its number (as read from a transaction's card),
    ''' enrolled in the given sites, or in each site of the person when sites is Nothing.
    ''' </summary>
    Public Function Create(ByVal type As Enums.CredentialType, ByVal number As String, ByVal cardFormat As CardFormat, ByVal sites As IEnumerable(Of Site)) As Credential
        Dim credential As New Credential(_parent, type, cardFormat)
        credential.Number = number
        For Each site In If(sites, _parent.LoadedEnrolledSites.Select(Function(enrollment) enrollment.Site)).ToList
            If site IsNot Nothing Then credential.SettingsBySite.Create(site)
        Next
        Add(credential)
        Return credential
    End Function

    ''' <summary>
    ''' Adds a new credential of the given type and card format with a copy of the source
    ''' credential's settings for each of its sites; the number is left for the user to enter.
    ''' </summary>
    Public Function AddClone(ByVal source As Credential, ByVal type As Enums.CredentialType, ByVal cardFormat As CardFormat) As Credential
        If source Is Nothing Then Throw New ArgumentNullException(NameOf(source))
        Dim credential As New Credential(_parent, type, cardFormat)
        For Each settings In source.SettingsBySite.Where(Function(s) Not s.MarkedForDeletion AndAlso s.Site IsNot Nothing).ToList
            credential.SettingsBySite.Create(credential, settings)
        Next
        Add(credential)
        Return credential
    End Function

    Public Shadows Sub Add(ByVal item As Credential)
        If item Is Nothing Then Throw New ArgumentNullException(Nothing, "Please provide a credential")
        If Contains(item) Then Return
        If deletedRows.ContainsKey(item) Then
            If deletedRows(item) IsNot Nothing Then deletedRows(item).RejectChanges()
            deletedRows.Remove(item)
            item.MarkedForDeletion = False
        Else
            addedRows.Add(item, DAL.JoinPersonCredentials.Create(_parent.ID, item.ID))
        End If
        Hook(item)
        MyBase.Add(item)
    End Sub

    Public Shadows Function Remove(ByVal item As Credential) As Boolean
        If item Is Nothing OrElse Not Contains(item) Then Return False
        If addedRows.ContainsKey(item) Then
            addedRows.Remove(item)
        Else
            Dim joinRow = DAL.JoinPersonCredentials.Find(_parent.ID, item.ID)
            If joinRow IsNot Nothing Then DAL.JoinPersonCredentials.Delete(joinRow)
            item.MarkedForDeletion = True
            deletedRows.Add(item, joinRow)
        End If
        Return MyBase.Remove(item)
    End Function

    ''' <summary>
    ''' Removes every credential, as when the person is deleted.
    ''' </summary>
    Friend Sub RemoveAll()
        For Each c In Items.ToList
            Remove(c)
        Next
    End Sub

    ''' <summary>
    ''' Tells the credentials' site settings that the person's sites changed.
    ''' </summary>
    Friend Sub RefreshSites()
        OnPropertyChanged(New PropertyChangedEventArgs("Sites"))
    End Sub

    Public Function Validate(Optional ByVal validationErrors As List(Of ValvivioValidationError) = Nothing) As Boolean
        If validationErrors Is Nothing Then validationErrors = New List(Of ValvivioValidationError)
        For Each c In Items
            c.Validate(validationErrors)
        Next
        Return validationErrors.Count = 0
    End Function

    ''' <summary>
    ''' Writes the credentials and their links to the person. With updateCredentials False only the
    ''' deletes and new links are written.
    ''' </summary>
    Friend Sub Save(ByVal transaction As DbTransaction, ByVal updateCredentials As Boolean)
        For Each pair In deletedRows
            If pair.Value IsNot Nothing Then DAL.JoinPersonCredentials.Save(pair.Value, transaction)
            pair.Key.Delete()
            pair.Key.Save(transaction)
        Next
        For Each c In Items
            If updateCredentials OrElse addedRows.ContainsKey(c) Then c.Save(transaction)
        Next
        For Each row In addedRows.Values
            DAL.JoinPersonCredentials.Save(row, transaction)
        Next
    End Sub

    Friend Sub AcceptChanges()
        DAL.JoinPersonCredentials.AcceptChanges(addedRows.Values.Concat(deletedRows.Values.Where(Function(r) r IsNot Nothing)).ToArray)
        For Each c In deletedRows.Keys
            c.AcceptChanges()
        Next
        For Each c In Items
            c.AcceptChanges()
        Next
        addedRows.Clear()
        deletedRows.Clear()
    End Sub

    Public Sub RejectChanges()
        For Each pair In addedRows
            pair.Value.RejectChanges()
            MyBase.Remove(pair.Key)
        Next
        addedRows.Clear()
        For Each pair In deletedRows
            If pair.Value IsNot Nothing Then pair.Value.RejectChanges()
            MyBase.Add(pair.Key)
        Next
        deletedRows.Clear()
        For Each c In Items
            c.RejectChanges()
        Next
    End Sub

    Friend Sub Refresh(ByVal keepChanges As Boolean)
        If _parent.IsNew Then Return
        Dim modifiedIDs = If(keepChanges, Items.Where(Function(c) c.WasModified).Select(Function(c) c.ID).ToList, New List(Of Guid))
        Dim maxRowVersion = DAL.Credential.GetMaxRowVersion(_parent.ID)
        DAL.Credential.Populate(_parent.ID, keepChanges, modifiedIDs)
        Dim current = DAL.JoinPersonCredentials.GetCredentials(_parent).ToList
        For Each c In Items.ToList
            If Not addedRows.ContainsKey(c) AndAlso Not current.Contains(c) Then MyBase.Remove(c)
        Next
        For Each c In current
            If Not Items.Contains(c) AndAlso Not deletedRows.ContainsKey(c) Then
                Hook(c)
                MyBase.Add(c)
            End If
        Next
        For Each c In Items
            c.Refresh(keepChanges)
            c.CheckForChanges(maxRowVersion)
        Next
    End Sub

    Private Sub CredentialPropertyChanged(sender As Object, e As PropertyChangedEventArgs)
        RaiseEvent ChildPropertyChanged(sender, e)
    End Sub

    Private Sub SettingsCollectionChanged(sender As Object, e As NotifyCollectionChangedEventArgs)
        RaiseEvent ChildCollectionChanged(sender, e)
    End Sub

    Private Sub CredentialAddedToSite(credential As Credential, site As Site)
        RaiseEvent CredentialAddedToSiteEvent(credential, site)
    End Sub

    ''' <summary>
    ''' Deletes the given credentials in one transaction (role Delete-Credentials); a failure is logged
    ''' and gives False. On success the principal's people are refreshed.
    ''' </summary>
    Public Shared Function BulkDelete(ByVal credentialIDs As List(Of Guid), ByVal fullUpload As Boolean) As Boolean
        Return RunBulk("Delete-Credentials", Sub(trans) DAL.Credential.BulkDelete(credentialIDs, trans, fullUpload))
    End Function

    ''' <summary>
    ''' Applies the settings to their credentials in one transaction (role Edit-Credentials), as
    ''' PersonList.BulkUpdate does for people.
    ''' </summary>
    Public Shared Function BulkUpdate(ByVal settings As CredentialBulkUpdateSettings) As Boolean
        If settings Is Nothing Then Throw New ArgumentNullException(NameOf(settings))
        Return RunBulk("Edit-Credentials", Sub(trans) DAL.Credential.BulkUpdate(settings, trans))
    End Function

    ''' <summary>
    ''' Sets (setOptions True) or clears the temporary options of the credentials in the given sites
    ''' (role Edit-Credentials).
    ''' </summary>
    Public Shared Function BulkUpdateTemporaryOptions(ByVal siteIDs As List(Of Guid), ByVal credentialIDs As List(Of Guid), ByVal setOptions As Boolean, ByVal fullUpload As Boolean, ByVal validFrom As Date?, ByVal validTo As Date?, ByVal limitedUses As Integer?) As Boolean
        If Not TypeOf Threading.Thread.CurrentPrincipal Is ValvivioPrincipal OrElse
            Not Threading.Thread.CurrentPrincipal.IsInRole("Edit-Credentials") Then
            Throw New Security.SecurityException
        End If
        Dim result = DAL.Credential.BulkUpdateTemporaryOptions(siteIDs, credentialIDs, setOptions, fullUpload, validFrom, validTo, limitedUses)
        If result Then CType(Threading.Thread.CurrentPrincipal, ValvivioPrincipal).People.Refresh()
        Return result
    End Function

    ''' <summary>The credentials that are also in sites the current user does not see (empty when none).</summary>
    Public Shared Function InSiteNotSeenByUser(ByVal credentialIDs As List(Of Guid)) As String
        Return DAL.JoinCredentialSettingsBySite.InSiteNotSeenByUser(credentialIDs)
    End Function

    ''' <summary>Of the given credentials, those of E-Plex people that have no PIN.</summary>
    Public Shared Function EPlexPeopleCredentialsNoPINs(ByVal credentialIDs As List(Of Guid)) As List(Of Guid)
        Return DAL.Credential.EPlexPeopleCredentialsNoPINs(credentialIDs)
    End Function

    Private Shared Function RunBulk(ByVal role As String, ByVal work As Action(Of Data.Common.DbTransaction)) As Boolean
        If Not TypeOf Threading.Thread.CurrentPrincipal Is ValvivioPrincipal OrElse
            Not Threading.Thread.CurrentPrincipal.IsInRole(role) Then
            Throw New Security.SecurityException
        End If
        Dim result As Boolean = False
        Using conn As Data.Common.DbConnection = DAL.Common.GetNewConnection()
            conn.Open()
            Using trans As Data.Common.DbTransaction = conn.BeginTransaction
                Try
                    work(trans)
                    trans.Commit()
                    result = True
                Catch ex As Exception
                    trans.Rollback()
                    ErrorManagement.LogError($"{ex.ToString}{Environment.NewLine}{ex.StackTrace}{Environment.NewLine}")
                End Try
            End Using
        End Using
        If result Then CType(Threading.Thread.CurrentPrincipal, ValvivioPrincipal).People.Refresh()
        Return result
    End Function

End Class
