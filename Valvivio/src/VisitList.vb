''' <summary>
''' Holds the visits that belong to either a principal or a person, and records which visits were
''' added or removed locally so those edits can be committed or rolled back. The constructor picks
''' the data source and subscribes to DAL.Visit row events, whose handlers keep the list in line
''' with data changes made elsewhere. Each member visit's ChildCollectionChanged and PropertyChanged
''' events are hooked and re-raised through this list's own events, so the code that inserts or
''' drops a visit also attaches or detaches those handlers. Save, AcceptChanges, RejectChanges and
''' Validate pass through to the visits. Refresh reloads from the DAL, and for the principal case a
''' timer calls it periodically until Dispose stops it.
''' </summary>
Public Class VisitList
    Inherits Valvivio.HelperClasses.MTObservableCollection(Of Visit)
    Implements IDisposable

    Friend Event ChildCollectionChanged(sender As Object, e As Specialized.NotifyCollectionChangedEventArgs)
    Friend Event ChildPropertyChanged(sender As Object, e As ComponentModel.PropertyChangedEventArgs)

    ''' <summary>
    ''' Set by the constructor to a ValvivioPrincipal or a Person; its type decides which DAL events
    ''' have an effect and which branch of Refresh runs.
    ''' </summary>
    Private _parent As Base
    ''' <summary>
    ''' Pending additions and removals since the last AcceptChanges. Add and Remove keep an item in
    ''' at most one of the two lists.
    ''' </summary>
    Private _addedVisits As List(Of Visit) = New List(Of Visit)
    Private _removedVisits As List(Of Visit) = New List(Of Visit)

#Region "Constructors"
    ''' <summary>
    ''' Only this constructor starts the auto-refresh timer, and it reacts only to visit row
    ''' changes.
    ''' </summary>
    Protected Friend Sub New(principal As ValvivioPrincipal)
        MyBase.New(DAL.Visit.GetVisits(principal))
        AddHandler DAL.Visit.VisitChanged, AddressOf VisitChanged
        For Each item In Items
            AddHandler item.ChildCollectionChanged, AddressOf ChildCollectionChangedHandler
            AddHandler item.PropertyChanged, AddressOf ChildPropertyChangedHandler
        Next
        _parent = principal
        ' Reading RefreshTimer creates the timer on first use, so this call also builds it and
        ' hooks AutoRefresh.
        RefreshTimer.Start()
    End Sub

    ''' <summary>
    ''' A person's visits depend on attendee rows as well, so this constructor also listens to
    ''' attendee changes. It starts no timer.
    ''' </summary>
    Protected Friend Sub New(person As Person)
        MyBase.New(DAL.Visit.GetVisits(person))
        AddHandler DAL.Visit.VisitAttendeesChanged, AddressOf VisitAttendeeListChanged
        AddHandler DAL.Visit.VisitChanged, AddressOf VisitChanged
        For Each item In Items
            AddHandler item.ChildCollectionChanged, AddressOf ChildCollectionChangedHandler
            AddHandler item.PropertyChanged, AddressOf ChildPropertyChangedHandler
        Next
        _parent = person
    End Sub
#End Region


    Public ReadOnly Property Parent As Object
        Get
            Return _parent
        End Get
    End Property

#Region "Overrides"
    ''' <summary>
    ''' Example: a loaded visit that is removed and then added back leaves _removedVisits and is not
    ''' put into _addedVisits, so nothing is pending for it.
    ''' </summary>
    Public Overloads Sub Add(item As Visit)
        Dim index = _removedVisits.IndexOf(item)
        If index >= 0 Then
            _removedVisits.RemoveAt(index)
        Else
            _addedVisits.Add(item)
        End If

        MyBase.Add(item)

        AddHandler item.ChildCollectionChanged, AddressOf ChildCollectionChangedHandler
        AddHandler item.PropertyChanged, AddressOf ChildPropertyChangedHandler
    End Sub

    ''' <summary>
    ''' Example: a visit added and then removed before saving is dropped from _addedVisits and never
    ''' enters _removedVisits, so no delete is recorded for it.
    ''' </summary>
    Overloads Function Remove(item As Visit) As Boolean
        Dim index = MyBase.IndexOf(item)
        If index >= 0 Then 'Equivalent to Contains(item) from observable base
            Dim addedIndex = _addedVisits.IndexOf(item)
            If addedIndex >= 0 Then
                _addedVisits.RemoveAt(addedIndex)
            Else
                _removedVisits.Add(item)
            End If

            'Will raise event for CollectionChanged
            MyBase.RemoveAt(index)

            'Release event handlers
            RemoveHandler item.ChildCollectionChanged, AddressOf ChildCollectionChangedHandler
            RemoveHandler item.PropertyChanged, AddressOf ChildPropertyChangedHandler

            Return True
        End If

        Return False
    End Function
#End Region


#Region "Data Accessors"
    Friend Sub Save(transaction As DbTransaction)
        ' Iterates over a copy so the loop is not broken if saving changes the collection.
        For Each item In Items.ToList()
            item.Save(transaction)
        Next
    End Sub
    Friend Sub AcceptChanges()
        For Each item In Items.ToList()
            item.AcceptChanges()
        Next

        ' Clearing after accepting makes the current contents the new baseline for later Add and
        ' Remove tracking.
        _addedVisits.Clear()
        _removedVisits.Clear()
    End Sub
    ''' <summary>
    ''' The casts send Add and Remove to the base Collection methods, which skip the Overloads here
    ''' and so do not record the undo as a new pending change.
    ''' </summary>
    Friend Sub RejectChanges()
        For Each item In _addedVisits.ToArray()
            DirectCast(Me, Collections.ObjectModel.Collection(Of Visit)).Remove(item)
        Next
        For Each item In _removedVisits
            DirectCast(Me, Collections.ObjectModel.Collection(Of Visit)).Add(item)
            AddHandler item.ChildCollectionChanged, AddressOf ChildCollectionChangedHandler
            AddHandler item.PropertyChanged, AddressOf ChildPropertyChangedHandler
        Next
        ' Once membership is restored, each remaining visit reverts its own edits.
        For Each item In Me.Items
            item.RejectChanges()
        Next

        _addedVisits.Clear()
        _removedVisits.Clear()
    End Sub
    ''' <summary>
    ''' The parent's highest row version is read before the DAL repopulates, then handed to each
    ''' visit's CheckForChanges. Select Case compares exact types, so a parent of any other type
    ''' runs neither branch and MaxRowVersion stays 0.
    ''' </summary>
    Public Sub Refresh(KeepChanges As Boolean)
        Dim MaxRowVersion As Long
        Select Case _parent.GetType()
            Case GetType(ValvivioPrincipal)
                MaxRowVersion = DAL.Visit.GetMaxRowVersionByPrincipal(CType(_parent, ValvivioPrincipal).ID)
                DAL.Visit.Populate(DirectCast(Parent, ValvivioPrincipal), KeepChanges)
            Case GetType(Person)
                MaxRowVersion = DAL.Visit.GetMaxRowVersionByPerson(CType(_parent, Person).ID)
                DAL.Visit.Populate(DirectCast(Parent, Person), KeepChanges, Nothing)
        End Select
        For Each visit In Items.ToList()
            ' While IsRefreshing is set, ChildPropertyChangedHandler drops property changes raised
            ' by this visit.
            visit.IsRefreshing = True
            visit.Refresh(True)
            visit.CheckForChanges(MaxRowVersion)
            visit.IsRefreshing = False
        Next
    End Sub

    Private Sub ChildCollectionChangedHandler(sender As Object, e As System.Collections.Specialized.NotifyCollectionChangedEventArgs)
        RaiseEvent ChildCollectionChanged(sender, e)
    End Sub
    Private Sub ChildPropertyChangedHandler(sender As Object, e As System.ComponentModel.PropertyChangedEventArgs)
        ' Changes raised during a refresh and LastRefreshed updates are not passed on to
        ' listeners.
        If CType(sender, Visit).IsRefreshing OrElse e.PropertyName = "LastRefreshed" Then
            Exit Sub
        End If
        RaiseEvent ChildPropertyChanged(sender, e)
    End Sub

    ''' <summary>
    ''' Attendee rows link Person_ID to Visit_ID. A committed or added link for this person whose
    ''' visit is not yet listed builds a Visit from the shared Visit table. It uses MyBase.Add, so
    ''' the visit counts as loaded rather than as a pending addition.
    ''' </summary>
    Private Sub VisitAttendeeListChanged(e As DataRowChangeEventArgs)
        Select Case e.Action
            Case DataRowAction.Commit, DataRowAction.Add
                If e.Row.RowState <> DataRowState.Detached AndAlso TypeOf Parent Is Person AndAlso Equals(_parent.ID, e.Row("Person_ID")) AndAlso Not Items.ToList.FindIndex(Function(x) Equals(x.ID, e.Row("Visit_ID"))) >= 0 Then
                    Dim VisitRow = DAL.Common.ds.Tables("Visit").Rows.Find(e.Row("Visit_ID"))
                    If VisitRow IsNot Nothing Then
                        ' The person is flagged as refreshing while the visit is inserted, and the
                        ' flag is cleared afterwards.
                        CType(Parent, Person).IsRefreshing = True
                        Dim Visit As New Visit(VisitRow)
                        AddHandler Visit.ChildCollectionChanged, AddressOf ChildCollectionChangedHandler
                        AddHandler Visit.PropertyChanged, AddressOf ChildPropertyChangedHandler
                        MyBase.Add(Visit)
                        CType(Parent, Person).IsRefreshing = False
                    End If
                End If

            Case DataRowAction.Delete
                ' Values on a deleted row can only be read through the Original version.
                ' HasVersion skips rows that never had one, such as rows added and deleted without
                ' being accepted.
                If TypeOf Parent Is Person AndAlso e.Row.HasVersion(DataRowVersion.Original) AndAlso Equals(_parent.ID, e.Row("Person_ID", DataRowVersion.Original)) Then
                    CType(Parent, Person).IsRefreshing = True
                    Dim x = Items.ToList.FindIndex(Function(m) Equals(m.ID, e.Row("Visit_ID", DataRowVersion.Original)))
                    ' If the visit is still listed, it is unhooked and removed without being
                    ' recorded. If it was already removed locally, it is only dropped from
                    ' _removedVisits, because the data layer has already deleted it.
                    If x >= 0 And x < Me.Items.Count Then
                        Dim Visit As Visit = Me.Items(x)
                        If x >= 0 Then
                            If _addedVisits.Contains(Visit) Then
                                _addedVisits.Remove(Visit)
                            End If
                            RemoveHandler Visit.ChildCollectionChanged, AddressOf ChildCollectionChangedHandler
                            RemoveHandler Visit.PropertyChanged, AddressOf ChildPropertyChangedHandler
                            MyBase.Remove(Visit)
                        End If
                    Else
                        Dim Visit = _removedVisits.FirstOrDefault(Function(m) Equals(m.ID, e.Row("Visit_ID", DataRowVersion.Original)))
                        If Visit IsNot Nothing Then
                            _removedVisits.Remove(Visit)
                        End If
                    End If
                    CType(Parent, Person).IsRefreshing = False
                End If
        End Select
    End Sub
    ''' <summary>
    ''' Acts only when the parent is a principal. Person lists subscribe but ignore these events,
    ''' since attendee rows decide their membership.
    ''' </summary>
    Private Sub VisitChanged(e As DataRowChangeEventArgs)
        Select Case e.Action
            Case DataRowAction.Commit, DataRowAction.Add
                Dim x = FirstOrDefault(Function(m) Equals(m.ID, e.Row("ID")))
                If x Is Nothing AndAlso TypeOf Parent Is ValvivioPrincipal Then
                    Dim Visit As New Visit(e.Row)
                    AddHandler Visit.ChildCollectionChanged, AddressOf ChildCollectionChangedHandler
                    AddHandler Visit.PropertyChanged, AddressOf ChildPropertyChangedHandler
                    MyBase.Add(Visit)
                End If
            Case DataRowAction.Delete
                If TypeOf Parent Is ValvivioPrincipal Then
                    ' A deleted row's ID can only be read from its original values.
                    Dim vistor = FirstOrDefault(Function(m) Equals(m.ID, e.Row("ID", DataRowVersion.Original)))
                    If vistor IsNot Nothing Then
                        RemoveHandler vistor.ChildCollectionChanged, AddressOf ChildCollectionChangedHandler
                        RemoveHandler vistor.PropertyChanged, AddressOf ChildPropertyChangedHandler
                        MyBase.Remove(vistor)
                    End If
                End If
        End Select
    End Sub

    ''' <summary>
    ''' Errors build up in the caller's list, and the result is True only if that list is empty,
    ''' including any errors it already held before the call.
    ''' </summary>
    Friend Function Validate(validationErrors As List(Of ValvivioValidationError)) As Boolean
        For Each item In Items
            item.Validate(validationErrors)
        Next
        Return validationErrors.Count = 0
    End Function
#End Region

#Region "AutoRefresh"
    Private _refreshTimer As Timers.Timer
    Private ReadOnly Property RefreshTimer As Timers.Timer
        Get
            If _refreshTimer Is Nothing Then
                _refreshTimer = New Timers.Timer(ApplicationSettings.RefreshTime)
                AddHandler _refreshTimer.Elapsed, AddressOf AutoRefresh
            End If
            Return _refreshTimer
        End Get
    End Property
    Private _stillRefreshing As Boolean = False
    Private ReadOnly _refreshLock As New Object
    ''' <summary>
    ''' System.Timers.Timer raises Elapsed on thread-pool threads, so ticks can overlap. The lock
    ''' covers only the check and set of _stillRefreshing, so a tick that arrives during a refresh
    ''' returns at once instead of waiting.
    ''' </summary>
    Private Sub AutoRefresh(sender As Object, e As Timers.ElapsedEventArgs)
        SyncLock _refreshLock
            If _stillRefreshing Then
                Exit Sub
            Else
                _stillRefreshing = True
            End If
        End SyncLock
        Try
            Refresh(True)
            ' Setting Interval again picks up any change to ApplicationSettings.RefreshTime and
            ' restarts the countdown.
            RefreshTimer.Interval = ApplicationSettings.RefreshTime
        Finally
            ' Clearing the flag in Finally means a failed refresh does not block every later tick.
            _stillRefreshing = False
        End Try
    End Sub
#End Region

#Region "IDisposable Support"
    Private disposedValue As Boolean ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
                ' The timer is stopped and disposed first, so no further refresh begins while the
                ' list is being torn down.
                If _refreshTimer IsNot Nothing Then
                    _refreshTimer.Stop()
                    _refreshTimer.Dispose()
                    _refreshTimer = Nothing
                End If
                ' Detaching from the DAL.Visit events stops these handlers from running on a
                ' disposed list.
                If TypeOf Parent Is ValvivioPrincipal Then
                    RemoveHandler DAL.Visit.VisitChanged, AddressOf VisitChanged
                ElseIf TypeOf Parent Is Person Then
                    RemoveHandler DAL.Visit.VisitAttendeesChanged, AddressOf VisitAttendeeListChanged
                    RemoveHandler DAL.Visit.VisitChanged, AddressOf VisitChanged
                End If
                ' Listed visits, which include the pending additions, are released and unhooked
                ' here. Pending removals are released in the next loop, and _addedVisits only
                ' needs clearing.
                For Each item In Items
                    item.Release(disposing, False)
                    RemoveHandler item.ChildCollectionChanged, AddressOf ChildCollectionChangedHandler
                    RemoveHandler item.PropertyChanged, AddressOf ChildPropertyChangedHandler
                Next
                _addedVisits.Clear()
                For Each item In _removedVisits
                    item.Release(disposing, False)
                Next
                _removedVisits.Clear()
            End If
        End If
        ' The flag is set even when disposing is False, so later calls do nothing.
        Me.disposedValue = True
    End Sub

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region

End Class
