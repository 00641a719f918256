' Keeps the observable set of schedule modes for one Best door group, loaded from the DAL at
' construction and kept in step with the database by a timer that calls Refresh and by DAL
' row-change events. Create and Remove record unsaved membership changes in _addedItems and
' _removedItems, which WasModified, Save and RejectChanges read. Save validates, deletes removed
' rows, saves every current item and builds system transactions describing the added and removed
' schedules. AcceptChanges or RejectChanges must follow a Save to clear the tracking lists and the
' pending transactions. Item property changes other than LastRefreshed are passed on through
' ItemChanged.
Imports System.Timers
Imports System.ComponentModel
Imports System.Data.Common
Imports System.Text

Public Class BestDoorGroupScheduleModeList : Inherits HelperClasses.MTObservableCollection(Of BestDoorGroupScheduleMode)

#Region "Events"

    ''' <summary>
    ''' Raised with the changed item as sender whenever a hooked item reports a property change
    ''' other than LastRefreshed.
    ''' </summary>
    Public Event ItemChanged(ByVal sender As Object)

#End Region

#Region "Constants"

    ''' <summary>
    ''' Time zone limits cap how many schedules Create accepts; reader mode limits are checked only
    ''' in Validate.
    ''' </summary>
    Public Const MaxBestVSeriesTimeZones As Integer = 32
    Public Const MaxBestGSeriesTimeZones As Integer = 4
    Public Const MaxBestGSeriesReaderModes As Integer = 2
    Public Const MaxBestVSeriesReaderModes As Integer = 32

#End Region

#Region "Variables"

    ''' <summary>
    ''' Created on first use by RefreshTimer; its Elapsed handler refreshes the list while keeping
    ''' local edits.
    ''' </summary>
    Private _refreshTimer As Timer
    Private _parent As BestDoorGroup
    Private _wasModified As Boolean = False

    ''' <summary>
    ''' Items created by Create since the last AcceptChanges; removing one of these just drops it
    ''' from this list instead of recording a deletion.
    ''' </summary>
    Public _addedItems As List(Of BestDoorGroupScheduleMode) = New List(Of BestDoorGroupScheduleMode)
    ''' <summary>
    ''' Saved items removed since the last AcceptChanges; Save deletes them in the database, and
    ''' Create revives one instead of building a new object when the same time zone is added again.
    ''' </summary>
    Private _removedItems As List(Of BestDoorGroupScheduleMode) = New List(Of BestDoorGroupScheduleMode)

#End Region

#Region "Properties"

    ''' <summary>
    ''' The first read creates the timer with the configured refresh interval and hooks AutoRefresh,
    ''' so the handler is attached only once.
    ''' </summary>
    Private ReadOnly Property RefreshTimer As Timer
        Get
            If _refreshTimer Is Nothing Then
                _refreshTimer = New Timer(ApplicationSettings.RefreshTime)
                AddHandler _refreshTimer.Elapsed, AddressOf AutoRefresh
            End If
            Return _refreshTimer
        End Get
    End Property

    Public ReadOnly Property WasModified As Boolean
        Get
            Dim modified As Boolean = False
            ' Membership changes decide the result on their own; the item scan runs only when both
            ' lists are empty and stops at the first modified item.
            If _addedItems.Count > 0 OrElse _removedItems.Count > 0 Then modified = True
            If (Not modified) Then
                For Each i In Items
                    If i.WasModified Then
                        modified = True
                        Exit For
                    End If
                Next
            End If
            Return modified
        End Get
    End Property

    ''' <summary>
    ''' Only removals count here; schedules added since the last save do not make this True.
    ''' </summary>
    Public ReadOnly Property SchedulesWereUnassigned() As Boolean
        Get
            Return _removedItems.Count > 0
        End Get
    End Property

#End Region

#Region "Constructors & Destructors"

    ''' <summary>
    ''' Loads the group's existing rows through the base constructor, then subscribes to DAL row
    ''' changes and to each loaded item's PropertyChanged before starting the timer.
    ''' </summary>
    Protected Friend Sub New(ByVal dg As BestDoorGroup)
        MyBase.New(DAL.BestDoorGroupScheduleMode.GetBestDoorGroupSchedules(dg))

        _parent = dg

        ' Add Event Listener For Changes from DAL's Layer
        AddHandler DAL.BestDoorGroupScheduleMode.BestDoorGroupScheduleModeChanged, AddressOf BestDoorGroupScheduleModeChanged

        For Each i In Items
            AddHandler i.PropertyChanged, AddressOf BestDoorGroupScheduleModePropertyChanged
        Next

        ' The timer starts last, so AutoRefresh cannot run before _parent is set and the handlers
        ' are attached.
        RefreshTimer.Start()
    End Sub

#End Region

#Region "Create/Add/Delete/Save Functions"

    Public Function Create(ByVal tz As TimeZone) As BestDoorGroupScheduleMode
        Return Create(tz, False)
    End Function

    ''' <summary>
    ''' This overload lets internal callers add the All Day schedule, which the public overload
    ''' refuses.
    ''' </summary>
    Friend Function Create(ByVal tz As TimeZone, addingAllDay As Boolean) As BestDoorGroupScheduleMode
        Dim maxCount As Integer
        If _parent.LockType = Enums.DoorGroupType.BestDoorGroupGSeries Then
            maxCount = MaxBestGSeriesTimeZones
        ElseIf _parent.LockType = Enums.DoorGroupType.BestDoorGroupVSeries Then
            maxCount = MaxBestVSeriesTimeZones
        Else
            Throw New InvalidOperationException("Best Door Group Type Not Supported")
        End If

        ' Every item except N/A counts toward the limit, so a G series group already holding four
        ' schedules other than N/A rejects a fifth with the resource message and the limit in
        ' parentheses. This check runs before the time zone itself is examined.
        If (From x In Items Where Not x.TimeZone.Equals(TimeZone.NotApplicable)).Count >= maxCount Then
            Throw New ArgumentOutOfRangeException(Nothing, String.Format("{0} ({1})", Utils.GetResource("ReachedMaxSchedules"), maxCount))
        End If

        ' N/A and Always are refused in every case; All Day is refused unless addingAllDay is
        ' True.
        If tz.Equals(TimeZone.NotApplicable) OrElse (Not addingAllDay AndAlso tz.Equals(TimeZone.AllDay)) OrElse tz.Equals(TimeZone.Always) Then
            Throw New InvalidOperationException("You are not permitted to add the N/A or All Day schedules")
        End If

        'If we removed this item earlier get it from the removed list and re-add it
        Dim added As BestDoorGroupScheduleMode = _removedItems.FirstOrDefault(Function(x) Object.Equals(x.TimeZone.ID, tz.ID))
        ' A time zone removed since the last save gets the same object back and leaves
        ' _removedItems, so Save neither deletes it nor logs it as added.
        If added Is Nothing Then
            added = New BestDoorGroupScheduleMode(_parent, tz)
            _addedItems.Add(added)
        Else
            _removedItems.Remove(added)
        End If

        MyBase.Add(added)
        Return added
    End Function

    ''' <summary>
    ''' This function removes a Best Door Group Schedule
    ''' </summary>
    ''' <returns>True: if the Door Group is found and removed, False: if the Door Group index was not found.</returns>
    ''' <remarks></remarks>
    Public Overloads Function Remove(ByVal item As BestDoorGroupScheduleMode) As Boolean

        If item Is Nothing Then
            Throw New ArgumentNullException(Nothing, "Please provide a Best Door Group Schedule")
        End If

        If item.TimeZone.Equals(TimeZone.NotApplicable) OrElse item.TimeZone.Equals(TimeZone.AllDay) OrElse item.TimeZone.Equals(TimeZone.Always) Then
            Throw New InvalidOperationException("You are not permitted to remove the N/A or All Day schedules")
        End If

        ' The match is by time zone ID, so the collection entry removed is the one with that ID,
        ' while the bookkeeping below uses the passed item itself.
        Dim index As Integer = Items.ToList.FindIndex(Function(x) Object.Equals(x.TimeZone.ID, item.TimeZone.ID))
        If index >= 0 Then
            ' An unsaved addition simply disappears; a saved item is queued for deletion at the
            ' next Save.
            If _addedItems.Contains(item) Then
                _addedItems.Remove(item)
            Else
                _removedItems.Add(item)
            End If

            ' Pending edits on the item are reverted before it leaves the collection.
            item.RejectChanges()
            MyBase.RemoveAt(index)
            Return True
        End If

        ' No item has that time zone ID, so nothing is removed or recorded.
        Return False
    End Function

    ''' <summary>
    ''' Only current items get PreSave; items waiting in _removedItems are not included.
    ''' </summary>
    Friend Sub PreSave()
        For Each i In Items
            i.PreSave()
        Next
    End Sub

    ''' <summary>
    ''' History records built by Save, kept until AcceptChanges or RejectChanges settles them.
    ''' </summary>
    Private _deletedSystemTransaction As SystemTransaction
    Private _addedSystemTransaction As SystemTransaction

    Public Sub Save(ByVal transaction As DbTransaction)
        ' Validate before saving
        Dim validationErrors As New List(Of ValvivioValidationError)
        ' Any validation error aborts before anything is written.
        If Not Validate(validationErrors) Then Throw New ValvivioValidationException(validationErrors)

        ' Transactions left by an earlier Save that was never accepted are rejected and dropped,
        ' so a retried Save rebuilds them instead of stacking extra history entries.
        If _deletedSystemTransaction IsNot Nothing Then
            _deletedSystemTransaction.RejectChanges()
            _deletedSystemTransaction = Nothing
        End If
        If _addedSystemTransaction IsNot Nothing Then
            _addedSystemTransaction.RejectChanges()
            _addedSystemTransaction = Nothing
        End If

        'Save necessary System Transaction For Removed Schedules
        If _removedItems.Count > 0 Then

            Dim objs As List(Of TimeZone) = New List(Of TimeZone)
            Dim st As StringBuilder = New StringBuilder
            ' The description is a header line naming the group followed by one indented line per
            ' time zone, so two removals give three lines.
            st.Append(String.Format("Schedules Removed from Best Door Group ({0}) ", _parent.Name) & System.Environment.NewLine)

            For Each dgs In _removedItems
                st.AppendLine(String.Format("   {0}", dgs.TimeZone.Name))
                objs.Add(dgs.TimeZone)

                ' Each removed item is marked deleted and saved in the same transaction, before
                ' the remaining items are saved.
                dgs.Delete()
                dgs.Save(transaction)
            Next

            'Always get the Best Door Group and Added Objects On The Parent SystemTransaction
            If _deletedSystemTransaction Is Nothing Then
                Dim sysObjs As List(Of Object) = New List(Of Object)
                ' The group is listed first, then each affected time zone, and the group's own
                ' parent is passed when the transaction is created.
                sysObjs.Add(_parent)
                sysObjs.AddRange(objs)
                _deletedSystemTransaction = PropertyHistory.CreateSystemTransaction(Enums.SystemTransactionType.Updated, sysObjs, Nothing, _parent.Parent, st.ToString, "")
            End If
        End If

        'Save necessary System Transaction For Added Schedules
        If _addedItems.Count > 0 Then
            Dim objs As List(Of TimeZone) = New List(Of TimeZone)
            Dim st As StringBuilder = New StringBuilder
            ' Built the same way as the removal record, but the added items are only listed here;
            ' their rows are written by the loop below.
            st.Append(String.Format("Schedules Added to Best Door Group ({0}) ", _parent.Name) & System.Environment.NewLine)

            For Each dgs In _addedItems
                st.AppendLine(String.Format("   {0}", dgs.TimeZone.Name))
                objs.Add(dgs.TimeZone)
            Next

            'Always get the Best Door Group On the Schedule Added To The Best Door Group
            If _addedSystemTransaction Is Nothing Then
                Dim sysObjs As List(Of Object) = New List(Of Object)
                sysObjs.Add(_parent)
                sysObjs.AddRange(objs)
                _addedSystemTransaction = PropertyHistory.CreateSystemTransaction(Enums.SystemTransactionType.Updated, sysObjs, Nothing, _parent.Parent, st.ToString, "")
            End If
        End If

        ' Save
        For Each i In MyBase.Items
            i.Save(transaction)
        Next

        ' History records are written last, in the same transaction as the schedule rows.
        If _deletedSystemTransaction IsNot Nothing Then _deletedSystemTransaction.Save(transaction)
        If _addedSystemTransaction IsNot Nothing Then _addedSystemTransaction.Save(transaction)

    End Sub

#End Region

#Region "Methods"

    ''' <summary>
    ''' Confirms the removed and current items, empties both tracking lists and confirms any pending
    ''' history, so the next Save starts from a clean state.
    ''' </summary>
    Friend Sub AcceptChanges()

        For Each deleted In _removedItems
            deleted.AcceptChanges()
        Next

        For Each i In Items
            i.AcceptChanges()
        Next

        'Reset Internal Lists
        _addedItems.Clear()
        _removedItems.Clear()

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
    ''' Membership is restored through the base Add and Remove, which bypass this class's guards and
    ''' tracking, then every current item reverts its edits and its logging.
    ''' </summary>
    Public Sub RejectChanges()
        ' Remove the items that were added
        For Each added In _addedItems
            MyBase.Remove(added)
        Next

        ' Add items back that were removed
        For Each removed In _removedItems
            MyBase.Add(removed)
        Next

        ' Reject Changes Individually
        For Each i In MyBase.Items
            i.RejectChanges()
            i.SystemLoggingReject()
        Next

        ' Accept these changes and remove them
        _addedItems.Clear()
        _removedItems.Clear()

        If _deletedSystemTransaction IsNot Nothing Then
            _deletedSystemTransaction.RejectChanges()
            _deletedSystemTransaction = Nothing
        End If

        If _addedSystemTransaction IsNot Nothing Then
            _addedSystemTransaction.RejectChanges()
            _addedSystemTransaction = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Does nothing when the database cannot be reached; items are flagged as refreshing for the
    ''' length of the reload.
    ''' </summary>
    Public Sub Refresh(Optional ByVal keepChanges As Boolean = False)
        ' First, make sure refreshing
        If DAL.DbExtensions.DatabaseState.CanConnect Then

            For Each i In Items
                i.IsRefreshing = True
            Next

            ' Save Modified Schedules
            Dim columns As List(Of Guid) = New List(Of Guid)
            ' With keepChanges, the time zone IDs of locally modified items are collected and
            ' handed to Populate.
            If keepChanges Then
                For Each dgs As BestDoorGroupScheduleMode In Items
                    If dgs.WasModified Then columns.Add(dgs.TimeZoneID)
                Next
            End If

            ' Now, refresh with our data
            Dim currentVersion As Long = DAL.BestDoorGroupScheduleMode.GetMaxRowVersion
            DAL.BestDoorGroupScheduleMode.Populate(_parent.ID, keepChanges, columns)

            ' Tell them they don't need to refresh anymore
            For Each i In Items
                i.CheckForChanges(currentVersion)
                With i
                    .IsRefreshing = False
                End With
            Next
        End If
    End Sub

    ' Condensed validate function (Validates instead of creating a new list)
    ' INPUT: Uses it's own validationErrors list if not passed. It will however not clear the list, so it can accumulate errors.
    '        Alternatively, a passed list can be used to validate against.
    ' OUTPUT: Returns True if there are no validation errors
    Public Function Validate(Optional ByVal validationErrors As List(Of ValvivioValidationError) = Nothing) As Boolean

        ' Counts items whose on mode is anything other than NoMode.
        Dim numModes = 0
        ' If a list was not provided, create one. If one was provided, use that list.
        If validationErrors Is Nothing Then
            validationErrors = New List(Of ValvivioValidationError)
        End If

        For Each i In Items
            i.Validate(validationErrors)

            If Not i.TimeZoneOnMode = Enums.BestReaderScheduleModes.NoMode Then
                numModes += 1
            End If
        Next

        Dim maxCount As Integer
        If _parent.LockType = Enums.DoorGroupType.BestDoorGroupGSeries Then
            maxCount = MaxBestGSeriesReaderModes
        ElseIf _parent.LockType = Enums.DoorGroupType.BestDoorGroupVSeries Then
            maxCount = MaxBestVSeriesReaderModes
        End If

        ' A G series group with three items holding a mode gives 3 > 2 and one error; if the lock
        ' type is neither series, maxCount stays 0 and any mode triggers it.
        If numModes > maxCount Then
            validationErrors.Add(New ValvivioValidationError(Me, Nothing, "You have reached the maximum number of reader modes supported by the Best Doors."))
        End If

        ' The list is never cleared, so errors already in a passed list make this return False
        ' even when these items add none.
        Return validationErrors.Count = 0
    End Function

    ''' <summary>
    ''' Every saved item goes to _removedItems, N/A and All Day included, because the guard in Remove is
    ''' not used here. Items added since the last save just leave _addedItems.
    ''' </summary>
    Friend Sub DeleteAllItems()
        ' Each item is marked deleted before the bookkeeping decides whether it needs a database
        ' delete.
        For Each i In Items
            i.Delete()
            If _addedItems.Contains(i) Then
                _addedItems.Remove(i)
            Else
                _removedItems.Add(i)
            End If
        Next

        ' ClearItems empties the collection without going through Remove.
        MyBase.ClearItems()

    End Sub

#End Region

#Region "Events"

    ''' <summary>
    ''' System.Timers raises Elapsed on a thread-pool thread; the interval is reassigned after each
    ''' refresh so a changed setting applies from the next tick.
    ''' </summary>
    Private Sub AutoRefresh(ByVal sender As Object, ByVal e As ElapsedEventArgs)
        Refresh(True)

        ' Reset Timer
        RefreshTimer.Interval = ApplicationSettings.RefreshTime
    End Sub

    Private Sub BestDoorGroupScheduleAdded(row As DataRow, keepChanges As Boolean)
        ' Rows belonging to other door groups are ignored.
        Dim newDgAuth As Guid = CType(row("BestDoorGroup_ID"), Guid)
        If Object.Equals(_parent.ID, newDgAuth) Then
            Dim tzID As Guid = CType(row("TimeZone_ID"), Guid)

            ' A matching item is no longer treated as an unsaved addition because its row now
            ' exists, and its data is replaced by the incoming row.
            Dim match As BestDoorGroupScheduleMode = MyBase.Items.FirstOrDefault(Function(i) Object.Equals(i.TimeZone.ID, tzID) AndAlso Object.Equals(_parent.ID, newDgAuth))
            If match Is Nothing Then
                ' Doesn't exist here... add it!
                Dim new_dgs As BestDoorGroupScheduleMode = New BestDoorGroupScheduleMode(row, _parent)
                ' Items arriving from the database are hooked for property changes but not tracked
                ' as additions.
                AddHandler new_dgs.PropertyChanged, AddressOf BestDoorGroupScheduleModePropertyChanged
                MyBase.Add(new_dgs)
            Else
                ' Already exists, update the item and accept changes
                If _addedItems.FirstOrDefault(Function(i) i.Equals(match)) IsNot Nothing Then
                    _addedItems.Remove(match)
                End If

                match.ReplaceRow(row, keepChanges)
            End If
        End If
    End Sub

    Private Sub BestDoorGroupScheduleRemoved(ByVal row As DataRow)

        ' Detached rows are skipped; for a deleted row the group ID is read from the Original
        ' version, since its Current version is gone.
        If Not row.RowState = DataRowState.Detached Then
            If _parent.ID = CType(row("BestDoorGroup_ID", If(row.RowState = DataRowState.Deleted, DataRowVersion.Original, DataRowVersion.Current)), Guid) Then

                ' A match among current items is unhooked and removed from the collection;
                ' otherwise a match in _removedItems is dropped there, since the database already
                ' has the deletion.
                Dim dgs As BestDoorGroupScheduleMode = MyBase.Items.FirstOrDefault(Function(i) Object.Equals(i.TimeZone.ID, row("TimeZone_ID", DataRowVersion.Original)))
                If dgs IsNot Nothing Then
                    RemoveHandler dgs.PropertyChanged, AddressOf BestDoorGroupScheduleModePropertyChanged
                    ' Remove this item, or set it as deleted
                    Dim index As Integer = Items.ToList.FindIndex(Function(x) Object.Equals(x.TimeZone.ID, row("TimeZone_ID")))

                    If index >= 0 Then
                        MyBase.RemoveAt(index)
                    End If
                Else
                    dgs = _removedItems.FirstOrDefault(Function(i) Object.Equals(i.TimeZone.ID, row("TimeZone_ID", DataRowVersion.Original)))
                    If dgs IsNot Nothing Then
                        RemoveHandler dgs.PropertyChanged, AddressOf BestDoorGroupScheduleModePropertyChanged
                        _removedItems.Remove(dgs)
                    End If
                End If
            End If
        End If
    End Sub

    Private Sub BestDoorGroupScheduleModeChanged(ByVal e As DataRowChangeEventArgs, ByVal keepChanges As Boolean)
        ' Only rows that are neither detached nor deleted are routed: Delete actions go to the
        ' removal handler, Add actions to the add handler, and other actions are ignored.
        If Not e.Row.RowState = DataRowState.Detached AndAlso Not e.Row.RowState = DataRowState.Deleted Then

            If Object.Equals(e.Row.Field(Of Guid)("BestDoorGroup_ID"), _parent.ID) Then
                Select Case e.Action
                    Case DataRowAction.Delete
                        BestDoorGroupScheduleRemoved(e.Row)
                    Case DataRowAction.Add
                        BestDoorGroupScheduleAdded(e.Row, keepChanges)
                End Select
            End If
        End If
    End Sub

    Private Sub BestDoorGroupScheduleModePropertyChanged(sender As Object, e As System.ComponentModel.PropertyChangedEventArgs)
        ' LastRefreshed is excluded so timer refreshes neither mark the list modified nor raise
        ' ItemChanged.
        If e.PropertyName <> "LastRefreshed" Then
            _wasModified = True
            RaiseEvent ItemChanged(sender)
        End If
    End Sub

#End Region

End Class
