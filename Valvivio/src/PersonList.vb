' Keeps an observable list of Person objects in step with the shared PersonPool, either for all
' people the current principal may see or for the attendees of one Visit, and also holds the
' shared operations that write people to the database in bulk. Edits made through Add, Remove and
' MoveTo record pending additions and removals in _addedItems and _removedItems. Save writes them
' as visit attendee rows and history records inside the caller's transaction, and AcceptChanges or
' RejectChanges must follow to settle the in-memory state. Changes made elsewhere arrive through
' the pool's CollectionChanged event and, for visit lists, through the DAL.Visit attendee events,
' and are merged in while the pending records are kept consistent. The shared bulk methods check
' roles, do their database work in one transaction, call the remote endpoints of sites that have
' JalvaroSettings configured, and refresh people after a commit.
Imports System.Collections.ObjectModel
Imports System.Collections.Specialized
Imports System.ComponentModel
Imports System.ComponentModel.DataAnnotations
Imports System.ComponentModel.DataAnnotations.Schema
Imports System.Data.Common
Imports System.Data.SqlClient
Imports System.Security
Imports System.Security.Principal
Imports System.Threading
Imports System.Timers
Imports EPlexKS
Imports System.Linq
Imports Valvivio.Enums
Imports Valvivio.HelperClasses


''' <summary>
''' MTObservableCollection supplies the change notifications for bound views. IDisposable matters
''' because every constructor subscribes to the shared PersonPool.AllPeople event, and visit lists
''' also subscribe to shared DAL.Visit events. Those shared events keep a reference to the list
''' until Dispose detaches the handlers.
''' </summary>
Public Class PersonList
    Inherits MTObservableCollection(Of Person)
    Implements IDisposable

#Region " Data "

    ''' <summary>
    ''' The parent is a Visit, a ValvivioPrincipal or Nothing, and each is handled differently
    ''' below.
    ''' </summary>
    Private _parent As Object
    ''' <summary>
    ''' Holds people added through Add or MoveTo since the last AcceptChanges or RejectChanges, and
    ''' Save inserts one visit attendee row for each. Add and Remove cancel each other out, so a
    ''' person who is added and then removed in the same session is left in neither list.
    ''' </summary>
    Private _addedItems As List(Of Person) = New List(Of Person)
    ''' <summary>
    ''' Holds people taken out through Remove since the last AcceptChanges or RejectChanges. They
    ''' are kept so that Save can delete their attendee rows and RejectChanges can put them back.
    ''' </summary>
    Private _removedItems As List(Of Person) = New List(Of Person)
    ''' <summary>
    ''' Created lazily by RefreshTimer. Only the constructors without a visit parent start it.
    ''' </summary>
    Private _refreshTimer As Timers.Timer
    ''' <summary>
    ''' Set to the construction time, and moved forward only when Refresh actually reaches the
    ''' database.
    ''' </summary>
    Private _lastRefreshed As Date = Now
    ''' <summary>
    ''' Pending history records that Save writes in the caller's transaction and that AcceptChanges
    ''' or RejectChanges settle. Only the added-attendees record is queued here.
    ''' </summary>
    Private _systemTransactions As SystemTransactionList = New SystemTransactionList
    ''' <summary>
    ''' History record for removed attendees, which Save saves on its own. It is built once per
    ''' pending change set, so a second Save before AcceptChanges or RejectChanges reuses it
    ''' together with its first description.
    ''' </summary>
    Private _deletedSystemTransaction As SystemTransaction
    ''' <summary>
    ''' History record for added attendees, with the same build-once rule as the removal record. A
    ''' repeated Save queues this same object again after the queue has been cleared.
    ''' </summary>
    Private _addedSystemTransaction As SystemTransaction

#End Region

    Public ReadOnly Property LastRefreshed As DateTime
        Get
            Return _lastRefreshed
        End Get
    End Property

#Region " Timers "
    ''' <summary>
    ''' Creates the timer on first use, with ApplicationSettings.RefreshTime as its interval, and
    ''' attaches AutoRefresh only then, so repeated reads never add a second handler.
    ''' </summary>
    Private ReadOnly Property RefreshTimer As Timers.Timer
        Get
            If _refreshTimer Is Nothing Then
                _refreshTimer = New Timers.Timer(ApplicationSettings.RefreshTime)
                AddHandler _refreshTimer.Elapsed, AddressOf AutoRefresh
            End If

            Return _refreshTimer
        End Get
    End Property


    ''' <summary>
    ''' Runs on the timer's thread. keepChanges is True so that unsaved edits survive the reload.
    ''' The interval is reassigned afterwards, so a changed RefreshTime setting takes effect from
    ''' the next cycle.
    ''' </summary>
    Private Sub AutoRefresh(sender As Object, e As ElapsedEventArgs)
        Refresh(True)
        RefreshTimer.Interval = ApplicationSettings.RefreshTime
    End Sub
#End Region

#Region " Constructors "

    ''' <summary>
    ''' Builds the list of all people. _parent stays Nothing, so Refresh reloads the whole pool and
    ''' Save does nothing.
    ''' </summary>
    Protected Friend Sub New()
        ' all people
        RefreshTimer.Start()

        AddHandler PersonPool.AllPeople.CollectionChanged, AddressOf PersonPoolChanged
    End Sub

    ''' <summary>
    ''' Starts with the pool's people for this visit, as the thread principal may see them. The
    ''' DAL.Visit handlers let attendee rows changed elsewhere be merged in. No refresh timer is
    ''' started for visit lists.
    ''' </summary>
    Protected Friend Sub New(ByVal parent As Visit)
        MyBase.New(PersonPool.GetPeopleForVisit(parent, True, CType(Thread.CurrentPrincipal, ValvivioPrincipal)))
        _parent = parent

        AddHandler DAL.Visit.PeopleByVisitDeleted, AddressOf PersonByVisitRemoved
        AddHandler DAL.Visit.VisitAttendeesChanged, AddressOf VisitAttendeesListChanged
        AddHandler PersonPool.AllPeople.CollectionChanged, AddressOf PersonPoolChanged
    End Sub

    ''' <summary>
    ''' Wraps an existing sequence, such as a query result. Like the parameterless form it has no
    ''' parent and refreshes itself on the timer.
    ''' </summary>
    Protected Friend Sub New(ByVal collection As IEnumerable(Of Person))
        ' mostly for the Linq expressions
        MyBase.New(collection)
        ' all people
        RefreshTimer.Start()

        AddHandler PersonPool.AllPeople.CollectionChanged, AddressOf PersonPoolChanged
    End Sub

#End Region

#Region " Shared Methods "

    ''' <summary>
    ''' Each call builds a new parentless list with its own running timer and its own pool
    ''' subscription, so the caller owns it and should dispose it.
    ''' </summary>
    Friend Shared Function GetPeople() As PersonList
        Return New PersonList(PersonPool.GetPeople(New PersonSearchCriteria(True)))
    End Function

#End Region

#Region " Methods "


    ''' <summary>
    ''' Creates a person in the database
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function Create() As Person
        ' The new person is added with MyBase.Add, which skips the pending-change tracking. It is
        ' therefore not in _addedItems, and Save writes no attendee row for it. A Nothing result
        ' from the pool leaves the list unchanged and is returned as it is.
        Dim p As Person = PersonPool.Create(Thread.CurrentPrincipal)

        If Not p Is Nothing Then
            MyBase.Add(p)
        End If

        Return p
    End Function

    ''' <summary>
    ''' The check denies access when the principal is not a ValvivioPrincipal, or lacks
    ''' Delete-People, or holds a visitors-only role while the item's type is not a visitor. For
    ''' example, a principal with Delete-People and EditVisitorsOnly may delete a visitor but no
    ''' other type of person. This method does not itself change the list.
    ''' </summary>
    Public Function Delete(ByVal item As Person) As Boolean
        If Not TypeOf Thread.CurrentPrincipal Is ValvivioPrincipal OrElse
            Not Thread.CurrentPrincipal.IsInRole("Delete-People") OrElse
            (Thread.CurrentPrincipal.IsInRole("ViewVisitorsOnly") Or Thread.CurrentPrincipal.IsInRole("EditVisitorsOnly")) AndAlso Not item.Type.IsVisitor Then
            Throw New SecurityException(Utils.GetDataValidationResource("NoDeletePermission"))
        End If

        Return PersonPool.Delete(Thread.CurrentPrincipal, item)
    End Function

    Public Overloads Sub Add(ByVal item As Person)
        ' Re-adding a person who was removed in this session cancels the pending removal instead
        ' of recording an addition. For example, Remove(B) followed by Add(B) leaves both tracking
        ' lists as they were. The base list is not checked for duplicates.
        Dim index As Integer = _removedItems.IndexOf(item)
        If index >= 0 Then
            _removedItems.RemoveAt(index)
        Else
            _addedItems.Add(item)
        End If

        MyBase.Add(item)
    End Sub

    ''' <summary>
    ''' Returns True or False boxed as Object. Removing a person added in this session cancels that
    ''' addition, while removing anyone else records a pending removal. A person who is not in the
    ''' list gives False and leaves the tracking unchanged.
    ''' </summary>
    Public Overloads Function Remove(ByVal item As Person)
        Dim res As Object

        Dim index As Integer = Me.IndexOf(item)
        If index >= 0 Then
            Dim addIndex As Integer = _addedItems.IndexOf(item)
            If addIndex >= 0 Then
                _addedItems.RemoveAt(addIndex)
            Else
                _removedItems.Add(item)
            End If

            MyBase.RemoveAt(index)

            res = True
        Else
            res = False
        End If

        Return res
    End Function

    ''' <summary>
    ''' Moves the item from the source to the target
    ''' </summary>
    ''' <param name="target"></param>
    ''' <param name="item"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Function MoveTo(target As PersonList, ByVal item As Person) As Boolean
        ' Uses the protected RemoveItem and InsertItem, so the Add and Remove tracking of neither
        ' list runs. A pending addition moves with the person to the target, but a person already
        ' saved is moved without being recorded as removed here or added there. The person is
        ' appended at the end of the target.
        Dim result As Boolean


        Dim index As Integer = MyBase.IndexOf(item)
        If index >= 0 Then

            Dim addIndex As Integer = _addedItems.IndexOf(item)
            If addIndex >= 0 Then
                target._addedItems.Add(item)
                _addedItems.RemoveAt(addIndex)
            End If

            MyBase.RemoveItem(index)
            target.InsertItem(target.Items.Count, item)

            result = True
        Else
            result = False
        End If

        Return result
    End Function


    ''' <summary>
    ''' Does nothing unless the parent is a Visit. The pending tracking is kept until AcceptChanges
    ''' or RejectChanges, so a caller whose transaction rolls back can still call RejectChanges and
    ''' undo the list.
    ''' </summary>
    Friend Sub Save(ByVal transaction As DbTransaction)
        If TypeOf _parent Is Visit Then
            ' The handlers are detached while writing, so attendee events raised during these
            ' writes are not merged back into this list. The Finally reattaches them even if a
            ' write throws.
            RemoveHandler DAL.Visit.VisitAttendeesChanged, AddressOf VisitAttendeesListChanged
            RemoveHandler DAL.Visit.PeopleByVisitDeleted, AddressOf PersonByVisitRemoved
            Try
            ' Drops records queued by an earlier Save attempt, so they are not saved twice in this
            ' transaction.
            _systemTransactions.RejectChanges()
            _systemTransactions.Clear()

            If _removedItems.Count > 0 Then
                ' The description is a header followed by one tab-indented name per line. For
                ' example, removing Ann and Bob gives the header, then a tab and Ann, then a tab
                ' and Bob.
                Dim description As Text.StringBuilder = New Text.StringBuilder
                description.Append($"Attendees removed from visit:{Environment.NewLine}")

                Dim seshList As List(Of Person) = New List(Of Person)

                For Each person As Person In _removedItems
                    seshList.Add(person)

                    description.AppendLine($"{vbTab}{person.Name}")

                    ' remove the record
                    DAL.Visit.RemovePersonFromVisit(CType(_parent, Visit).ID, person.ID, transaction)
                Next

                If _deletedSystemTransaction Is Nothing Then
                    ' Links the visit and every removed person to the history record.
                    Dim propertyHistoryLinks As New List(Of Object)
                    propertyHistoryLinks.Add(_parent)
                    propertyHistoryLinks.AddRange(seshList)

                    _deletedSystemTransaction = PropertyHistory.CreateSystemTransaction(SystemTransactionType.Updated, propertyHistoryLinks, Nothing, Nothing, description.ToString, "")
                End If
            End If

            If _addedItems.Count > 0 Then
                Dim description As Text.StringBuilder = New Text.StringBuilder
                description.Append($"Attendees added to visit:{Environment.NewLine}")

                Dim seshList As List(Of Person) = New List(Of Person)

                For Each person As Person In _addedItems
                    seshList.Add(person)

                    description.AppendLine($"{vbTab}{person.Name}")

                    ' Each addition is written as one attendee row, keyed by the visit ID and the
                    ' person ID.
                    DAL.Visit.AddPersonToVisit(CType(_parent, Visit).ID, person.ID, transaction)
                Next

                If _addedSystemTransaction Is Nothing Then
                    Dim propertyHistoryLinks As New List(Of Object)
                    propertyHistoryLinks.Add(_parent)
                    propertyHistoryLinks.AddRange(seshList)

                    _addedSystemTransaction = PropertyHistory.CreateSystemTransaction(SystemTransactionType.Updated, propertyHistoryLinks, Nothing, Nothing, description.ToString, "")
                End If

                ' Only the added-attendees record is queued. The removal record is saved directly
                ' below, ahead of the queue.
                _systemTransactions.Add(_addedSystemTransaction)
            End If

            If _deletedSystemTransaction IsNot Nothing Then
                _deletedSystemTransaction.Save(transaction)
            End If

            _systemTransactions.Save(transaction)
            Finally
                AddHandler DAL.Visit.VisitAttendeesChanged, AddressOf VisitAttendeesListChanged
                AddHandler DAL.Visit.PeopleByVisitDeleted, AddressOf PersonByVisitRemoved
            End Try
        End If
    End Sub


    ''' <summary>
    ''' Call this after the Save transaction commits. For a visit parent, the attendee rows of
    ''' removed and current people are accepted in the DAL. For a principal or no parent, each
    ''' person's own changes are accepted. Added people need no separate pass because they are also
    ''' in Items.
    ''' </summary>
    Friend Sub AcceptChanges()
        If _parent IsNot Nothing Then
            Dim t As Type = _parent.GetType

            If t Is GetType(Visit) Then
                For Each person In _removedItems
                    DAL.Visit.AcceptChanges(CType(_parent, Visit).ID, person.ID)
                Next

                For Each person In Items
                    DAL.Visit.AcceptChanges(CType(_parent, Visit).ID, person.ID)
                Next

            ElseIf t Is GetType(ValvivioPrincipal) Then
                For Each person In _removedItems
                    person.AcceptChanges()
                Next

                For Each person In Items
                    person.AcceptChanges()
                Next
            End If
        Else
            For Each person In _removedItems
                person.AcceptChanges()
            Next

            For Each person In Items
                person.AcceptChanges()
            Next
        End If

        ' Clearing both lists makes the current contents the new baseline for later Add and Remove
        ' calls.
        _addedItems.Clear()
        _removedItems.Clear()

        If _deletedSystemTransaction IsNot Nothing Then
            _deletedSystemTransaction.AcceptChanges()
            _deletedSystemTransaction = Nothing
        End If

        If _systemTransactions IsNot Nothing Then
            _systemTransactions.AcceptChanges()
            _systemTransactions.Clear()
        End If

        _addedSystemTransaction = Nothing
        _deletedSystemTransaction = Nothing


    End Sub

    ''' <summary>
    ''' Undoes pending changes in memory. For a visit, added people are taken out and removed people
    ''' are put back, after their attendee rows are reset in the DAL. With no parent, added people
    ''' only have their own changes rejected and stay listed, while removed people are restored.
    ''' With a principal parent only the tracking is cleared.
    ''' </summary>
    Friend Sub RejectChanges()
        If _parent IsNot Nothing Then
            If TypeOf _parent Is Visit Then
                ' if it's been added during this session, remove it.

                Dim added() As Person = _addedItems.ToArray
                ' Iterates over a copy of the pending additions.
                For Each person As Person In added
                    DAL.Visit.RejectChanges(CType(_parent, Visit).ID, person.ID)
                    MyBase.Remove(person)
                Next

                For Each person In _removedItems
                    DAL.Visit.RejectChanges(CType(_parent, Visit).ID, person.ID)
                    ' MyBase.Add is used so that the tracking lists, one of which is being
                    ' iterated here, are left unchanged.
                    MyBase.Add(person)
                Next
            End If

        Else
            For Each person In _addedItems.ToArray
                person.RejectChanges()
            Next

            For Each person In _removedItems
                person.RejectChanges()
                MyBase.Add(person)
            Next

        End If

        _addedItems.Clear()
        _removedItems.Clear()

        If _deletedSystemTransaction IsNot Nothing Then
            _deletedSystemTransaction.RejectChanges()
            _deletedSystemTransaction = Nothing
        End If

        If _systemTransactions IsNot Nothing Then
            _systemTransactions.RejectChanges()
            _systemTransactions.Clear()
        End If

        _addedSystemTransaction = Nothing
    End Sub

    ''' <summary>
    ''' If the collection has been populated from a query then it can be refreshed,
    ''' if not then this method does nothing.
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub Refresh(Optional ByVal keepChanges As Boolean = False)
        ' Returns without doing anything when the database is marked unreachable, so LastRefreshed
        ' keeps its old value. The all-people and principal cases reload the pool from two
        ' queries: the usual search, and the same search including deleted people. Both pass
        ' keepChanges on. A visit list is repopulated through DAL.Person.Populate instead.
        If DAL.DbExtensions.DatabaseState.CanConnect Then

            If _parent Is Nothing Then
                PersonPool.Refresh(CType(Thread.CurrentPrincipal, ValvivioPrincipal), DAL.Person.GetPeople(CType(Thread.CurrentPrincipal, ValvivioPrincipal), New PersonSearchCriteria(True)), DAL.Person.GetPeople(CType(Thread.CurrentPrincipal, ValvivioPrincipal), New PersonSearchCriteria(True) With {.IncludeDeletedPeople = True}), keepChanges)

                ' One timestamp is taken, so every listed person shows the same refresh time.
                Dim refreshTime As DateTime = Now
                For Each c As Person In Items
                    c.LastRefreshed = refreshTime
                Next
            Else
                Select Case _parent.GetType
                    Case GetType(ValvivioPrincipal)
                        PersonPool.Refresh(CType(Thread.CurrentPrincipal, ValvivioPrincipal), DAL.Person.GetPeople(CType(Thread.CurrentPrincipal, ValvivioPrincipal), New PersonSearchCriteria(True)), DAL.Person.GetPeople(CType(Thread.CurrentPrincipal, ValvivioPrincipal), New PersonSearchCriteria(True) With {.IncludeDeletedPeople = True}), keepChanges)

                        Dim refreshTime As DateTime = Now
                        For Each c As Person In Items
                            c.LastRefreshed = refreshTime
                        Next

                    Case GetType(Visit)
                        DAL.Person.Populate(CType(_parent, Visit), keepChanges)

                        Dim refreshTime As DateTime = Now
                        For Each c As Person In Items
                            c.LastRefreshed = refreshTime
                        Next
                End Select
            End If

            _lastRefreshed = Now

            ' Raised explicitly because LastRefreshed is read-only and has no setter that could
            ' raise it.
            MyBase.OnPropertyChanged(New PropertyChangedEventArgs("LastRefreshed"))
        End If
    End Sub

    ''' <summary>
    ''' Iterates over a snapshot of the list, so the loop does not depend on the list staying
    ''' unchanged while people refresh their sites.
    ''' </summary>
    Friend Sub RefreshSites()
        For Each person In Items.ToList
            person.RefreshSites()
        Next
    End Sub
#End Region

#Region " Events "

    ''' <summary>
    ''' We should only be getting a single person added from the person pool.
    ''' </summary>
    ''' <param name="people"></param>
    ''' <remarks></remarks>
    Friend Sub PersonPoolPeopleAdded(ByVal people As IEnumerable(Of Person))
        ' Matches people by ID, not by instance. When the ID is already listed, any pending
        ' addition of that instance is dropped, because the pool now holds it. Otherwise any
        ' pending removal is dropped and the person is added without tracking.
        For Each item In people
            ' Object.Equals compares the ID values, so two separate instances with equal IDs
            ' match. FindIndex gives -1 when no ID matches.
            Dim index As Integer = Items.ToList.FindIndex(Function(x) Object.Equals(x.ID, item.ID))

            If index >= 0 And index < Items.Count Then
                ' if it exists already then bummer!
                ' but if it's a new one then it may not exist yet
                If _addedItems IsNot Nothing AndAlso _addedItems.Contains(item) Then
                    _addedItems.Remove(item)
                End If
            Else
                If _removedItems IsNot Nothing AndAlso _removedItems.Contains(item) Then
                    _removedItems.Remove(item)
                End If

                MyBase.Add(item)
            End If
        Next
    End Sub

    ''' <summary>
    ''' The only way this list will get information removed from the person pool is if
    ''' a batch remove takes place. That is, it will be repopulated with the remaining items in the pool
    ''' so there shouldn't be anything in here leftover.
    ''' </summary>
    ''' <param name="people"></param>
    ''' <remarks></remarks>
    Friend Sub PersonPoolPeopleRemoved(ByVal people As IEnumerable(Of Person))
        ' When the ID is listed, the pending addition is dropped and the item is removed. When it
        ' is not listed, only a pending removal is dropped. Removal and the Contains checks use
        ' Person's own equality rather than the ID match.
        For Each item In people
            Dim index As Integer = Items.ToList.FindIndex(Function(x) Object.Equals(x.ID, item.ID))

            If index >= 0 And index < Items.Count Then
                If _addedItems IsNot Nothing AndAlso _addedItems.Contains(item) Then
                    _addedItems.Remove(item)
                End If

                MyBase.Remove(item)
            Else
                If _removedItems IsNot Nothing AndAlso _removedItems.Contains(item) Then
                    _removedItems.Remove(item)
                End If
            End If
        Next
    End Sub

    Private Sub PersonPoolChanged(ByVal sender As System.Object, ByVal e As System.Collections.Specialized.NotifyCollectionChangedEventArgs)
        ' Pool changes are ignored on threads whose principal is not a ValvivioPrincipal.
        If TypeOf Thread.CurrentPrincipal Is ValvivioPrincipal Then
            Dim principal As ValvivioPrincipal = CType(Thread.CurrentPrincipal, ValvivioPrincipal)

            ' For a visit list only Remove actions are handled, so additions to the pool never
            ' join a visit's attendees.
            If Not _parent Is Nothing AndAlso TypeOf _parent Is Visit Then
                ' SPECIAL handling if the list belongs to a visit (i.e. the attendees list)
                Select Case e.Action
                    Case NotifyCollectionChangedAction.Remove
                        ' if an item gets removed from this list, the pool will not remove it
                        For Each item As Person In e.OldItems
                            Dim idIndex As Integer
                            Dim idInMainList As Boolean
                            Dim updated As Boolean = False

                            ' The IsNot Nothing guard skips empty entries, and the match is by ID.
                            idIndex = Items.ToList.FindIndex(Function(x) x IsNot Nothing AndAlso Object.Equals(x.ID, item.ID))
                            idInMainList = idIndex >= 0 And idIndex < Items.Count

                            If idInMainList Then
                                If _addedItems.Contains(item) Then
                                    _addedItems.Remove(item)
                                End If

                                MyBase.Remove(item)

                                updated = True
                            ElseIf _removedItems.Contains(item) Then
                                _removedItems.Remove(item)
                                updated = True
                            End If

                            If updated Then
                                ' When the removed ID was listed or pending removal, the pool's
                                ' current instance for that ID in this visit is looked up and
                                ' added without tracking. The attendee therefore stays shown,
                                ' backed by the pool's current object.
                                Dim p As Person = (From pr As Person In PersonPool.GetPeopleForVisit(CType(_parent, Visit), True, principal)
                                       Where Object.Equals(pr.ID, item.ID)
                                       Select pr).FirstOrDefault

                                MyBase.Add(p)
                            End If
                        Next

                End Select
            Else
                ' handle the general case of something changing in the pool that affects us

                Select Case e.Action
                    Case NotifyCollectionChangedAction.Add
                        For Each person As Person In e.NewItems
                            ' New people are skipped, so only people who are already saved join
                            ' from the pool.
                            If Not person.IsNew Then
                                If ErrorManagement.WindowsEventLogName = "Valvivio Aurora Client" Then
                                    ' at this point it's just the client, it doesn't need to manage clearance checks,
                                    ' that's the server's job
                                    MyBase.Add(person)
                                Else
                                    ' Outside the client, each person needs a per-ID visibility
                                    ' check against the database before being shown.
                                    If DAL.Person.PrincipalCanSeePerson(person.ID) Then
                                        MyBase.Add(person)
                                    End If
                                End If
                            End If
                        Next

                    Case NotifyCollectionChangedAction.Remove
                        For Each item As Person In e.OldItems
                            ' Follows the same merge as PersonPoolPeopleRemoved: a listed ID loses
                            ' its pending addition and is removed, and an unlisted one only loses
                            ' any pending removal.
                            Dim index As Integer = Items.ToList.FindIndex(Function(x) Object.Equals(x.ID, item.ID))

                            If index >= 0 And index < Items.Count Then
                                If _addedItems IsNot Nothing AndAlso _addedItems.Contains(item) Then
                                    _addedItems.Remove(item)
                                End If

                                MyBase.Remove(item)
                            Else
                                If _removedItems IsNot Nothing AndAlso _removedItems.Contains(item) Then
                                    _removedItems.Remove(item)
                                End If
                            End If
                        Next

                End Select
            End If
        End If
    End Sub

#Region " Deprecated "

    ''' <summary>
    ''' Looks the person up in the pool by the row's ID column and adds them without tracking. A
    ''' person unknown to the pool is skipped.
    ''' </summary>
    <Obsolete()> _
    Private Sub PersonAdded(ByVal row As DataRow, ByVal e As EventArgs)
        Dim p As Person = PersonPool.GetPerson(CType(row("ID"), Guid))

        If Not p Is Nothing Then
            MyBase.Add(p)
        End If
    End Sub

    ''' <summary>
    ''' Removes the listed person with the given ID, and drops whichever pending record, removal or
    ''' addition, holds that instance.
    ''' </summary>
    <Obsolete()> _
    Private Sub PersonRemoved(ByVal sender As Guid, ByVal e As EventArgs)
        Dim index As Integer = Items.ToList.FindIndex(Function(x) Object.Equals(x.ID, sender))
        If index >= 0 And index < Items.Count Then
            Dim item As Person = Items.Item(index)

            If index >= 0 Then
                If _removedItems.Contains(item) Then
                    _removedItems.Remove(item)
                ElseIf _addedItems.Contains(item) Then
                    _addedItems.Remove(item)
                End If
                MyBase.Remove(item)
            End If
        End If
    End Sub

#End Region

    ''' <summary>
    ''' Handles an attendee row added or committed for any visit. _parent.ID is read late-bound, so
    ''' a parent with an ID property is needed. Person_ID is compared as an object value against
    ''' each listed ID.
    ''' </summary>
    Private Sub PersonByVisitAdded(ByVal row As System.Data.DataRow)

        If Object.Equals(_parent.ID, row("Visit_ID")) Then
            ' if this row's visit id is not the same as the current 
            ' parent then we're not interested

            Dim index As Integer = Items.ToList.FindIndex(Function(x) Object.Equals(x.ID, row("Person_ID")))
            ' People already listed by ID are left as they are, so a committed row for an existing
            ' attendee adds nothing.
            If index < 0 Then
                ' add it if it's not already there

                CType(_parent, Visit).IsRefreshing = True

                ' IsRefreshing stays raised on the visit for the duration of the add. A person the
                ' pool does not know is skipped.
                Dim p As Person = PersonPool.GetPerson(CType(row.Item("Person_ID"), Guid))
                If Not p Is Nothing Then
                    MyBase.Add(p)
                End If

                CType(_parent, Visit).IsRefreshing = False
            End If
        End If

    End Sub

    ''' <summary>
    ''' Called for deleted attendee rows, both through DAL.Visit.PeopleByVisitDeleted and through
    ''' VisitAttendeesListChanged.
    ''' </summary>
    Private Sub PersonByVisitRemoved(ByVal PersonID As Guid, ByVal VisitID As Guid)
        If Object.Equals(_parent.ID, VisitID) Then
            ' if the removed record is not the same as our current
            ' visit then the goal is to get out of here incase anyone
            ' is dawdling.

            ' if the ID matches the one we are passed then remove it

            Dim index As Integer = Items.ToList.FindIndex(Function(x) Object.Equals(x.ID, PersonID))
            If index >= 0 And index < Items.Count Then
                Dim item As Person = Items.Item(index)
                ' the item may be a cleared out person from a recent delete
                ' if so then we need to remove it from our added list as well
                If _addedItems.Contains(item) Then
                    _addedItems.Remove(item)
                End If

                CType(_parent, Visit).IsRefreshing = True
                MyBase.Remove(item)
                CType(_parent, Visit).IsRefreshing = False
            Else
                ' When the person is no longer listed, the row deletion matches a pending removal.
                ' That record is dropped, so Save will not delete the row again.
                index = _removedItems.FindIndex(Function(x) Object.Equals(x.ID, PersonID))
                If index >= 0 And index < _removedItems.Count Then
                    _removedItems.RemoveAt(index)
                End If
            End If
        End If

    End Sub


    ' these are just passthrough methods that add permission checking (which is managed
    ' on the server side)
    Public Function GetPerson(ByVal id As System.Guid) As Person
        If Not TypeOf Thread.CurrentPrincipal Is ValvivioPrincipal OrElse _
            Not Thread.CurrentPrincipal.IsInRole("View-People") Then
            Throw New SecurityException(Utils.GetDataValidationResource("NoViewPeople"))
        End If

        Return PersonPool.GetPerson(id)
    End Function

    ''' <summary>
    ''' Applies the same View-People check as GetPerson. The result is copied into a new List, so it
    ''' no longer follows later changes to the pool.
    ''' </summary>
    Public Function GetPeople(ByVal ids As DataTable) As List(Of Person)
        If Not TypeOf Thread.CurrentPrincipal Is ValvivioPrincipal OrElse _
            Not Thread.CurrentPrincipal.IsInRole("View-People") Then
            Throw New SecurityException(Utils.GetDataValidationResource("NoViewPeople"))
        End If

        Return PersonPool.GetPeople(ids, False).ToList
    End Function

    ''' <summary>
    ''' Searches the big list for people based on the criteria provided.
    ''' </summary>
    ''' <param name="searchCriteria">Criteria to screen records with.</param>
    ''' <returns>An enumerable collection of Person objects for use in LINQ or for doing fun stuff with in code!</returns>
    ''' <remarks>This does NOT return a list from the database! It does an ON DEMAND filtering of records in the memory
    ''' pool. If you want to REALLY get a filtered list of people, take a look at the GetFilteredPeopleTable() function.</remarks>
    Public Function GetPeople(ByVal searchCriteria As PersonSearchCriteria) As IEnumerable(Of Person)
        ' Unlike the other lookups, View-EventSettings alone is also enough. The check throws only
        ' when the principal has neither role.
        If Not TypeOf Thread.CurrentPrincipal Is ValvivioPrincipal Then
            Throw New SecurityException(Utils.DataValidationResourceManager.GetString("NoViewPeople"))
        End If

        If Not Thread.CurrentPrincipal.IsInRole("View-People") _
           And Not Thread.CurrentPrincipal.IsInRole("View-EventSettings") Then
            Throw New SecurityException(Utils.DataValidationResourceManager.GetString("NoViewPeople"))
        End If

        Return PersonPool.GetPeople(searchCriteria)
    End Function

    ''' <summary>
    ''' Searches the database for person records based on the criteria provided.
    ''' </summary>
    ''' <param name="searchCriteria">Screening criteria</param>
    ''' <returns>A datatable populated for binding to a grid</returns>
    ''' <remarks>This really searches the database! Use this method if you are populating a grid
    ''' of People records. The other GetPeople function searches the memory pool, implements good
    ''' practices and should be used instead in all other cases.</remarks>
    Public Function GetFilteredPeopleTable(ByVal searchCriteria As PersonSearchCriteria) As DataTable
        If Not TypeOf Thread.CurrentPrincipal Is ValvivioPrincipal Then
            Throw New SecurityException(Utils.DataValidationResourceManager.GetString("NoViewPeople"))
        End If

        ' Any one of these nine roles grants access.
        If Not (Thread.CurrentPrincipal.IsInRole("View-People") Or
                Thread.CurrentPrincipal.IsInRole("Edit-People") Or
                Thread.CurrentPrincipal.IsInRole("Delete-People") Or
                Thread.CurrentPrincipal.IsInRole("Edit-Credentials") Or
                Thread.CurrentPrincipal.IsInRole("Delete-Credentials") Or
                Thread.CurrentPrincipal.IsInRole("View-Groups") Or
                Thread.CurrentPrincipal.IsInRole("CanExport") Or
                Thread.CurrentPrincipal.IsInRole("CanRunReports") Or
                Thread.CurrentPrincipal.IsInRole("View-EventSettings")) Then
            Throw New SecurityException(Utils.DataValidationResourceManager.GetString("NoViewPeople"))
        End If

        If searchCriteria Is Nothing Then
            searchCriteria = New PersonSearchCriteria
        End If
        ' Sets ReturnOnlyIDs on the caller's own criteria object, so the caller sees that change
        ' after the call. The ID-only table then goes through PopulateMissingPeople before it is
        ' returned.
        searchCriteria.ReturnOnlyIDs = True

        Dim results As DataTable = DAL.Person.GetPeople(CType(Thread.CurrentPrincipal, ValvivioPrincipal), searchCriteria)
        DAL.Person.PopulateMissingPeople(results)

        Return results
    End Function

    ''' <summary>
    ''' Applies the same role rule as GetFilteredPeopleTable, but to a principal passed in rather
    ''' than the thread's. The DAL result is returned directly, without PopulateMissingPeople.
    ''' </summary>
    Public Shared Function GetFilteredPeopleTableDirect(ByVal searchCriteria As PersonSearchCriteria,
                                                        ByVal principal As ValvivioPrincipal) As DataTable
        ' The parameter is already typed as ValvivioPrincipal, so this check fails only for
        ' Nothing.
        If Not TypeOf principal Is ValvivioPrincipal Then
            Throw New SecurityException(Utils.DataValidationResourceManager.GetString("NoViewPeople"))
        End If

        If Not (principal.IsInRole("View-People") Or
        principal.IsInRole("Edit-People") Or
        principal.IsInRole("Delete-People") Or
        principal.IsInRole("Edit-Credentials") Or
        principal.IsInRole("Delete-Credentials") Or
        principal.IsInRole("View-Groups") Or
        principal.IsInRole("CanExport") Or
        principal.IsInRole("CanRunReports") Or
        principal.IsInRole("View-EventSettings")) Then
            Throw New SecurityException(Utils.DataValidationResourceManager.GetString("NoViewPeople"))
        End If

        If searchCriteria Is Nothing Then
            searchCriteria = New PersonSearchCriteria
        End If
        searchCriteria.ReturnOnlyIDs = True

        Return DAL.Person.GetPeople(principal, searchCriteria)
    End Function


    ''' <summary>
    ''' Deleted rows are read through their Original version, because a deleted DataRow has no
    ''' current values to read. Added and committed rows go to PersonByVisitAdded unless they are
    ''' already detached from their table. Other actions are ignored.
    ''' </summary>
    Private Sub VisitAttendeesListChanged(ByVal e As System.Data.DataRowChangeEventArgs)
        Select Case e.Action
            Case DataRowAction.Delete
                PersonByVisitRemoved(CType(e.Row("Person_ID", DataRowVersion.Original), Guid), CType(e.Row("Visit_ID", DataRowVersion.Original), Guid))
            Case DataRowAction.Add, DataRowAction.Commit
                If e.Row.RowState <> DataRowState.Detached Then
                    PersonByVisitAdded(e.Row)
                End If
        End Select
    End Sub

#End Region

#Region " Bulk methods "

    ''' <summary>
    ''' Returns False without database work when the database is marked unreachable. If the
    ''' connection cannot be opened, it returns False and marks the database unreachable, so later
    ''' calls also return False early. Errors inside the transaction are rolled back, logged and
    ''' reported as False. Only a missing principal or role throws.
    ''' </summary>
    Public Shared Function BulkDelete(ByVal peopleIDs As List(Of Guid), ByVal FullUpload As Boolean) As Boolean
        If Not DAL.DbExtensions.DatabaseState.CanConnect Then
            Return False
        End If

        Dim principal As ValvivioPrincipal = Thread.CurrentPrincipal
        If principal Is Nothing Then
            Throw New SecurityException
        End If
        If Not principal.IsInRole("Delete-People") Then
            Throw New SecurityException
        End If

        Dim result As Boolean = False
        ' Find all of the credentials for the people to be deleted so that they can
        ' be removed later. Can't wait for server to generate the event for this because
        ' there is no credential pool to catch it.
        Dim credentialIDs As List(Of Guid) = New List(Of Guid)

        ' Each bulk method opens its own connection and transaction rather than joining one
        ' supplied by a caller.
        Using conn As DbConnection = DAL.Common.GetNewConnection()

            Try
                conn.Open()
            Catch ex As Exception
                ErrorManagement.LogError(ex.ToString)
                DAL.DbExtensions.DatabaseState.CanConnect = False
                Return False
            End Try


            Using trans As DbTransaction = conn.BeginTransaction
                Try
                    ' The credential IDs are read inside the same transaction and before
                    ' DeletePeople. If the transaction rolls back, they are never used.
                    credentialIDs = DAL.Credential.GetCredentialIDs(peopleIDs, trans)

                    DAL.Person.DeletePeople(peopleIDs, FullUpload, principal.ID, trans)

                    trans.Commit()
                    result = True
                Catch ex As Exception
                    trans.Rollback()

                    ErrorManagement.LogError($"{ex.ToString}{Environment.NewLine}{ex.StackTrace}{Environment.NewLine}")

                End Try
            End Using

        End Using

        ' Pool and credential updates run only after a commit. Refresh on the principal's People
        ' list then reloads everyone.
        If result Then
            ' finally update the credentials pool
            DAL.Credential.RemoveBulkDeletedCredentials(credentialIDs)

            principal.People.Refresh()
        End If
        Return result
    End Function

    ''' <summary>
    ''' Checks permission before connectivity, the reverse of BulkDelete, and leaves pool and
    ''' credential updates to the caller. For example, two configured sites and three IDs make six
    ''' remote delete calls inside the transaction. Any failed call throws, which rolls back the
    ''' database deletion. The rollback covers only database work.
    ''' </summary>
    Public Shared Function BulkDeleteNoRefresh(ByVal peopleIDs As List(Of Guid), ByVal FullUpload As Boolean) As Boolean
        If Not TypeOf Thread.CurrentPrincipal Is ValvivioPrincipal OrElse _
                   Not Thread.CurrentPrincipal.IsInRole("Delete-People") Then
            Throw New SecurityException
        End If

        If Not DAL.DbExtensions.DatabaseState.CanConnect Then
            Return False
        End If

        Dim result As Boolean = False

        Using conn As DbConnection = DAL.Common.GetNewConnection()

            Try
                conn.Open()
            Catch ex As Exception
                ErrorManagement.LogError(ex.ToString)
                DAL.DbExtensions.DatabaseState.CanConnect = False
                Return False
            End Try

            Using trans As DbTransaction = conn.BeginTransaction
                Try
                    DAL.Person.DeletePeople(peopleIDs, FullUpload, CType(Thread.CurrentPrincipal, ValvivioPrincipal).ID, trans)

                    For Each site In CType(Thread.CurrentPrincipal, ValvivioPrincipal).EnrolledSites.Where(Function(s As Site) s.JalvaroSettings IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(s.JalvaroSettings.APIUrl) AndAlso s.JalvaroSettings.Certificate IsNot Nothing)
                        For Each id As Guid In peopleIDs
                            If Not Jalvaro.Endpoints.DeleteAccessUser(site.JalvaroSettings, id) Then
                                Throw New Exception($"Failed to delete {id} from Jalvaro site {site.Name}")
                            End If
                        Next
                    Next

                    trans.Commit()
                    result = True
                Catch ex As Exception
                    trans.Rollback()

                    ErrorManagement.LogError($"{ex.ToString}{Environment.NewLine}{ex.StackTrace}{Environment.NewLine}")
                End Try
            End Using

        End Using

        Return result
    End Function


    ''' <summary>
    ''' Imports people in one transaction: each ImportPerson is saved in list order, then
    ''' ImportUpload runs once for the sites. Unlike the bulk methods, failures are thrown rather
    ''' than returned as False. A concurrency failure becomes ValvivioConcurrencyException, and
    ''' other errors are logged and wrapped. A SqlException also marks the database unreachable.
    ''' </summary>
    Public Shared Function Save(ByVal importedPeople As List(Of ImportPerson), ByVal importSites As List(Of Site)) As Boolean
        If Not DAL.DbExtensions.DatabaseState.CanConnect Then
            Return False
        End If

        Dim principal As ValvivioPrincipal = Thread.CurrentPrincipal
        If principal Is Nothing Then
            Throw New SecurityException
        End If
        If Not principal.IsInRole("Add-People") Then
            Throw New SecurityException
        End If
        ' The machine name and logging level are read once and passed to every SavePerson call.
        Dim machineName As String = Environment.MachineName
        Dim logLevel As LoggingLevel = ApplicationSettings.LoggingLevel
        Dim result As Boolean = False

        Using conn As DbConnection = DAL.Common.GetNewConnectionNoSQLServerCheck()

            Try
                conn.Open()
            Catch ex As Exception
                ErrorManagement.LogError(ex.ToString)
                DAL.DbExtensions.DatabaseState.CanConnect = False
                Return False
            End Try

            Using tran As DbTransaction = conn.BeginTransaction
                Try
                    For Each importPerson In importedPeople
                        DAL.ImportPeople.SavePerson(importPerson, principal.ID, machineName, logLevel, tran)
                    Next
                    DAL.ImportPeople.ImportUpload(importSites, tran)

                    tran.Commit()
                    result = True
                Catch ex As DBConcurrencyException
                    tran.Rollback()
                    Throw New ValvivioConcurrencyException()
                Catch ex As SqlException
                    ErrorManagement.LogError($"{ex.ToString}{Environment.NewLine}{ex.StackTrace}{Environment.NewLine}")
                    DAL.DbExtensions.DatabaseState.CanConnect = False
                    Throw New Exception("Error encountered saving imported people", ex)
                Catch ex As Exception
                    tran.Rollback()

                    ErrorManagement.LogError($"{ex.ToString}{Environment.NewLine}{ex.StackTrace}{Environment.NewLine}")

                    Throw New Exception("Error encountered saving imported people", ex)
                End Try
            End Using

        End Using

        If result Then
            principal.People.Refresh()
        End If

        Return result
    End Function

    ''' <summary>
    ''' Adds the people to the site in the database. When the site has remote access configured,
    ''' each person is briefly enrolled in memory so that CreateUpdateAccess sends the site, and
    ''' RejectChanges then drops that enrollment whether or not the call succeeds. A failed call
    ''' throws, rolls back the database add and gives False.
    ''' </summary>
    Public Shared Function BulkAddToSite(ByVal people As List(Of Person), ByVal site As Site) As Boolean
        If Not DAL.DbExtensions.DatabaseState.CanConnect Then
            Return False
        End If

        Dim principal As ValvivioPrincipal = Thread.CurrentPrincipal
        If principal Is Nothing Then
            Throw New SecurityException
        End If
        If Not principal.IsInRole("Edit-People") Then
            Throw New SecurityException
        End If

        Dim result As Boolean = False

        Using conn As DbConnection = DAL.Common.GetNewConnection()

            Try
                conn.Open()
            Catch ex As Exception
                ErrorManagement.LogError(ex.ToString)
                DAL.DbExtensions.DatabaseState.CanConnect = False
                Return False
            End Try

            Using trans As DbTransaction = conn.BeginTransaction
                Try
                    DAL.Person.BulkAddToSite(people, site.ID, site.Name, principal.ID, trans)
                    If site.JalvaroSettings IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(site.JalvaroSettings.APIUrl) AndAlso site.JalvaroSettings.Certificate IsNot Nothing Then
                        For Each person In people
                            person.EnrollInSite(site)
                            If Not Jalvaro.Endpoints.CreateUpdateAccess(person, site) Then
                                person.RejectChanges()
                                Throw New Exception($"Failed to update {person.Name} to Jalvaro site {site.Name}")
                            End If
                            person.RejectChanges()
                        Next
                    End If

                    trans.Commit()
                    result = True
                Catch ex As Exception
                    trans.Rollback()

                    ErrorManagement.LogError($"{ex.ToString}{Environment.NewLine}{ex.StackTrace}{Environment.NewLine}")

                End Try
            End Using

        End Using

        If result Then
            ' On success, only these people are reloaded in the pool, not the whole list.
            PersonPool.RefreshPeople(people.Select(Function(p) p.ID).ToList)
        End If
        Return result
    End Function

    ''' <summary>
    ''' Removes the people from one site. The door marking, the database removal and one remote
    ''' delete per ID, when the site has remote access configured, all run in one transaction.
    ''' Failures roll back, are logged and give False. On success only these IDs are refreshed in
    ''' the pool.
    ''' </summary>
    Public Shared Function BulkRemoveFromSite(ByVal peopleIDs As List(Of Guid), ByVal site As Site, ByVal FullUpload As Boolean) As Boolean
        If Not DAL.DbExtensions.DatabaseState.CanConnect Then
            Return False
        End If

        Dim principal As ValvivioPrincipal = Thread.CurrentPrincipal
        If principal Is Nothing Then
            Throw New SecurityException
        End If
        If Not principal.IsInRole("Edit-People") Then
            Throw New SecurityException
        End If

        Dim result As Boolean = False

        Using conn As DbConnection = DAL.Common.GetNewConnection()

            Try
                conn.Open()
            Catch ex As Exception
                ErrorManagement.LogError(ex.ToString)
                DAL.DbExtensions.DatabaseState.CanConnect = False
                Return False
            End Try


            Using trans As DbTransaction = conn.BeginTransaction
                Try
                    ' remove the doors before the user, otherwise the doors will be missed
                    DAL.DeviceStatus.MarkEPlexDoorDirtyByPeople(trans, peopleIDs)

                    DAL.Person.BulkRemoveFromSite(peopleIDs, site.ID, site.Name, FullUpload, principal.ID, trans)
                    ' Jalvaro
                    If site.JalvaroSettings IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(site.JalvaroSettings.APIUrl) AndAlso site.JalvaroSettings.Certificate IsNot Nothing Then
                        For Each id In peopleIDs
                            If Not Jalvaro.Endpoints.DeleteAccessUser(site.JalvaroSettings, id) Then
                                Throw New Exception($"Failed to delete {id} from Jalvaro site {site.Name}")
                            End If
                        Next
                    End If

                    trans.Commit()
                    result = True
                Catch ex As Exception
                    trans.Rollback()

                    ErrorManagement.LogError($"{ex.ToString}{Environment.NewLine}{ex.StackTrace}{Environment.NewLine}")

                End Try
            End Using

        End Using

        If result Then
            PersonPool.RefreshPeople(peopleIDs)
        End If
        Return result
    End Function

    ''' <summary>
    ''' Has no connectivity pre-check and opens the connection outside any Try, so a database that
    ''' cannot be reached throws instead of returning False. Once the transaction has started, any
    ''' exception is rolled back, logged and reported as False.
    ''' </summary>
    Public Shared Function BulkUpdate(settings As PersonBulkUpdateSettings) As Boolean
        If Not TypeOf Thread.CurrentPrincipal Is ValvivioPrincipal OrElse
            Not Thread.CurrentPrincipal.IsInRole("Edit-People") Then
            Throw New SecurityException
        End If

        If settings Is Nothing Then
            Throw New ArgumentNullException(NameOf(settings))
        End If

        Dim result As Boolean = False

        Using conn As DbConnection = DAL.Common.GetNewConnection()

            conn.Open()

            Using trans As DbTransaction = conn.BeginTransaction
                Try
                    DAL.Person.BulkUpdate(settings, trans)
                    If settings.FullUpload Then
                        DAL.ServerPackage.PersonBulkUpdateFullUpload(settings.People.Select(Function(p) p.ID).ToList, trans)
                    End If

                    ' if we're activating or deactivating then we need to mark eplex doors with this person dirty so their
                    ' device states get updates
                    If settings.UpdateSettings.FirstOrDefault(Function(x) x.PropertyToUpdate = "IsActive") IsNot Nothing Then
                        DAL.DeviceStatus.MarkEPlexDoorDirtyByPeople(trans, settings.People.Select(Function(p) p.ID).ToList)
                    End If

                    ' Jalvaro
                    For Each person In settings.People.Where(Function(p) p.EnrolledSites.Where(Function(s) s.Site.JalvaroSettings IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(s.Site.JalvaroSettings.APIUrl) AndAlso s.Site.JalvaroSettings.Certificate IsNot Nothing).Count > 0)
                        For Each site As Site In person.EnrolledSites.Where(Function(s) s.Site.JalvaroSettings IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(s.Site.JalvaroSettings.APIUrl) AndAlso s.Site.JalvaroSettings.Certificate IsNot Nothing).Select(Function(s) s.Site)
                            ' if we're unactivating a person, delete them from jalvaro
                            If settings.UpdateSettings.FirstOrDefault(Function(u) u.PropertyToUpdate = "IsActive" AndAlso u.Value = False) IsNot Nothing Then
                                If Not Jalvaro.Endpoints.DeleteAccessUser(site.JalvaroSettings, person.ID) Then
                                    Throw New Exception($"Failed to update {person.Name} to Jalvaro site {site.Name}")
                                End If
                            Else
                                ' if we're activating a person, set their active state so it updates jalvaro
                                If settings.UpdateSettings.FirstOrDefault(Function(u) u.PropertyToUpdate = "IsActive" AndAlso u.Value = True) IsNot Nothing Then
                                    ' Set only in memory. RejectChanges below discards it after
                                    ' the remote call, leaving the database update above as the
                                    ' stored value.
                                    person.IsActive = True
                                End If
                                If Not Jalvaro.Endpoints.CreateUpdateAccess(person, site) Then
                                    Throw New Exception($"Failed to update {person.Name} to Jalvaro site {site.Name}")
                                End If
                                person.RejectChanges()
                            End If
                        Next
                    Next

                    trans.Commit()
                    result = True
                Catch ex As Exception
                    trans.Rollback()

                    ErrorManagement.LogError($"{ex.ToString}{Environment.NewLine}{ex.StackTrace}{Environment.NewLine}")

                End Try
            End Using

        End Using

        If result Then
            CType(Thread.CurrentPrincipal, ValvivioPrincipal).People.Refresh()
        End If

        Return result
    End Function

    ''' <summary>
    ''' An empty or missing People list returns True with no database call. The target state comes
    ''' from the first update setting for IsActive, converted with CBool. The DAL call runs without
    ''' any connection or transaction opened here, and success reloads the principal's People list.
    ''' </summary>
    Public Shared Function BulkActivateDeactivate(settings As PersonBulkUpdateSettings) As Boolean
        If Not TypeOf Thread.CurrentPrincipal Is ValvivioPrincipal OrElse
            Not Thread.CurrentPrincipal.IsInRole("Edit-People") Then
            Throw New SecurityException
        End If

        If settings Is Nothing Then
            Throw New ArgumentNullException(NameOf(settings))
        End If

        If settings.People Is Nothing OrElse settings.People.Count = 0 Then
            Return True
        End If

        Dim active As Boolean = CBool(settings.UpdateSettings.FirstOrDefault(Function(x) x.PropertyToUpdate = "IsActive").Value)
        Dim result As Boolean = DAL.Person.BulkActivateDeactivate(settings.People.Select(Function(p) p.ID).ToList(), active, settings.FullUpload)
        If result Then
            CType(Thread.CurrentPrincipal, ValvivioPrincipal).People.Refresh()
        End If
        Return result
    End Function

    ''' <summary>
    ''' Passes the IDs straight to the DAL and returns its string. No role check is made here.
    ''' </summary>
    Public Shared Function InSiteNotSeenByUser(ByVal peopleIDs As List(Of Guid)) As String
        Return DAL.JoinPersonSettingsBySite.InSiteNotSeenByUser(peopleIDs)
    End Function

#End Region

#Region " IDisposable Support "
    Private disposedValue As Boolean ' To detect redundant calls

    ''' <summary>
    ''' Runs its cleanup only once, guarded by disposedValue. Pending added and removed people have
    ''' their own changes rejected, history records are disposed, and every event subscription made
    ''' by the constructors is detached, so the shared events stop holding this list.
    ''' </summary>
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
                If _refreshTimer IsNot Nothing Then
                    _refreshTimer.Stop()

                    RemoveHandler _refreshTimer.Elapsed, AddressOf AutoRefresh
                    _refreshTimer = Nothing
                End If

                If _addedItems IsNot Nothing Then
                    For Each item As Person In _addedItems
                        item.RejectChanges()
                    Next
                    _addedItems.Clear()
                    _addedItems = Nothing
                End If

                If _removedItems IsNot Nothing Then
                    For Each item As Person In _removedItems
                        item.RejectChanges()
                    Next
                    _removedItems.Clear()
                    _removedItems = Nothing
                End If

                If _systemTransactions IsNot Nothing Then
                    For Each item In _systemTransactions
                        item.Dispose()
                    Next
                    _systemTransactions.Clear()
                    _systemTransactions = Nothing
                End If

                If _deletedSystemTransaction IsNot Nothing Then
                    _deletedSystemTransaction.Dispose()
                    _deletedSystemTransaction = Nothing
                End If

                If _addedSystemTransaction IsNot Nothing Then
                    _addedSystemTransaction.Dispose()
                    _addedSystemTransaction = Nothing
                End If

                ' Only visit lists subscribed to the DAL.Visit events, so only they detach here.
                If TypeOf _parent Is Visit Then
                    RemoveHandler DAL.Visit.VisitAttendeesChanged, AddressOf VisitAttendeesListChanged
                    RemoveHandler DAL.Visit.PeopleByVisitDeleted, AddressOf PersonByVisitRemoved
                End If

                If _parent IsNot Nothing Then
                    _parent = Nothing
                End If

                Me.Clear()

                RemoveHandler PersonPool.AllPeople.CollectionChanged, AddressOf PersonPoolChanged

            End If

        End If
        Me.disposedValue = True
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

#End Region

End Class
