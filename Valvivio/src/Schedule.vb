' Keeps one weekly on/off schedule in a DataRow: seven day start/stop times and three holiday
' start/stop pairs, mirrored in two ScheduleTimePeriodList collections. The constructors build the
' lists first and then either load them from an existing row or write default values into a new
' row. The day and holiday property setters change only the lists, so PreSave must copy them back
' into the row before the row goes to DAL.Schedule. The IsDefaultOffSchedule flag decides which of
' the two Get pairs returns periods, and RetrieveTimePeriods builds those weekly periods from the
' row columns, not from the lists. The serialized form is the time of day of each of the twenty
' values, written as strings.
Imports System.Runtime.Serialization

''' <summary>
''' DataContract is opt-in, so only members tagged DataMember are written: the twenty time strings
''' at the end of the class. The period lists and the flag are not part of the contract, and the
''' contract name differs from the class name.
''' </summary>
<DataContract(Name:="TimePeriods")>
Public Class Schedule
  Inherits Base

#Region " Class Data "

  'I think this needs to be serialized.
  Private _holidayTimePeriods As ScheduleTimePeriodList

  'I think this needs to be serialized.
  Private _timePeriods As ScheduleTimePeriodList

#End Region

#Region " Properties "

  Public Property IsDefaultOffSchedule As Boolean
    Get
      Return _isDefaultOffSchedule
    End Get
    Set(ByVal value As Boolean)
      _isDefaultOffSchedule = value
      ' Unlike the day and holiday setters, this one writes the row at once, so the row column
      ' always agrees with the field and PreSave does not need to copy it.
      _row("IsDefaultOffSchedule") = value
    End Set
  End Property

  ''' <summary>
  ''' Gets the row version of this object.
  ''' </summary>
  Friend ReadOnly Property RowVersion As Long
    Get
      Dim rowVer As Long = -1
      ' A DBNull column gives -1. Otherwise the first eight bytes of the byte array are read as an
      ' Int64 in the machine's byte order.
      If Not IsDBNull(_row("RowVersion")) Then rowVer = BitConverter.ToInt64(DirectCast(_row("RowVersion"), Byte()), 0)
      Return rowVer
    End Get
  End Property

  ''' <summary>
  ''' Gets Holiday Schedule time periods.
  ''' </summary>
  Friend ReadOnly Property HolidayTimePeriods As ScheduleTimePeriodList
    Get
      Return _holidayTimePeriods
    End Get
  End Property

  ''' <summary>
  ''' Gets Weekly Schedule time periods.
  ''' </summary>
  Friend Property TimePeriods As ScheduleTimePeriodList
    Get
      ' BuildPeriods adds one entry per DayOfWeek value in enum order, so the list index equals
      ' the day's numeric value (0 = Sunday through 6 = Saturday). Every day property below
      ' depends on that mapping.
      Return _timePeriods
    End Get
    Private Set(value As ScheduleTimePeriodList)
    End Set
  End Property

#Region "UI properties"

#Region "Weekly Schedule Properties"

  ''' <summary>
  ''' Each weekly property reads and writes the period at the index of its day and passes the
  ''' matching DayOfWeek, e.g. Sunday uses index 0 and DayOfWeek.Sunday.
  ''' </summary>
  Public Property SundayStart As DateTime?
    Get
      Return _timePeriods(0).GetStartDate
    End Get
    Set(ByVal value As DateTime?)
      _timePeriods(0).SetStartDate(value, DayOfWeek.Sunday)
    End Set
  End Property

  Public Property SundayStop As DateTime?
    Get
      Return _timePeriods(0).GetEndDate
    End Get
    Set(ByVal value As DateTime?)
      _timePeriods(0).SetEndDate(value, DayOfWeek.Sunday)
    End Set
  End Property

  Public Property MondayStart As DateTime?
    Get
      Return _timePeriods(1).GetStartDate
    End Get
    Set(ByVal value As DateTime?)
      _timePeriods(1).SetStartDate(value, DayOfWeek.Monday)
    End Set
  End Property

  Public Property MondayStop As DateTime?
    Get
      Return _timePeriods(1).GetEndDate
    End Get
    Set(ByVal value As DateTime?)
      _timePeriods(1).SetEndDate(value, DayOfWeek.Monday)
    End Set
  End Property

  Public Property TuesdayStart As DateTime?
    Get
      Return _timePeriods(2).GetStartDate
    End Get
    Set(ByVal value As DateTime?)
      _timePeriods(2).SetStartDate(value, DayOfWeek.Tuesday)
    End Set
  End Property

  Public Property TuesdayStop As DateTime?
    Get
      Return _timePeriods(2).GetEndDate
    End Get
    Set(ByVal value As DateTime?)
      _timePeriods(2).SetEndDate(value, DayOfWeek.Tuesday)
    End Set
  End Property

  Public Property WednesdayStart As DateTime?
    Get
      Return _timePeriods(3).GetStartDate
    End Get
    Set(ByVal value As DateTime?)
      _timePeriods(3).SetStartDate(value, DayOfWeek.Wednesday)
    End Set
  End Property

  Public Property WednesdayStop As DateTime?
    Get
      Return _timePeriods(3).GetEndDate
    End Get
    Set(ByVal value As DateTime?)
      _timePeriods(3).SetEndDate(value, DayOfWeek.Wednesday)
    End Set
  End Property

  Public Property ThursdayStart As DateTime?
    Get
      Return _timePeriods(4).GetStartDate
    End Get
    Set(ByVal value As DateTime?)
      _timePeriods(4).SetStartDate(value, DayOfWeek.Thursday)
    End Set
  End Property

  Public Property ThursdayStop As DateTime?
    Get
      Return _timePeriods(4).GetEndDate
    End Get
    Set(ByVal value As DateTime?)
      _timePeriods(4).SetEndDate(value, DayOfWeek.Thursday)
    End Set
  End Property

  Public Property FridayStart As DateTime?
    Get
      Return _timePeriods(5).GetStartDate
    End Get
    Set(ByVal value As DateTime?)
      _timePeriods(5).SetStartDate(value, DayOfWeek.Friday)
    End Set
  End Property

  Public Property FridayStop As DateTime?
    Get
      Return _timePeriods(5).GetEndDate
    End Get
    Set(ByVal value As DateTime?)
      _timePeriods(5).SetEndDate(value, DayOfWeek.Friday)
    End Set
  End Property

  Public Property SaturdayStart As DateTime?
    Get
      Return _timePeriods(6).GetStartDate
    End Get
    Set(ByVal value As DateTime?)
      _timePeriods(6).SetStartDate(value, DayOfWeek.Saturday)
    End Set
  End Property

  Public Property SaturdayStop As DateTime?
    Get
      Return _timePeriods(6).GetEndDate
    End Get
    Set(ByVal value As DateTime?)
      _timePeriods(6).SetEndDate(value, DayOfWeek.Saturday)
    End Set
  End Property

#End Region

  ''' <summary>
  ''' Holiday slots are tied to no weekday. Slots 1–3 pass Sunday, Monday and Tuesday, the same
  ''' values BuildPeriods gets by casting indices 0–2 to DayOfWeek.
  ''' </summary>
  Public Property Holiday1Start As DateTime?
    Get
      Return _holidayTimePeriods(0).GetStartDate
    End Get
    Set(ByVal value As DateTime?)
      _holidayTimePeriods(0).SetStartDate(value, DayOfWeek.Sunday)
    End Set
  End Property

  Public Property Holiday1Stop As DateTime?
    Get
      Return _holidayTimePeriods(0).GetEndDate
    End Get
    Set(ByVal value As DateTime?)
      _holidayTimePeriods(0).SetEndDate(value, DayOfWeek.Sunday)
    End Set
  End Property

  Public Property Holiday2Start As DateTime?
    Get
      Return _holidayTimePeriods(1).GetStartDate
    End Get
    Set(ByVal value As DateTime?)
      _holidayTimePeriods(1).SetStartDate(value, DayOfWeek.Monday)
    End Set
  End Property

  Public Property Holiday2Stop As DateTime?
    Get
      Return _holidayTimePeriods(1).GetEndDate
    End Get
    Set(ByVal value As DateTime?)
      _holidayTimePeriods(1).SetEndDate(value, DayOfWeek.Monday)
    End Set
  End Property

  Public Property Holiday3Start As DateTime?
    Get
      Return _holidayTimePeriods(2).GetStartDate
    End Get
    Set(ByVal value As DateTime?)
      _holidayTimePeriods(2).SetStartDate(value, DayOfWeek.Tuesday)
    End Set
  End Property

  Public Property Holiday3Stop As DateTime?
    Get
      Return _holidayTimePeriods(2).GetEndDate
    End Get
    Set(ByVal value As DateTime?)
      _holidayTimePeriods(2).SetEndDate(value, DayOfWeek.Tuesday)
    End Set
  End Property

#End Region

#End Region

#Region " Class Members "

  Private _isDefaultOffSchedule As Boolean

  ''' <summary>
  ''' Sets the size of the holiday list. The loops use the list's MaxTimePeriods, but the Holiday1–3
  ''' properties, row column names and serialized members are each written out for exactly three
  ''' slots.
  ''' </summary>
  Private Const MaxHolidays As Integer = 3

#End Region

#Region " [Public] Methods "

#Region " Creation/Deletion Methods "

  ''' <summary>
  ''' Order matters here: BuildPeriods must create both lists before
  ''' InitializePropertiesFromRowData, whose property setters index into them.
  ''' </summary>
  Protected Friend Sub New(ByVal row As DataRow, ByVal parent As TimeZone)
    MyBase.New(row, parent)
    BuildPeriods()
    InitializePropertiesFromRowData()
  End Sub

  Protected Friend Sub New(ByVal parent As TimeZone)
    ' A new row gets its defaults here: the owning time zone's ID, not deleted, not default-off.
    ' The field is set directly because the row column is already written.
    MyBase.New(DAL.Schedule.Create(), parent)

    _row("TimeZone_ID") = parent.ID

    _row("IsDefaultOffSchedule") = False
    _row("Deleted") = False
    _isDefaultOffSchedule = False


    BuildPeriods()
    'Set the rest of the row defaults ot midnight.  This will look a little nicer
    'to the user since they are disabled rather than just not set.
    Dim names() As String = System.Enum.GetNames(GetType(DayOfWeek))
    ' GetNames and GetValues both return the enum members sorted by value, so names(i) pairs with
    ' days(i). For example "Monday" goes with 1, and the row is filled from _timePeriods(1).
    Dim days As Array = System.Enum.GetValues(GetType(DayOfWeek))
    For i As Integer = 0 To names.Count() - 1 Step 1
      Dim dayName As String = names(i)
      Dim index As Integer = CType(days(i), Integer)
      ' Column names are the day name plus "Start" or "Stop", e.g. "FridayStop", so they must
      ' match the DataRow's schema exactly.
      _row(dayName & "Start") = _timePeriods(index).GetStartDate()
      _row(dayName & "Stop") = _timePeriods(index).GetEndDate()
    Next i

    For i As Integer = 0 To _holidayTimePeriods.MaxTimePeriods - 1 Step 1
      ' The counter is 0-based but the column names are 1-based: i = 0 gives "Holiday1Start" and
      ' "Holiday1Stop".
      Dim startHoliday As String = String.Format("Holiday{0}Start", (i + 1).ToString)
      Dim stopHoliday As String = String.Format("Holiday{0}Stop", (i + 1).ToString)
      _row(startHoliday) = _holidayTimePeriods(i).GetStartDate()
      _row(stopHoliday) = _holidayTimePeriods(i).GetEndDate()
    Next
  End Sub

  ''' <summary>
  ''' Creates a weekly list sized from the DayOfWeek enum, with zero start and end for every day,
  ''' plus a holiday list sized by MaxHolidays whose entries get only a day. Both lists must exist
  ''' before any day or holiday property is used.
  ''' </summary>
  Private Sub BuildPeriods()
    Dim days As Array = System.Enum.GetValues(GetType(DayOfWeek))
    _timePeriods = New ScheduleTimePeriodList(days.Length)
    _holidayTimePeriods = New ScheduleTimePeriodList(MaxHolidays)
    For Each day As Object In days
      _timePeriods.Add(New TimePeriod(CType(day, DayOfWeek), New TimeSpan(0, 0, 0), New TimeSpan(0, 0, 0)))
    Next day


    For i As Integer = 0 To _holidayTimePeriods.MaxTimePeriods - 1 Step 1
      _holidayTimePeriods.Add(New TimePeriod(CType(i, DayOfWeek)))
    Next
  End Sub

  ''' <summary>
  ''' Assigns through the public setters so each row value lands in its TimePeriod. The flag is read
  ''' into the field directly, which avoids writing the same value back into the row through the
  ''' IsDefaultOffSchedule setter.
  ''' </summary>
  Private Sub InitializePropertiesFromRowData()
    MondayStart = _row("MondayStart")
    MondayStop = _row("MondayStop")
    TuesdayStart = _row("TuesdayStart")
    TuesdayStop = _row("TuesdayStop")
    WednesdayStart = _row("WednesdayStart")
    WednesdayStop = _row("WednesdayStop")
    ThursdayStart = _row("ThursdayStart")
    ThursdayStop = _row("ThursdayStop")
    FridayStart = _row("FridayStart")
    FridayStop = _row("FridayStop")
    SaturdayStart = _row("SaturdayStart")
    SaturdayStop = _row("SaturdayStop")
    SundayStart = _row("SundayStart")
    SundayStop = _row("SundayStop")
    Holiday1Start = _row("Holiday1Start")
    Holiday1Stop = _row("Holiday1Stop")
    Holiday2Start = _row("Holiday2Start")
    Holiday2Stop = _row("Holiday2Stop")
    Holiday3Start = _row("Holiday3Start")
    Holiday3Stop = _row("Holiday3Stop")
    _isDefaultOffSchedule = _row("IsDefaultOffSchedule")
  End Sub

  ''' <summary>
  ''' Returns True as soon as any weekly period, or failing that any holiday period, is non-zero
  ''' according to TimePeriod.IsZero. Holidays are checked only when every weekly period is zero,
  ''' and empty lists give False.
  ''' </summary>
  Public Shared Function ContainsATimePeriod(sch As Schedule) As Boolean
    Dim result As Boolean = False

    'Weekly
    For Each tp As TimePeriod In sch.TimePeriods
      If Not TimePeriod.IsZero(tp) Then
        result = True
        Exit For
      End If
    Next

    'Holiday
    If Not result Then
      For Each tp As TimePeriod In sch.HolidayTimePeriods
        If Not TimePeriod.IsZero(tp) Then
          result = True
          Exit For
        End If
      Next
    End If

    Return result
  End Function

  ''' <summary>
  ''' Copies every day and holiday value from the lists back into the row, because the property
  ''' setters change only the lists. The row is then handed to DAL.Schedule.Add.
  ''' </summary>
  Private Sub PreSave()
    _row("SundayStart") = SundayStart
    _row("SundayStop") = SundayStop
    _row("MondayStart") = MondayStart
    _row("MondayStop") = MondayStop
    _row("TuesdayStart") = TuesdayStart
    _row("TuesdayStop") = TuesdayStop
    _row("WednesdayStart") = WednesdayStart
    _row("WednesdayStop") = WednesdayStop
    _row("ThursdayStart") = ThursdayStart
    _row("ThursdayStop") = ThursdayStop
    _row("FridayStart") = FridayStart
    _row("FridayStop") = FridayStop
    _row("SaturdayStart") = SaturdayStart
    _row("SaturdayStop") = SaturdayStop
    _row("Holiday1Start") = Holiday1Start
    _row("Holiday1Stop") = Holiday1Stop
    _row("Holiday2Start") = Holiday2Start
    _row("Holiday2Stop") = Holiday2Stop
    _row("Holiday3Start") = Holiday3Start
    _row("Holiday3Stop") = Holiday3Stop
    'schedules dont use access levels.
    'use instead a computed column based on tz ids.
    DAL.Schedule.Add(_row)
  End Sub

  Friend Sub PreSave(rowsToSave As List(Of DataRow))
    PreSave()
    ' The Contains check keeps the row from being queued twice when PreSave runs more than once
    ' for the same batch.
    If Not rowsToSave.Contains(_row) Then rowsToSave.Add(_row)
  End Sub

  Protected Friend Overrides Sub Delete()
    ' A detached row belongs to no table, so it is not passed to the DAL.
    If _row.RowState <> DataRowState.Detached Then DAL.Schedule.Delete(_row)
  End Sub

  Friend Overloads Sub Delete(rowsToDelete As List(Of DataRow))
    If _row.RowState <> DataRowState.Detached Then
      Delete()
      ' The row is added to the caller's list only when it was actually deleted, that is, when it
      ' was not detached.
      rowsToDelete.Add(_row)
    End If
  End Sub

  Friend Sub MarkAsDeleted(rowsToDelete As List(Of DataRow))
    ' Rows that are already stored (neither Detached nor Added) are marked through the DAL and
    ' queued. A row still in the Added state is instead rolled back with DataRow.RejectChanges,
    ' which removes an added row from its table. A detached row is left alone.
    If _row.RowState <> DataRowState.Detached And _row.RowState <> DataRowState.Added Then
      DAL.Schedule.MarkAsDeleted(_row)
      rowsToDelete.Add(_row)
    ElseIf _row.RowState = DataRowState.Added Then
      _row.RejectChanges()
    End If
  End Sub

#End Region

#Region " Get/Set "

  ''' <summary>
  ''' Returns periods built from the row only when the schedule is not default-off, otherwise an
  ''' empty list. Together with GetDefaultOffTimePeriods, exactly one of the two returns data for
  ''' any schedule.
  ''' </summary>
  Friend Function GetTimeZoneTimePeriods() As ScheduleTimePeriodList
    Dim scheduleTimePeriods As New ScheduleTimePeriodList
    If Not IsDefaultOffSchedule Then
      RetrieveTimePeriods(scheduleTimePeriods)
    End If
    Return scheduleTimePeriods
  End Function

  Friend Function GetTimeZoneHolidayTimePeriods() As ScheduleTimePeriodList
    If IsDefaultOffSchedule Then
      Return New ScheduleTimePeriodList()
    Else
      ' Returns the field's own list object, so a caller that edits it changes this schedule's
      ' holiday periods.
      Return _holidayTimePeriods
    End If
  End Function

  Friend Function GetDefaultOffTimePeriods() As ScheduleTimePeriodList
    Dim scheduleTimePeriods As New ScheduleTimePeriodList
    If IsDefaultOffSchedule Then
      RetrieveTimePeriods(scheduleTimePeriods)
    End If
    Return scheduleTimePeriods
  End Function

  Friend Function GetDefaultOffHolidayTimePeriods() As ScheduleTimePeriodList
    If IsDefaultOffSchedule Then
      Return _holidayTimePeriods
    Else
      Return New ScheduleTimePeriodList()
    End If
  End Function

  ''' <summary>
  ''' Reads the row columns, not _timePeriods, so edits made through the day properties show up here
  ''' only after PreSave has copied them into the row. A time counts as set when its hour, minute or
  ''' second is non-zero, so midnight always means unset.
  ''' </summary>
  Private Sub RetrieveTimePeriods(ByVal scheduleTimePeriods As ScheduleTimePeriodList)
    Dim times As New List(Of DateTime)

    'This fancy loop simply steps through each day of the week.  Day+1 defines the index
    'of the next day to look at later if we need to in order to determine the
    'correct end time span.
    Dim days() As String = System.Enum.GetNames(GetType(DayOfWeek))
    Dim startFieldName As String
    Dim stopFieldName As String
    For day As Integer = 0 To days.Length - 1 Step 1
      startFieldName = days(day) & "Start"
      stopFieldName = days(day) & "Stop"
      Dim startDate As DateTime = CType(_row(startFieldName), DateTime)
      Dim stopDate As DateTime = CType(_row(stopFieldName), DateTime)
      ' The day index becomes the Days part of the span, e.g. Tuesday (2) at 08:30 gives
      ' 2.08:30:00. The zero tests look only at Hours, Minutes and Seconds, so a nonzero Days does
      ' not make midnight count as set.
      Dim periodStart As New TimeSpan(day, startDate.Hour, startDate.Minute, startDate.Second)
      Dim periodEnd As New TimeSpan(day, stopDate.Hour, stopDate.Minute, stopDate.Second)

      ' A start and a stop on the same day give one period. The stop DateTime is recorded in times
      ' so the final loop adds no filler for it.
      If ((periodStart.Hours <> 0 OrElse periodStart.Minutes <> 0 OrElse periodStart.Seconds <> 0) _
      And (periodEnd.Hours <> 0 OrElse periodEnd.Minutes <> 0 OrElse periodEnd.Seconds <> 0)) Then
        'both
        scheduleTimePeriods.Add(New TimePeriod(day))
        scheduleTimePeriods(scheduleTimePeriods.Count - 1).StartTime = periodStart
        scheduleTimePeriods(scheduleTimePeriods.Count - 1).EndTime = periodEnd
        times.Add(stopDate)
      ElseIf ((periodStart.Hours <> 0 OrElse periodStart.Minutes <> 0 OrElse periodStart.Seconds <> 0) _
      And (periodEnd.Hours = 0 AndAlso periodEnd.Minutes = 0 AndAlso periodEnd.Seconds = 0)) Then
        'if day is start but no end until next valid day
        Dim endFound As Boolean = True
        ' A start with no stop searches later days for a stop, wrapping from Saturday (6) back to
        ' Sunday (0). Example: Friday start 22:00, Friday stop unset, Saturday start unset,
        ' Saturday stop 06:00 gives the period 5.22:00:00 to 6.06:00:00.
        Dim i As Integer = If((day + 1) < days.Length, day + 1, 0)
        scheduleTimePeriods.Add(New TimePeriod(day))
        scheduleTimePeriods(scheduleTimePeriods.Count - 1).StartTime = periodStart
        ' The loop stops at the first later day that has a start, at the first later day that has
        ' a stop, or when i comes back round to the starting day.
        Do While i <> day
          Dim fsd As String = days(i) & "Start"
          Dim fed As String = days(i) & "Stop"
          Dim sd As DateTime = CType(_row(fsd), DateTime)
          Dim ed As DateTime = CType(_row(fed), DateTime)
          Dim startCheck As New TimeSpan(i, sd.Hour, sd.Minute, sd.Second)
          Dim endCheck As New TimeSpan(i, ed.Hour, ed.Minute, ed.Second)
          If (startCheck.Hours <> 0 OrElse startCheck.Minutes <> 0 OrElse startCheck.Seconds <> 0) Then
            Exit Do
          ElseIf (endCheck.Hours <> 0 OrElse endCheck.Minutes <> 0 OrElse endCheck.Seconds <> 0) Then
            ' The end uses the found day's index, so a wrap crosses the week. A Saturday start
            ' with a Sunday 04:00 stop ends at 0.04:00:00, which is smaller than the start.
            scheduleTimePeriods(scheduleTimePeriods.Count - 1).EndTime = endCheck
            times.Add(ed)
            endFound = False
            Exit Do
          End If
          i = If(i < days.Length - 1, i + 1, 0)
        Loop
        ' endFound stays True when a later start or a full wrap came before any stop. Since day
        ' only runs 0–6, the end is periodEnd plus one day, e.g. Friday 22:00 with no stop ends at
        ' 6.00:00:00.
        If endFound Then
          Dim endTime As TimeSpan
          If day <= 6 Then
            endTime = periodEnd.Add(New TimeSpan(1, 0, 0, 0))
          Else
            endTime = New TimeSpan(0, 0, 0, 0)
          End If
          scheduleTimePeriods(scheduleTimePeriods.Count - 1).EndTime = endTime
        End If
      End If
    Next

    'Lastly, return an zero-ed out day if it was removed
    For day As Integer = 0 To days.Length - 1 Step 1
      Dim stopDate As DateTime = CType(_row(String.Concat(days(day), "Stop")), DateTime)
      If Not (times.Contains(stopDate)) Then
        scheduleTimePeriods.Add(New TimePeriod(day))
        scheduleTimePeriods(scheduleTimePeriods.Count - 1).StartTime = New TimeSpan(day, 0, 0, 0)
        scheduleTimePeriods(scheduleTimePeriods.Count - 1).EndTime = New TimeSpan(day, stopDate.Hour, stopDate.Minute, stopDate.Second)
      End If
    Next
  End Sub

#End Region

#Region " Copying "

  ''' <summary>
  ''' Copy all data from the otherSchedule to this Schedule.
  ''' </summary>
  ''' <param name="otherSchedule"></param>
  ''' <remarks></remarks>
  Friend Sub CopyFrom(ByVal otherSchedule As Schedule)
    ' Copies every writable column from the other schedule's row, leaving read-only columns as
    ' they are. It then sets this schedule's own period objects from the other's properties, so no
    ' list is shared between the two schedules.
    Dim row As DataRow = otherSchedule._row

    For Each col As DataColumn In _row.Table.Columns
      If Not col.ReadOnly Then _row(col) = row(col)
    Next

    _timePeriods(0).SetStartDate(otherSchedule.SundayStart, DayOfWeek.Sunday)
    _timePeriods(0).SetEndDate(otherSchedule.SundayStop, DayOfWeek.Sunday)
    _timePeriods(1).SetStartDate(otherSchedule.MondayStart, DayOfWeek.Monday)
    _timePeriods(1).SetEndDate(otherSchedule.MondayStop, DayOfWeek.Monday)

    _timePeriods(2).SetStartDate(otherSchedule.TuesdayStart, DayOfWeek.Tuesday)
    _timePeriods(2).SetEndDate(otherSchedule.TuesdayStop, DayOfWeek.Tuesday)
    _timePeriods(3).SetStartDate(otherSchedule.WednesdayStart, DayOfWeek.Wednesday)
    _timePeriods(3).SetEndDate(otherSchedule.WednesdayStop, DayOfWeek.Wednesday)
    _timePeriods(4).SetStartDate(otherSchedule.ThursdayStart, DayOfWeek.Thursday)
    _timePeriods(4).SetEndDate(otherSchedule.ThursdayStop, DayOfWeek.Thursday)
    _timePeriods(5).SetStartDate(otherSchedule.FridayStart, DayOfWeek.Friday)
    _timePeriods(5).SetEndDate(otherSchedule.FridayStop, DayOfWeek.Friday)
    _timePeriods(6).SetStartDate(otherSchedule.SaturdayStart, DayOfWeek.Saturday)
    _timePeriods(6).SetEndDate(otherSchedule.SaturdayStop, DayOfWeek.Saturday)

    _holidayTimePeriods(0).SetStartDate(otherSchedule.Holiday1Start, DayOfWeek.Sunday)
    _holidayTimePeriods(0).SetEndDate(otherSchedule.Holiday1Stop, DayOfWeek.Sunday)
    _holidayTimePeriods(1).SetStartDate(otherSchedule.Holiday2Start, DayOfWeek.Monday)
    _holidayTimePeriods(1).SetEndDate(otherSchedule.Holiday2Stop, DayOfWeek.Monday)
    _holidayTimePeriods(2).SetStartDate(otherSchedule.Holiday3Start, DayOfWeek.Tuesday)
    _holidayTimePeriods(2).SetEndDate(otherSchedule.Holiday3Stop, DayOfWeek.Tuesday)

    ' Goes through the setter, so the flag column is written again with the field.
    IsDefaultOffSchedule = otherSchedule._isDefaultOffSchedule
  End Sub

  ''' <summary>
  ''' When the given row has this schedule's ID, the current row is removed from its table and the
  ''' given row becomes this schedule's row. Equals(Object, Object) compares the boxed IDs by value.
  ''' </summary>
  Private Sub ModifiedScheduleDeleted(row As DataRow)
    If Equals(row("ID"), ID) Then
      _row.Table.Rows.Remove(_row)
      _row = row
    End If
  End Sub

#End Region

#End Region

#Region "Rejecting"

  ''' <summary>
  ''' After the base rollback, the lists are cleared and refilled in the same shape as BuildPeriods,
  ''' then reloaded from the restored row. Clearing instead of creating new lists keeps the same
  ''' list objects that GetTimeZoneHolidayTimePeriods and GetDefaultOffHolidayTimePeriods may have
  ''' handed out.
  ''' </summary>
  Public Overrides Sub RejectChanges()
    MyBase.RejectChanges()

    _timePeriods.Clear()
    _holidayTimePeriods.Clear()

    Dim days As Array = System.Enum.GetValues(GetType(DayOfWeek))
    For Each day As Object In days
      _timePeriods.Add(New TimePeriod(CType(day, DayOfWeek), New TimeSpan(0, 0, 0), New TimeSpan(0, 0, 0)))
    Next day

    For i As Integer = 0 To _holidayTimePeriods.MaxTimePeriods - 1 Step 1
      _holidayTimePeriods.Add(New TimePeriod(CType(i, DayOfWeek)))
    Next

    InitializePropertiesFromRowData()
  End Sub

#End Region

  ''' <summary>
  ''' Schedules raise no property-change events; the override is empty.
  ''' </summary>
  Protected Overrides Sub RaisePropertyChangedEvents()
  End Sub

  ''' <summary>
  ''' No row-version check is made for schedules; the override is empty.
  ''' </summary>
  Protected Friend Overrides Sub CheckForChanges(maxRowVersion As Long)
  End Sub

#Region " Serialization "

#Region "Weekly Schedule Properties"

  ''' <summary>
  ''' Each serialized member writes only the time of day as a TimeSpan string, e.g. "08:30:00", and
  ''' drops the date. Reading .Value throws if the property has no value. The setters do nothing
  ''' with incoming values, so deserializing leaves the periods unchanged.
  ''' </summary>
  <DataMember(Name:="MondayStart", Order:=0)>
  Private Property DataMemberMondayStart As String
    Get
      Return MondayStart.Value.TimeOfDay.ToString
    End Get
    Set(ByVal value As String)
    End Set
  End Property

  <DataMember(Name:="MondayStop", Order:=1)>
  Private Property DataMemberMondayStop As String
    Get
      Return MondayStop.Value.TimeOfDay.ToString
    End Get
    Set(ByVal value As String)
    End Set
  End Property

  <DataMember(Name:="TuesdayStart", Order:=2)>
  Private Property DataMemberTuesdayStart As String
    Get
      Return TuesdayStart.Value.TimeOfDay.ToString
    End Get
    Set(ByVal value As String)
    End Set
  End Property

  <DataMember(Name:="TuesdayStop", Order:=3)>
  Private Property DataMemberTuesdayStop As String
    Get
      Return TuesdayStop.Value.TimeOfDay.ToString
    End Get
    Set(ByVal value As String)
    End Set
  End Property

  <DataMember(Name:="WednesdayStart", Order:=4)>
  Private Property DataMemberWednesdayStart As String
    Get
      Return WednesdayStart.Value.TimeOfDay.ToString
    End Get
    Set(ByVal value As String)
    End Set
  End Property

  <DataMember(Name:="WednesdayStop", Order:=5)>
  Private Property DataMemberWednesdayStop As String
    Get
      Return WednesdayStop.Value.TimeOfDay.ToString
    End Get
    Set(ByVal value As String)
    End Set
  End Property

  <DataMember(Name:="ThursdayStart", Order:=6)>
  Private Property DataMemberThursdayStart As String
    Get
      Return ThursdayStart.Value.TimeOfDay.ToString
    End Get
    Set(ByVal value As String)
    End Set
  End Property

  <DataMember(Name:="ThursdayStop", Order:=7)>
  Private Property DataMemberThursdayStop As String
    Get
      Return ThursdayStop.Value.TimeOfDay.ToString
    End Get
    Set(ByVal value As String)
    End Set
  End Property

  <DataMember(Name:="FridayStart", Order:=8)>
  Private Property DataMemberFridayStart As String
    Get
      Return FridayStart.Value.TimeOfDay.ToString
    End Get
    Set(ByVal value As String)
    End Set
  End Property

  <DataMember(Name:="FridayStop", Order:=9)>
  Private Property DataMemberFridayStop As String
    Get
      Return FridayStop.Value.TimeOfDay.ToString
    End Get
    Set(ByVal value As String)
    End Set
  End Property

  <DataMember(Name:="SaturdayStart", Order:=10)>
  Private Property DataMemberSaturdayStart As String
    Get
      Return SaturdayStart.Value.TimeOfDay.ToString
    End Get
    Set(ByVal value As String)
    End Set
  End Property

  <DataMember(Name:="SaturdayStop", Order:=11)>
  Private Property DataMemberSaturdayStop As String
    Get
      Return SaturdayStop.Value.TimeOfDay.ToString
    End Get
    Set(ByVal value As String)
    End Set
  End Property

  ''' <summary>
  ''' Sunday is serialized last (Order 12 and 13), even though it is index 0 in _timePeriods.
  ''' </summary>
  <DataMember(Name:="SundayStart", Order:=12)>
  Private Property DataMemberSundayStart As String
    Get
      Return SundayStart.Value.TimeOfDay.ToString
    End Get
    Set(ByVal value As String)
    End Set
  End Property

  <DataMember(Name:="SundayStop", Order:=13)>
  Private Property DataMemberSundayStop As String
    Get
      Return SundayStop.Value.TimeOfDay.ToString
    End Get
    Set(ByVal value As String)
    End Set
  End Property
#End Region

  ''' <summary>
  ''' The holidays follow the weekdays at Order 14–19 in the same time-of-day string format.
  ''' </summary>
  <DataMember(Name:="Holiday1Start", Order:=14)>
  Private Property DataMemberHoliday1Start As String
    Get
      Return Holiday1Start.Value.TimeOfDay.ToString
    End Get
    Set(ByVal value As String)
    End Set
  End Property

  <DataMember(Name:="Holiday1Stop", Order:=15)>
  Private Property DataMemberHoliday1Stop As String
    Get
      Return Holiday1Stop.Value.TimeOfDay.ToString
    End Get
    Set(ByVal value As String)
    End Set
  End Property

  <DataMember(Name:="Holiday2Start", Order:=16)>
  Private Property DataMemberHoliday2Start As String
    Get
      Return Holiday2Start.Value.TimeOfDay.ToString
    End Get
    Set(ByVal value As String)
    End Set
  End Property

  <DataMember(Name:="Holiday2Stop", Order:=17)>
  Private Property DataMemberHoliday2Stop As String
    Get
      Return Holiday2Stop.Value.TimeOfDay.ToString
    End Get
    Set(ByVal value As String)
    End Set
  End Property

  <DataMember(Name:="Holiday3Start", Order:=18)>
  Private Property DataMemberHoliday3Start As String
    Get
      Return Holiday3Start.Value.TimeOfDay.ToString
    End Get
    Set(ByVal value As String)
    End Set
  End Property

  <DataMember(Name:="Holiday3Stop", Order:=19)>
  Private Property DataMemberHoliday3Stop As String
    Get
      Return Holiday3Stop.Value.TimeOfDay.ToString
    End Get
    Set(ByVal value As String)
    End Set
  End Property

#End Region

End Class
