' Keeps one shared, observable pool of Person objects and exposes shared operations to query,
' create, delete and edit people. The shared constructor hooks the DAL.Person added and deleted
' events, so new rows become pooled Person objects and deleted IDs leave the pool. Query methods
' fetch a DataTable through DAL.Person, pass it to MergePeopleIntoDataSet, then inner-join
' AllPeople to the table's ID column, optionally union deleted people, and sort. The Direct region
' checks roles on Thread.CurrentPrincipal, builds a Person from an ID instead of using the pool,
' reads or changes it, saves, and disposes it.
Imports System.Threading

Public Class PersonPool

#Region "Container for All People"

    ''' <summary>
    ''' Runs once, before the class's shared members are first used, so every pool access happens
    ''' with both handlers already attached. No RemoveHandler exists for these two events, so the
    ''' subscriptions last as long as the application domain.
    ''' </summary>
    Shared Sub New()
        AddHandler DAL.Person.PersonDeleted, AddressOf PersonRemoved
        AddHandler DAL.Person.PersonAdded, AddressOf PersonAdded
    End Sub

    ''' <summary>
    ''' Returns the shared collection instance itself, so anything a caller adds or removes changes
    ''' the pool for all code, and CollectionChanged subscribers see every change made here or
    ''' elsewhere.
    ''' </summary>
    Friend Shared ReadOnly Property AllPeople() As ObjectModel.ObservableCollection(Of Person)
        Get
            Return _allPeople
        End Get
    End Property
    ''' <summary>
    ''' Created once when the type is initialised; every method in this class reads and writes this
    ''' single instance through AllPeople.
    ''' </summary>
    Private Shared _allPeople As ObjectModel.ObservableCollection(Of Person) = New ObjectModel.ObservableCollection(Of Person)

#End Region

    ''' <summary>
    ''' Handles DAL.Person.PersonAdded, where the sender is the new DataRow. It wraps the row in a
    ''' new Person and appends it without checking whether a pooled entry already has the same ID.
    ''' </summary>
    Private Shared Sub PersonAdded(ByVal row As DataRow, ByVal e As EventArgs)
        Dim newPerson As Person = New Person(row)
        PersonPool.AllPeople.Add(newPerson)
    End Sub
    ''' <summary>
    ''' Handles DAL.Person.PersonDeleted, where the sender is the deleted person's Guid. Unknown IDs
    ''' are ignored; for a known ID the first matching entry is taken out of the pool and then told,
    ''' through DeletedFromDatabase, that its record is gone.
    ''' </summary>
    Private Shared Sub PersonRemoved(ByVal sender As Guid, ByVal e As EventArgs)
        'Find person and remove from collection
        Dim person As Person
        ' ToList takes a snapshot so List.FindIndex can be used; it yields -1 when no pooled
        ' person has the ID, which the bounds test below turns into a no-op.
        Dim index As Integer = PersonPool.AllPeople.ToList().FindIndex(Function(x As Person) (x.ID.Equals(CType(sender, Guid))))

        If (index >= 0) And (index < PersonPool.AllPeople.Count) Then
            person = PersonPool.AllPeople(index)
            PersonPool.AllPeople.Remove(person)
            ' Called after removal, so the person is already out of AllPeople when
            ' DeletedFromDatabase runs.
            person.DeletedFromDatabase()
        End If
    End Sub

#Region "Methods"

    ''' <summary>
    ''' Marked Obsolete, so callers get a compiler warning. The user argument is not read; the
    ''' result matches the single-argument overload.
    ''' </summary>
    <Obsolete>
    Friend Overloads Shared Function GetPerson(ByVal personID As Guid, ByVal user As ValvivioPrincipal) As Person
        Dim person As Person = Nothing
        ' Looks only in the pool and never loads from the database: the result is Nothing either
        ' when PrincipalCanSeePerson returns False or when no pooled person has this ID.
        If DAL.Person.PrincipalCanSeePerson(personID) Then person = Valvivio.PersonPool.AllPeople.FirstOrDefault(Function(p) p.ID.Equals(personID))
        Return person
    End Function
    ''' <summary>
    ''' Same pool-only lookup as above. A person that exists in the database but is not yet in
    ''' AllPeople yields Nothing.
    ''' </summary>
    Friend Overloads Shared Function GetPerson(ByVal personID As Guid) As Person
        Dim person As Person = Nothing
        If DAL.Person.PrincipalCanSeePerson(personID) Then person = Valvivio.PersonPool.AllPeople.FirstOrDefault(Function(p) p.ID.Equals(personID))
        Return person
    End Function

    ''' <summary>
    ''' Builds the filtered, sorted list of pooled people. The first query always excludes deleted
    ''' people; IncludeOnlyDeletedPeople then empties its rows, and IncludeDeletedPeople adds a
    ''' second query plus the GetDeletedPeople results. After the merge step, AllPeople is
    ''' inner-joined to the table rows on ID, so a row with no pooled Person produces nothing, then
    ''' unioned with the deleted people, which drops duplicates by Person equality. The returned
    ''' query is deferred: join, union and sort run against AllPeople only when the caller
    ''' enumerates it, so pool changes before then show up in the result.
    ''' </summary>
    Friend Overloads Shared Function GetPeople(ByVal pscriteria As PersonSearchCriteria, ByVal user As ValvivioPrincipal) As IEnumerable(Of Person)
        ' Both guards throw ArgumentException rather than ArgumentNullException, so a caller
        ' catching only the null-specific type will not see them.
        If (pscriteria Is Nothing) Then Throw New ArgumentException("Please provide search criteria", "criteria")
        If (user Is Nothing) Then Throw New ArgumentException("Please provide a principal", "user")

        'Get all people regardless of deleted or not (mergefirn=true)
        Dim criteria As PersonSearchCriteria = CType(pscriteria.Clone, PersonSearchCriteria)
        ' From here the inclusion flags are read from pscriteria, while the values set on the
        ' clone decide what the first query and GetDeletedPeople receive.
        criteria.IncludeDeletedPeople = False
        Dim peopleTable As DataTable = DAL.Person.GetPeople(user, criteria)
        ' A Nothing table ends the search with an empty sequence, even when deleted people were
        ' asked for.
        If (peopleTable Is Nothing) Then Return Enumerable.Empty(Of Person)()

        ' Traced: IncludeOnlyDeletedPeople with IncludeDeletedPeople False leaves no rows and no
        ' deleted list, so the result is empty; with both True the join sees only rows the merge
        ' step places back into the cleared table, plus the deleted people.
        If (pscriteria.IncludeOnlyDeletedPeople) Then peopleTable.Rows.Clear()

        'Now comes deleted people if needs be
        Dim deletedPeople As New List(Of Person)
        If pscriteria.IncludeDeletedPeople Then
            ' This second query uses pscriteria unchanged, with deleted people included, and runs
            ' before the clone's flag is switched on. Its table is handed to the merge as the
            ' second argument.
            Dim allPeopleTable As DataTable = DAL.Person.GetPeople(user, pscriteria)
            criteria.IncludeDeletedPeople = True
            deletedPeople.AddRange(DAL.Person.GetDeletedPeople(user, criteria))
            DAL.Person.MergePeopleIntoDataSet(peopleTable, allPeopleTable, True, False)
        Else
            DAL.Person.MergePeopleIntoDataSet(peopleTable, Nothing, True, False)
        End If

        ' SortOn picks the key: "GivenName", "Type", or Surname for any other value, including
        ' Nothing. Only a SortDirection equal to "DESC" sorts descending. Example: SortOn "Type"
        ' with SortDirection "ASC" reaches the OrderBy on p.Type.
        Select Case criteria.SortOn
            Case "GivenName"
                If (criteria.SortDirection = "DESC") Then
                    Return AllPeople.Join(peopleTable.AsEnumerable, Function(p) p.ID, Function(r) r("ID"), Function(p, r) p).Union(deletedPeople).OrderByDescending(Function(p) p.GivenName)
                Else
                    Return AllPeople.Join(peopleTable.AsEnumerable, Function(p) p.ID, Function(r) r("ID"), Function(p, r) p).Union(deletedPeople).OrderBy(Function(p) p.GivenName)
                End If
            Case "Type"
                If (criteria.SortDirection = "DESC") Then
                    Return AllPeople.Join(peopleTable.AsEnumerable, Function(p) p.ID, Function(r) r("ID"), Function(p, r) p).Union(deletedPeople).OrderByDescending(Function(p) p.Type)
                Else
                    Return AllPeople.Join(peopleTable.AsEnumerable, Function(p) p.ID, Function(r) r("ID"), Function(p, r) p).Union(deletedPeople).OrderBy(Function(p) p.Type)
                End If
            Case Else
                If (criteria.SortDirection = "DESC") Then
                    Return AllPeople.Join(peopleTable.AsEnumerable, Function(p) p.ID, Function(r) r("ID"), Function(p, r) p).Union(deletedPeople).OrderByDescending(Function(p) p.Surname)
                Else
                    Return AllPeople.Join(peopleTable.AsEnumerable, Function(p) p.ID, Function(r) r("ID"), Function(p, r) p).Union(deletedPeople).OrderBy(Function(p) p.Surname)
                End If
        End Select
    End Function
    ''' <summary>
    ''' Requires Thread.CurrentPrincipal to be a ValvivioPrincipal and passes it on as the user. For
    ''' principals in ViewVisitorsOnly it sets AnyVisitorPersonType on the caller's own criteria
    ''' object before searching, so that change stays on the object after the call.
    ''' </summary>
    Friend Overloads Shared Function GetPeople(ByVal criteria As PersonSearchCriteria) As IEnumerable(Of Person)
        If (criteria Is Nothing) Then Throw New ArgumentException("Please provide search criteria", "criteria")

        If Not TypeOf Thread.CurrentPrincipal Is ValvivioPrincipal Then Throw New Security.SecurityException(Utils.DataValidationResourceManager.GetString("NoViewPeople"))

        Dim principal As ValvivioPrincipal = CType(Thread.CurrentPrincipal, ValvivioPrincipal)

        If principal.IsInRole("ViewVisitorsOnly") Then criteria.AnyVisitorPersonType = True

        Return GetPeople(criteria, principal)
    End Function
    ''' <summary>
    ''' Searches with default criteria. There is no TypeOf check here: CType throws
    ''' InvalidCastException for another principal type, a Nothing principal reaches the user guard
    ''' in GetPeople, and the ViewVisitorsOnly adjustment above is not applied.
    ''' </summary>
    Friend Overloads Shared Function GetPeople() As IEnumerable(Of Person)
        Dim principal As ValvivioPrincipal = CType(Thread.CurrentPrincipal, ValvivioPrincipal)
        Return PersonPool.GetPeople(New PersonSearchCriteria, principal)
    End Function
    ''' <summary>
    ''' Shortcut that always merges the table before joining.
    ''' </summary>
    Friend Overloads Shared Function GetPeople(ByVal personDataTable As DataTable) As IEnumerable(Of Person)
        Return GetPeople(personDataTable, True)
    End Function
    ''' <summary>
    ''' Optionally merges the table first, then returns pooled people whose ID appears in the
    ''' table's ID column, sorted by surname. With mergeTable False the table is used as given; rows
    ''' with no pooled Person are left out, and the sort is deferred like the join.
    ''' </summary>
    Friend Overloads Shared Function GetPeople(ByVal personDataTable As DataTable, ByVal mergeTable As Boolean) As IEnumerable(Of Person)
        If (mergeTable) Then DAL.Person.MergePeopleIntoDataSet(personDataTable, Nothing, True, False)

        Return AllPeople.Join(personDataTable.AsEnumerable, Function(existingPerson As Person) existingPerson.ID, Function(tabelRow As DataRow) tabelRow("ID"), Function(existingPerson As Person, tabelRow As DataRow) existingPerson).OrderBy(Function(x) x.Surname)
    End Function

    ''' <summary>
    ''' Queries the listed IDs with the current principal and merges the rows with the third merge
    ''' argument False, unlike the True passed by the search methods. Nothing is returned, so the
    ''' merge is the only effect, and CType throws InvalidCastException if the principal is not a
    ''' ValvivioPrincipal.
    ''' </summary>
    Friend Shared Sub RefreshPeople(ByVal peopleIDs As List(Of Guid))
        Dim dt As DataTable = DAL.Person.GetPeople(CType(Thread.CurrentPrincipal, ValvivioPrincipal), New PersonSearchCriteria(True) With {.Person_IDs = peopleIDs})
        DAL.Person.MergePeopleIntoDataSet(dt, Nothing, False, False)
    End Sub

    ''' <summary>
    ''' Loads the visit's people through Populate, forwarding keepChanges. Element 0 of the returned
    ''' array is the table joined to the pool and element 1 supplies deleted rows; a Nothing array
    ''' or Nothing element 0 gives an empty result. Deleted rows become new Person objects that are
    ''' not added to AllPeople; they are unioned with the pooled people joined on ID and sorted by
    ''' surname.
    ''' </summary>
    Friend Overloads Shared Function GetPeopleForVisit(ByVal visit As Visit, ByVal keepChanges As Boolean, ByVal user As ValvivioPrincipal) As IEnumerable(Of Person)
        'Check requirements
        If (visit Is Nothing) Then Throw New ArgumentException("Please provide the visit that the people belong to", "visit")
        If (user Is Nothing) Then Throw New ArgumentException("Please provide a principal", "user")

        'Load from the DB: note this will merge the data into the datatables for principaPeopleLookup and the deletedPeopleLookup
        Dim dataTables() As DataTable = DAL.Person.Populate(visit, keepChanges)
        If (dataTables Is Nothing) Then Return Enumerable.Empty(Of Person)()
        Dim principalPeopleLookup As DataTable = dataTables(0)
        If (principalPeopleLookup Is Nothing) Then Return Enumerable.Empty(Of Person)()

        'Now comes deleted people if needs be
        Dim deletedPeople As New List(Of Person)
        Dim deletedPeopleLookup As DataTable = dataTables(1)
        ' A Nothing or empty deleted table leaves the list empty, so only pooled matches are
        ' returned.
        If (Not (deletedPeopleLookup) Is Nothing) AndAlso (deletedPeopleLookup.Rows.Count > 0) Then
            'Populate from the loaded peoples
            deletedPeople.AddRange(From row As DataRow In deletedPeopleLookup.AsEnumerable Select (New Person(row)))
        End If

        'Now return their full data
        Return AllPeople.Join(principalPeopleLookup.AsEnumerable, Function(p) p.ID, Function(r) r("ID"), Function(p, r) p).Union(deletedPeople).OrderBy(Function(p) p.Surname)
    End Function

    ''' <summary>
    ''' Forwards both lookup tables and the keep-changes flag to MergePeopleIntoDataSet.
    ''' deletedPeopleLookup has no guard, so Nothing is passed straight through.
    ''' </summary>
    Friend Overloads Shared Sub Refresh(ByVal principal As ValvivioPrincipal, ByVal principalPeopleLookup As DataTable, ByVal deletedPeopleLookup As DataTable, ByVal concurrencyKeepChanges As Boolean)
        'Check requirements
        If (principalPeopleLookup Is Nothing) Then Throw New ArgumentException("Please provide the principalPeopleLookup data table", "principalPeopleLookup")
        If (principal Is Nothing) Then Throw New ArgumentException("Please provide a principal", "user")

        'Load from the DB: note this will merge the data into the datatables for principaPeopleLookup and the deletedPeopleLookup
        DAL.Person.MergePeopleIntoDataSet(principalPeopleLookup, deletedPeopleLookup, True, concurrencyKeepChanges)
    End Sub

    ''' <summary>
    ''' Checks run in order: Nothing gives ArgumentException, a missing Add-People role gives
    ''' SecurityException, and only then is the principal's type checked. The new Person joins
    ''' AllPeople at once and the two handlers settle its fate: rejection removes and disposes it,
    ''' acceptance just detaches the handlers and leaves it pooled.
    ''' </summary>
    Friend Shared Function Create(ByVal principal As Security.Principal.IPrincipal) As Person
        If (principal Is Nothing) Then Throw New ArgumentException("Principal is required", "principal")
        If Not principal.IsInRole("Add-People") Then Throw New Security.SecurityException(Utils.DataValidationResourceManager.GetString("NoAddPeople"))
        If Not TypeOf principal Is ValvivioPrincipal Then Throw New ArgumentException("Principal must be a ValvivioPrincipal", "principal")

        Dim newPerson As New Person
        AddHandler newPerson.NewItemWasAccepted, AddressOf NewItemWasAcceptedHandler
        AddHandler newPerson.NewItemWasRejected, AddressOf NewItemWasRejectedHandler

        'Add the new person to the pool
        PersonPool.AllPeople.Add(newPerson)
        Return newPerson
    End Function

#Region "Direct"

    ''' <summary>
    ''' Collects IDs only. It sets ReturnOnlyIDs on the caller's criteria object, which stays set
    ''' afterwards, and reads column 0 of each row as the Guid. When deleted people are included but
    ''' not exclusively, a second query excluding them adds any IDs not yet present. Example: first
    ''' query returns A and B, second returns B and C, result is A, B, C in that order. A Nothing
    ''' searchCriteria fails with NullReferenceException at the ReturnOnlyIDs assignment.
    ''' </summary>
    Public Shared Function GetPeopleIDs(searchCriteria As Valvivio.PersonSearchCriteria) As List(Of Guid)
        If (Not TypeOf Thread.CurrentPrincipal Is ValvivioPrincipal) OrElse (Not Thread.CurrentPrincipal.IsInRole("View-People")) Then Throw New Security.SecurityException(Utils.DataValidationResourceManager.GetString("NoViewPeople"))

        Dim ids As New List(Of Guid)
        searchCriteria.ReturnOnlyIDs = True

        Dim peopleTable As DataTable = DAL.Person.GetPeople(CType(Thread.CurrentPrincipal, ValvivioPrincipal), searchCriteria)

        If peopleTable IsNot Nothing Then
            For Each item In peopleTable.Rows
                ' CType unboxes the first column; a DBNull or non-Guid value there throws
                ' InvalidCastException.
                ids.Add(CType(item(0), Guid))
            Next
        End If

        'Now comes deleted people if needs be
        If searchCriteria.IncludeDeletedPeople AndAlso Not searchCriteria.IncludeOnlyDeletedPeople Then
            Dim criteria As PersonSearchCriteria = CType(searchCriteria.Clone, PersonSearchCriteria)
            criteria.IncludeDeletedPeople = False
            Dim allPeopleTable As DataTable = DAL.Person.GetPeople(CType(Thread.CurrentPrincipal, ValvivioPrincipal), criteria)
            If allPeopleTable IsNot Nothing Then
                For Each item In allPeopleTable.Rows
                    ' Contains scans the list, which keeps the order of first appearance and skips
                    ' IDs already taken from the first query.
                    If Not ids.Contains(CType(item(0), Guid)) Then ids.Add(CType(item(0), Guid))
                Next
            End If
        End If

        Return ids
    End Function

    ''' <summary>
    ''' Follows the same query and merge steps as GetPeople with criteria and user, but returns the
    ''' merged DataTable instead of joining it to the pool. When the first query gives Nothing it
    ''' returns a new DataTable with no columns or rows.
    ''' </summary>
    Public Shared Function GetPeopleTable(searchCriteria As PersonSearchCriteria) As DataTable
        If (Not TypeOf Thread.CurrentPrincipal Is ValvivioPrincipal) OrElse (Not Thread.CurrentPrincipal.IsInRole("View-People")) Then Throw New Security.SecurityException(Utils.DataValidationResourceManager.GetString("NoViewPeople"))

        Dim principal As ValvivioPrincipal = CType(Thread.CurrentPrincipal, ValvivioPrincipal)

        If (searchCriteria Is Nothing) Then Throw New ArgumentException("Please provide search criteria", "criteria")
        If (principal Is Nothing) Then Throw New ArgumentException("Please provide a principal", "user")

        'Get all people regardless of deleted or not (mergefirn=true)
        Dim criteria As PersonSearchCriteria = CType(searchCriteria.Clone, PersonSearchCriteria)
        criteria.IncludeDeletedPeople = False
        Dim peopleTable As DataTable = DAL.Person.GetPeople(principal, criteria)
        If (peopleTable Is Nothing) Then Return New DataTable

        ' With IncludeOnlyDeletedPeople the first query's rows are dropped, so the returned table
        ' holds only what the merge step places in it.
        If (searchCriteria.IncludeOnlyDeletedPeople) Then peopleTable.Rows.Clear()

        'Now comes deleted people if needs be
        Dim deletedPeople As New List(Of Person)
        If searchCriteria.IncludeDeletedPeople Then
            Dim allPeopleTable As DataTable = DAL.Person.GetPeople(principal, searchCriteria)
            criteria.IncludeDeletedPeople = True
            deletedPeople.AddRange(DAL.Person.GetDeletedPeople(principal, criteria))
            DAL.Person.MergePeopleIntoDataSet(peopleTable, allPeopleTable, True, False)
        Else
            DAL.Person.MergePeopleIntoDataSet(peopleTable, Nothing, True, False)
        End If

        Return peopleTable
    End Function

    ''' <summary>
    ''' Bypasses the pool and reads the person straight from the database through
    ''' DAL.Person.GetPersonFromDb, after the same View-People check the other Direct readers use.
    ''' </summary>
    Public Shared Function FindPerson(id As Guid) As Valvivio.Person
        If (Not TypeOf Thread.CurrentPrincipal Is ValvivioPrincipal) OrElse (Not Thread.CurrentPrincipal.IsInRole("View-People")) Then Throw New Security.SecurityException(Utils.DataValidationResourceManager.GetString("NoViewPeople"))
        Return Valvivio.DAL.Person.GetPersonFromDb(id)
    End Function

    ''' <summary>
    ''' Runs when a person from Create is rejected. Removing it from the pool before Dispose keeps
    ''' AllPeople from holding a disposed object; a sender that is not a Person is ignored.
    ''' </summary>
    Private Shared Sub NewItemWasRejectedHandler(sender As Object)
        Dim person As Person = TryCast(sender, Person)
        If (Not (person Is Nothing)) Then
            PersonPool.AllPeople.Remove(person)
            RemoveHandler person.NewItemWasAccepted, AddressOf NewItemWasAcceptedHandler
            RemoveHandler person.NewItemWasRejected, AddressOf NewItemWasRejectedHandler
            person.Dispose()
        End If
    End Sub
    ''' <summary>
    ''' Runs when a person from Create is accepted; it only detaches both handlers, leaving the
    ''' person in AllPeople. DirectCast throws InvalidCastException for a sender that is not a
    ''' Person.
    ''' </summary>
    Private Shared Sub NewItemWasAcceptedHandler(sender As Object)
        RemoveHandler DirectCast(sender, Person).NewItemWasAccepted, AddressOf NewItemWasAcceptedHandler
        RemoveHandler DirectCast(sender, Person).NewItemWasRejected, AddressOf NewItemWasRejectedHandler
    End Sub

    ''' <summary>
    ''' Deletes a pooled person. After the permission and site checks, a person not found in
    ''' AllPeople gives False with nothing changed. A pooled one is refreshed, deleted and saved
    ''' unless already deleted, removed from the pool in either case, and every site of the current
    ''' principal refreshes its transaction settings before True is returned.
    ''' </summary>
    Friend Shared Function Delete(ByVal principal As Security.Principal.IPrincipal, ByVal person As Person) As Boolean
        ' OrElse binds looser than AndAlso, so this reads: not a ValvivioPrincipal, OrElse
        ' lacking Delete-People, OrElse (limited to visitors AndAlso the person is not a
        ' visitor). Users limited to visitors can therefore delete only visitors. The role
        ' checks use Thread.CurrentPrincipal, not the principal argument.
        If (Not TypeOf Thread.CurrentPrincipal Is ValvivioPrincipal) OrElse (Not Thread.CurrentPrincipal.IsInRole("Delete-People")) OrElse (Thread.CurrentPrincipal.IsInRole("ViewVisitorsOnly") Or Thread.CurrentPrincipal.IsInRole("EditVisitorsOnly")) AndAlso Not person.Type.IsVisitor Then Throw New Security.SecurityException(Utils.GetDataValidationResource("NoDeletePermission"))

        'Cannot delete a person who is in a Site not Seen By User
        If (person.InSiteNotSeenByUser()) Then Throw New ComponentModel.DataAnnotations.ValidationException(Utils.GetDataValidationResource("PersonInSiteNotSeen"))

        Dim result As Boolean
        ' IndexOf returns -1 when the instance is absent, so this test reads as found anywhere in
        ' the pool.
        If 0 <= PersonPool.AllPeople.IndexOf(person) Then
            person.Refresh(False)

            Dim isDeleted As Boolean

            ' Reading IsDeleted can throw RowNotInTableException; that case is treated as already
            ' deleted, so Delete and SaveDeletedPerson are skipped but the person still leaves the
            ' pool.
            Try
                isDeleted = person.IsDeleted
            Catch ex As RowNotInTableException
                isDeleted = True
            End Try

            If Not isDeleted Then
                person.Delete()
                person.SaveDeletedPerson()
            End If

            ' Removal happens whether or not this call did the delete, so a person found already
            ' deleted is still dropped from AllPeople.
            PersonPool.AllPeople.Remove(person)

            'Need to refresh the transaction settings associated with this ValvivioPrincipal's sites since a person has been deleted
            For Each s In CType(Thread.CurrentPrincipal, ValvivioPrincipal).Sites
                s.RefreshTransactionSettings()
            Next

            result = True
        Else
            result = False
        End If
        Return result
    End Function

    Public Shared Sub DisposeAndRemoveFromPool(person As Person)
        ' Does nothing for Nothing or for a principal that is not a ValvivioPrincipal. The
        ' person is also left in the pool when no pooled entry has its ID.
        If (person Is Nothing) OrElse TypeOf (Thread.CurrentPrincipal) IsNot ValvivioPrincipal Then Exit Sub

        ' Presence is decided by matching ID in a ToList snapshot, while Remove below works on the
        ' passed instance, and Dispose runs before that removal.
        Dim index As Integer = PersonPool.AllPeople.ToList().FindIndex(Function(x As Person) (x.ID.Equals(person.ID)))
        If (index >= 0) And (index < PersonPool.AllPeople.Count) Then
            Try
                person.Dispose()
            Catch ex As Exception
                'swallow exceptions while disposing (typically only gets triggered in multi-threaded scenarios when a person has a reader lock but another thread holds a writer lock) - so just swallow these and then remove the person.
            End Try
            PersonPool.AllPeople.Remove(person)
        End If
    End Sub

    ''' <summary>
    ''' Convenience overload with no photo; the jpg extension it passes goes unused because a
    ''' Nothing image skips photo creation.
    ''' </summary>
    Public Shared Function CreatePersonDirect(ByVal givenName As String, ByVal surname As String, ByVal personType As PersonType, ByVal active As Boolean, ByVal extendedEntry As Boolean, email As String, ByVal middleName As String, ByVal comment As String, ByVal customID As String, ByVal sites() As Site) As Guid
        Return CreatePersonDirect(givenName, surname, personType, active, extendedEntry, email, middleName, comment, customID, sites, Nothing, Valvivio.Enums.ImageExtension.jpg)
    End Function

    ''' <summary>
    ''' Creates and saves a person without pooling it and returns only the new ID. Checks run in
    ''' order: role, site-enrollment rule, given name, surname, type, then that every site is one
    ''' the principal works with; the first failure throws. The Person is disposed in every case,
    ''' and a ValvivioValidationException from building or saving is rethrown as a
    ''' ValidationException carrying only its message.
    ''' </summary>
    Public Shared Function CreatePersonDirect(ByVal givenName As String, ByVal surname As String, ByVal personType As PersonType, ByVal active As Boolean, ByVal extendedEntry As Boolean, email As String, ByVal middleName As String, ByVal comment As String, ByVal customID As String, ByVal sites() As Site, ByVal image As Byte(), imageType As Enums.ImageExtension) As Guid
        'Check requirements
        If (Not TypeOf Thread.CurrentPrincipal Is ValvivioPrincipal) OrElse (Not Thread.CurrentPrincipal.IsInRole("Add-People")) Then
            Throw New Security.SecurityException(Utils.DataValidationResourceManager.GetString("NoAddPeople"))
        End If
        ' Example: with enrollment enforced and NewPersonAddedToAllSites False, Nothing or an
        ' empty sites array throws; with the preference True, no sites are required here.
        If DAL.JoinPersonSettingsBySite.CheckEnforcePersonSiteEnrollment Then
            If Not CType(Thread.CurrentPrincipal, ValvivioPrincipal).Preferences.NewPersonAddedToAllSites Then
                If sites Is Nothing OrElse sites.Count = 0 Then
                    Throw New ArgumentException("Application configured to ensure all people are enrolled in at least one site: please provide sites.", "sites")
                End If
            End If
        End If
        ' This is one ElseIf chain, so the sites membership test runs only after both names and
        ' the type pass; an empty string counts as missing for either name.
        If String.IsNullOrEmpty(givenName) Then
            Throw New ArgumentException("Please provide a givenName.", "givenName")
        ElseIf String.IsNullOrEmpty(surname) Then
            Throw New ArgumentException("Please provide a surname.", "surname")
        ElseIf personType Is Nothing Then
            Throw New ArgumentException("Please provide a person type.", "personType")
        ElseIf (sites IsNot Nothing) Then
            Dim notWorkingWithSites As Boolean = False
            ' Stops at the first site absent from the principal's Sites; membership uses Contains
            ' on that collection, so it depends on how Site instances compare.
            For Each s In sites
                If Not CType(Thread.CurrentPrincipal, ValvivioPrincipal).Sites.Contains(s) Then
                    notWorkingWithSites = True
                    Exit For
                End If
            Next
            If notWorkingWithSites Then
                Throw New ArgumentException("You must be working with all of the sites that you are adding the person to.", "sites")
            End If
        End If

        'Create the new person
        Dim newPersonID As Guid = Guid.Empty

        ' Built before the Try: if the constructor throws, no instance exists and nothing needs
        ' disposing.
        Dim newPerson As New Person(givenName, surname, personType, active, extendedEntry, email, middleName, comment, sites)
        Try
            If Not String.IsNullOrEmpty(customID) Then
                newPerson.CustomUniqueIdentifier = customID
            End If

            If image IsNot Nothing Then
                newPerson.Photos.Create(image, Enums.ImageType.Photo, imageType)
            End If

            ' The ID is read only after Save succeeds, so any failure leaves the method by
            ' exception and no ID is returned.
            newPerson.Save(True)
            newPersonID = newPerson.ID
        Catch ex As ValvivioValidationException
            Throw New ComponentModel.DataAnnotations.ValidationException(ex.Message)
        Catch ex As Exception
            Throw ex
        Finally
            newPerson.Dispose()
        End Try

        Return newPersonID
    End Function

    ''' <summary>
    ''' Site-less overload. When the application enforces site enrollment it refuses at once with
    ''' InvalidOperationException, since no sites can be supplied; otherwise it forwards with
    ''' Nothing sites and no image.
    ''' </summary>
    Public Shared Function CreatePersonDirect(ByVal givenName As String, ByVal surname As String, ByVal personType As PersonType, ByVal active As Boolean, ByVal extendedEntry As Boolean, email As String, ByVal middleName As String, ByVal comment As String, ByVal customID As String) As Guid
        If DAL.JoinPersonSettingsBySite.CheckEnforcePersonSiteEnrollment Then
            Throw New InvalidOperationException("Application configured to ensure all people are enrolled in at least one site.")
        End If

        Return CreatePersonDirect(givenName, surname, personType, active, extendedEntry, email, middleName, comment, customID, Nothing, Nothing, Valvivio.Enums.ImageExtension.jpg)
    End Function

    ''' <summary>
    ''' Updates named properties on a person loaded by ID. Keys must be on the lowercase whitelist
    ''' and match a Person property ignoring case; every bad key and every setter failure is
    ''' collected, so one call reports all problems. If any exist, the person is disposed and one
    ''' ValidationException with a line per problem is thrown, and nothing is saved, even for keys
    ''' that were set. Example: {"Surname": "Lee", "Foo": 1} sets Surname in memory, records Foo as
    ''' not supported, and throws without saving.
    ''' </summary>
    Public Shared Sub UpdatePersonDirect(ByVal personID As Guid, ByVal properties As Dictionary(Of String, Object))
        'Check requirements
        If (Not TypeOf Thread.CurrentPrincipal Is ValvivioPrincipal) OrElse (Not Thread.CurrentPrincipal.IsInRole("Edit-People")) Then
            Throw New Security.SecurityException(Utils.DataValidationResourceManager.GetString("NoEditPeople"))
        ElseIf personID = Guid.Empty Then
            Throw New ArgumentException("Please provide a personID", "personID")
        ElseIf (properties Is Nothing) OrElse (properties.Count = 0) Then
            Throw New ArgumentException("Please provide properties to update.", "properties")
        End If

        'Try and get the person first
        Dim person As Person
        Try
            ' Any constructor failure becomes ArgumentException naming the ID, with the original
            ' kept as the inner exception.
            person = New Person(personID)
        Catch ex As Exception
            Throw New ArgumentException(String.Format("Unable to find person with the ID '{0}'. See inner exception for more details.", personID), "personID", ex)
        End Try
        If (person Is Nothing) Then
            Throw New ArgumentException(String.Format("Unable to find person with the ID '{0}'.", personID), "personID")
        Else
            'Get our possible property keys
            Dim validKeys As New List(Of String) From {"givenname", "middlename", "surname", "email", "type", "isactive", "accessibility", "comment", "customuniqueidentifier"}
            Dim valSpecific As New List(Of ComponentModel.DataAnnotations.ValidationException)

            ' GetProperties with no arguments returns the public properties; a whitelisted key
            ' with no matching public property is reported as not valid rather than not supported.
            Dim personProperties() As System.Reflection.PropertyInfo = GetType(Person).GetProperties
            For Each key In properties.Keys
                If validKeys.Contains(key.ToLower) Then
                    Dim prop As System.Reflection.PropertyInfo = personProperties.FirstOrDefault(Function(x) System.String.Compare(x.Name, key, True) = 0)
                    If (prop IsNot Nothing) Then
                        ' Every exception from setting a value, whatever its type, ends up as one
                        ' collected ValidationException, so the loop always continues to the next
                        ' key.
                        Try
                            'Set the value
                            prop.SetValue(person, properties.Item(key), Nothing)
                        Catch ex As ComponentModel.DataAnnotations.ValidationException
                            valSpecific.Add(ex)
                        Catch ex As Exception
                            valSpecific.Add(New ComponentModel.DataAnnotations.ValidationException(String.Format("Error setting the property '{0}': {1}", key, ex.Message)))
                        End Try
                    Else
                        'Not a recognized name
                        valSpecific.Add(New ComponentModel.DataAnnotations.ValidationException(String.Format("Property '{0}' is not a valid property", key)))
                    End If
                Else
                    'Not a supported property
                    valSpecific.Add(New ComponentModel.DataAnnotations.ValidationException(String.Format("Property '{0}' is not a supported property", key)))
                End If
            Next

            'Any specified messages?
            If valSpecific.Count > 0 Then
                Dim msg As New Text.StringBuilder
                For Each item In valSpecific : msg.AppendLine(item.Message) : Next

                ' Disposed here because the Finally below covers only the save path.
                person.Dispose()
                Throw New ComponentModel.DataAnnotations.ValidationException(msg.ToString)
            Else
                Try
                    ' Runs only when every key was applied; exceptions other than
                    ' ValvivioValidationException propagate unchanged, and the Finally disposes
                    ' the person either way.
                    person.Save(True)
                Catch ex As ValvivioValidationException
                    Throw New ComponentModel.DataAnnotations.ValidationException(ex.Message)
                Finally
                    If (person IsNot Nothing) Then person.Dispose()
                End Try
            End If
        End If
    End Sub

    ''' <summary>
    ''' Unlike the other Direct methods, this returns the loaded Person without disposing it, so
    ''' disposing it is left to the caller. Guid.Empty is refused before any load.
    ''' </summary>
    Public Shared Function GetPersonDirect(ByVal personID As Guid) As Person
        'Check requirements
        If (Not TypeOf Thread.CurrentPrincipal Is ValvivioPrincipal) OrElse (Not Thread.CurrentPrincipal.IsInRole("View-People")) Then
            Throw New Security.SecurityException(Utils.DataValidationResourceManager.GetString("NoViewPeople"))
        ElseIf personID = Guid.Empty Then
            Throw New ArgumentException("Please provide a personID", "personID")
        End If

        'Try and get the person first
        Dim person As Person
        Try
            person = New Person(personID)
        Catch ex As Exception
            Throw New ArgumentException(String.Format("Unable to find person with the ID '{0}'.", personID), "personID", ex)
        End Try
        If (person Is Nothing) Then Throw New ArgumentException(String.Format("Unable to find person with the ID '{0}'.", personID), "personID")
        Return person
    End Function

    ''' <summary>
    ''' Builds a fresh Person for each row's ID, outside the pool, and disposes none of them; ToList
    ''' makes every constructor run now rather than on enumeration. A Nothing table makes
    ''' AsEnumerable throw ArgumentNullException, and a DBNull ID throws InvalidCastException.
    ''' </summary>
    Public Shared Function GetPeopleDirect(ByVal personDataTable As DataTable) As IEnumerable(Of Person)
        If (Not TypeOf Thread.CurrentPrincipal Is ValvivioPrincipal) OrElse (Not Thread.CurrentPrincipal.IsInRole("View-People")) Then Throw New Security.SecurityException(Utils.DataValidationResourceManager.GetString("NoViewPeople"))
        Return (From tableRow As DataRow In personDataTable.AsEnumerable
                Select (New Valvivio.Person(CType(tableRow("ID"), Guid)))).ToList
    End Function

    ''' <summary>
    ''' Deletes by ID without loading a Person or reading AllPeople: after the role check and the
    ''' site-visibility check, it calls BulkDeleteNoRefresh with a one-element list and fullUpload
    ''' False.
    ''' </summary>
    Public Shared Sub DeletePersonDirect(ByVal personID As Guid)
        'Check requirements
        If (Not TypeOf Thread.CurrentPrincipal Is ValvivioPrincipal) OrElse (Not Thread.CurrentPrincipal.IsInRole("Delete-People")) Then
            Throw New Security.SecurityException(Utils.DataValidationResourceManager.GetString("NoDeletePeople"))
        End If

        'Cannot delete a person who is in a Site not Seen By User
        If (DAL.JoinPersonSettingsBySite.InSiteNotSeenByUser(personID)) Then Throw New ComponentModel.DataAnnotations.ValidationException(Utils.GetDataValidationResource("PersonInSiteNotSeen"))

        Valvivio.PersonList.BulkDeleteNoRefresh(New List(Of Guid)({personID}), False)
    End Sub

    ''' <summary>
    ''' All-or-nothing on visibility: whatever InSiteNotSeenByUser returns for the whole list is
    ''' appended as text, and any non-blank text rejects the batch before BulkDeleteNoRefresh runs.
    ''' The error message is the resource text, a newline, then that returned text.
    ''' </summary>
    Public Shared Sub DeletePeopleDirect(ByVal peopleIDs As List(Of Guid))
        'Check requirements
        If (Not TypeOf Thread.CurrentPrincipal Is ValvivioPrincipal) OrElse (Not Thread.CurrentPrincipal.IsInRole("Delete-People")) Then
            Throw New Security.SecurityException(Utils.DataValidationResourceManager.GetString("NoDeletePeople"))
        End If

        'Cannot delete people who are in a Site not Seen By User
        Dim inSiteNotSeenByUser As New System.Text.StringBuilder
        inSiteNotSeenByUser.Append(DAL.JoinPersonSettingsBySite.InSiteNotSeenByUser(peopleIDs))
        If (Not String.IsNullOrWhiteSpace(inSiteNotSeenByUser.ToString)) Then Throw New ComponentModel.DataAnnotations.ValidationException(String.Format("{0}{1}{2}", Utils.GetDataValidationResource("PersonInSiteNotSeen"), Environment.NewLine, inSiteNotSeenByUser))

        ' A new list is passed, so BulkDeleteNoRefresh works on its own list of the IDs and cannot
        ' change the caller's list.
        Valvivio.PersonList.BulkDeleteNoRefresh(New List(Of Guid)(peopleIDs), False)
    End Sub

    ''' <summary>
    ''' Same as the overload above except that fullUpload is forwarded to BulkDeleteNoRefresh
    ''' instead of False.
    ''' </summary>
    Public Shared Sub DeletePeopleDirect(ByVal peopleIDs As List(Of Guid), fullUpload As Boolean)
        'Check requirements
        If (Not TypeOf Thread.CurrentPrincipal Is ValvivioPrincipal) OrElse (Not Thread.CurrentPrincipal.IsInRole("Delete-People")) Then
            Throw New Security.SecurityException(Utils.DataValidationResourceManager.GetString("NoDeletePeople"))
        End If

        'Cannot delete people who are in a Site not Seen By User
        Dim inSiteNotSeenByUser As New System.Text.StringBuilder
        inSiteNotSeenByUser.Append(DAL.JoinPersonSettingsBySite.InSiteNotSeenByUser(peopleIDs))
        If (Not String.IsNullOrWhiteSpace(inSiteNotSeenByUser.ToString)) Then Throw New ComponentModel.DataAnnotations.ValidationException(String.Format("{0}{1}{2}", Utils.GetDataValidationResource("PersonInSiteNotSeen"), Environment.NewLine, inSiteNotSeenByUser))

        Valvivio.PersonList.BulkDeleteNoRefresh(New List(Of Guid)(peopleIDs), fullUpload)
    End Sub

    ''' <summary>
    ''' Public entry point; it always passes enrollingNewPerson False, so Edit-People is required.
    ''' </summary>
    Public Shared Sub EnrollInSiteDirect(ByVal personID As Guid, ByVal site As Site)
        EnrollInSiteDirect(personID, site, False)
    End Sub
    ''' <summary>
    ''' Role rule: Edit-People, or Add-People when enrollingNewPerson is True. Example: a principal
    ''' with only Add-People passes when enrollingNewPerson is True and is refused when it is False.
    ''' After the role, the site must be given and be one the principal works with, and the ID must
    ''' not be Guid.Empty.
    ''' </summary>
    Private Shared Sub EnrollInSiteDirect(ByVal personID As Guid, ByVal site As Site, ByVal enrollingNewPerson As Boolean)
        'Check requirements
        If (Not TypeOf Thread.CurrentPrincipal Is ValvivioPrincipal) OrElse ((Not Thread.CurrentPrincipal.IsInRole("Edit-People")) AndAlso (Not (enrollingNewPerson And Thread.CurrentPrincipal.IsInRole("Add-People")))) Then
            Throw New Security.SecurityException(Utils.DataValidationResourceManager.GetString("NoEditPeople"))
        ElseIf (site Is Nothing) Then
            Throw New ArgumentException("Please provide a site.", "site")
        ElseIf Not CType(Thread.CurrentPrincipal, ValvivioPrincipal).Sites.Contains(site) Then
            Throw New ArgumentException("You must be working with the site that you are adding the person to.", "site")
        ElseIf personID = Guid.Empty Then
            Throw New ArgumentException("Please provide a personID", "personID")
        End If

        'Try and get the person first
        Dim person As Person
        Try
            person = New Person(personID)
        Catch ex As Exception
            Throw New ArgumentException(String.Format("Unable to find person with the ID '{0}'. See inner exception for more details.", personID), "personID", ex)
        End Try
        If (person Is Nothing) Then
            Throw New ArgumentException(String.Format("Unable to find person with the ID '{0}'.", personID), "personID")
        Else
            Try
                ' HasSettingsForSite guards both the enrolment and the save, so repeat calls for
                ' the same site change and save nothing.
                If Not person.HasSettingsForSite(site) Then
                    person.EnrollInSite(site)
                    person.Save(True)
                End If
            Catch ex As ValvivioValidationException
                Throw New ComponentModel.DataAnnotations.ValidationException(ex.Message)
            Finally
                If (person IsNot Nothing) Then person.Dispose()
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Mirror of enrolment: requires Edit-People and a site the principal works with, and removes
    ''' and saves only when the person has settings for that site, so calling it for a site the
    ''' person is not in does nothing.
    ''' </summary>
    Public Shared Sub RemoveFromSiteDirect(ByVal personID As Guid, ByVal site As Site)
        'Check requirements
        If (Not TypeOf Thread.CurrentPrincipal Is ValvivioPrincipal) OrElse (Not Thread.CurrentPrincipal.IsInRole("Edit-People")) Then
            Throw New Security.SecurityException(Utils.DataValidationResourceManager.GetString("NoEditPeople"))
        ElseIf (site Is Nothing) Then
            Throw New ArgumentException("Please provide a site.", "site")
        ElseIf Not CType(Thread.CurrentPrincipal, ValvivioPrincipal).Sites.Contains(site) Then
            Throw New ArgumentException("You must be working with the site that you are removing the person from.", "site")
        ElseIf personID = Guid.Empty Then
            Throw New ArgumentException("Please provide a personID", "personID")
        End If

        'Try and get the person first
        Dim person As Person
        Try
            person = New Person(personID)
        Catch ex As Exception
            Throw New ArgumentException(String.Format("Unable to find person with the ID '{0}'. See inner exception for more details.", personID), "personID", ex)
        End Try
        If (person Is Nothing) Then
            Throw New ArgumentException(String.Format("Unable to find person with the ID '{0}'.", personID), "personID")
        Else
            Try
                If person.HasSettingsForSite(site) Then
                    person.RemoveFromSite(site)
                    person.Save(True)
                End If
            Catch ex As ValvivioValidationException
                Throw New ComponentModel.DataAnnotations.ValidationException(ex.Message)
            Finally
                If (person IsNot Nothing) Then person.Dispose()
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Sets, changes or clears one optional-field value. A Nothing site means the person's common
    ''' fields; otherwise the site must be one the principal works with, must contain the field, and
    ''' the person must be enrolled in it. A non-empty value creates the field if needed and saves
    ''' only when the value differs; an empty or Nothing value removes an existing field and saves.
    ''' Example: stored "A" with value "A" saves nothing, with "" removes it, and no stored field
    ''' with "" does nothing.
    ''' </summary>
    Public Shared Sub UpdatePersonOptionalFieldDirect(ByVal personID As Guid, ByVal optionalField As OptionalField, ByVal site As Site, ByVal value As String)
        'Check requirements
        If (Not TypeOf Thread.CurrentPrincipal Is ValvivioPrincipal) OrElse (Not Thread.CurrentPrincipal.IsInRole("Edit-People")) OrElse (Not Thread.CurrentPrincipal.IsInRole("Edit-OptionalFieldValues")) Then
            Throw New Security.SecurityException(Utils.DataValidationResourceManager.GetString("NoEditPeople"))
        ElseIf (optionalField Is Nothing) Then
            Throw New ArgumentException("Please provide a optionalField.", "optionalField")
        ElseIf (site IsNot Nothing) AndAlso (Not CType(Thread.CurrentPrincipal, ValvivioPrincipal).Sites.Contains(site)) Then
            Throw New ArgumentException("You must be working with the site that you are updating the person's optional field information for.", "site")
        ElseIf (site IsNot Nothing) AndAlso (Not site.OptionalFields.Contains(optionalField)) Then
            Throw New ArgumentException("The site does not contain the optional field", "optionalField")
        ElseIf personID = Guid.Empty Then
            Throw New ArgumentException("Please provide a personID", "personID")
        End If

        'Try and get the person first
        Dim person As Person
        Try
            person = New Person(personID)
        Catch ex As Exception
            Throw New ArgumentException(String.Format("Unable to find person with the ID '{0}'. See inner exception for more details.", personID), "personID", ex)
        End Try
        If (person Is Nothing) Then
            Throw New ArgumentException(String.Format("Unable to find person with the ID '{0}'.", personID), "personID")
        Else
            Try
                'SITE-SPECIFIC: Need to load the data but only load from Db if not preloaded (so returns preloaded dirty data if it's loaded)
                If (site IsNot Nothing) Then
                    Dim personSettings As PersonSettingsBySite
                    personSettings = person.LoadedEnrolledSites.FirstOrDefault(Function(x) site.Equals(x.Site))
                    If (personSettings IsNot Nothing) Then
                        Dim existingField As PersonOptionalField = personSettings.SiteFields.FirstOrDefault(Function(x) x.OptionalField.Equals(optionalField))
                        If Not String.IsNullOrEmpty(value) Then
                            If (existingField Is Nothing) Then 'then create it
                                existingField = personSettings.SiteFields.Create(optionalField)
                            End If
                            'Only save when the value changes
                            If (existingField.Value <> value) Then
                                existingField.Value = value
                                person.Save(True)
                            End If
                        ElseIf (existingField IsNot Nothing) Then 'Remove it
                            personSettings.SiteFields.Remove(existingField)
                            person.Save(True)
                        End If
                    Else
                        ' The Catch below handles only ValvivioValidationException, so this
                        ' ValidationException propagates as is, with the Finally still disposing
                        ' the person.
                        Throw New ComponentModel.DataAnnotations.ValidationException("The person is not enrolled in the site.")
                    End If
                Else
                    'NON-SITE-SPECIFIC: Need to load the data but only load from Db if not preloaded (so returns preloaded dirty data if it's loaded)
                    Dim existingField As PersonOptionalField = person.CommonFields.FirstOrDefault(Function(x) optionalField.Equals(x.OptionalField))
                    If Not String.IsNullOrEmpty(value) Then
                        If (existingField Is Nothing) Then 'then create it
                            existingField = person.CommonFields.Create(optionalField)
                        End If

                        'Only save when the value changes
                        If (existingField.Value <> value) Then
                            existingField.Value = value
                            person.Save(True)
                        End If
                    ElseIf (existingField IsNot Nothing) Then 'Remove it
                        person.CommonFields.Remove(existingField)
                        person.Save(True)
                    End If
                End If
            Catch ex As ValvivioValidationException
                Throw New ComponentModel.DataAnnotations.ValidationException(ex.Message)
            Finally
                If (person IsNot Nothing) Then person.Dispose()
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Defaults baseClassObjects to False, so a requested Type comes back as the type's Name
    ''' string.
    ''' </summary>
    Public Shared Function GetPersonInformationDirect(ByVal personID As Guid, ByVal properties As List(Of String)) As Dictionary(Of String, Object)
        Return GetPersonInformationDirect(personID, properties, False)
    End Function

    ''' <summary>
    ''' Reads named properties of a person loaded by ID into a dictionary keyed by the caller's own
    ''' spelling of each name. The whitelist adds lastupdate, id and isdeleted, which the update
    ''' list lacks. Principals in ViewVisitorsOnly may read only visitors. Bad keys are collected
    ''' and thrown together after the person is disposed; otherwise the filled dictionary is
    ''' returned. Example: ["Surname", "Type"] with baseClassObjects False gives Surname with its
    ''' value and Type with the type name.
    ''' </summary>
    Public Shared Function GetPersonInformationDirect(ByVal personID As Guid, ByVal properties As List(Of String), baseClassObjects As Boolean) As Dictionary(Of String, Object)
        'Check requirements
        If (Not TypeOf Thread.CurrentPrincipal Is ValvivioPrincipal) OrElse (Not Thread.CurrentPrincipal.IsInRole("View-People")) Then
            Throw New Security.SecurityException(Utils.DataValidationResourceManager.GetString("NoViewPeople"))
        ElseIf personID = Guid.Empty Then
            Throw New ArgumentException("Please provide a personID", "personID")
        ElseIf (properties Is Nothing) OrElse (properties.Count = 0) Then
            Throw New ArgumentException("Please provide properties to get", "properties")
        End If

        'Try and get the person first
        Dim person As Person
        Try
            person = New Person(personID)
        Catch ex As Exception
            Throw New ArgumentException(String.Format("Unable to find person with the ID '{0}'. See inner exception for more details.", personID), "personID", ex)
        End Try
        If (person Is Nothing) Then Throw New ArgumentException(String.Format("Unable to find person with the ID '{0}'.", personID), "personID")

        'Cannot deal with person with above role (visitor)
        If (Thread.CurrentPrincipal.IsInRole("ViewVisitorsOnly")) AndAlso (Not (person.Type.IsVisitor)) Then
            Throw New Security.SecurityException(String.Format("Unable to retrieve person with the ID '{0}' due to insufficient permissions.", personID))
        End If

        'Determine valid properties
        Dim validKeys As New List(Of String) From {"givenname", "middlename", "surname", "email", "type", "isactive", "accessibility", "comment", "lastupdate", "id", "customuniqueidentifier", "isdeleted"}
        Dim returnedData As New Dictionary(Of String, Object)
        Dim valSpecific As New List(Of ComponentModel.DataAnnotations.ValidationException)

        Dim personProperties() As System.Reflection.PropertyInfo = GetType(Person).GetProperties
        ' Keys go into a Dictionary with Add, so repeating the exact same name throws
        ' ArgumentException, while "surname" and "Surname" are different keys and both get added.
        For Each key In properties
            If validKeys.Contains(key.ToLower) Then
                Dim prop As System.Reflection.PropertyInfo = personProperties.FirstOrDefault(Function(x) System.String.Compare(x.Name, key, True) = 0)
                If (prop IsNot Nothing) Then
                    ' Type is special-cased: its Name string by default, or the PersonType object
                    ' itself when baseClassObjects is True.
                    If String.Compare(prop.Name, "Type", True) = 0 Then
                        Dim ptype As PersonType = DirectCast(prop.GetValue(person, Nothing), PersonType)
                        If Not baseClassObjects Then
                            'Get the value
                            returnedData.Add(key, ptype.Name)
                        Else
                            returnedData.Add(key, ptype)
                        End If
                    Else
                        'Get the value
                        returnedData.Add(key, prop.GetValue(person, Nothing))
                    End If
                Else
                    'Not a recognized name
                    valSpecific.Add(New ComponentModel.DataAnnotations.ValidationException(String.Format("Property '{0}' is not a valid property", key)))
                End If
            Else
                'Not a supported property
                valSpecific.Add(New ComponentModel.DataAnnotations.ValidationException(String.Format("Property '{0}' is not a supported property", key)))
            End If
        Next

        ' Disposed after all values are read and before any error is thrown, so both the success
        ' and the error paths release the person.
        person.Dispose()

        'Any specified messages?
        If valSpecific.Count > 0 Then
            Dim msg As New Text.StringBuilder
            For Each item In valSpecific : msg.AppendLine(item.Message) : Next

            Throw New ComponentModel.DataAnnotations.ValidationException(msg.ToString)
        End If

        Return returnedData
    End Function

    ''' <summary>
    ''' Returns requested optional-field values keyed by OptionalField.ID. A Nothing site reads
    ''' common fields; otherwise every requested field must belong to the site and the person must
    ''' be enrolled in it. Requested fields the person has no entry for are simply absent. Example:
    ''' asking for F1 and F2 when only F1 has an entry gives one pair, F1.ID with its value.
    ''' </summary>
    Public Shared Function GetPersonOptionalFieldDirect(ByVal personID As Guid, ByVal optionalFields As List(Of OptionalField), ByVal site As Site) As Dictionary(Of Guid, Object)
        'Check requirements
        If (Not TypeOf Thread.CurrentPrincipal Is ValvivioPrincipal) OrElse (Not Thread.CurrentPrincipal.IsInRole("View-People")) Then
            Throw New Security.SecurityException(Utils.DataValidationResourceManager.GetString("NoViewPeople"))
        ElseIf personID = Guid.Empty Then
            Throw New ArgumentException("Please provide a personID", "personID")
        ElseIf (optionalFields Is Nothing) OrElse (optionalFields.Count = 0) Then
            Throw New ArgumentException("Please provide optional fields to fetch the person data for.", "optionalFields")
        End If

        'Try and get the person first
        Dim person As Person
        Try
            person = New Person(personID)
        Catch ex As Exception
            Throw New ArgumentException(String.Format("Unable to find person with the ID '{0}'. See inner exception for more details.", personID), "personID", ex)
        End Try
        If (person Is Nothing) Then Throw New ArgumentException(String.Format("Unable to find person with the ID '{0}'.", personID), "personID")

        'Cannot deal with person with above role (visitor)
        If (Thread.CurrentPrincipal.IsInRole("ViewVisitorsOnly")) AndAlso (Not (person.Type.IsVisitor)) Then
            Throw New Security.SecurityException(String.Format("Unable to retrieve optional field data for person with the ID '{0}' due to insufficient permissions.", personID))
        End If

        'Now get the optional fields and build the dictionary to return
        Dim returnedData As Dictionary(Of Guid, Object) = Nothing
        Try
            'If no site specified, then we are dealing with the common fields, otherwise dealing with the site fields (assuming person is enrolled with the specified site [if any])
            Dim personFields As List(Of PersonOptionalField) = Nothing
            If (site Is Nothing) Then
                'dealing with common fields
                personFields = New List(Of PersonOptionalField)(From poptField In person.CommonFields Where optionalFields.Contains(poptField.OptionalField) Select poptField)
            Else
                For Each f In optionalFields
                    ' This ArgumentException, like the one for a missing enrolment, is not a
                    ' ValvivioValidationException, so it leaves the method unchanged after the
                    ' Finally disposes the person.
                    If Not site.OptionalFields.Contains(f) Then Throw New ArgumentException("Please provide optional fields that belong to the site provided", "optionalFields")
                Next

                Dim personSettings As PersonSettingsBySite = person.EnrolledSites.FirstOrDefault(Function(s) s.Equals(site))

                If (personSettings Is Nothing) Then
                    Throw New ArgumentException("Please provide a site that the person is enrolled in.", "site")
                Else
                    personFields = New List(Of PersonOptionalField)(From poptField In personSettings.SiteFields Where optionalFields.Contains(poptField.OptionalField) Select poptField)
                End If
            End If

            'Hydrate the result
            If (personFields IsNot Nothing) Then
                ' personFields is set on every path that reaches here, so a normal return never
                ' gives Nothing, though the dictionary may be empty.
                returnedData = New Dictionary(Of Guid, Object)
                For Each f In personFields
                    returnedData.Add(f.OptionalField.ID, f.Value)
                Next
            End If
        Catch ex As ValvivioValidationException
            Throw New ComponentModel.DataAnnotations.ValidationException(ex.Message)
        Finally
            If (person IsNot Nothing) Then person.Dispose()
        End Try

        Return returnedData
    End Function

#End Region

#End Region

End Class
