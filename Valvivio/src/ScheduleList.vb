' Holds the schedules of one time zone as an observable list and tracks local edits to them until
' they are written through the DAL. The constructor loads the rows and snapshots them in
' _originalSchedules. The collection overrides and the Add/Remove time period methods record
' removals in _deletedSchedules and set _wasModified. Save turns that state into DataRows in one
' transaction, and AcceptChanges must follow a successful save so the rows are committed and the
' snapshot is retaken. Refresh reloads from the database and replaces the contents when row
' versions or counts differ, and DAL events from other sources are merged in between.
Imports System.Data.Common
Imports GenericToolBox

Public Class ScheduleList
    Inherits HelperClasses.MTObservableCollection(Of Schedule)

    Friend Event SchedulesChangedDuringRefresh()

    Private _isDeleted As Boolean = False
    ''' <summary>
    ''' Time zone that owns these schedules; its ID filters DAL events, and it is passed to every
    ''' new Schedule and to each reload.
    ''' </summary>
    Private _parent As TimeZone
    ''' <summary>
    ''' DataRows collected by Save from Delete, MarkAsDeleted and PreSave; they are only emptied by
    ''' AcceptChanges or ReplaceSchedules, so repeated saves without AcceptChanges keep adding to
    ''' them.
    ''' </summary>
    Private _rowsToSave As New List(Of DataRow)
    ''' <summary>
    ''' Schedules as of the last load, accept or replace, in list order; ConsolidateSchedules pairs
    ''' them with Items by position, and RejectChanges restores from them.
    ''' </summary>
    Private _originalSchedules As New List(Of Schedule)
    ''' <summary>
    ''' Schedules removed from the list since the last accept, which Save deletes or marks as
    ''' deleted.
    ''' </summary>
    Private _deletedSchedules As New List(Of Schedule)
    Private _wasModified As Boolean = False

    Private Const _maxNumberOfSchedules As Integer = 253

    Protected Friend Sub New(ByVal timeZone As TimeZone)
        ' The DAL handlers are static events, so this list hears additions and deletions for every
        ' time zone and filters them by _parent.ID.
        MyBase.new(DAL.Schedule.GetSchedules(timeZone, False, Nothing))
        _parent = timeZone
        For Each existingSchedule In Items
            _originalSchedules.Add(existingSchedule)
        Next
        AddHandler DAL.Schedule.ScheduleAdded, AddressOf ScheduleAdded
        AddHandler DAL.Schedule.ScheduleDeleted, AddressOf ScheduleDeleted
    End Sub

    Protected Overrides Sub InsertItem(ByVal index As Integer, ByVal item As Schedule)
        ' Putting a removed schedule back cancels its pending deletion, so Save will not delete a
        ' schedule that is still in the list.
        If _deletedSchedules.Contains(item) Then
            _deletedSchedules.Remove(item)
        End If
        _wasModified = True
        MyBase.InsertItem(index, item)
    End Sub

    Protected Overrides Sub RemoveItem(ByVal index As Integer)
        Dim item As Schedule = Items(index)
        _deletedSchedules.Add(item)
        _wasModified = True
        MyBase.RemoveItem(index)
    End Sub

    Protected Overrides Sub ClearItems()
        For Each item In Items
            _deletedSchedules.Add(item)
        Next
        _wasModified = True
        MyBase.ClearItems()
    End Sub

    ''' <summary>
    ''' Items.Clear works on the inner list, so the ClearItems override does not run and each
    ''' schedule is added to _deletedSchedules only once, by the loop above.
    ''' </summary>
    Protected Friend Sub Delete()
        _isDeleted = True
        For Each existingSchedule In Items
            _deletedSchedules.Add(existingSchedule)
        Next
        Items.Clear()
    End Sub

    Friend Sub Save(ByVal transaction As DbTransaction)
        ' Nothing is written unless a change was recorded. Consolidation runs first so that a
        ' removed original replaced by a new schedule at the same position becomes an update
        ' rather than a delete plus an insert.
        If _wasModified Then
            ConsolidateSchedules()
            For Each deleted As Schedule In _deletedSchedules
                If Not _isDeleted Then
                    deleted.Delete(_rowsToSave)
                Else
                    deleted.MarkAsDeleted(_rowsToSave)
                End If
            Next

            For Each current As Schedule In Items
                current.PreSave(_rowsToSave)
            Next

            ' When the whole list is deleted, the rows are still collected into _rowsToSave but
            ' not saved from here.
            If Not _isDeleted Then
                DAL.Schedule.Save(_rowsToSave.ToArray, transaction)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Pairs Items with _originalSchedules by position, stopping at the shorter list. Example:
    ''' originals [A, B], B removed and new C added gives Items [A, C] and deleted [B]. At index 1,
    ''' B is deleted and C.IsNew, so B takes C's values, C is swapped out for B, and B leaves the
    ''' deleted list. The MyBase calls skip the overrides, so C is not recorded as deleted. The
    ''' count stays the same, so maxIndex remains valid.
    ''' </summary>
    Private Sub ConsolidateSchedules()
        Dim maxIndex As Integer = Items.Count - 1
        For index As Integer = 0 To maxIndex
            If index >= _originalSchedules.Count Then
                Exit For
            End If
            Dim currentSchedule As Schedule = Items(index)
            Dim originalSchedule As Schedule = _originalSchedules(index)
            If _deletedSchedules.Contains(originalSchedule) And currentSchedule.IsNew Then
                originalSchedule.CopyFrom(currentSchedule)
                MyBase.RemoveItem(index)
                _deletedSchedules.Remove(originalSchedule)
                MyBase.InsertItem(index, originalSchedule)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Call only after the rows from Save were written. This commits the rows and makes the current
    ''' contents the new baseline.
    ''' </summary>
    Friend Sub AcceptChanges()
        DAL.Schedule.AcceptChanges(_rowsToSave.ToArray)
        _rowsToSave.Clear()
        _deletedSchedules.Clear()
        _originalSchedules.Clear()
        For Each existingSchedule In Items
            _originalSchedules.Add(existingSchedule)
        Next
        _wasModified = False
    End Sub

    Public Sub RejectChanges()
        ' Items.Clear bypasses ClearItems, so the current schedules are not recorded as deleted.
        ' Re-adding each original through Add runs InsertItem, which takes it back off the deleted
        ' list. _wasModified is reset afterwards because InsertItem sets it.
        Items.Clear()
        For Each originalSchedule In _originalSchedules
            Add(originalSchedule)
            originalSchedule.RejectChanges() 'causes the schedule to be found when the row is reset.
        Next
        _wasModified = False
    End Sub

    ''' <summary>
    ''' With keepChanges and pending edits, the reload still runs but the list is left as it is.
    ''' Otherwise the list is replaced when the largest RowVersion or the count differs. Example:
    ''' originals with versions 5 and 7 give 7; a reload giving 5 and 9 gives 9, so the list is
    ''' replaced. The parent is flagged as refreshing for the whole call.
    ''' </summary>
    Public Sub Refresh(Optional ByVal keepChanges As Boolean = False)
        _parent.IsRefreshing = True
        Dim originalListMaxRowVersion = FindOriginalMaxRowVersion(_originalSchedules)
        Dim newSchedulesList As List(Of Schedule)
        ' With edits pending, the IDs of the original schedules are passed to the DAL along with
        ' keepChanges.
        If _wasModified Then
            Dim list As New List(Of Guid)(From x In _originalSchedules Select x.ID)
            newSchedulesList = New List(Of Schedule)(DAL.Schedule.GetSchedules(_parent, keepChanges, list))
        Else
            newSchedulesList = New List(Of Schedule)(DAL.Schedule.GetSchedules(_parent, keepChanges, Nothing))
        End If
        Dim newListMaxRowVersion = FindOriginalMaxRowVersion(newSchedulesList)
        If ((Not keepChanges) Or (Not _wasModified)) AndAlso ((originalListMaxRowVersion <> newListMaxRowVersion) Or (Items.Count <> newSchedulesList.Count)) Then
            ReplaceSchedules(newSchedulesList)
        End If
        _parent.IsRefreshing = False
    End Sub

    ''' <summary>
    ''' Rebuilds the list from freshly loaded schedules through the MyBase methods, so nothing is
    ''' recorded as deleted. All tracking is reset and the new schedules become the baseline before
    ''' listeners are notified.
    ''' </summary>
    Private Sub ReplaceSchedules(ByVal newSchedules As IEnumerable(Of Schedule))
        MyBase.ClearItems()
        _originalSchedules.Clear()
        _deletedSchedules.Clear()
        _rowsToSave.Clear()
        _wasModified = False
        For index = 0 To newSchedules.Count - 1
            Dim newSchedule = newSchedules(index)
            MyBase.InsertItem(index, newSchedule)
            _originalSchedules.Add(newSchedule)
        Next
        RaiseEvent SchedulesChangedDuringRefresh()
    End Sub

    ''' <summary>
    ''' Uses the same row version and count comparison as Refresh, always against a plain reload,
    ''' but only reports the result.
    ''' </summary>
    Private Function CheckForDatabaseChanges() As Boolean
        Dim originalListMaxRowVersion = FindOriginalMaxRowVersion(_originalSchedules)
        Dim schedulesList As New List(Of Schedule)(DAL.Schedule.GetSchedules(_parent, False, Nothing))
        Dim newlistmaxrowversion = FindOriginalMaxRowVersion(schedulesList)
        Return (originalListMaxRowVersion <> newlistmaxrowversion) Or (Items.Count <> schedulesList.Count)
    End Function

    ''' <summary>
    ''' The copy keeps only days, hours, minutes and seconds of each time, so sub-second parts are
    ''' dropped and the caller's instance is never stored.
    ''' </summary>
    Friend Sub AddTimePeriodToSchedule(ByVal timePeriodToAdd As TimePeriod)
        Dim cloned = New TimePeriod(timePeriodToAdd.Day, New TimeSpan(timePeriodToAdd.StartTime.Days, timePeriodToAdd.StartTime.Hours, timePeriodToAdd.StartTime.Minutes, timePeriodToAdd.StartTime.Seconds), _
                                    New TimeSpan(timePeriodToAdd.EndTime.Days, timePeriodToAdd.EndTime.Hours, timePeriodToAdd.EndTime.Minutes, timePeriodToAdd.EndTime.Seconds), _
                                    timePeriodToAdd.EndDay)
        If (cloned IsNot Nothing) Then
            ' For a single-day period, it fills the first schedule whose period for that day is
            ' zero. If none has one, a new schedule is built and added through Add, which counts
            ' as a modification. If building it throws, the period is silently not added.
            If (cloned.Day = cloned.EndDay) Then
                Dim added As Boolean = False
                For Each existingSchedule In Items
                    Dim day = cloned.Day
                    Dim foundPeriod As TimePeriod = existingSchedule.TimePeriods.ToList.Find(Function(tp) tp.Day = day)
                    If ((foundPeriod IsNot Nothing) AndAlso TimePeriod.IsZero(foundPeriod)) Then
                        existingSchedule.TimePeriods(existingSchedule.TimePeriods.ToList.FindIndex(Function(tp) tp.Day = day)) = cloned
                        added = True
                        Exit For
                    End If
                Next
                If (Not added) Then
                    Try
                        Dim newSchedule As Schedule = New Schedule(_parent)
                        If (newSchedule.TimePeriods.ToList.Find(Function(tp) tp.Day = cloned.Day) IsNot Nothing) Then
                            newSchedule.TimePeriods(newSchedule.TimePeriods.ToList.FindIndex(Function(tp) tp.Day = cloned.Day)) = cloned
                        End If
                        Add(newSchedule)
                        added = True
                    Catch ex As Exception
                        added = False
                    End Try
                End If
            Else
                ' A multi-day period needs at least one schedule to clear and fill.
                If Items.Count < 1 Then
                    add(new Schedule(_parent))
                End If
                Dim added As Boolean = False
                Dim startDay As DayOfWeek = cloned.Day
                Dim endDay As DayOfWeek = cloned.EndDay
                For Each existingSchedule In Items
                    ' TimePeriods is indexed by DayOfWeek value (Sunday = 0). If EndDay is before
                    ' Day in the week, this loop runs zero times. Example: Monday (1) to Wednesday
                    ' (3) visits 1, 2 and 3 in every schedule.
                    For index As DayOfWeek = startDay To endDay
                        ' Days strictly between start and end are always cleared. The start day is
                        ' cleared only if its existing end reaches the new start, and the end day
                        ' only if its existing start is at or before the new end, so overlapping
                        ' periods are dropped in every schedule.
                        If ((Not index = startDay) And (Not index = endDay)) OrElse _
                        (index = startDay And existingSchedule.TimePeriods(index).EndTime >= cloned.StartTime) OrElse _
                        (index = endDay And existingSchedule.TimePeriods(index).StartTime <= cloned.EndTime) Then
                            existingSchedule.TimePeriods(index) = New TimePeriod(index)
                        End If
                    Next
                    ' The span is stored as two pieces in the first schedule whose start and end
                    ' days are both zero: start day from the new start time to that day's midnight
                    ' value, and end day from its midnight value to the new end time.
                    If ((Not added) AndAlso TimePeriod.IsZero(existingSchedule.TimePeriods(startDay)) AndAlso TimePeriod.IsZero(existingSchedule.TimePeriods(endDay))) Then
                        existingSchedule.TimePeriods(startDay) = New TimePeriod(startDay, cloned.StartTime, New TimeSpan(startDay, 00, 00, 00))
                        existingSchedule.TimePeriods(endDay) = New TimePeriod(endDay, New TimeSpan(endDay, 00, 00, 00), cloned.EndTime)
                        added = True
                    End If
                Next
                ' Items.Add goes to the inner list, so InsertItem does not run; _wasModified is
                ' set directly afterwards.
                If (Not added) Then
                    Dim newSchedule = New Schedule(_parent)
                    newSchedule.TimePeriods(startDay) = New TimePeriod(startDay, cloned.StartTime, New TimeSpan(startDay, 00, 00, 00))
                    newSchedule.TimePeriods(endDay) = New TimePeriod(endDay, New TimeSpan(endDay, 00, 00, 00), cloned.EndTime)
                    Items.Add(newSchedule)
                End If
            End If
            _wasModified = True
        End If
    End Sub

    ''' <summary>
    ''' Returns True only when a matching period was found. _wasModified is set for any non-null
    ''' argument, even when nothing matched. A schedule left without periods is removed through
    ''' Remove, so Save will delete it.
    ''' </summary>
    Friend Function RemoveTimePeriodFromSchedule(ByVal oldTimePeriod As TimePeriod) As Boolean
        Dim timePeriodRemoved As Boolean = False
        Dim scheduleToRemove As Schedule = Nothing
        If (oldTimePeriod IsNot Nothing) Then
            If (oldTimePeriod.Day = oldTimePeriod.EndDay) Then
                Dim day = oldTimePeriod.Day
                For Each existingSchedule In Items
                    Dim tp As TimePeriod = existingSchedule.TimePeriods.ToList.Find(Function(tpe) tpe.Day = day)
                    If (tp IsNot Nothing) Then
                        If (tp.StartTime = oldTimePeriod.StartTime And tp.EndTime = oldTimePeriod.EndTime) Then
                            ' Setting start and end to the same midnight value turns the period
                            ' into an empty one for that day.
                            tp.StartTime = New TimeSpan(day, 00, 00, 00)
                            tp.EndTime = New TimeSpan(day, 00, 00, 00)
                            If (Not Schedule.ContainsATimePeriod(existingSchedule)) Then
                                scheduleToRemove = existingSchedule
                            End If
                            timePeriodRemoved = True
                            Exit For
                        End If
                    End If
                Next
            Else
                Dim startDay = oldTimePeriod.Day
                Dim endDay = oldTimePeriod.EndDay
                For Each existingSchedule In Items
                    Dim tp As TimePeriod = existingSchedule.TimePeriods.ToList.Find(Function(tpe) tpe.Day = startDay)
                    Dim tp2 As TimePeriod = existingSchedule.TimePeriods.ToList.Find(Function(tpe) tpe.Day = endDay)
                    ' A multi-day period matches on the start day's start time and the end day's
                    ' end time. Only those two ends are reset, since the pieces written by
                    ' AddTimePeriodToSchedule already end or start at the day's midnight value.
                    If (tp IsNot Nothing AndAlso tp2 IsNot Nothing) AndAlso (tp.StartTime = oldTimePeriod.StartTime AndAlso tp2.EndTime = oldTimePeriod.EndTime) Then
                        tp.StartTime = New TimeSpan(startDay, 00, 00, 00)
                        tp2.EndTime = New TimeSpan(endDay, 00, 00, 00)
                        If (Not Schedule.ContainsATimePeriod(existingSchedule)) Then
                            scheduleToRemove = existingSchedule
                        End If
                        timePeriodRemoved = True
                        Exit For
                    End If
                Next
            End If
            If (scheduleToRemove IsNot Nothing) Then
                Remove(scheduleToRemove)
            End If
            _wasModified = True
        End If
        Return timePeriodRemoved
    End Function

    ''' <summary>
    ''' Holiday periods are stored in HolidayTimePeriods at the index given by the period's Day.
    ''' </summary>
    Friend Sub AddHolidayTimePeriodToSchedule(ByVal timePeriodToAdd As TimePeriod)
        Dim cloned = New TimePeriod(timePeriodToAdd.Day, New TimeSpan(timePeriodToAdd.StartTime.Days, timePeriodToAdd.StartTime.Hours, timePeriodToAdd.StartTime.Minutes, timePeriodToAdd.StartTime.Seconds),
                                    New TimeSpan(timePeriodToAdd.EndTime.Days, timePeriodToAdd.EndTime.Hours, timePeriodToAdd.EndTime.Minutes, timePeriodToAdd.EndTime.Seconds))
        If (cloned IsNot Nothing) Then
            Dim added As Boolean = False
            For Each existingSchedule In Items
                'This method is also used to change the date of an existing holiday. Looking for the existing time period enables us to avoid creating a new holiday.
                Dim tp As New TimePeriod(timePeriodToAdd.Day)
                ' The search is for a holiday slot equal to an empty TimePeriod built from the
                ' same Day. The first schedule with one gets the copy in place of that slot.
                Dim foundIndex As Integer = existingSchedule.HolidayTimePeriods.ToList.FindIndex(Function(tPeriod) tPeriod.Equals(tp))
                If foundIndex >= 0 Then
                    existingSchedule.HolidayTimePeriods(foundIndex) = cloned
                    added = True
                    Exit For
                End If
            Next
            If (Not added) Then
                Try
                    Dim newSchedule As Schedule = New Schedule(_parent)
                    newSchedule.HolidayTimePeriods(timePeriodToAdd.Day) = cloned
                    ' Added to the inner list directly, so InsertItem does not run for this
                    ' schedule.
                    Items.Add(newSchedule)
                    added = True
                Catch ex As Exception
                    added = False
                End Try
            End If
            _wasModified = True
        End If
    End Sub

    ''' <summary>
    ''' Only schedules flagged IsDefaultOffSchedule are used. The first one whose period for the day
    ''' ends at midnight gets the new period in that day's slot. Otherwise a new default-off
    ''' schedule is created for it.
    ''' </summary>
    Friend Sub AddDefaultOffTimePeriodToSchedule(ByVal timePeriodToAdd As TimePeriod)
        Dim cloned = New TimePeriod(timePeriodToAdd.Day, New TimeSpan(timePeriodToAdd.StartTime.Days, timePeriodToAdd.StartTime.Hours, timePeriodToAdd.StartTime.Minutes, timePeriodToAdd.StartTime.Seconds),
                                    New TimeSpan(timePeriodToAdd.EndTime.Days, timePeriodToAdd.EndTime.Hours, timePeriodToAdd.EndTime.Minutes, timePeriodToAdd.EndTime.Seconds))
        If (cloned IsNot Nothing) Then
            Dim added As Boolean = False

            For Each existingSchedule In Items
                If existingSchedule.IsDefaultOffSchedule Then
                    Dim tp As TimePeriod = (From x In existingSchedule.TimePeriods Where x.Day = timePeriodToAdd.Day).FirstOrDefault
                    If tp IsNot Nothing Then
                        'ignore any time periods with a midnight end times - these are 'ON' times
                        If tp.EndTime.Hours = 0 AndAlso tp.EndTime.Minutes = 0 AndAlso tp.EndTime.Seconds = 0 Then
                            existingSchedule.TimePeriods(timePeriodToAdd.Day) = cloned
                            added = True
                            Exit For
                        End If
                    End If
                End If
            Next

            If (Not added) Then
                Try
                    Dim newSchedule As Schedule = New Schedule(_parent)
                    newSchedule.IsDefaultOffSchedule = True
                    newSchedule.TimePeriods(timePeriodToAdd.Day) = cloned
                    Items.Add(newSchedule)
                    added = True
                Catch ex As Exception
                    added = False
                End Try
            End If
            _wasModified = True
        End If
    End Sub

    ''' <summary>
    ''' Works like AddDefaultOffTimePeriodToSchedule, but the slot is chosen by holidayNumber in
    ''' HolidayTimePeriods instead of by day.
    ''' </summary>
    Friend Sub AddHolidayDefaultOffTimePeriodToSchedule(ByVal holidayNumber As Integer, ByVal timePeriodToAdd As TimePeriod)
        Dim cloned = New TimePeriod(timePeriodToAdd.Day, New TimeSpan(timePeriodToAdd.StartTime.Days, timePeriodToAdd.StartTime.Hours, timePeriodToAdd.StartTime.Minutes, timePeriodToAdd.StartTime.Seconds),
                                    New TimeSpan(timePeriodToAdd.EndTime.Days, timePeriodToAdd.EndTime.Hours, timePeriodToAdd.EndTime.Minutes, timePeriodToAdd.EndTime.Seconds))
        If (cloned IsNot Nothing) Then
            Dim added As Boolean = False
            For Each existingSchedule In Items
                If existingSchedule.IsDefaultOffSchedule Then
                    ' Indexing HolidayTimePeriods with holidayNumber assumes it is within that
                    ' collection's range.
                    Dim tp As TimePeriod = existingSchedule.HolidayTimePeriods(holidayNumber)
                    If tp IsNot Nothing Then
                        'ignore any time periods with a midnight end times - these are 'ON' times
                        If tp.EndTime.Hours = 0 AndAlso tp.EndTime.Minutes = 0 AndAlso tp.EndTime.Seconds = 0 Then
                            existingSchedule.HolidayTimePeriods(holidayNumber) = cloned
                            added = True
                            Exit For
                        End If
                    End If
                End If
            Next

            If (Not added) Then
                Try
                    Dim newSchedule As Schedule = New Schedule(_parent)
                    newSchedule.IsDefaultOffSchedule = True
                    newSchedule.HolidayTimePeriods(holidayNumber) = cloned
                    Items.Add(newSchedule)
                    added = True
                Catch ex As Exception
                    added = False
                End Try
            End If
            _wasModified = True
        End If
    End Sub

    ''' <summary>
    ''' Looks for a holiday period equal to oldTimePeriod. The first match is reset to an empty
    ''' Sunday period, and its schedule is removed if that leaves it without periods. Returns
    ''' whether a match was found.
    ''' </summary>
    Friend Function RemoveHolidayTimePeriodFromSchedule(ByVal oldTimePeriod As TimePeriod) As Boolean
        Dim timePeriodRemoved As Boolean = False
        Dim scheduleToRemove As Schedule = Nothing
        If (oldTimePeriod IsNot Nothing) Then
            For Each existingSchedule In Items
                Dim temp = existingSchedule.HolidayTimePeriods.ToList.FindIndex(Function(tPeriod) tPeriod.Equals(oldTimePeriod))

                If temp >= 0 Then
                    existingSchedule.HolidayTimePeriods(temp) = New TimePeriod(DayOfWeek.Sunday)

                    If Not Schedule.ContainsATimePeriod(existingSchedule) Then
                        scheduleToRemove = existingSchedule
                    End If

                    timePeriodRemoved = True
                    Exit For
                End If
            Next
            If (scheduleToRemove IsNot Nothing) Then
                Remove(scheduleToRemove)
            End If
            _wasModified = True
        End If
        Return timePeriodRemoved
    End Function

    ''' <summary>
    ''' Returns -1 for an empty list, so an empty list and a non-empty one never compare equal on
    ''' version alone.
    ''' </summary>
    Private Function FindOriginalMaxRowVersion(ByVal list As IEnumerable(Of Schedule)) As Long
        Dim maxRowVersion As Long = -1
        If (list.Count > 0) Then
            maxRowVersion = list.Max(Function(x) x.RowVersion)
        End If
        Return maxRowVersion
    End Function

    ''' <summary>
    ''' Rows for other time zones are ignored. Without local edits, the new schedule's periods are
    ''' merged into existing schedules and the schedule itself is also added. The flag is then
    ''' cleared, because those calls set it although nothing was edited locally. With local edits
    ''' pending, the schedule goes to _deletedSchedules, so the next Save passes it to Delete or
    ''' MarkAsDeleted.
    ''' </summary>
    Private Sub ScheduleAdded(ByVal row As DataRow)
        If Object.Equals(row("TimeZone_ID"), _parent.ID) Then
            Dim addedSchedule As New Schedule(row, _parent)
            ' The schedule counts as original, so ConsolidateSchedules and RejectChanges take it
            ' into account.
            _originalSchedules.Add(addedSchedule)
            If (Not _wasModified) Then
                For Each timePeriod In addedSchedule.GetTimeZoneTimePeriods()
                    AddTimePeriodToSchedule(timePeriod)
                Next
                For Each holidayTimePeriod In addedSchedule.GetTimeZoneHolidayTimePeriods()
                    AddHolidayTimePeriodToSchedule(holidayTimePeriod)
                Next
                Add(addedSchedule)
                _wasModified = False 'We want to keep track of intercepted changes, so only set this flag to false here.
            Else
                _deletedSchedules.Add(addedSchedule)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Removing through Remove still records the schedule in _deletedSchedules, but the earlier
    ''' _wasModified value is restored. A delete made elsewhere therefore does not by itself cause
    ''' the next Save to write rows.
    ''' </summary>
    Private Sub ScheduleDeleted(ByVal id As Guid, ByVal tzID As Guid)
        If Object.Equals(tzID, _parent.ID) Then
            Dim wasModified As Boolean = _wasModified
            Dim deletedSchedule = Me.FirstOrDefault(Function(x) Object.Equals(x.ID, id))
            If (deletedSchedule IsNot Nothing) Then
                Remove(deletedSchedule)
                _wasModified = wasModified
            End If
        End If
    End Sub

End Class
