' Keeps an observable list of TimeZone schedules with change tracking, in one of two modes chosen
' by the constructor: the global list of all schedules, or the schedules assigned to one Present3
' through join rows. The InsertItem, RemoveItem and ClearItems overrides record pending additions
' and deletions, as TimeZone lists in global mode and as join DataRows in Present3 mode. Save
' writes the pending work inside one database transaction, AcceptChanges then commits the
' in-memory state and empties the tracking, and RejectChanges restores the list instead. Handlers
' for DAL events keep the list in step with changes made elsewhere, using the base InsertItem and
' RemoveItem so those changes are not tracked as pending. Three built-in schedule IDs (NA, AllDay
' and Always) are skipped when saving, accepting and refreshing schedules.
Imports System.Data.Common
Imports System.Text

Public Class TimeZoneList
    Inherits HelperClasses.MTObservableCollection(Of TimeZone)

    ''' <summary>
    ''' Raised by ItemWasChanged for any property change on a member except LastRefreshed.
    ''' </summary>
    Friend Event ItemChanged(ByVal sender As Object)
    ''' <summary>
    ''' Raised after an insert or remove through the overrides, after ClearItems in Present3 mode,
    ''' and when DAL events add or delete a schedule.
    ''' </summary>
    Friend Event ListChanged(ByVal sender As Object)

    ''' <summary>
    ''' Global-mode pending changes; a schedule is added to one list only after it has been taken
    ''' off the opposite list.
    ''' </summary>
    Private _addedItems As New List(Of TimeZone)
    Private _deletedItems As New List(Of TimeZone)

    ''' <summary>
    ''' Present3-mode pending changes, mapping each schedule to its join DataRow: a newly created
    ''' row for additions, the existing row for deletions.
    ''' </summary>
    Private _addedRows As New Dictionary(Of TimeZone, DataRow)
    Private _deletedRows As New Dictionary(Of TimeZone, DataRow)

    ''' <summary>
    ''' Nothing selects global mode; every method branches on this field.
    ''' </summary>
    Private _parent As Present3 = Nothing
    ''' <summary>
    ''' Cap on assigned schedules, checked only when a new join row is created in Present3 mode.
    ''' </summary>
    Private _maxNumberOfTimeZones As Integer = 4
    Private _minNumberOfTimeZones As Integer = 1
    ''' <summary>
    ''' History records built during Present3 Save, kept until AcceptChanges or RejectChanges saves
    ''' or discards them and resets them to Nothing.
    ''' </summary>
    Private _deletedSystemTransaction As SystemTransaction
    Private _addedSystemTransaction As SystemTransaction
    ''' <summary>
    ''' Reads and writes go straight to the underlying Items list, so a set here does no tracking,
    ''' handler wiring or change notification.
    ''' </summary>
    Default Public Overloads Property Item(ByVal index As Integer) As TimeZone
        Get
            Return Items(index)
        End Get
        Set(ByVal value As TimeZone)
            Items(index) = value
        End Set
    End Property

#Region "Constructor"

    ''' <summary>
    ''' Global mode: loads every schedule and listens for DAL schedule add and delete events, so
    ''' schedules created or removed elsewhere appear here without being tracked as pending.
    ''' </summary>
    Protected Friend Sub New()
        MyBase.New(DAL.TimeZone.GetTimeZones())
        AddHandler DAL.TimeZone.TimeZoneAdded, AddressOf TimeZoneAdded
        AddHandler DAL.TimeZone.TimeZoneDeleted, AddressOf TimeZoneDeleted
        For Each zone In Items
            AddHandler zone.TimeZoneRejected, AddressOf TimeZoneRejected
        Next
    End Sub

    ''' <summary>
    ''' Present3 mode: loads only the schedules joined to the parent and listens for join-row add
    ''' and remove events, which the Guid overloads of TimeZoneAdded and TimeZoneRemoved filter by
    ''' parent ID.
    ''' </summary>
    Protected Friend Sub New(ByVal parent As Present3)
        MyBase.New(DAL.JoinPresent3TimeZones.GetPresent3TimeZones(parent))
        _parent = parent

        For Each zone In Items
            AddHandler zone.PropertyChanged, AddressOf ItemWasChanged
        Next
        AddHandler DAL.JoinPresent3TimeZones.P3TimeZoneAssignmentAdded, AddressOf TimeZoneAdded
        AddHandler DAL.JoinPresent3TimeZones.P3TimeZoneAssignmentRemoved, AddressOf TimeZoneRemoved
    End Sub

#End Region

#Region "Add/Remove Schedules"

    ''' <summary>
    ''' All public adds, including CreateTimeZone through Add, pass through here; tracking is
    ''' updated before the base insert, so any throw leaves the list unchanged.
    ''' </summary>
    Protected Overrides Sub InsertItem(ByVal index As Integer, ByVal item As TimeZone)
        If item Is Nothing Then
            Throw New ArgumentNullException("", "Please provide a schedule")
        End If

        ' A schedule that has a pending join-row deletion may be inserted again, which cancels
        ' that deletion instead of creating a second row.
        If MyBase.Contains(item) AndAlso _deletedRows.ContainsKey(item) = False Then
            Throw New ArgumentException("This schedule already exists")
        End If

        If _parent Is Nothing Then
            ' Re-inserting a schedule removed since the last save cancels the removal instead of
            ' recording an addition.
            Dim deletedIndex = _deletedItems.IndexOf(item)
            If deletedIndex >= 0 Then
                _deletedItems.RemoveAt(deletedIndex)
            Else
                _addedItems.Add(item)
            End If
        Else

            If _deletedRows.ContainsKey(item) Then
                _deletedRows.Remove(item)
            Else
                ' With four schedules assigned, Count + 1 = 5 > 4 and the insert is refused;
                ' restoring a pending deletion skips this check.
                If Count + 1 > _maxNumberOfTimeZones Then
                    Throw New ArgumentException($"{Utils.GetResource("ReachedMaxTimeZones")} ({_maxNumberOfTimeZones})")
                Else
                    ' The join row is created now but written only by Save(transaction).
                    _addedRows.Add(item, DAL.JoinPresent3TimeZones.Create(_parent.ID, item.ID))
                End If
            End If
        End If

        AddHandler item.TimeZoneRejected, AddressOf TimeZoneRejected
        AddHandler item.PropertyChanged, AddressOf ItemWasChanged

        MyBase.InsertItem(index, item)
        RaiseEvent ListChanged(Me)
    End Sub

    ''' <summary>
    ''' Mirrors InsertItem: removing a schedule that is still pending addition drops the addition,
    ''' otherwise a deletion is recorded.
    ''' </summary>
    Protected Overrides Sub RemoveItem(ByVal index As Integer)
        Dim tz = Items(index)

        If _parent Is Nothing Then 'Global
            ' In global mode every removal through this override needs the Delete-TimeZones role,
            ' checked before any state changes.
            If System.Threading.Thread.CurrentPrincipal.IsInRole("Delete-TimeZones") = False Then
                Throw New System.Security.SecurityException
            End If

            Dim addedIndex = _addedItems.IndexOf(tz)
            If addedIndex >= 0 Then
                _addedItems.RemoveAt(addedIndex)
            Else
                _deletedItems.Add(tz)
            End If
        Else

            If _addedRows.ContainsKey(tz) Then
                _addedRows.Remove(tz)
            Else
                ' Looks up the existing join row so Save can delete it later.
                _deletedRows.Add(tz, DAL.JoinPresent3TimeZones.Find(_parent.ID, tz.ID))
            End If
        End If

        ' Handlers are detached so a removed schedule no longer raises ItemChanged or
        ' TimeZoneRejected on this list.
        RemoveHandler tz.TimeZoneRejected, AddressOf TimeZoneRejected
        RemoveHandler tz.PropertyChanged, AddressOf ItemWasChanged

        MyBase.RemoveItem(index)
        RaiseEvent ListChanged(Me)
    End Sub

    ''' <summary>
    ''' Remove runs RemoveItem, so the role check and tracking apply; commitDelete = False leaves
    ''' the deletion pending for a later Save.
    ''' </summary>
    Protected Friend Sub Delete(ByVal timeZone As TimeZone, ByVal commitDelete As Boolean)
        Remove(timeZone)
        If commitDelete Then
            Save()
        End If
    End Sub
    Protected Friend Sub Delete(ByVal timeZone As TimeZone)
        Delete(timeZone, True)
    End Sub

    ''' <summary>
    ''' TypeOf ... Is Present3 is False when _parent is Nothing, so this picks Present3 mode over
    ''' global mode.
    ''' </summary>
    Protected Overrides Sub ClearItems()
        If TypeOf _parent Is Present3 Then
            ' Each assigned schedule is turned into a pending deletion, or its pending addition is
            ' dropped, so Save removes every assignment.
            For Each timeZone In Items
                If _addedRows.ContainsKey(timeZone) Then
                    _addedRows.Remove(timeZone)
                Else
                    _deletedRows.Add(timeZone, DAL.JoinPresent3TimeZones.Find(_parent.ID, timeZone.ID))
                End If
            Next
            MyBase.ClearItems()
            RaiseEvent ListChanged(Me)
        Else
            ' In global mode the list and all tracking are discarded; no deletions are recorded
            ' for Save.
            MyBase.ClearItems()
            _deletedItems.Clear()
            _addedItems.Clear()
        End If
    End Sub

#End Region

    ''' <summary>
    ''' Builds a default name from the list count and a type offset. With 3 items, num starts at 2:
    ''' ValvivioSchedule keeps 2, BestSchedule gives 4002, and any other type gives 1002.
    ''' </summary>
    Function CreateTimeZone(ByVal Type As Enums.ScheduleTypes) As TimeZone
        ' The current principal must be a ValvivioPrincipal. TryCast yields Nothing for any
        ' other principal, and the IsInRole call then fails.
        If TryCast(System.Threading.Thread.CurrentPrincipal, ValvivioPrincipal).IsInRole("Add-TimeZones") = False Then
            Throw New System.Security.SecurityException
        Else
            Dim num As Integer = Items.Count - 1
            Select Case Type
                Case Enums.ScheduleTypes.ValvivioSchedule
                Case Enums.ScheduleTypes.BestSchedule
                    num += 4000
                Case Else
                    num += 1000
            End Select
            Dim item As New TimeZone($"{Utils.GetResource("TimeZone")} # {num.ToString}", Type)
            ' Add goes through InsertItem, so the new schedule is recorded as a pending addition,
            ' and in Present3 mode it is subject to the cap.
            Add(item)
            Return item
        End If
    End Function

    ''' <summary>
    ''' Creates a schedule of the same type through CreateTimeZone, so the same role check and
    ''' naming apply, then copies the schedules and, for ValvivioSchedule only, the global message.
    ''' </summary>
    Function CloneTimeZone(ByVal timeZoneToClone As TimeZone) As TimeZone
        Dim item = CreateTimeZone(timeZoneToClone.Type)
        If item Is Nothing Then
            Return Nothing
        End If
        item.SetSchedules(timeZoneToClone.Schedules)
        If timeZoneToClone.Type = Enums.ScheduleTypes.ValvivioSchedule Then
            item.GlobalMessage = timeZoneToClone.GlobalMessage
        End If
        Return item
    End Function

#Region "Save"
    ''' <summary>
    ''' Opens its own connection and transaction around Save(transaction). Tracking is not cleared
    ''' here; AcceptChanges does that after a successful save.
    ''' </summary>
    Sub Save()
        ' Skips saving entirely while the database is flagged as unreachable.
        If DAL.DbExtensions.DatabaseState.CanConnect = False Then Exit Sub
        Try
            Using tmpCnn As DbConnection = DAL.Common.GetNewConnection
                tmpCnn.Open()
                Using trans As DbTransaction = tmpCnn.BeginTransaction
                    Try
                        Save(trans)
                        trans.Commit()
                    Catch ex As System.Data.DBConcurrencyException
                        trans.Rollback()
                        RejectChanges()
                        Throw New ValvivioConcurrencyException
                    Catch ex As Exception
                        ' Any other failure is logged, rolled back in the database and in memory,
                        ' and rethrown wrapped with a localized message.
                        ErrorManagement.LogError($"{ex.ToString}{Environment.NewLine}{ex.StackTrace}{Environment.NewLine}")
                        trans.Rollback()
                        RejectChanges()
                        Throw New Exception(Utils.GetResource("ErrorEncounteredSaving"), ex)
                    End Try
                End Using

            End Using
        Catch ex As SqlClient.SqlException
            ' A SqlException that escapes the transaction block marks the database unreachable, so
            ' later Save calls return at once and no exception reaches the caller.
            ErrorManagement.LogError(ex.ToString)
            DAL.DbExtensions.DatabaseState.CanConnect = False
        End Try
    End Sub

    ''' <summary>
    ''' Writes pending work inside the caller's transaction. Global mode deletes and saves schedule
    ''' objects; Present3 mode saves join rows plus history records.
    ''' </summary>
    Friend Sub Save(ByVal transaction As DbTransaction)
        If _parent Is Nothing Then
            If _deletedItems.Count > 0 Then
                ' The role is checked only when there are deletions, so an add-only save needs no
                ' delete right.
                If System.Threading.Thread.CurrentPrincipal.IsInRole("Delete-TimeZones") = False Then
                    Throw New System.Security.SecurityException
                End If
            End If

            For Each sch In _deletedItems
                ' The three built-in schedules are never deleted or saved from here, even when
                ' they are pending deletion.
                If Not (Equals(sch.ID, DAL.TimeZone.NATimeZoneID) Or Equals(sch.ID, DAL.TimeZone.AllDayTimeZoneID)) AndAlso Not Equals(sch.ID, DAL.TimeZone.AlwaysTimeZoneID) Then
                    sch.Delete()
                    sch.Save(transaction)
                End If
            Next

            ' Every non-built-in schedule is saved, and each schedule's Save decides whether it
            ' has anything to write.
            For Each zone In Items
                If Not (Equals(zone.ID, DAL.TimeZone.NATimeZoneID) Or Equals(zone.ID, DAL.TimeZone.AllDayTimeZoneID)) AndAlso Not Equals(zone.ID, DAL.TimeZone.AlwaysTimeZoneID) Then
                    zone.Save(transaction)
                End If
            Next
        Else
            If _addedRows.Count > 0 Then
                If System.Threading.Thread.CurrentPrincipal.IsInRole("Add-TimeZones") = False Then
                    Throw New System.Security.SecurityException
                End If

                Dim addedSb As New StringBuilder()
                Dim addedTimeZones As New List(Of TimeZone)

                addedSb.Append($"Schedules added to Present 3 settings:{Environment.NewLine}")
                ' Each new join row is put into the DAL table, and its schedule is listed in the
                ' history text.
                For Each row In _addedRows
                    addedSb.AppendLine(row.Key.ToString)
                    addedTimeZones.Add(row.Key)
                    DAL.JoinPresent3TimeZones.Add(row.Value)
                Next

                ' Only one history record is built per pending batch; a repeat Save before
                ' AcceptChanges reuses it.
                If _addedSystemTransaction Is Nothing Then
                    Dim tmpList = New List(Of Object)
                    tmpList.Add(_parent.Parent)
                    tmpList.AddRange(addedTimeZones)
                    ' The history record lists the parent's Parent first, followed by the added
                    ' schedules.
                    _addedSystemTransaction = PropertyHistory.CreateSystemTransaction(Enums.SystemTransactionType.Updated, tmpList, Nothing, _parent.Parent.Parent.Parent, addedSb.ToString, "")
                End If

            End If

            If _deletedRows.Count > 0 Then

                ' Unlike the add branch, this check casts to ValvivioPrincipal, so another
                ' principal type yields Nothing here.
                If TryCast(System.Threading.Thread.CurrentPrincipal, ValvivioPrincipal).IsInRole("Delete-TimeZones") = False Then
                    Throw New System.Security.SecurityException
                End If
                Dim deletedSb As New StringBuilder()
                Dim deletedTimeZones As New List(Of TimeZone)

                deletedSb.Append($"Schedules removed from Present 3 settings:{Environment.NewLine}")
                For Each row In _deletedRows
                    deletedSb.AppendLine(row.Key.ToString)
                    deletedTimeZones.Add(row.Key)
                    ' Marks each join row for deletion in the DAL table; the database write
                    ' happens in the Save call below.
                    DAL.JoinPresent3TimeZones.Delete(row.Value)
                Next

                If _deletedSystemTransaction Is Nothing Then
                    Dim tmpList = New List(Of Object)
                    tmpList.Add(_parent.Parent)
                    tmpList.AddRange(deletedTimeZones)
                    _deletedSystemTransaction = PropertyHistory.CreateSystemTransaction(Enums.SystemTransactionType.Updated, tmpList, Nothing, _parent.Parent.Parent.Parent, deletedSb.ToString, "")
                End If
            End If

            ' Both row sets are written in the same transaction as the history records, so a
            ' failure rolls them all back together.
            DAL.JoinPresent3TimeZones.Save(_addedRows.Values.ToArray, transaction)
            DAL.JoinPresent3TimeZones.Save(_deletedRows.Values.ToArray, transaction)

            If _deletedSystemTransaction IsNot Nothing Then
                _deletedSystemTransaction.Save(transaction)
            End If

            If _addedSystemTransaction IsNot Nothing Then
                _addedSystemTransaction.Save(transaction)
            End If
        End If
    End Sub

#End Region

#Region "AcceptChanges/RejectChanges"

    ''' <summary>
    ''' Called after a successful Save to commit in-memory state; it saves nothing to the database.
    ''' </summary>
    Friend Sub AcceptChanges()
        If _parent Is Nothing Then

            If _deletedItems.Count > 0 Then
                For Each sch In _deletedItems
                    sch.AcceptChanges()
                Next
            End If

            For Each zone In Items
                If Not (Equals(zone.ID, DAL.TimeZone.NATimeZoneID) Or Equals(zone.ID, DAL.TimeZone.AllDayTimeZoneID)) AndAlso Not Equals(zone.ID, DAL.TimeZone.AlwaysTimeZoneID) Then
                    zone.AcceptChanges()
                End If
            Next
        Else
            ' Present3 mode commits the join rows only; the schedule objects themselves are
            ' untouched.
            DAL.JoinPresent3TimeZones.AcceptChanges(_deletedRows.Values.ToArray)
            DAL.JoinPresent3TimeZones.AcceptChanges(_addedRows.Values.ToArray)
        End If
        If _deletedSystemTransaction IsNot Nothing Then
            _deletedSystemTransaction.AcceptChanges()
            _deletedSystemTransaction = Nothing
        End If
        If _addedSystemTransaction IsNot Nothing Then
            _addedSystemTransaction.AcceptChanges()
            _addedSystemTransaction = Nothing
        End If

        ' All four tracking collections are emptied whichever mode is active.
        _deletedItems.Clear()
        _addedItems.Clear()
        _addedRows.Clear()
        _deletedRows.Clear()
    End Sub
    ''' <summary>
    ''' Global mode accepts only the listed schedules. Present3 mode accepts every pending join row
    ''' whatever the list holds.
    ''' </summary>
    Friend Sub AcceptChanges(ByVal timeZones As List(Of TimeZone))
        If _parent Is Nothing Then
            For Each tz In timeZones
                AcceptChanges(tz)
            Next
            ResetWasModified()
        Else
            DAL.JoinPresent3TimeZones.AcceptChanges(_deletedRows.Values.ToArray)
            DAL.JoinPresent3TimeZones.AcceptChanges(_addedRows.Values.ToArray)
            _addedRows.Clear()
            _deletedRows.Clear()
        End If
        If _deletedSystemTransaction IsNot Nothing Then
            _deletedSystemTransaction.AcceptChanges()
            _deletedSystemTransaction = Nothing
        End If
        If _addedSystemTransaction IsNot Nothing Then
            _addedSystemTransaction.AcceptChanges()
            _addedSystemTransaction = Nothing
        End If
    End Sub
    ''' <summary>
    ''' Single-schedule form of the list overload: global mode drops tz from both pending lists and
    ''' accepts it; Present3 mode accepts all pending join rows.
    ''' </summary>
    Friend Sub AcceptChanges(ByVal tz As TimeZone)
        If _parent Is Nothing Then
            Dim tzID = tz.ID

            Dim deletedIndex = _deletedItems.IndexOf(tz)
            If deletedIndex >= 0 Then
                _deletedItems.RemoveAt(deletedIndex)
            End If
            Dim addedIndex = _addedItems.IndexOf(tz)
            If addedIndex >= 0 Then
                _addedItems.RemoveAt(addedIndex)
            End If
            tz.AcceptChanges()
            ResetWasModified()
        Else
            DAL.JoinPresent3TimeZones.AcceptChanges(_deletedRows.Values.ToArray)
            DAL.JoinPresent3TimeZones.AcceptChanges(_addedRows.Values.ToArray)
            _addedRows.Clear()
            _deletedRows.Clear()
        End If
        If _deletedSystemTransaction IsNot Nothing Then
            _deletedSystemTransaction.AcceptChanges()
            _deletedSystemTransaction = Nothing
        End If
        If _addedSystemTransaction IsNot Nothing Then
            _addedSystemTransaction.AcceptChanges()
            _addedSystemTransaction = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Returns the list to its state at the last accept, then raises a Reset so bound views reload
    ''' in one step.
    ''' </summary>
    Sub RejectChanges()
        If _parent IsNot Nothing Then
            'Rejecting Added
            For Each zone In _addedRows.Keys.ToList
                ' Rolls back each pending new join row.
                _addedRows(zone).RejectChanges()
                ' MyBase.Remove still runs the RemoveItem override, which deletes the key from
                ' _addedRows; that is why the keys are copied with ToList first.
                MyBase.Remove(zone)
            Next
            'Rejecting Deleted
            For Each item As KeyValuePair(Of TimeZone, DataRow) In _deletedRows
                item.Value.RejectChanges()
                ' Re-appends each removed schedule at the end through the base insert, so it is
                ' not tracked as a new addition.
                MyBase.InsertItem(Items.Count, item.Key)
            Next


        Else
            'Rejecting Added
            ' Iterates a snapshot because MyBase.Remove goes through RemoveItem, which drops the
            ' schedule from _addedItems.
            For Each zone In _addedItems.ToList
                MyBase.Remove(zone)
            Next
            'Rejecting Deleted
            For Each zone In _deletedItems
                ' Restored schedules go to the end, not back to their former positions.
                MyBase.InsertItem(Items.Count, zone)
            Next

            ' A copy is walked because the TimeZoneRejected handler removes from Items a schedule
            ' that raises that event.
            For Each zone In Items.ToArray
                zone.RejectChanges()
            Next
        End If

        ' _addedRows is not cleared here because the removals above already emptied it.
        _deletedItems.Clear()
        _addedItems.Clear()
        _deletedRows.Clear()
        If _deletedSystemTransaction IsNot Nothing Then
            _deletedSystemTransaction.RejectChanges()
            _deletedSystemTransaction = Nothing
        End If
        If _addedSystemTransaction IsNot Nothing Then
            _addedSystemTransaction.RejectChanges()
            _addedSystemTransaction = Nothing
        End If
        OnCollectionChanged(New System.Collections.Specialized.NotifyCollectionChangedEventArgs(Specialized.NotifyCollectionChangedAction.Reset))
    End Sub

    ''' <summary>
    ''' Rolls back only the listed schedules: a pending deletion is re-appended at the end, a
    ''' pending addition is removed, and each is then reverted. Schedules in neither list are left
    ''' alone.
    ''' </summary>
    Friend Sub RejectChanges(ByVal timeZones As List(Of TimeZone))
        For Each tz In timeZones
            Dim tzID = tz.ID
            Dim deletedIndex = _deletedItems.IndexOf(tz)
            If deletedIndex >= 0 Then
                _deletedItems.RemoveAt(deletedIndex)
                MyBase.InsertItem(Items.Count, tz)
                tz.RejectChanges()
            Else
                Dim addedIndex = _addedItems.IndexOf(tz)
                If addedIndex >= 0 Then
                    _addedItems.RemoveAt(addedIndex)
                    MyBase.Remove(tz)
                    tz.RejectChanges()
                End If
            End If
        Next
        If _deletedSystemTransaction IsNot Nothing Then
            _deletedSystemTransaction.RejectChanges()
            _deletedSystemTransaction = Nothing
        End If
        If _addedSystemTransaction IsNot Nothing Then
            _addedSystemTransaction.RejectChanges()
            _addedSystemTransaction = Nothing
        End If
        ResetWasModified()
    End Sub
    ''' <summary>
    ''' Single-schedule form of the list overload, with the same rules for pending deletions,
    ''' pending additions and untracked schedules.
    ''' </summary>
    Friend Sub RejectChanges(ByVal tz As TimeZone)
        Dim tzID = tz.ID
        Dim deletedIndex = _deletedItems.IndexOf(tz)
        If deletedIndex >= 0 Then
            _deletedItems.RemoveAt(deletedIndex)
            MyBase.InsertItem(Items.Count, tz)
            tz.RejectChanges()
        Else
            Dim addedIndex = _addedItems.IndexOf(tz)
            If addedIndex >= 0 Then
                _addedItems.RemoveAt(addedIndex)
                MyBase.Remove(tz)
                tz.RejectChanges()
            End If
        End If
        If _deletedSystemTransaction IsNot Nothing Then
            _deletedSystemTransaction.RejectChanges()
            _deletedSystemTransaction = Nothing
        End If
        If _addedSystemTransaction IsNot Nothing Then
            _addedSystemTransaction.RejectChanges()
            _addedSystemTransaction = Nothing
        End If
        ResetWasModified()
    End Sub

#End Region

    ''' <summary>
    ''' keepChanges = False discards local edits before reloading; True keeps them, in global mode
    ''' by passing the IDs of modified schedules to the DAL reload.
    ''' </summary>
    Sub Refresh(Optional ByVal keepChanges As Boolean = False)
        ' Snapshot taken before reloading, so schedules dropped by the reload are still checked
        ' below.
        Dim timeZones = Items.ToArray
        Dim changedTimeZoneIDs As New List(Of Guid)

        If _parent IsNot Nothing Then
            ' Repopulates the join table for this parent, then re-tracks any schedule whose join
            ' row is still in Added state.
            DAL.JoinPresent3TimeZones.Populate(_parent.ID, keepChanges, False)
            For Each timeZone In Items
                If _addedRows.ContainsKey(timeZone) = False Then
                    Dim row = DAL.JoinPresent3TimeZones.Find(_parent.ID, timeZone.ID)
                    If row.RowState = DataRowState.Added Then
                        _addedRows.Add(timeZone, row)
                    End If
                End If
            Next
        Else

            If keepChanges Then
                For Each timeZone In Items
                    If timeZone.WasModified Then
                        changedTimeZoneIDs.Add(timeZone.ID)
                    End If
                Next
            Else
                ' Without keepChanges, all pending work is rejected first, so the reload starts
                ' from saved state.
                RejectChanges()
            End If

            ' The max row version is read before Populate, so each schedule compares against the
            ' version that existed when the reload started.
            Dim MaxRowVersion = DAL.TimeZone.GetMaxRowVersion()
            DAL.TimeZone.Populate(keepChanges, changedTimeZoneIDs)
            For Each tz In timeZones
                tz.CheckForChanges(MaxRowVersion)
                ' Only schedules still in the list and not built in reload their own schedules.
                If Items.Contains(tz) AndAlso Not (Equals(tz.ID, DAL.TimeZone.NATimeZoneID) Or Equals(tz.ID, DAL.TimeZone.AllDayTimeZoneID)) AndAlso Not Equals(tz.ID, DAL.TimeZone.AlwaysTimeZoneID) Then
                    tz.Schedules.Refresh(keepChanges)
                End If
            Next

            ' The principal must be a ValvivioPrincipal, otherwise DirectCast throws. Each
            ' site reloads its panels and access levels after the schedules are reloaded.
            For Each site In DirectCast(System.Threading.Thread.CurrentPrincipal, ValvivioPrincipal).Sites
                site.RefreshPanels()
                site.RefreshDoorGroupAccessLevels()
                site.RefreshElevatorGroupAccessLevels()
            Next
        End If
    End Sub

    ''' <summary>
    ''' Handles a schedule that rejected its own changes: removes it through the base RemoveItem, so
    ''' no role check applies and no deletion is recorded, then drops it from whichever pending list
    ''' holds it.
    ''' </summary>
    Private Sub TimeZoneRejected(ByVal tz As TimeZone)
        Dim index = Items.IndexOf(tz)
        If index >= 0 Then
            MyBase.RemoveItem(index)

            Dim deletedIndex = _deletedItems.IndexOf(tz)
            If deletedIndex >= 0 Then
                _deletedItems.RemoveAt(deletedIndex)
            Else
                Dim addedIndex = _addedItems.IndexOf(tz)
                If addedIndex >= 0 Then
                    _addedItems.RemoveAt(addedIndex)
                End If
            End If
        End If
    End Sub

    Private Sub ResetWasModified()
    End Sub

    ''' <summary>
    ''' Handles join-row removal events raised elsewhere; events for other parents are ignored.
    ''' </summary>
    Private Sub TimeZoneRemoved(ByVal parentID As Guid, ByVal timezoneID As Guid)
        If parentID = _parent.ID Then
            ' The schedule is looked up in the parent's ToggleTimeZones, and its position is then
            ' taken from this list.
            Dim timeZone = _parent.ToggleTimeZones.FirstOrDefault(Function(x) Equals(x.ID, timezoneID))
            If timeZone IsNot Nothing Then
                If _addedRows.ContainsKey(timeZone) Then
                    _addedRows.Remove(timeZone)
                ElseIf _deletedRows.ContainsKey(timeZone) Then
                    _deletedRows.Remove(timeZone)
                End If
                ' The base remove is used so the change is not tracked as a pending deletion.
                MyBase.RemoveItem(Me.IndexOf(timeZone))
            End If
        End If
    End Sub

    ''' <summary>
    ''' Handles join-row addition events. If the parent already holds the schedule, its pending
    ''' addition is dropped because the row now exists; otherwise a stale pending deletion is
    ''' cleared and the shared instance from ApplicationSettings.TimeZones is appended.
    ''' </summary>
    Private Sub TimeZoneAdded(ByVal parentID As Guid, ByVal timezoneID As Guid)
        If parentID = _parent.ID Then
            Dim timeZone = _parent.ToggleTimeZones.FirstOrDefault(Function(x) Equals(x.ID, timezoneID))
            If timeZone IsNot Nothing Then
                If _addedRows.ContainsKey(timeZone) Then
                    _addedRows.Remove(timeZone)
                End If
            Else
                timeZone = _deletedRows.Keys.FirstOrDefault(Function(x) Equals(x.ID, timezoneID))
                If timeZone IsNot Nothing Then
                    _deletedRows.Remove(timeZone)
                End If
                Dim newTimeZone = ApplicationSettings.TimeZones.FirstOrDefault(Function(x) Equals(x.ID, timezoneID))
                If newTimeZone IsNot Nothing Then
                    MyBase.InsertItem(Me.Items.Count, newTimeZone)
                End If
            End If
        End If
    End Sub

#Region "Handlers"

    ''' <summary>
    ''' Filters out LastRefreshed, so refresh bookkeeping does not count as a user edit.
    ''' </summary>
    Private Sub ItemWasChanged(ByVal sender As Object, ByVal e As System.ComponentModel.PropertyChangedEventArgs)
        If e.PropertyName <> "LastRefreshed" Then
            RaiseEvent ItemChanged(sender)
        End If
    End Sub

    ''' <summary>
    ''' Handles DAL schedule creation. A schedule already present only loses its pending-addition
    ''' mark; otherwise a new TimeZone is built from the row, wired to the same handlers as
    ''' InsertItem, and appended without tracking.
    ''' </summary>
    Private Sub TimeZoneAdded(ByVal row As DataRow)
        ' The row's ID column is read as a Guid and matched against each schedule's ID.
        Dim tz = Me.Items.FirstOrDefault(Function(x) Equals(x.ID, CType(row.Item("ID"), Guid)))
        If tz IsNot Nothing Then
            If _addedRows.ContainsKey(tz) Then
                _addedRows.Remove(tz)
            End If
        Else
            tz = _deletedRows.Keys.FirstOrDefault(Function(x) Equals(x.ID, CType(row.Item("ID"), Guid)))
            If tz IsNot Nothing Then
                _deletedRows.Remove(tz)
            End If
            tz = New TimeZone(row)
            AddHandler tz.TimeZoneRejected, AddressOf TimeZoneRejected
            AddHandler tz.PropertyChanged, AddressOf ItemWasChanged
            MyBase.InsertItem(Items.Count, tz)
            RaiseEvent ListChanged(Me)
        End If
    End Sub
    ''' <summary>
    ''' Handles DAL schedule deletion: drops any pending mark, detaches handlers and removes the
    ''' schedule without recording a deletion; unknown IDs are ignored.
    ''' </summary>
    Private Sub TimeZoneDeleted(ByVal id As Guid)
        Dim tz = Me.Items.FirstOrDefault(Function(x) Equals(x.ID, id))
        If tz IsNot Nothing Then
            If _addedRows.ContainsKey(tz) Then
                _addedRows.Remove(tz)
            ElseIf _deletedRows.ContainsKey(tz) Then
                _deletedRows.Remove(tz)
            End If
            RemoveHandler tz.TimeZoneRejected, AddressOf TimeZoneRejected
            RemoveHandler tz.PropertyChanged, AddressOf ItemWasChanged
            MyBase.RemoveItem(Items.IndexOf(tz))
            RaiseEvent ListChanged(Me)
        End If
    End Sub

#End Region

End Class
