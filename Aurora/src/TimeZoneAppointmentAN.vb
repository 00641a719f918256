' Models a weekly recurring appointment for a Telerik schedule view and keeps it in step with a
' TimePeriod made of a start weekday and time and an end weekday and time. Setting TimePeriod
' places Start and End in the week two weeks before the current one. After that, the base
' PropertyChanged handler refreshes the cached fields and writes Start and End changes back into
' the TimePeriod, unless FreezeTimes is set. The same handler rebuilds Subject. The StartTime,
' EndTime, StartDay and EndDay setters replace either the time of day or the date in Start or End.
' HolidayAppointmentViewModel wraps these appointments in a TimeZoneAppointmentsList, an
' observable collection tagged with a holiday number.
Imports System.ComponentModel
Imports Telerik.Windows.Controls.ScheduleView
Imports Telerik.Windows.Controls

Friend Class TimeZoneAppointment
    Inherits Appointment
    Implements IEquatable(Of TimeZoneAppointment)

#Region " Class Scope Declarations "

#Disable Warning IDE1006 ' Naming Styles
    Private _timePeriod As TimePeriod
    Private _number As Integer
    Private _description As String
    Private _startTime As DateTime
    Private _endTime As DateTime
    ''' <summary>
    ''' The date 1000-01-01 serves as an "unset" marker, and the StartDay and EndDay getters test
    ''' for it before falling back to Start or End.
    ''' </summary>
    Private _startDay As DateTime = New DateTime(1000, 1, 1)
    Private _endDay As DateTime = New DateTime(1000, 1, 1)
    Private _isHolidayTimeZoneAppointment As Boolean
#Enable Warning IDE1006 ' Naming Styles

#End Region

    ''' <summary>
    ''' The setter rebuilds Subject. The holiday form shows only the times. The normal form adds the
    ''' start weekday, and also the end weekday when Start and End fall on different days of the
    ''' month, e.g. Monday 22:00 to Tuesday 02:00 gives "Monday: 22:00 - Tuesday: 02:00".
    ''' </summary>
    Public Property IsHolidayTimeZoneAppointment As Boolean
        Get
            Return _isHolidayTimeZoneAppointment
        End Get
        Set(value As Boolean)

            _isHolidayTimeZoneAppointment = value
            If _isHolidayTimeZoneAppointment Then
                Me.Subject = $"{Me.Start.ToString("HH:mm")} - {Me.End.ToString("HH:mm")}"
            Else
                Me.Subject = $"{Me.Start.ToString("dddd")}: {Me.Start.ToString("HH:mm")} - {If(Me.Start.Day = Me.End.Day, "", $"{Me.End.ToString("dddd")}: ")}{Me.End.ToString("HH:mm")}"
            End If
        End Set
    End Property

    ''' <summary>
    ''' While True, BasePropertyChanged still refreshes the cached fields but does not write Start
    ''' or End changes back into the TimePeriod.
    ''' </summary>
    Public Property FreezeTimes As Boolean
    Public Property EditSeries As Boolean

    Public ReadOnly Property StartString As String
        Get
            Return Me.Start.ToString("dddd HH:mm:ss")
        End Get
    End Property
    Public ReadOnly Property EndString As String
        Get
            Return Me.End.ToString("dddd HH:mm:ss")
        End Get
    End Property
    ''' <summary>
    ''' The setter builds Start and End from today's date and the period's hours, minutes and
    ''' seconds, then moves each to its weekday within the current week. If the period wraps past
    ''' the week's end, Start is pulled back seven days. Both are then moved back fourteen days. For
    ''' example, today Wednesday, Day 5 and EndDay 1 gives this Friday and this Monday, then last
    ''' Friday and Monday, then both shifted two weeks earlier.
    ''' </summary>
    Public Property TimePeriod As TimePeriod
        Get
            Return _timePeriod
        End Get
        Set(tp As TimePeriod)
            _timePeriod = tp
            If _timePeriod IsNot Nothing Then

                Dim startTime As New DateTime(Now.Year, Now.Month, Now.Day, _timePeriod.StartTime.Hours, _timePeriod.StartTime.Minutes, _timePeriod.StartTime.Seconds)
                If Now.DayOfWeek <> _timePeriod.Day Then
                    startTime = startTime.AddDays(_timePeriod.Day - Now.DayOfWeek)
                End If

                Dim endTime As New DateTime(Now.Year, Now.Month, Now.Day, _timePeriod.EndTime.Hours, _timePeriod.EndTime.Minutes, _timePeriod.EndTime.Seconds)
                If Now.DayOfWeek <> _timePeriod.EndDay Then
                    endTime = endTime.AddDays(_timePeriod.EndDay - Now.DayOfWeek)
                End If

                If (_timePeriod.Day > Me.TimePeriod.EndDay) Or ((_timePeriod.Day = _timePeriod.EndDay) And (_timePeriod.StartTime > _timePeriod.EndTime)) Then
                    startTime = startTime.AddDays(-7)
                End If
                startTime = startTime.AddDays(-14)
                endTime = endTime.AddDays(-14)
                Dim oldFreezeTimes As Boolean = Me.FreezeTimes
                ' Freezing stops BasePropertyChanged from writing the just-derived Start and End
                ' back into the same TimePeriod. The previous value is restored afterwards.
                Me.FreezeTimes = True

                Me.Start = startTime
                Me.End = endTime

                _startTime = startTime
                _endTime = endTime
                _startDay = startTime
                _endDay = endTime

                Me.FreezeTimes = oldFreezeTimes

                If Me.IsHolidayTimeZoneAppointment Then
                    Me.Subject = Me.Start.ToString("HH:mm") & " - " & Me.End.ToString("HH:mm")
                Else
                    Me.Subject = $"{Me.Start.ToString("dddd")}: {Me.Start.ToString("HH:mm")} - {If(Me.Start.Day = Me.End.Day, "", $"{Me.End.ToString("dddd")}: ")}{Me.End.ToString("HH:mm")}"
                End If
            End If
        End Set
    End Property

    Public Property ValvivioTimeZone As TimeZone

    ''' <summary>
    ''' Returns Start's time of day on each weekday, Sunday through Saturday, of Start's week, in
    ''' ascending order. For example, Start Wednesday 10:00 gives Sunday 10:00 through Saturday
    ''' 10:00 of that week.
    ''' </summary>
    Public ReadOnly Property StartDateSelectionOptions As ObjectModel.ObservableCollection(Of DateTime)
        Get
            ' When no TimePeriod exists, one is built from Start and End with the weekday number
            ' stored as the TimeSpan's days. Assigning it runs the TimePeriod setter, which moves
            ' Start and End.
            If _timePeriod Is Nothing Then
                Dim myTSstart As New TimeSpan(Me.Start.DayOfWeek, Me.Start.Hour, Me.Start.Minute, Me.Start.Second)
                Dim myTSend As New TimeSpan(Me.End.DayOfWeek, Me.End.Hour, Me.End.Minute, Me.End.Second)
                TimePeriod = New TimePeriod(myTSstart.Days, myTSstart, myTSend, myTSend.Days)
            End If

            Dim myDateList As New SortedSet(Of DateTime)
            For Each myDay As DayOfWeek In System.Enum.GetValues(GetType(DayOfWeek))
                Dim tempDate As New DateTime(Me.Start.Year, Me.Start.Month, Me.Start.Day, Me.Start.Hour, Me.Start.Minute, Me.Start.Second)

                tempDate = tempDate.AddDays(myDay - Me.Start.DayOfWeek)
                myDateList.Add(tempDate)
            Next

            Return New ObjectModel.ObservableCollection(Of DateTime)(myDateList.ToArray)
        End Get
    End Property

    ''' <summary>
    ''' Mirrors StartDateSelectionOptions, but uses End's week and time of day.
    ''' </summary>
    Public ReadOnly Property EndDateSelectionOptions As ObjectModel.ObservableCollection(Of DateTime)
        Get
            If _timePeriod Is Nothing Then
                Dim myTSstart As New TimeSpan(Me.Start.DayOfWeek, Me.Start.Hour, Me.Start.Minute, Me.Start.Second)
                Dim myTSend As New TimeSpan(Me.End.DayOfWeek, Me.End.Hour, Me.End.Minute, Me.End.Second)
                TimePeriod = New TimePeriod(myTSstart.Days, myTSstart, myTSend, myTSend.Days)
            End If

            Dim myDateList As New SortedSet(Of DateTime)
            For Each myDay As DayOfWeek In System.Enum.GetValues(GetType(DayOfWeek))
                Dim tempDate As New DateTime(Me.End.Year, Me.End.Month, Me.End.Day, Me.End.Hour, Me.End.Minute, Me.End.Second)

                tempDate = tempDate.AddDays(myDay - Me.End.DayOfWeek)
                myDateList.Add(tempDate)
            Next

            Return New ObjectModel.ObservableCollection(Of DateTime)(myDateList.ToArray)
        End Get
    End Property
    Public Property StartTime As DateTime
        Get
            Dim defaultEndTime As New DateTime(1000, 1, 1)
            ' A cached value at exactly midnight counts as not yet set, so the getter re-reads
            ' Start, unless Start is still the marker date.
            If (_startTime.TimeOfDay = defaultEndTime.TimeOfDay) And (Me.Start <> defaultEndTime.Date) Then
                _startTime = Me.Start
            End If
            Return _startTime
        End Get
        Set(dt As DateTime)
            ' Subtracting Start's hours, minutes and seconds and then adding dt's keeps Start's
            ' date while taking dt's time. For example, Tuesday 08:30 with dt 17:15 becomes
            ' Tuesday 17:15. Assigning Start then fires BasePropertyChanged.
            Dim st As DateTime = Me.Start

            st = st.AddHours(Me.Start.Hour * -1)
            st = st.AddHours(dt.Hour)
            st = st.AddMinutes(Me.Start.Minute * -1)
            st = st.AddMinutes(dt.Minute)
            st = st.AddSeconds(Me.Start.Second * -1)
            st = st.AddSeconds(dt.Second)

            _startDay = st
            _startTime = st
            Me.Start = st
        End Set
    End Property
    Public Property EndTime As DateTime

        Get
            Dim defaultEndTime As New DateTime(1000, 1, 1)
            If (_endTime.TimeOfDay = defaultEndTime.TimeOfDay) And (Me.End.Date <> defaultEndTime.Date) Then
                _endTime = Me.End
            End If
            Return _endTime
        End Get
        Set(dt As DateTime)
            ' Same splice as the StartTime setter, applied to End: End's date is kept and dt's
            ' hours, minutes and seconds are used.
            Dim et As DateTime = Me.End

            et = et.AddHours(Me.End.Hour * -1)
            et = et.AddHours(dt.Hour)
            et = et.AddMinutes(Me.End.Minute * -1)
            et = et.AddMinutes(dt.Minute)
            et = et.AddSeconds(Me.End.Second * -1)
            et = et.AddSeconds(dt.Second)

            _endDay = et
            _endTime = et
            Me.End = et
        End Set
    End Property


    Public Property StartDay As DateTime
        Get
            Dim defaultEndTime As New DateTime(1000, 1, 1)
            If (_startDay = defaultEndTime) And (Me.Start <> defaultEndTime.Date) Then
                _startDay = Me.Start
            End If
            Return _startDay
        End Get
        Set(dt As DateTime)
            ' Takes only the date from dt and the time from StartTime. For example, dt Friday
            ' 00:00 with StartTime 08:30 gives Friday 08:30.
            Dim st As DateTime = dt.Date
            st = st.AddHours(Me.StartTime.Hour)
            st = st.AddMinutes(Me.StartTime.Minute)
            st = st.AddSeconds(Me.StartTime.Second)

            _startDay = st
            _startTime = st
            Me.Start = st
        End Set
    End Property

    Public Property EndDay As DateTime
        Get
            Dim defaultEndTime As New DateTime(1000, 1, 1)
            If (_endDay = defaultEndTime) And (Me.End.Date <> defaultEndTime.Date) Then
                _endDay = Me.End
            End If
            Return _endDay
        End Get
        Set(dt As DateTime)
            ' Takes only the date from dt and the time from EndTime, then assigns End, which fires
            ' BasePropertyChanged.
            Dim et As DateTime = dt.Date
            et = et.AddHours(Me.EndTime.Hour)
            et = et.AddMinutes(Me.EndTime.Minute)
            et = et.AddSeconds(Me.EndTime.Second)

            _endDay = et
            _endTime = et
            Me.End = et
        End Set
    End Property

    Public ReadOnly Property TimePeriodHasEndPoints As Boolean
        Get
            Dim hasEndPoints As Boolean = True
            ' Returns False when either StartTime or EndTime is exactly 00:00:00.
            If (StartTime.Hour = 0 And StartTime.Minute = 0 And StartTime.Second = 0) Or
               (EndTime.Hour = 0 And EndTime.Minute = 0 And EndTime.Second = 0) Then
                hasEndPoints = False
            End If
            Return hasEndPoints
        End Get
    End Property

    Public ReadOnly Property TimePeriodHasNoEndPoint As Boolean
        Get
            Dim hasEndPoints As Boolean = True
            ' Returns False only when EndTime's time of day is exactly 00:00:00.
            If (EndTime.Hour = 0 And EndTime.Minute = 0 And EndTime.Second = 0) Then
                hasEndPoints = False
            End If
            Return hasEndPoints
        End Get
    End Property

    Public ReadOnly Property TimePeriodHasNoStartPoint As Boolean
        Get
            Dim hasStartPoints As Boolean = True
            ' Returns False only when StartTime's time of day is exactly 00:00:00.
            If (StartTime.Hour = 0 And StartTime.Minute = 0 And StartTime.Second = 0) Then
                hasStartPoints = False
            End If
            Return hasStartPoints
        End Get
    End Property

    ''' <summary>
    ''' Every instance starts as a weekly recurring series with EditSeries on. The handler is
    ''' attached here, so any later assignment to Start or End keeps the caches and the TimePeriod
    ''' in sync.
    ''' </summary>
    Public Sub New()
        Me.EditSeries = True
        Dim recurrencePattern As New RecurrencePattern()
        recurrencePattern.Frequency = RecurrenceFrequency.Weekly
        Dim rr As New RecurrenceRule(recurrencePattern)
        Me.RecurrenceRule = rr
        AddHandler MyBase.PropertyChanged, AddressOf BasePropertyChanged
    End Sub

    Public Sub New(tp As TimePeriod, Optional isHolidayTP As Boolean = False)
        Me.New()
        ' A Nothing period leaves Start and End untouched. The holiday flag is set afterwards so
        ' its setter builds Subject from the final times.
        If tp IsNot Nothing Then
            Me.TimePeriod = tp
        End If
        Me.IsHolidayTimeZoneAppointment = isHolidayTP
    End Sub

    Public Sub New(tp As TimePeriod, timeZone As TimeZone, Optional isHolidayTP As Boolean = False)
        Me.New(tp, isHolidayTP)
        Me.ValvivioTimeZone = timeZone
        ' Setting the flag again rebuilds Subject after the other constructor has run.
        Me.IsHolidayTimeZoneAppointment = isHolidayTP
    End Sub

    Public Overrides Function Copy() As IAppointment
        ' A fresh instance is used so that CopyFrom's TimePeriod and time handling applies to the
        ' copy.
        Dim myCopy As New TimeZoneAppointment()
        myCopy.CopyFrom(Me)
        Return myCopy
    End Function

    Public Overrides Sub CopyFrom(other As IAppointment)
        MyBase.CopyFrom(other)
        ' CType throws InvalidCastException when other is not a TimeZoneAppointment.
        Dim myOtherTimeZoneAppointment As TimeZoneAppointment = CType(other, TimeZoneAppointment)

        Me.IsHolidayTimeZoneAppointment = myOtherTimeZoneAppointment.IsHolidayTimeZoneAppointment

        ' FreezeTimes is left True afterwards. Later Start or End changes on this instance
        ' therefore do not reach its TimePeriod.
        Me.FreezeTimes = True
        Me.TimePeriod = myOtherTimeZoneAppointment.TimePeriod

        ' The TimePeriod setter has just recomputed Start and End, so the source's actual dates
        ' are restored here before the time caches are spliced.
        MyBase.Start = other.Start
        MyBase.End = other.End
        Me.EndTime = other.End
        Me.StartTime = other.Start
    End Sub

    Public Sub Delete()
        ' Delegates to the TimePeriod. With no TimePeriod assigned, this raises
        ' NullReferenceException.
        _timePeriod.Delete()
    End Sub

    Private Sub BasePropertyChanged(sender As Object, e As PropertyChangedEventArgs)
        ' The caches are refreshed before the frozen check, so they follow Start and End even
        ' while FreezeTimes is True.
        If e.PropertyName = "Start" Then
            _startTime = Me.Start
            _startDay = Me.Start
        ElseIf e.PropertyName = "End" Then
            _endTime = Me.End
            _endDay = Me.End
        End If

        If Not FreezeTimes Then
            If _timePeriod IsNot Nothing Then
                If e.PropertyName = "Start" Then
                    ' The weekday number becomes the TimeSpan's days. For example, Thursday
                    ' 09:15:00 gives 4.09:15:00.
                    Dim myTStart As New TimeSpan(Me.Start.DayOfWeek, Me.Start.Hour, Me.Start.Minute, Me.Start.Second)
                    _timePeriod.StartTime = myTStart


                    Me.OnPropertyChanged("TimePeriodHasEndPoints")
                ElseIf e.PropertyName = "End" Then
                    Dim myTEnd As New TimeSpan(Me.End.DayOfWeek, Me.End.Hour, Me.End.Minute, Me.End.Second)
                    _timePeriod.EndTime = myTEnd

                    Me.OnPropertyChanged("TimePeriodHasEndPoints")
                End If
            End If
        End If


        ' Setting Subject raises PropertyChanged again. Skipping Subject changes stops that from
        ' recursing forever.
        If e.PropertyName <> "Subject" Then
            If Me.IsHolidayTimeZoneAppointment Then
                ' This holiday format differs from the one in the IsHolidayTimeZoneAppointment
                ' setter. It numbers the weekday from 1, so Sunday gives "Holiday Type 1".
                Me.Subject = $"Holiday Type {((Me.Start.DayOfWeek) + 1).ToString} {Me.Start.ToString("HH:mm")} - {Me.End.ToString("HH:mm")}"
            Else
                Me.Subject = $"{Me.Start.ToString("dddd")}: {Me.Start.ToString("HH:mm")} - {If(Me.Start.Day = Me.End.Day, "", $"{Me.End.ToString("dddd")}: ")}{Me.End.ToString("HH:mm")}"
            End If
        End If

    End Sub

    ''' <summary>
    ''' Two appointments are equal when StartTime and EndTime match. Subject, recurrence and
    ''' TimePeriod are ignored.
    ''' </summary>
    Public Overloads Function Equals(ByVal other As TimeZoneAppointment) As Boolean Implements IEquatable(Of TimeZoneAppointment).Equals
        If other Is Nothing Then
            Return MyBase.Equals(other)
        Else
            Return Me.StartTime = other.StartTime And Me.EndTime = other.EndTime
        End If

    End Function

    Overloads Function Equals(other As Object) As Boolean
        If other Is Nothing Then
            Return MyBase.Equals(other)
        ElseIf Not TypeOf other Is TimeZoneAppointment AndAlso
               Not TypeOf other Is TimePeriod Then
            Return False
        Else
            If TypeOf other Is TimePeriod Then
                ' For a TimePeriod, the comparison encodes the weekday as days and drops seconds,
                ' so 09:15:30 on Monday matches 1.09:15:00.
                Dim TS_otherStart As TimeSpan = New TimeSpan(Me.StartTime.DayOfWeek, Me.StartTime.Hour, Me.StartTime.Minute, 0)
                Dim TS_otherEnd As TimeSpan = New TimeSpan(Me.EndTime.DayOfWeek, Me.EndTime.Hour, Me.EndTime.Minute, 0)

                Return TS_otherStart = CType(other, TimePeriod).StartTime And TS_otherEnd = CType(other, TimePeriod).EndTime
            ElseIf TypeOf other Is TimeZoneAppointment Then
                ' other is typed Object here, so its StartTime and EndTime are read through late
                ' binding.
                Return (Me.StartTime = other.StartTime) And (Me.EndTime = other.EndTime)
            Else
                Return False
            End If
        End If
    End Function

End Class

Friend Class HolidayAppointmentViewModel
    Public Property Appointments As TimeZoneAppointmentsList
    Public Property HolidayNumber As Integer
    Public Property TimeZoneSettingsBySite As TimeZoneSettingsBySite
    Public ReadOnly Property HolidayDayOfWeek As DayOfWeek
        Get
            Return HolidayViewModelDate.DayOfWeek
        End Get
    End Property
    Public ReadOnly Property HolidayViewModelDate As Date
        Get
            ' Gives the date in the current week whose weekday number equals HolidayNumber,
            ' keeping the current time of day. For example, today Thursday (4) with HolidayNumber
            ' 1 goes back three days to Monday.
            Dim holidayDate As Date = Now
            If Now.DayOfWeek <> HolidayNumber Then
                holidayDate = holidayDate.AddDays(HolidayNumber - Now.DayOfWeek)
            End If
            Return holidayDate
        End Get
    End Property

    Public Sub New(number As Integer, holidayAppointments As ObjectModel.ObservableCollection(Of TimeZoneAppointment), tzSettings As TimeZoneSettingsBySite)
        Me.HolidayNumber = number
        ' The list constructor copies the items into a new collection. Later additions to
        ' holidayAppointments do not appear in Appointments, although the appointment objects
        ' themselves are shared.
        Me.Appointments = New TimeZoneAppointmentsList(number, holidayAppointments)
        Me.TimeZoneSettingsBySite = tzSettings
    End Sub
End Class

''' <summary>
''' An observable list of appointments that carries the holiday number it belongs to, with -1 when
''' none is given.
''' </summary>
Friend Class TimeZoneAppointmentsList
    Inherits ObjectModel.ObservableCollection(Of TimeZoneAppointment)

    Private _holidayNumber As Integer

    Public ReadOnly Property HolidayNumber As Integer
        Get
            Return _holidayNumber
        End Get
    End Property

    Public Sub New()
        MyBase.New
        _holidayNumber = -1
    End Sub

    Public Sub New(holidayAppointments As ObjectModel.ObservableCollection(Of TimeZoneAppointment))
        MyBase.New(holidayAppointments)
        _holidayNumber = -1
    End Sub

    Public Sub New(number As Integer, holidayAppointments As ObjectModel.ObservableCollection(Of TimeZoneAppointment))
        MyBase.New(holidayAppointments)
        _holidayNumber = number
    End Sub

End Class
