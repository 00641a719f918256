Imports System.ComponentModel
Imports System.ComponentModel.DataAnnotations
Imports System.Collections.Specialized
Imports System.Runtime.Serialization

<DataContract>
Public Class PersonSettingsBySite
    Inherits Base
    Implements IEquatable(Of PersonSettingsBySite)
    Implements IEquatable(Of Site)
    Implements INotifyPropertyChanged

    Protected Shared ReadOnly IntrusionUserEventArgs As New PropertyChangedEventArgs("IntrusionUser")

    Private _intrusionUser As Integer
    Private _site As Site
    Private _person As Person
    Private _siteFields As PersonOptionalFieldList
    Private _deletedSystemTransaction As SystemTransaction = Nothing
    Private _savedSystemTransaction As SystemTransaction = Nothing
    Protected Friend directTable As DataTable

    Private SiteValidationContext As Object = New ValidationContext(Me, Nothing, Nothing) With {.MemberName = "Site"} ' context used for validating site

    Public ReadOnly Property Person As Person
        Get
            Return Parent
        End Get
    End Property

    <DataMember(Name := "Site")>
    Public Property Site As Site
        Get
            ' When no site object was passed in and the row is live, the site is looked up by
            ' Site_ID among the current principal's enrolled sites. The cast needs
            ' Thread.CurrentPrincipal to be a ValvivioPrincipal, or DirectCast throws.
            If _site Is Nothing AndAlso _row.RowState <> DataRowState.Deleted Then
                ' if the site object was loaded from a child table of PersonSiteSettings (i.e. loaded by PersonAssignableDeviceAllocation), then the _site object will not be populated
                ' this gets the Site from the current principal if it exists
                _site = (From x In DirectCast(Threading.Thread.CurrentPrincipal, ValvivioPrincipal).EnrolledSites
                              Where Object.Equals(x.ID, _row("Site_ID"))
                              Select x).FirstOrDefault
            ElseIf _site Is Nothing OrElse (From x In DirectCast(Threading.Thread.CurrentPrincipal, ValvivioPrincipal).EnrolledSites
                                                Where Object.Equals(x.ID, _site.ID)
                                                Select x).FirstOrDefault Is Nothing Then
                ' if the row has been deleted, the site object may become invalid (i.e. if the site is non-persistent)
                Return Nothing
            End If
            Return _site
        End Get
        Private Set(value As Site)

        End Set
    End Property

    Public Property IntrusionUser As Integer
        Get
            ' This re-reads the row on every call. A deleted row or DBNull gives 0, and the cached
            ' field is overwritten each time.
            _intrusionUser = CInt(If(_row.RowState = DataRowState.Deleted OrElse IsDBNull(_row("IntrusionUserNumber")), 0, _row("IntrusionUserNumber")))
            Return _intrusionUser
        End Get
        Set(value As Integer)
            ' The getter reads the row before the new value is written, so the history gets the
            ' old value.
            _propertyHistory.Add("IntrusionUser", IntrusionUser, Me, False, "", True, Nothing)
            _intrusionUser = value
            ' A value of 0 is stored as DBNull, and DBNull reads back as 0, so the two are one
            ' state.
            If value <> 0 Then
                _row("IntrusionUserNumber") = _intrusionUser
            Else
                _row("IntrusionUserNumber") = DBNull.Value
            End If
            OnPropertyChanged(IntrusionUserEventArgs)
        End Set
    End Property

    <DataMember(Name := "SiteFields")>
    Public Property SiteFields As PersonOptionalFieldList
        Get
            ' The list is built once, only after Site resolves. Its handlers are detached in
            ' Dispose.
            If _siteFields Is Nothing AndAlso Site IsNot Nothing Then
                _siteFields = New PersonOptionalFieldList(Person, Site)
                AddHandler _siteFields.CollectionChanged, AddressOf ChildCollectionChangedHandler
                AddHandler _siteFields.ChildPropertyChanged, AddressOf ChildPropertyChangedHandler
            End If
            ' This returns Nothing whenever Site resolves to Nothing, even if the list was built
            ' earlier.
            If Site IsNot Nothing Then ' Will return empty list if person isn't enrolled in this site.
                Return _siteFields
            Else
                Return Nothing
            End If
        End Get
        Private Set(value As PersonOptionalFieldList)

        End Set
    End Property

    ''' <summary>
    ''' Joined databes row constructor used for datamart syncing
    ''' </summary>
    ''' <param name="row">The datatable row representing the object</param>
    ''' <param name="person">The parent person object</param>
    Protected Friend Sub New(row As DataRow, person As Person)
        MyBase.New(row, person)
        If Not person.IsInCommonTable Then
            directTable = _row.Table
        End If
    End Sub

    ''' <summary>
    ''' Joined database row constructor used to create new entry
    ''' </summary>
    ''' <param name="person">The parent person object</param>
    ''' <param name="table">Joined database table</param>
    Protected Friend Sub New(person As Person, site As Site, table As DataTable)
        ' The row is created in the given table before the base constructor runs. The site must
        ' not be Nothing because its ID is read here.
        MyBase.New(DAL.JoinPersonSettingsBySite.Create(person, site.ID, table), person)
        _site = site
        directTable = table
    End Sub

    Public Overloads Sub Save(transaction As DbTransaction)
        ' Visitors always pass this gate. Other people pass only when the principal has neither
        ' visitor-only role. Otherwise nothing is saved and no error is raised.
        If Person.Type.IsVisitor OrElse Not (Threading.Thread.CurrentPrincipal.IsInRole("ViewVisitorsOnly") OrElse Threading.Thread.CurrentPrincipal.IsInRole("EditVisitorsOnly")) Then
            If Threading.Thread.CurrentPrincipal.IsInRole("Edit-People") OrElse (Threading.Thread.CurrentPrincipal.IsInRole("Add-People") AndAlso Person.IsNew) Then
                If _row.RowState <> DataRowState.Unchanged Then
                    Dim transactionType As Enums.SystemTransactionType
                    Select Case _row.RowState
                        Case DataRowState.Detached, DataRowState.Added
                            transactionType = Enums.SystemTransactionType.Added
                            ' A new row has no earlier value, so under enhanced logging the
                            ' current intrusion user is recorded once as its starting history.
                            If ApplicationSettings.LoggingLevel = Enums.LoggingLevel.Enhanced AndAlso Not _propertyHistory.HasPropertyHistory("IntrusionUser") Then
                                _propertyHistory.Add("IntrusionUser", IntrusionUser, Me, False, "", True, Nothing) ' since all PersonSettingsBySite history is being captured in RecordRefSpecificAssociation case, put it here since row doesn't exist before save
                            End If
                            _savedSystemTransaction = PropertyHistory.CreateSystemTransaction(transactionType, New List(Of Object)({Person, Site}), _propertyHistory, Site, $"{Person} added to site {Site}", "")
                        Case Else
                            transactionType = Enums.SystemTransactionType.Updated
                            _savedSystemTransaction = PropertyHistory.CreateSystemTransaction(transactionType, New List(Of Object)({Person, Site}), _propertyHistory, Site, $"{Person} updated in site {Site}", "")
                    End Select
                    ' When a delete is pending, only the removal transaction is written and the
                    ' added or updated one is dropped.
                    If _deletedSystemTransaction Is Nothing Then ' we don't need to save both an added/updated and a removed transaction, so only save this one if the person isn't being deleted
                        _savedSystemTransaction.Save(transaction)
                    ElseIf _deletedSystemTransaction IsNot Nothing Then ' save delete transaction if person is being deleted
                        _deletedSystemTransaction.Save(transaction)
                    End If
                    ' The row is written after its history transaction, inside the same database
                    ' transaction.
                    DAL.JoinPersonSettingsBySite.Save(_row, transaction)
                End If
            End If

            ' Optional-field rights are checked on their own, so fields can be saved even when the
            ' settings row is unchanged or the user lacks people rights.
            If Threading.Thread.CurrentPrincipal.IsInRole("Edit-OptionalFieldValues") OrElse (Threading.Thread.CurrentPrincipal.IsInRole("View-OptionalFieldValues") AndAlso Threading.Thread.CurrentPrincipal.IsInRole("Add-People") AndAlso Person.IsNew) Then
                If _deletedSystemTransaction Is Nothing AndAlso _siteFields IsNot Nothing Then
                    _siteFields.Save(transaction)
                End If
            End If
        End If
    End Sub

    Friend Overloads Sub AcceptChanges()
        If _row.RowState <> DataRowState.Detached Then
            _row.AcceptChanges()
        End If
        If _siteFields IsNot Nothing Then
            _siteFields.AcceptChanges()
        End If
        ' History is cleared and pending transactions are disposed, so the next Save builds fresh
        ' ones.
        _propertyHistory.Clear()
        If _deletedSystemTransaction IsNot Nothing Then
            _deletedSystemTransaction.AcceptChanges()
            _deletedSystemTransaction.Dispose()
            _deletedSystemTransaction = Nothing
        End If
        If _savedSystemTransaction IsNot Nothing Then
            _savedSystemTransaction.RejectChanges()
            _savedSystemTransaction.Dispose()
            _savedSystemTransaction = Nothing
        End If
    End Sub

    Public Overrides Sub RejectChanges()
        ' Rejecting an Added row removes it from its table and leaves it Detached, so no change
        ' events are raised for it.
        If Not (_row.RowState = DataRowState.Detached Or _row.RowState = DataRowState.Unchanged) Then
            _row.RejectChanges()
            If _row.RowState <> DataRowState.Detached Then
                RaisePropertyChangedEvents()
            End If
        End If
        If _siteFields IsNot Nothing Then
            _siteFields.RejectChanges()
        End If
        _propertyHistory.Clear()
        If _deletedSystemTransaction IsNot Nothing Then
            _deletedSystemTransaction.RejectChanges()
            _deletedSystemTransaction.Dispose()
            _deletedSystemTransaction = Nothing
        End If
        If _savedSystemTransaction IsNot Nothing Then
            _savedSystemTransaction.RejectChanges()
            _savedSystemTransaction.Dispose()
            _savedSystemTransaction = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Site fields are refreshed first. The row's own changes are dropped only when keepChanges is
    ''' False.
    ''' </summary>
    Public Overloads Sub Refresh(keepChanges As Boolean)
        If _siteFields IsNot Nothing Then
            _siteFields.Refresh(keepChanges)
        End If
        If Not keepChanges Then
            RejectChanges()
        End If
    End Sub

    Protected Friend Overrides Sub CheckForChanges(previousMaxRowVersion As Long)
        ' Listeners are told only when the row version is newer than the last maximum seen.
        If OriginalRowVersion > previousMaxRowVersion Then
            RaisePropertyChangedEvents()
        End If
    End Sub

    ''' <summary>
    ''' Call OnPropertyChanged as if the properties have been changed, for all properties.
    ''' </summary>
    Protected Overrides Sub RaisePropertyChangedEvents()
        _intrusionUser = 0
        OnPropertyChanged(IntrusionUserEventArgs)
    End Sub

    Protected Friend Overrides Sub Delete()
        ' The removal transaction is built only on the first Delete and before the row is deleted.
        ' After deletion, Site resolves only from a held site object.
        If _deletedSystemTransaction Is Nothing Then
            _deletedSystemTransaction = PropertyHistory.CreateSystemTransaction(Enums.SystemTransactionType.Removed, New List(Of Object)({Person, Site}), Nothing, Site, $"{Person} removed from site {Site}", "")
        End If

        ' The fields are cleared here, and Save skips them while a removal is pending.
        If Not _siteFields Is Nothing Then _siteFields.Clear()

        DAL.JoinPersonSettingsBySite.Delete(_row)
    End Sub

    Friend Sub RemoveDeletedRow()
        ' A detached row is not in its table's Rows, and Remove would fail on it.
        If _row.RowState <> DataRowState.Detached Then
            _row.Table.Rows.Remove(_row)
        End If
    End Sub

    Public Sub PersonSync(Cred As Credential)
        ' A sync runs only when the credential has settings for this same site and the database
        ' was last seen as reachable.
        If Cred.SettingsBySite.ToList.Find(Function(x) Object.Equals(x.Site.ID, Site.ID)) IsNot Nothing AndAlso DAL.DbExtensions.DatabaseState.CanConnect Then
            Try
                Using con = DAL.Common.GetNewConnection
                    con.Open()
                    Using transaction = con.BeginTransaction
                        Try
                            'This should only ever return one package, since it is supplied a specific cred
                            DAL.ServerPackage.CredentialPackages(Cred, transaction, "U")
                            transaction.Commit()

                        Catch ex As Exception
                            ErrorManagement.LogError($"{ex.ToString}{Environment.NewLine}{ex.StackTrace}{Environment.NewLine}")
                            transaction.Rollback()
                            ' This wrapped exception is not a SqlException, so the outer Catch
                            ' does not take it and it reaches the caller after the rollback.
                            Throw New Exception(Utils.GetResource("CouldNotCreateCommsPackage"), ex)
                        End Try
                    End Using
                End Using
            Catch ex As SqlClient.SqlException
                ' A SqlException from opening or committing marks the database as unreachable, so
                ' later syncs skip silently until CanConnect is set back.
                ErrorManagement.LogError(ex.ToString)
                DAL.DbExtensions.DatabaseState.CanConnect = False
            End Try
        End If
    End Sub

    Friend Delegate Sub ChildCollectionChangedEventHandler(sender As Object, e As NotifyCollectionChangedEventArgs)
    Friend Delegate Sub ChildPropertyChangedEventHandler(sender As Object, e As PropertyChangedEventArgs)
    Friend Event ChildCollectionChanged As ChildCollectionChangedEventHandler
    Friend Event ChildPropertyChanged As ChildPropertyChangedEventHandler
    Private Sub ChildCollectionChangedHandler(sender As Object, e As NotifyCollectionChangedEventArgs)
        RaiseEvent ChildCollectionChanged(sender, e)
    End Sub
    Private Sub ChildPropertyChangedHandler(sender As Object, e As PropertyChangedEventArgs)
        ' LastRefreshed is skipped because the collection-changed event already reports it.
        If e.PropertyName <> "LastRefreshed" Then ' Property is already handled because we handle the ChildCollectionChanged event.
            RaiseEvent ChildPropertyChanged(sender, e)
        End If
    End Sub

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Protected Sub OnPropertyChanged(e As PropertyChangedEventArgs)
        ' Events are raised asynchronously, so listeners see them after this call returns.
        MTDispatchHelper.BeginInvoke(
        Sub()
            RaiseEvent PropertyChanged(Me, e) ' must use beginInvoke or it locks up
        End Sub)
    End Sub

    ' Allows for the overriding of the inherited Validate method, if this object required
    ' additional validation not supported by the standard validation provided in Base.
    Public Overrides Function Validate(ByVal validationErrors As System.Collections.Generic.List(Of Valvivio.ValvivioValidationError)) As Boolean

        MyBase.Validate(validationErrors) ' Call base Validate method

        If _siteFields IsNot Nothing Then
            For Each optionalField As PersonOptionalField In _siteFields
                optionalField.Validate(validationErrors)
            Next
        End If

        ' Return true if the object is valid (no validation errors added), otherwise false
        Return (validationErrors.Count = 0)
    End Function

    Public Overloads Function Equals(other As PersonSettingsBySite) As Boolean Implements IEquatable(Of PersonSettingsBySite).Equals
        ' Equality goes by Site alone, and the person is not compared.
        If Site Is Nothing OrElse other Is Nothing OrElse other.Site Is Nothing Then
            Return False
        Else
            Return Me.Site.Equals(other.Site)
        End If
    End Function

    Public Overloads Function Equals(other As Site) As Boolean Implements IEquatable(Of Site).Equals
        If Site Is Nothing OrElse other Is Nothing Then
            Return False
        Else
            Return _site.Equals(other)
        End If
    End Function

    Public Overrides Function GetHashCode() As Integer
        ' Example: Person_ID 5 and Site_ID 3 give 5 Xor 3 = 6 for Integer IDs.
        Return _row("Person_ID").GetHashCode() Xor _row("Site_ID").GetHashCode()
    End Function

    Protected Overrides Sub Dispose(disposing As Boolean)
        If Not disposedValue Then
            If disposing Then
                ' dispose managed state (managed objects).
                If Not _siteFields Is Nothing Then
                    RemoveHandler _siteFields.CollectionChanged, AddressOf ChildCollectionChangedHandler
                    RemoveHandler _siteFields.ChildPropertyChanged, AddressOf ChildPropertyChangedHandler
                    _siteFields.Dispose()
                    _siteFields = Nothing
                End If
                If directTable IsNot Nothing Then
                    directTable = Nothing
                End If
            End If
            ' set large fields to null.
            _site = Nothing
            _person = Nothing
            If _deletedSystemTransaction IsNot Nothing Then
                _deletedSystemTransaction.Dispose()
                _deletedSystemTransaction = Nothing
            End If
            If _savedSystemTransaction IsNot Nothing Then
                _savedSystemTransaction.Dispose()
                _savedSystemTransaction = Nothing
            End If
        End If
        MyBase.Dispose(disposing)
        ' Set after the base class is disposed, so a second call skips the local cleanup.
        disposedValue = True
    End Sub

End Class
