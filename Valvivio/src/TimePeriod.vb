' Represents a weekly time range as two TimeSpan values. In each, the Days part holds a DayOfWeek
' index (Sunday 0 to Saturday 6) and the rest holds a clock time. Constructors and setters keep
' the day part, drop the sign of the hour, minute and second parts, and store the result in the
' two fields that every other member reads. The Day and EndDay getters fold out-of-range days back
' into 0 to 6 and write the result back to the fields. Setters report each change twice: typed
' events carrying the old value, raised directly, and PropertyChanged, raised through
' MTDispatchHelper.
Imports System.ComponentModel
Imports Valvivio.HQ
Public Class TimePeriod
    Implements INotifyPropertyChanged
    Implements INotifyPropertyChanging
    Implements IEquatable(Of TimePeriod)


#Region "EventDefinitions"


    ''' <summary>
    ''' Days part is the start weekday and the remainder is the clock time; the setters do not force
    ''' the day into 0 to 6, the Day getter does.
    ''' </summary>
    Dim _startTime As TimeSpan
    ''' <summary>
    ''' Same layout as _startTime; the end can fall on a later weekday, or wrap to Sunday when the
    ''' period runs past Saturday.
    ''' </summary>
    Dim _endTime As TimeSpan

#Region "IEpleXtimePeriodEvents"

    Public Event StartTimeChanged As EventHandler(Of TTimePeriodChangedEventArgs)
    Public Event EndTimeChanged As EventHandler(Of TTimePeriodChangedEventArgs)

    Public Event TimePeriodDeleting As EventHandler
    Public Event TimePeriodReset As EventHandler(Of TTimePeriodResetEventArgs)

#End Region


#End Region

    Public Property StartTime As TimeSpan
        Get
            Return _startTime
        End Get
        Set(value As TimeSpan)
            ' Captured before the write so StartTimeChanged can report the previous value; the new
            ' one is read from the sender.
            Dim ov As TimeSpan = _startTime

            ' A negative span has negative components, so -02:30 gives Hours -2 and Minutes -30,
            ' stored as 02:30 with Days unchanged.
            Dim Hour As Integer = If(value.Hours < 0, -1 * value.Hours, value.Hours)
            Dim Minute As Integer = If(value.Minutes < 0, -1 * value.Minutes, value.Minutes)
            Dim second As Integer = If(value.Seconds < 0, -1 * value.Seconds, value.Seconds)

            _startTime = New TimeSpan(value.Days, Hour, Minute, second)

            ' Both notifications fire on every assignment, even when the value is the same.
            OnPropertyChanged(StartTimeChangedEventArgs)

            RaiseEvent StartTimeChanged(Me, New TTimePeriodChangedEventArgs(ov))


        End Set
    End Property


    Public Property EndTime As TimeSpan
        Get
            Return _endTime
        End Get
        Set(value As TimeSpan)
            Dim ov As TimeSpan = _endTime


            ' Compared against the old end before it is overwritten, so EndDay listeners are told
            ' only when the weekday part actually moves.
            Dim newDay As Boolean = False
            If value.Days <> _endTime.Days Then
                newDay = True
            End If


            Dim Hour As Integer = If(value.Hours < 0, -1 * value.Hours, value.Hours)
            Dim Minute As Integer = If(value.Minutes < 0, -1 * value.Minutes, value.Minutes)
            Dim second As Integer = If(value.Seconds < 0, -1 * value.Seconds, value.Seconds)

            _endTime = New TimeSpan(value.Days, Hour, Minute, second)

            ' EndDay is announced before EndTime, and both before the typed EndTimeChanged event.
            If newDay Then OnPropertyChanged(EndDayChangedEventArgs)
            OnPropertyChanged(EndTimeChangedEventArgs)

            RaiseEvent EndTimeChanged(Me, New TTimePeriodChangedEventArgs(ov))


        End Set
    End Property

    Public Property Day As DayOfWeek
        Get
            ' The getter writes back to the field without any notification. Days above 6 drop to
            ' Sunday (0) rather than wrapping modulo 7.
            If _startTime.Days > 6 Then
                _startTime = _startTime.Subtract(New TimeSpan(_startTime.Days, 0, 0, 0))
            ElseIf _startTime.Days < 0 Then
                ' Adds whole weeks: Days -1 gives (6+1)\7 = 1, so 7 days are added and a whole-day
                ' span lands on 6; Days -8 gives 14\7 = 2, so 14 days are added.
                _startTime = _startTime.Add(New TimeSpan(((6 - _startTime.Days) \ 7) * 7, 0, 0, 0))
            End If
            Return _startTime.Days
        End Get
        Set(value As DayOfWeek)

            ' DayOfWeek is only 0 to 6, so a larger cast value becomes Sunday; the second branch
            ' tests the stored start, not the value, and forces Saturday whenever the stored day
            ' is negative.
            If value > 6 Then
                value = DayOfWeek.Sunday
            ElseIf _startTime.Days < 0 Then
                value = DayOfWeek.Saturday
            End If

            ' Swaps only the day part; subtracting Days and adding the new index leaves the clock
            ' time as it was.
            If _startTime.Days <> value Then
                _startTime = _startTime.Subtract(New TimeSpan(_startTime.Days, 0, 0, 0))
                _startTime = _startTime.Add(New TimeSpan(CInt(value), 0, 0, 0))
            End If

            ' Unlike the StartTime setter, no StartTimeChanged event is raised here, so listeners
            ' to that typed event miss weekday edits.
            OnPropertyChanged(StartTimeChangedEventArgs)
            OnPropertyChanged(DayChangedEventArgs)


        End Set
    End Property

    Public ReadOnly Property EndDay As DayOfWeek
        Get
            ' Same folding as the Day getter, applied to the end field; there is no setter, so the
            ' end weekday changes only through EndTime or the constructors.
            If _endTime.Days > 6 Then
                _endTime = _endTime.Subtract(New TimeSpan(_endTime.Days, 0, 0, 0))
            ElseIf _endTime.Days < 0 Then
                _endTime = _endTime.Add(New TimeSpan(((6 - _endTime.Days) \ 7) * 7, 0, 0, 0))
            End If
            Return _endTime.Days
        End Get

    End Property

    Public ReadOnly Property CrossesOverSaturday As Boolean
        Get
            ' Reading Day and EndDay normalizes both fields first. Saturday 22:00 to Sunday 02:00
            ' gives 6 > 0, which is true. Tuesday 22:00 to Tuesday 02:00 has equal days and
            ' compares full spans, so 22:00 > 02:00 is also true.
            Return (Me.Day > Me.EndDay) OrElse (Me.Day = Me.EndDay And Me.StartTime > Me.EndTime)
        End Get
    End Property

    Sub New()
        _startTime = New TimeSpan()
        _endTime = New TimeSpan()
    End Sub

    ''' <summary>
    ''' Both spans start at zero, so adding the day index yields day d at 00:00:00 for start and
    ''' end.
    ''' </summary>
    Sub New(ByVal day As DayOfWeek)
        Me.New()

        If _startTime.Days <> day Then
            _startTime = _startTime.Add(New TimeSpan(CInt(day), 0, 0, 0))
        End If

        If _endTime.Days <> day Then
            _endTime = _endTime.Add(New TimeSpan(CInt(day), 0, 0, 0))
        End If

    End Sub

    Sub New(ByVal day As DayOfWeek, ByVal start As TimeSpan, ByVal [end] As TimeSpan)

        ' Replaces whatever day the caller's span carries with the given weekday, keeping its
        ' clock time.
        If start.Days <> day Then
            start = start.Subtract(New TimeSpan(start.Days, 0, 0, 0))
            start = start.Add(New TimeSpan(CInt(day), 0, 0, 0))
        End If

        If [end].Days <> day Then
            [end] = [end].Subtract(New TimeSpan([end].Days, 0, 0, 0))
            [end] = [end].Add(New TimeSpan(CInt(day), 0, 0, 0))
        End If
        Dim startHours As Integer = If(start.Hours < 0, -1 * start.Hours, start.Hours)
        Dim startMinutes As Integer = If(start.Minutes < 0, -1 * start.Minutes, start.Minutes)
        Dim startSeconds As Integer = If(start.Seconds < 0, -1 * start.Seconds, start.Seconds)

        Dim endHours As Integer = If([end].Hours < 0, -1 * [end].Hours, [end].Hours)
        Dim endMinutes As Integer = If([end].Minutes < 0, -1 * [end].Minutes, [end].Minutes)
        Dim endSeconds As Integer = If([end].Seconds < 0, -1 * [end].Seconds, [end].Seconds)

        ' An end at hh:mm 00:00 (seconds ignored) is read as midnight that closes the day, so it
        ' moves to the next weekday: Friday (5) gives 6, and Saturday (6) wraps to Sunday (0).
        If endHours = 0 And endMinutes = 0 Then
            'Hack Starts Here. Happens when timeperiod is created for the entire day in TimePeriodPicker
            'the timeperiod control always comes back with end time 00:00 but it actually means tomorrow at 00:00. It happens in Picker and
            'suits most of the situations but in Resource Allocator it breaks things. The code below fixes the resuts of Resource Allocator.
            Dim endDayOri As Integer = If(CInt(day) + 1 < 7, CInt(day) + 1, 0)
            [end] = [end].Subtract(New TimeSpan([end].Days, 0, 0, 0))
            [end] = [end].Add(New TimeSpan(endDayOri, 0, 0, 0))
            'Hack Ends Here. Whole block of IF was introduced.
        ElseIf startHours = 0 And startMinutes = 0 Then
            start = start.Subtract(New TimeSpan(start.Days, 0, 0, 0))
            start = start.Add(New TimeSpan([end].Days, 0, 0, 0))
        End If

        ' The day comes from the possibly moved span, while the unsigned clock parts were computed
        ' before the move.
        _startTime = New TimeSpan(start.Days, startHours, startMinutes, startSeconds)
        _endTime = New TimeSpan([end].Days, endHours, endMinutes, endSeconds)


    End Sub

    ''' <summary>
    ''' Same steps as the three-argument constructor, but the end gets its own weekday.
    ''' </summary>
    Sub New(ByVal day As DayOfWeek, ByVal start As TimeSpan, ByVal [end] As TimeSpan, ByVal endDay As DayOfWeek)

        If start.Days <> day Then
            start = start.Subtract(New TimeSpan(start.Days, 0, 0, 0))
            start = start.Add(New TimeSpan(CInt(day), 0, 0, 0))
        End If

        If [end].Days <> endDay Then
            [end] = [end].Subtract(New TimeSpan([end].Days, 0, 0, 0))
            [end] = [end].Add(New TimeSpan(CInt(endDay), 0, 0, 0))
        End If
        Dim startHours As Integer = If(start.Hours < 0, -1 * start.Hours, start.Hours)
        Dim startMinutes As Integer = If(start.Minutes < 0, -1 * start.Minutes, start.Minutes)
        Dim startSeconds As Integer = If(start.Seconds < 0, -1 * start.Seconds, start.Seconds)

        Dim endHours As Integer = If([end].Hours < 0, -1 * [end].Hours, [end].Hours)
        Dim endMinutes As Integer = If([end].Minutes < 0, -1 * [end].Minutes, [end].Minutes)
        Dim endSeconds As Integer = If([end].Seconds < 0, -1 * [end].Seconds, [end].Seconds)

        ' The midnight rule uses the start day plus one, not endDay: Monday (1) with endDay
        ' Wednesday (3) and end 00:00 stores the end on Tuesday (2).
        If endHours = 0 And endMinutes = 0 Then
            'Hack Starts Here. Happens when timeperiod is created for the entire day in TimePeriodPicker
            'the timeperiod control always comes back with end time 00:00 but it actually means tomorrow at 00:00. It happens in Picker and
            'suits most of the situations but in Resource Allocator it breaks things. The code below fixes the resuts of Resource Allocator.
            Dim endDayOri As Integer = If(CInt(day) + 1 < 7, CInt(day) + 1, 0)
            [end] = [end].Subtract(New TimeSpan([end].Days, 0, 0, 0))
            [end] = [end].Add(New TimeSpan(endDayOri, 0, 0, 0))
            'Hack Ends Here. Whole block of IF was introduced.
        ElseIf startHours = 0 And startMinutes = 0 Then
            start = start.Subtract(New TimeSpan(start.Days, 0, 0, 0))
            start = start.Add(New TimeSpan([end].Days, 0, 0, 0))
        End If

        _startTime = New TimeSpan(start.Days, startHours, startMinutes, startSeconds)
        _endTime = New TimeSpan([end].Days, endHours, endMinutes, endSeconds)


    End Sub

#Region "Methods"

#Region "EventFiring"
    ''' <summary>
    ''' Only raises the event; the instance keeps its state, and any removal is up to the handlers.
    ''' </summary>
    Public Sub Delete()
        RaiseEvent TimePeriodDeleting(Me, New EventArgs)
    End Sub

    ''' <summary>
    ''' Carries the given period as NewValue; this instance's times are not copied or changed here.
    ''' </summary>
    Public Sub ResetTimePeriod(ByVal timePeriod As TimePeriod)
        RaiseEvent TimePeriodReset(Me, New TTimePeriodResetEventArgs(timePeriod))
    End Sub
#End Region
    ''' <summary>
    ''' Looks only at clock parts, so a period from Monday 00:00:00 to Tuesday 00:00:00 still counts
    ''' as zero.
    ''' </summary>
    Shared Function IsZero(ByVal tp As TimePeriod) As Boolean
        If tp.StartTime.Hours = 0 Then
            If tp.StartTime.Minutes = 0 Then
                If tp.StartTime.Seconds = 0 Then
                    If tp.EndTime.Hours = 0 Then
                        If tp.EndTime.Minutes = 0 Then
                            If tp.EndTime.Seconds = 0 Then
                                Return True
                            End If
                        End If
                    End If
                End If
            End If
        End If
        Return False
    End Function

    Public Overloads Function Equals(ByVal other As TimePeriod) As Boolean Implements IEquatable(Of TimePeriod).Equals
        ' Compares full spans, so equal clock times on different weekdays are unequal.
        Return (Not other Is Nothing) AndAlso (StartTime = other.StartTime And EndTime = other.EndTime)
    End Function

#Region "Dates"

    Function GetStartDate() As Date
        ' Start from today's date at the stored clock time, then move by the weekday difference.
        Dim d As Date = New Date(Now.Year, Now.Month, Now.Day, _startTime.Hours, _startTime.Minutes, _startTime.Seconds)

        'Handle Days
        If Now.DayOfWeek <> _startTime.Days Then
            ' Result stays in the Sunday-to-Saturday week containing today: on a Wednesday (3), a
            ' start day of Monday (1) moves back 2 days.
            d = d.AddDays(_startTime.Days - Now.DayOfWeek)
        End If

        Return d
    End Function

    Function GetEndDate() As Date
        Dim d As Date = New Date(Now.Year, Now.Month, Now.Day, _endTime.Hours, _endTime.Minutes, _endTime.Seconds)

        'Handle Days
        If Now.DayOfWeek <> _endTime.Days Then
            d = d.AddDays(_endTime.Days - Now.DayOfWeek)
        End If

        Return d
    End Function

    ''' <summary>
    ''' Only d's clock time and dow reach the field; shifting d by whole days leaves Hour, Minute
    ''' and Second unchanged. No notifications are raised.
    ''' </summary>
    Sub SetStartDate(ByVal d As Date, ByVal dow As DayOfWeek)

        'Handle Days
        If dow <> _endTime.Days Then
            d = d.AddDays(_endTime.Days - dow)
        End If

        Dim t As TimeSpan = New TimeSpan(dow, d.Hour, d.Minute, d.Second)
        _startTime = t

    End Sub

    ''' <summary>
    ''' As with SetStartDate, the field becomes dow plus d's clock time, with no notifications.
    ''' </summary>
    Sub SetEndDate(ByVal d As Date, ByVal dow As DayOfWeek)

        'Handle Days
        If dow <> _endTime.Days Then
            d = d.AddDays(_endTime.Days - dow)
        End If

        Dim t As TimeSpan = New TimeSpan(dow, d.Hour, d.Minute, d.Second)
        _endTime = t
    End Sub

#End Region

#End Region

#Region "IpropertyChanged"
    Event PropertyChanging As PropertyChangingEventHandler Implements INotifyPropertyChanging.PropertyChanging
    Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    ''' <summary>
    ''' Shared instances are reused for every notification, since they only carry the property name.
    ''' </summary>
    Private Shared DayChangedEventArgs As New PropertyChangedEventArgs("Day")
    Private Shared EndDayChangedEventArgs As New PropertyChangedEventArgs("EndDay")
    Private Shared StartTimeChangedEventArgs As New PropertyChangedEventArgs("StartTime")
    Private Shared EndTimeChangedEventArgs As New PropertyChangedEventArgs("EndTime")

    ''' <summary>
    ''' PropertyChanged is raised inside the delegate handed to MTDispatchHelper.BeginInvoke, so its
    ''' timing and thread follow that helper, while the typed events in the setters are raised
    ''' directly.
    ''' </summary>
    Protected Sub OnPropertyChanged(ByVal e As PropertyChangedEventArgs)
        MTDispatchHelper.BeginInvoke(
            Sub()
                RaiseEvent PropertyChanged(Me, e)
            End Sub)
    End Sub
#End Region

End Class

''' <summary>
''' Holds only the value before the change; handlers read the current value from the sender.
''' </summary>
Public Class TTimePeriodChangedEventArgs
    Inherits EventArgs

    Public Property OldValue As TimeSpan

    Public Sub New(oldValue As TimeSpan)
        Me.OldValue = oldValue
    End Sub
End Class

''' <summary>
''' Passes the replacement period to TimePeriodReset handlers, which decide how to apply it.
''' </summary>
Public Class TTimePeriodResetEventArgs
    Inherits EventArgs

    Public Property NewValue As TimePeriod

    Public Sub New(newValue As TimePeriod)
        Me.NewValue = newValue
    End Sub
End Class
