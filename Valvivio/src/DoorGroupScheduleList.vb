' Keeps the observable list of schedules for one door group, loaded from the data layer when the
' list is built. Two side lists record pending additions and removals, which Save, AcceptChanges
' and RejectChanges then write, commit or undo. A timer started in the constructor calls
' Refresh(True) repeatedly to repopulate from the data layer. Row add and delete events from the
' shared data layer reach DoorScheduleChanged and go on to DoorGroupScheduleAdded or
' DoorGroupScheduleRemoved. Create enforces the time zone cap and rejects overlaps through
' IsOverLapping, and any item property change other than LastRefreshed raises ItemChanged.
Imports System.ComponentModel
Imports System.ComponentModel.DataAnnotations
Imports System.Data.Common
Imports System.Linq
Imports System.Timers
Imports Valvivio.DAL

''' <summary>
''' Represents the list of Door Group Schedules for a door group.
''' </summary>
Public Class DoorGroupScheduleList
    Inherits HelperClasses.MTObservableCollection(Of DoorGroupSchedule)

    ''' <summary>
    ''' Create throws once the count of schedules other than NotApplicable reaches this value.
    ''' </summary>
    Public Const MaxEPlexTimeZones As Integer = 16

#Region "Fields"

    Private _refreshTimer As Timers.Timer
    Private _parent As DoorGroup

    ''' <summary>
    ''' Set by DoorGroupSchedulePropertyChanged whenever an item reports a change other than
    ''' LastRefreshed.
    ''' </summary>
    Private _wasModified As Boolean = False

    ''' <summary>
    ''' Schedules made by Create and not yet accepted; Remove forgets them instead of queuing a
    ''' deletion, and RejectChanges takes them back out of the list.
    ''' </summary>
    Public _addedItems As New List(Of DoorGroupSchedule)
    ''' <summary>
    ''' Schedules taken out of the list that Save must still delete; Create revives an entry from
    ''' here when the same time zone is added again.
    ''' </summary>
    Private _removedItems As New List(Of DoorGroupSchedule)

#End Region

#Region "Properties"

    Public Event ItemChanged(sender As Object)

    ''' <summary>
    ''' Built on first use, so the interval is read from ApplicationSettings.RefreshTime then and
    ''' the Elapsed handler is attached only once.
    ''' </summary>
    Private ReadOnly Property RefreshTimer As Timers.Timer
        Get
            If _refreshTimer Is Nothing Then
                _refreshTimer = New Timers.Timer(ApplicationSettings.RefreshTime) 'Create Refresh Timer
                AddHandler _refreshTimer.Elapsed, AddressOf AutoRefresh
            End If
            Return _refreshTimer
        End Get
    End Property

    ''' <summary>
    ''' Only current items are checked, so a list whose sole change is a removal reports False here.
    ''' </summary>
    Public ReadOnly Property WasModified() As Boolean
        Get
            Dim mods As Boolean = False
            For Each dgs In Items
                If dgs.WasModified Then
                    mods = True
                    Exit For
                End If
            Next
            Return mods
        End Get
    End Property

#End Region

#Region "Constructor"

    Protected Friend Sub New(ByVal dg As DoorGroup)
        ' Items are loaded before _parent is assigned, so nothing reached from the base
        ' constructor can rely on _parent.
        MyBase.New(DAL.DoorGroupSchedule.GetDoorGroupSchedules(dg))
        _parent = dg
        ' The data-layer event is shared, so every list receives every row change and
        ' DoorScheduleChanged filters by the parent's ID.
        AddHandler DAL.DoorGroupSchedule.DoorGroupScheduleChanged, AddressOf DoorScheduleChanged

        For Each dgs In Items
            AddHandler dgs.PropertyChanged, AddressOf DoorGroupSchedulePropertyChanged
        Next
        ' AutoRefresh can fire as soon as construction finishes.
        RefreshTimer.Start()
    End Sub

#End Region

    Public Function Create(tz As TimeZone, Optional addingAlways As Boolean = False) As DoorGroupSchedule
        ' Always counts toward the cap and only NotApplicable is excluded, so with 16 such items
        ' the next Create throws.
        If (From x In Items Where Not x.TimeZone.Equals(TimeZone.NotApplicable)).Count = MaxEPlexTimeZones Then _
            Throw New ArgumentOutOfRangeException(Nothing, String.Format("{0} ({1})", Utils.GetResource("ReachedMaxSchedules"), MaxEPlexTimeZones))

        ' Always is allowed only when addingAlways is True; NotApplicable is never allowed.
        If tz.Equals(TimeZone.NotApplicable) OrElse (Not addingAlways AndAlso tz.Equals(TimeZone.Always)) Then Throw New InvalidOperationException("You are not permitted to add the NA or always schedules")

        ' IsOverLapping appends each clashing time zone name on a new line to this message, and
        ' the combined text becomes the exception message.
        Dim str As String = Utils.GetResource("EPlexOverlappingSchedule")
        If IsOverLapping(tz, str) Then Throw New ValidationException(str)

        ' A schedule for the same time zone ID that was removed earlier is reused and taken off
        ' the removed list, so Save no longer deletes it and no second schedule is created.
        Dim dgs As DoorGroupSchedule = (From j In _removedItems Where j.TimeZone.ID = tz.ID).FirstOrDefault
        If dgs Is Nothing Then
            dgs = New DoorGroupSchedule(_parent, tz)
            ' Revived schedules need no handler here because Remove never detaches it.
            AddHandler dgs.PropertyChanged, AddressOf DoorGroupSchedulePropertyChanged
            _addedItems.Add(dgs) 'Record as a newly added item
        Else
            _removedItems.Remove(dgs)
        End If

        MyBase.Add(dgs)
        Return dgs
    End Function

#Region "Methods"

    Public Function Remove(ByVal item As DoorGroupSchedule) As Boolean
        If item Is Nothing Then Throw New ArgumentNullException(Nothing, "Please provide a Door Group Schedule")
        If item.TimeZone.Equals(TimeZone.NotApplicable) OrElse item.TimeZone.Equals(TimeZone.Always) Then Throw New InvalidOperationException("You are not permitted to remove the NA or always schedules")
        ' Matching is by time zone ID, so another instance with the same time zone removes the
        ' listed item.
        Dim index As Integer = Items.ToList.FindIndex(Function(i) i.TimeZone.ID = item.TimeZone.ID)
        If index >= 0 Then
            ' An item added and removed before any accept simply disappears; a previously existing
            ' item is queued so Save deletes it.
            If _addedItems.Contains(item) Then
                _addedItems.Remove(item)
            Else
                _removedItems.Add(item)
            End If

            'Reject to clear property history
            item.RejectChanges()

            MyBase.RemoveAt(index)
            Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' Save any changes to Door Group Schedules for this DoorGroup to the DataTable.
    ''' </summary>
    Public Sub Save(transaction As DbTransaction)
        ' Deletions are written before the remaining items, all inside the caller's transaction.
        For Each dgs In _removedItems
            dgs.Delete()
            dgs.Save(transaction)
        Next

        For Each dgs In Items
            dgs.Save(transaction)
        Next
    End Sub

    ''' <summary>
    ''' Both removed and current items accept their changes, and then the tracking lists are emptied
    ''' so the next edit session starts fresh.
    ''' </summary>
    Friend Sub AcceptChanges()
        For Each item In _removedItems
            item.AcceptChanges()
        Next

        For Each item In Items
            item.AcceptChanges()
        Next

        _addedItems.Clear()
        _removedItems.Clear()
    End Sub

    ''' <summary>
    ''' Undoes in order: drops items created since the last accept, restores removed ones at the end
    ''' of the list, rolls back each item's values, then clears its logging.
    ''' </summary>
    Public Sub RejectChanges()
        For Each item In _addedItems
            MyBase.Remove(item)
        Next

        For Each item In _removedItems
            MyBase.Add(item)
        Next

        For Each item In Items
            item.RejectChanges()
        Next

        For Each item In Items
            item.SystemLoggingReject()
        Next
        _addedItems.Clear()
        _removedItems.Clear()
    End Sub

    Public Sub Refresh(Optional keepChanges As Boolean = False)
        'Don't refresh if there is no database connection
        If DbExtensions.DatabaseState.CanConnect Then
            'Stop refresh notifications
            For Each dgSched In Items
                ' Every item is flagged for the whole refresh; the Catch clears the flag before
                ' rethrowing so a failure cannot leave items stuck refreshing.
                dgSched.IsRefreshing = True
            Next

            Try
            'Store list of modified timezones when keeping changes
            Dim modifiedTimezones As New List(Of Guid)
            ' With keepChanges, the time zone IDs of locally modified items are collected and
            ' passed to Populate.
            If keepChanges Then
                For Each dgSched In Items
                    If dgSched.WasModified Then
                        modifiedTimezones.Add(dgSched.TimeZoneID)
                    End If
                Next
            End If

            ' The maximum row version is read before Populate, and each item compares itself
            ' against it in CheckForChanges.
            Dim rowVersion = DAL.DoorGroupSchedule.GetMaxRowVersion()

            'Repopulate the list of items
            DAL.DoorGroupSchedule.Populate(_parent.ID, keepChanges, modifiedTimezones)

            ' The loop runs after Populate, so it covers items that change events added during
            ' repopulation.
            For Each dgSched In Items
                dgSched.CheckForChanges(rowVersion)
                dgSched.IsRefreshing = False
            Next
            Catch
                For Each dgSched In Items
                    dgSched.IsRefreshing = False
                Next
                Throw
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Errors are appended to the caller's list when one is given, so errors already in that list
    ''' also make the result False.
    ''' </summary>
    Public Function Validate(Optional validationErrors As List(Of ValvivioValidationError) = Nothing) As Boolean
        If validationErrors Is Nothing Then validationErrors = New List(Of ValvivioValidationError)
        For Each dgSchedule In Items
            dgSchedule.Validate(validationErrors)
        Next
        Return validationErrors.Count = 0
    End Function

    ''' <summary>
    ''' Only to be used by DoorGroup to remove all schedules
    ''' </summary>
    Friend Sub DeleteAllItems()
        ' Each item is marked deleted and queued so the next Save writes the deletions; ClearItems
        ' bypasses Remove and its NA/Always guard.
        For Each item As DoorGroupSchedule In Items
            item.Delete()
            _removedItems.Add(item)
        Next
        MyBase.ClearItems()
    End Sub
#End Region

#Region "Event Handling"

    Private Sub AutoRefresh(ByVal sender As Object, ByVal e As ElapsedEventArgs)
        ' Keeps local edits while refreshing, and rereads the interval afterwards so a changed
        ' setting applies from the next tick.
        Refresh(True)
        RefreshTimer.Interval = ApplicationSettings.RefreshTime
    End Sub

    Private Sub DoorGroupScheduleAdded(row As DataRow, keepChanges As Boolean)
        Dim dgID As Guid = row.Field(Of Guid)("DoorGroup_ID")
        ' Rows that belong to other door groups are ignored.
        If dgID = _parent.ID Then
            Dim tzID As Guid = row.Field(Of Guid)("TimeZone_ID")

            ' An existing schedule for this time zone, for example one made by Create, keeps its
            ' object; it leaves _addedItems so RejectChanges won't remove it, and it takes the
            ' incoming row.
            Dim dgs As DoorGroupSchedule = Items.FirstOrDefault(Function(i) i.TimeZone.ID = tzID)
            If dgs Is Nothing Then
                dgs = New DoorGroupSchedule(row, _parent)
                AddHandler dgs.PropertyChanged, AddressOf DoorGroupSchedulePropertyChanged
                MyBase.Add(dgs)
            Else
                'Remove the item from the added items.
                If _addedItems.FirstOrDefault(Function(i) i.Equals(dgs)) IsNot Nothing Then
                    _addedItems.Remove(dgs)
                End If
                'If the previous version of the row is different don't just accept all the changes as they'll be lost.
                dgs.ReplaceRow(row, keepChanges)
            End If
        End If
    End Sub

    Private Sub DoorGroupScheduleRemoved(row As DataRow)
        'Only detached rows need to be taken into consideration
        If row.RowState() <> DataRowState.Detached Then
            ' A deleted row exposes only its Original version, so DoorGroup_ID is read from
            ' Original in that state.
            If row.Field(Of Guid)("DoorGroup_ID", If(row.RowState = DataRowState.Deleted, DataRowVersion.Original, DataRowVersion.Current)) = _parent.ID Then
                'Try to find the schedule in the current items
                Dim jt As DoorGroupSchedule = Items.FirstOrDefault(Function(i) i.TimeZone.ID = row("TimeZone_ID", DataRowVersion.Original))
                If jt IsNot Nothing Then
                    RemoveHandler jt.PropertyChanged, AddressOf DoorGroupSchedulePropertyChanged
                    Dim index As Integer = Items.ToList.FindIndex(Function(i) i.TimeZone.ID = row("TimeZone_ID", DataRowVersion.Original))
                    If index >= 0 Then
                        MyBase.RemoveAt(index)
                    End If
                Else
                    'Try to find the schedule in the removed items
                    jt = _removedItems.FirstOrDefault(Function(i) i.TimeZone.ID = row("TimeZone_ID", DataRowVersion.Original))
                    If jt IsNot Nothing Then
                        RemoveHandler jt.PropertyChanged, AddressOf DoorGroupSchedulePropertyChanged
                        _removedItems.Remove(jt)
                    End If
                End If
            End If
        End If
    End Sub

    Private Sub DoorScheduleChanged(e As DataRowChangeEventArgs, keepChanges As Boolean)
        ' Only attached, undeleted rows of this door group are dispatched, and actions other than
        ' Add and Delete are ignored.
        If e.Row.RowState <> DataRowState.Detached AndAlso e.Row.RowState <> DataRowState.Deleted AndAlso e.Row.Field(Of Guid)("DoorGroup_ID") = _parent.ID Then
            Select Case e.Action
                Case DataRowAction.Add
                    DoorGroupScheduleAdded(e.Row, keepChanges)
                Case DataRowAction.Delete
                    DoorGroupScheduleRemoved(e.Row)
            End Select
        End If
    End Sub

    Private Sub DoorGroupSchedulePropertyChanged(ByVal sender As Object, ByVal e As PropertyChangedEventArgs)
        ' Refresh timestamps alone neither mark the list modified nor raise ItemChanged.
        If Not e.PropertyName = "LastRefreshed" Then
            _wasModified = True
            RaiseEvent ItemChanged(sender)
        End If
    End Sub

#End Region

#Region "Validation"

    ''' <summary>
    ''' For example, an existing Monday 08:00–12:00 against a new Monday 11:00–13:00 gives 08&lt;13
    ''' and 11&lt;12, so they overlap; 12:00–13:00 gives 12&lt;12 False, so touching periods do not
    ''' overlap. An empty TZ returns False, and Always items are skipped.
    ''' </summary>
    Public Function IsOverLapping(ByVal TZ As TimeZone, ByRef ErrorString As String) As Boolean
        'Don't check the time zone if it is empty
        If TZ.TimeZoneTimePeriods Is Nothing OrElse TZ.TimeZoneTimePeriods.Count <= 0 Then Return False

        Dim OverLaps As Boolean = False
        Dim workingPeriod As TimePeriod = Nothing

        For Each DTZ In (
            From x In Items
            Where Not x.TimeZone.Equals(TimeZone.Always) AndAlso x.TimeZone.TimeZoneTimePeriods IsNot Nothing AndAlso x.TimeZone.TimeZoneTimePeriods.Count > 0
            Select x
            )
            For Each TP In DTZ.TimeZone.TimeZoneTimePeriods
                workingPeriod = TP
                ' Only the first period of TZ on the same day is compared against each existing
                ' period.
                Dim OverlappingPeriod As TimePeriod = (From x In TZ.TimeZoneTimePeriods Where x.Day = workingPeriod.Day).FirstOrDefault
                If OverlappingPeriod IsNot Nothing Then
                    'If the start time is before the other end time and the end is after the other start time, it overlaps somehow with the other period
                    If TP.StartTime < OverlappingPeriod.EndTime AndAlso OverlappingPeriod.StartTime < TP.EndTime Then
                        ErrorString &= Environment.NewLine & $"{DTZ.TimeZone.Name}"
                        OverLaps = True
                        'Continue with the next schedule, in case there are other problems
                        Exit For
                    End If
                End If
            Next
        Next
        Return OverLaps
    End Function


#End Region

End Class
