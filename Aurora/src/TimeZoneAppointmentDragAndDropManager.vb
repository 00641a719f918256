' Customizes schedule-view drag-and-drop so that moving or resizing appointments edits the time
' periods stored in their time zone object, not just the items on screen. Resize turns the first
' destination slot into a pair of day-of-week TimeSpans and checks overlap and schedule-type
' rules. It then either updates the appointment's period in place or swaps it in the time zone's
' regular or holiday list. Drop removes every dragged period first, builds one new period per
' destination slot and asks once about overlaps. It then adds the new periods or puts the old ones
' back.
Imports System.Windows
Imports System.ComponentModel.DataAnnotations
Imports Telerik.Windows.Controls

Class TimeZoneAppointmentDragAndDropManager
    Inherits ScheduleViewDragDropBehavior

    Public Sub New()
        MyBase.New()
    End Sub

    ''' <summary>
    ''' Only the first destination slot is read, so a resize is reduced to that slot's start and
    ''' end.
    ''' </summary>
    Public Overrides Sub Resize(state As DragDropState)
        Try
            Dim apt As TimeZoneAppointment = Nothing
            ' Any other type leaves apt as Nothing, and the resize changes nothing.
            If TypeOf state.Appointment Is Telerik.Windows.Controls.ScheduleView.Occurrence Then
                ' An occurrence is mapped back to its underlying appointment, so the period edited
                ' is the one that appointment holds.
                apt = CType(CType(state.Appointment, Telerik.Windows.Controls.ScheduleView.Occurrence).Appointment, TimeZoneAppointment)
            ElseIf TypeOf state.Appointment Is TimeZoneAppointment Then
                apt = CType(state.Appointment, TimeZoneAppointment)
            End If
            If apt IsNot Nothing Then
                Dim oldTimePeriod As TimePeriod = Nothing, updatedTimePeriod As TimePeriod = Nothing, replaceTimePeriod As Boolean = False
                Dim tz As TimeZone = apt.ValvivioTimeZone
                ' A holiday appointment passes its start day-of-week as the day index to the
                ' overlap check, and -1 is the value this class uses for non-holiday checks.
                Dim holidayDay As Integer = If(apt.IsHolidayTimeZoneAppointment, CType(apt.StartDay.DayOfWeek, Integer), -1)

                ' The day of week becomes the TimeSpan's day count and seconds are dropped, so a
                ' slot starting Wednesday 09:30 gives TimeSpan(3, 9, 30, 0). Sunday maps to day 0
                ' and Saturday to day 6.
                Dim updatedStartTime As New TimeSpan(CType(state.DestinationSlots(0).Start.DayOfWeek, Integer), state.DestinationSlots(0).Start.Hour, state.DestinationSlots(0).Start.Minute, 0)
                Dim updatedEndTime As New TimeSpan(CType(state.DestinationSlots(0).End.DayOfWeek, Integer), state.DestinationSlots(0).End.Hour, state.DestinationSlots(0).End.Minute, 0)
                Dim replacingListOfPeriods As New List(Of TimePeriod)

                Dim replacingTimePeriod As New TimePeriod(CType(updatedStartTime.Days, DayOfWeek), updatedStartTime, updatedEndTime, CType(updatedEndTime.Days, DayOfWeek))
                replacingListOfPeriods.Add(replacingTimePeriod)
                Dim overlapCount As Integer
                ' The appointment's own period is still registered in tz at this point, because
                ' Resize does not remove it first the way Drop does. A single overlap can
                ' therefore be itself, so the prompt below needs a count above one.
                If holidayDay < 0 Then
                    overlapCount = tz.CheckTimePeriodOverlap(replacingTimePeriod, -1)
                Else
                    overlapCount = tz.CheckTimePeriodOverlap(replacingTimePeriod, holidayDay)
                End If

                ' EPlex schedules reject a period whose start and end fall on different days, and
                ' the method exits before changing anything. For example, Friday 22:00 to Saturday
                ' 02:00 gives days 5 and 6 and is refused.
                If tz.Type = Valvivio.Enums.ScheduleTypes.EPlex AndAlso (Not updatedStartTime.Days = updatedEndTime.Days) Then
                    MessageBox.Show(Utils.GetDataValidationResource("EPlexScheduleTPCannotCross"), CStr(ResourceTools.LocalizationExtension.GetResource("Schedule", Nothing)), MessageBoxButton.OK, MessageBoxImage.Error)
                    Exit Sub
                ElseIf overlapCount > 1 Then
                    ' Answering No leaves both the time zone and the appointment untouched.
                    If MessageBox.Show(CStr(ResourceTools.LocalizationExtension.GetResource("TimeZoneDraggingOverlap", Nothing)), CStr(ResourceTools.LocalizationExtension.GetResource("OverlapDetected", Nothing)), MessageBoxButton.YesNo, MessageBoxImage.Question) = MessageBoxResult.No Then
                        Exit Sub
                    End If
                End If

                If Not apt.IsHolidayTimeZoneAppointment Then
                    Dim crossesOverSaturday As Boolean = apt.TimePeriod.CrossesOverSaturday
                    ' A period that does not wrap past Saturday is edited in place through
                    ' ResetTimePeriod, so tz keeps the same object. A wrapping period is replaced
                    ' in tz's list by a new object.
                    If Not crossesOverSaturday Then
                        apt.TimePeriod.ResetTimePeriod(New TimePeriod(CType(updatedStartTime.Days, DayOfWeek), updatedStartTime, updatedEndTime, CType(updatedEndTime.Days, DayOfWeek)))
                    Else
                        Dim newTimePeriod As New TimePeriod(CType(updatedStartTime.Days, DayOfWeek), updatedStartTime, updatedEndTime, CType(updatedEndTime.Days, DayOfWeek))
                        ' Find relies on TimePeriod.Equals to locate the stored instance that
                        ' matches the appointment's period before it is removed.
                        Dim oldPeriod As TimePeriod = tz.TimeZoneTimePeriods.Find(Function(x) x.Equals(apt.TimePeriod))
                        tz.RemoveTimePeriod(oldPeriod)
                        tz.AddTimePeriod(newTimePeriod)
                        apt.TimePeriod = newTimePeriod
                    End If
                Else
                    ' Holiday periods stay within their original day: if only the start moved off
                    ' that day it is pinned to 00:01, and if only the end moved off it is pinned
                    ' to 23:59. For example, with Day 2 and the end dragged to Wednesday 10:00,
                    ' the end becomes TimeSpan(2, 23, 59, 0). When both ends left the day, neither
                    ' branch applies and the dragged times are used.
                    If Not updatedStartTime.Days = apt.TimePeriod.Day Or Not updatedEndTime.Days = apt.TimePeriod.Day Then
                        If Not updatedStartTime.Days = apt.TimePeriod.Day And updatedEndTime.Days = apt.TimePeriod.Day Then
                            updatedStartTime = New TimeSpan(CType(apt.TimePeriod.Day, Integer), 0, 1, 0)
                        ElseIf Not updatedEndTime.Days = apt.TimePeriod.Day And updatedStartTime.Days = apt.TimePeriod.Day Then
                            updatedEndTime = New TimeSpan(CType(apt.TimePeriod.Day, Integer), 23, 59, 0)
                        End If
                    End If

                    ' This period is built without an end day, unlike the regular periods above.
                    Dim newTimePeriod As New TimePeriod(CType(updatedStartTime.Days, DayOfWeek), updatedStartTime, updatedEndTime)
                    Dim currentTimePeriod As TimePeriod = apt.TimePeriod
                    tz.RemoveHolidayTimePeriod(currentTimePeriod)
                    ' apt.TimePeriod still refers to the old period here, so the holiday day index
                    ' comes from it, and the reassignment on the next line has to follow this
                    ' call.
                    tz.AddHolidayTimePeriod(newTimePeriod, CType(apt.TimePeriod.Day, Integer))
                    apt.TimePeriod = newTimePeriod
                End If
            End If

        Catch ex As ValidationException
            ' Validation errors from the time zone calls show only their message, while any other
            ' exception shows full detail. Changes already applied to tz before the throw are not
            ' undone.
            MessageBox.Show(ex.Message, CStr(ResourceTools.LocalizationExtension.GetResource("Schedule", Nothing)), MessageBoxButton.OK, MessageBoxImage.Error)
        Catch ex As Exception
            MessageBox.Show(String.Format("{1}{0}{2}", Environment.NewLine, ex.ToString, ex.StackTrace), CStr(ResourceTools.LocalizationExtension.GetResource("Schedule", Nothing)), MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub

    'This code is in relation to Telerik Customer Issue#5184.
    Public Overrides Sub Drop(state As DragDropState)
        Try
            ' The dragged items are copied to a list so the indexes used below stay fixed while
            ' the time zone is edited.
            Dim draggedApts As List(Of Telerik.Windows.Controls.ScheduleView.IOccurrence) = state.DraggedAppointments.ToList

            Dim dropDateNumber As Integer = -1

            ' A destination list with a HolidayNumber of 0 or more makes the dropped periods
            ' holiday periods for that number. Otherwise dropDateNumber stays -1 and the periods
            ' are regular.
            Dim tzApptSource As TimeZoneAppointmentsList = CType(state.DestinationAppointmentsSource, TimeZoneAppointmentsList)
            If tzApptSource IsNot Nothing Then
                dropDateNumber = tzApptSource.HolidayNumber
            End If

            If state.DraggedAppointments.Count > 0 Then
                ' Every dragged appointment's periods are removed from and added to the time zone
                ' of the first dragged appointment.
                Dim tz As TimeZone = GetDraggedAppointment(draggedApts, 0).ValvivioTimeZone

                Dim oldTimePeriods As New List(Of TimePeriod)
                Dim oldTimePeriodsAreHoliday As Boolean = False
                ' Old periods are removed before the overlap check so the dragged periods cannot
                ' overlap themselves, which is why the check below triggers on any count above
                ' zero.
                For i As Integer = 0 To draggedApts.Count - 1
                    Dim apt As TimeZoneAppointment = GetDraggedAppointment(draggedApts, i)
                    oldTimePeriods.Add(apt.TimePeriod)
                    If Not apt.IsHolidayTimeZoneAppointment Then
                        'delete non-holidays time periods immediately. UI hasnt changed yet.
                        tz.RemoveTimePeriod(apt.TimePeriod)
                    Else
                        'delete holidays time periods immediately. UI hasnt changed yet.
                        oldTimePeriodsAreHoliday = True
                        tz.RemoveHolidayTimePeriod(apt.TimePeriod)
                    End If
                Next

                Dim returnBackTimePeriods As Boolean = False
                Dim overlapWarning As Boolean = False
                Dim updatedTimePeriods As New List(Of TimePeriod)
                ' One new period is built per destination slot, each converted the same way as in
                ' Resize.
                For i As Integer = 0 To state.DestinationSlots.Count - 1
                    Dim updatedStartTime As New TimeSpan(CInt(state.DestinationSlots(i).Start.DayOfWeek), state.DestinationSlots(i).Start.Hour, state.DestinationSlots(i).Start.Minute, 0)
                    Dim updatedEndTime As New TimeSpan(CInt(state.DestinationSlots(i).End.DayOfWeek), state.DestinationSlots(i).End.Hour, state.DestinationSlots(i).End.Minute, 0)

                    Dim updatedTimePeriod As New TimePeriod(CType(updatedStartTime.Days, DayOfWeek), updatedStartTime, updatedEndTime, CType(updatedEndTime.Days, DayOfWeek))
                    updatedTimePeriods.Add(updatedTimePeriod)

                    Dim overlapCount As Integer
                    If dropDateNumber < 0 Then
                        overlapCount = tz.CheckTimePeriodOverlap(updatedTimePeriod, -1)
                    Else
                        overlapCount = tz.CheckTimePeriodOverlap(updatedTimePeriod, dropDateNumber)
                    End If
                    ' The user is asked at most once, and after a Yes any later overlaps are
                    ' accepted without asking.
                    If Not overlapWarning AndAlso overlapCount > 0 Then
                        overlapWarning = True
                        If MessageBox.Show(CStr(ResourceTools.LocalizationExtension.GetResource("TimeZoneDraggingOverlap", Nothing)), CStr(ResourceTools.LocalizationExtension.GetResource("OverlapDetected", Nothing)), MessageBoxButton.YesNo, MessageBoxImage.Question) = MessageBoxResult.No Then
                            returnBackTimePeriods = True
                            Exit For
                        End If
                    End If
                Next

                ' Nothing is added until every slot has been checked, so after a No tz holds
                ' neither the old nor the new periods until the restore branch runs.
                If Not returnBackTimePeriods Then
                    For Each timePeriodToAdd As TimePeriod In updatedTimePeriods
                        If dropDateNumber < 0 Then
                            tz.AddTimePeriod(timePeriodToAdd)
                        Else
                            tz.AddHolidayTimePeriod(timePeriodToAdd, dropDateNumber)
                        End If
                    Next
                Else
                    ' One flag covers the whole batch: if any dragged appointment was a holiday,
                    ' every old period goes back as a holiday period, keyed by that period's start
                    ' day-of-week.
                    For Each oldTimePeriod As TimePeriod In oldTimePeriods
                        If Not oldTimePeriodsAreHoliday Then
                            tz.AddTimePeriod(oldTimePeriod)
                        Else
                            tz.AddHolidayTimePeriod(oldTimePeriod, oldTimePeriod.StartTime.Days)
                        End If
                    Next
                End If
            End If

        Catch ex As Exception
            ' Removals made before an exception are not restored.
            MessageBox.Show(ex.Message, CStr(ResourceTools.LocalizationExtension.GetResource("TimeZone", Nothing)), MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub

    ''' <summary>
    ''' An exact Occurrence is unwrapped to its Appointment, and any other type is cast directly,
    ''' with a failed cast in the fallback branch yielding Nothing. The exact type comparison sends
    ''' subclasses of Occurrence through the fallback cast.
    ''' </summary>
    Private Function GetDraggedAppointment(draggedAppointments As List(Of Telerik.Windows.Controls.ScheduleView.IOccurrence), Optional index As Integer = 0) As TimeZoneAppointment
        Dim apt As TimeZoneAppointment = Nothing
        Dim occ As Telerik.Windows.Controls.ScheduleView.IOccurrence = draggedAppointments(index)
        If occ.GetType Is GetType(Telerik.Windows.Controls.ScheduleView.Occurrence) Then
            apt = CType(CType(occ, Telerik.Windows.Controls.ScheduleView.Occurrence).Appointment, TimeZoneAppointment)
        ElseIf occ.GetType Is GetType(Telerik.Windows.Controls.ScheduleView.Appointment) Then
            apt = CType(occ, TimeZoneAppointment)
        Else
            Try
                apt = CType(occ, TimeZoneAppointment)
            Catch ex As Exception
                apt = Nothing
            End Try
        End If

        Return apt
    End Function

    ''' <summary>
    ''' Returns True only when an overlap was found and the user answered No.
    ''' </summary>
    Private Function CheckForOverlap(addingTimePeriod As Boolean, tzvm As TimeZoneViewModel, proposedTimePeriod As TimePeriod) As Boolean
        Dim returnValue As Boolean = False
        'Check for time period overlap
        Dim overlapCount As Integer = tzvm.TimeZone.CheckTimePeriodOverlap(proposedTimePeriod, -1)

        ' When adding, any overlap prompts. When editing, the existing period is still in the time
        ' zone and counts itself, so only a count above one prompts.
        If (addingTimePeriod And overlapCount > 0) OrElse overlapCount > 1 Then
            If MessageBox.Show(CStr(ResourceTools.LocalizationExtension.GetResource("TimeZoneOverlap", Nothing)), CStr(ResourceTools.LocalizationExtension.GetResource("OverlapDetected", Nothing)), MessageBoxButton.YesNo, MessageBoxImage.Question) = MessageBoxResult.No Then
                returnValue = True
            End If
        End If

        Return returnValue
    End Function


End Class
