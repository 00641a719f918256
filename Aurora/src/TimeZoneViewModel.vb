' Keeps a view model in step with a TimeZone. Each period in TimeZoneTimePeriods becomes a
' TimeZoneAppointment in Appointments, and each list in HolidayTimePeriods becomes a
' HolidayAppointmentViewModel of holiday appointments. The one-argument constructor and the
' TimeZone setter build these collections from scratch and subscribe to the time zone's
' PropertyChanged; the TimeZoneSettingsBySite setter routes through the TimeZone setter. After
' that, SynchronizeTimePeriodsAndAppointments updates the collections in place whenever the time
' zone reports a change to its period lists. Undo and redo from the StateManager arrive through
' Undoer and Redoer, which share RestoreState.
Imports System.Collections.ObjectModel
Imports System.Windows

Friend Class TimeZoneViewModel
    Inherits ViewModelBase
    Private _timeZone As TimeZone
    Private _timeZoneSettingsBySite As TimeZoneSettingsBySite
    ''' <summary>
    ''' Each event-args object is created once and reused for every notification of its property.
    ''' </summary>
    Public TimeZonePropertyChangedEventArgs As New System.ComponentModel.PropertyChangedEventArgs("TimeZone")
    Public TimeZoneSettingsBySitePropertyChangedEventArgs As New System.ComponentModel.PropertyChangedEventArgs("TimeZoneSettingsBySite")
    Public Holiday1PropertyChangedEventArgs As New System.ComponentModel.PropertyChangedEventArgs("Holiday1")
    Public Holiday2PropertyChangedEventArgs As New System.ComponentModel.PropertyChangedEventArgs("Holiday2")
    Public Holiday3PropertyChangedEventArgs As New System.ComponentModel.PropertyChangedEventArgs("Holiday3")
    ''' <summary>
    ''' The StateManager routes undo and redo requests to Undoer and Redoer, which replay recorded
    ''' property states.
    ''' </summary>
    Protected stateWatcher As New StateManager(AddressOf Undoer, AddressOf Redoer)

#Region "Undo/Redo"
    'this is to deal with time period changes when the appointment is changed, as it is complex to override the default behaviours.
    Private _selectedItemPrestates As List(Of PropertyStateMomento)


#End Region
#Region "Constructors"
    Sub New()
        MyBase.New()
        HolidayAppointments = New ObservableCollection(Of HolidayAppointmentViewModel)()
        Appointments = New TimeZoneAppointmentsList()
        Me.HolidayAppointments = New ObservableCollection(Of HolidayAppointmentViewModel)
    End Sub
#End Region
    ''' <summary>
    ''' Reports every property as valid, whatever name is passed.
    ''' </summary>
    Public Overrides Function Validate(propertyName As String) As Boolean
        Return True
    End Function
    ''' <summary>
    ''' Handles PropertyChanged from the wrapped time zone. Only the names TimeZoneTimePeriods and
    ''' HolidayTimePeriods cause work; any other name is ignored. Each branch removes stale
    ''' appointments first, so only current ones are left when periods are matched or new
    ''' appointments are created.
    ''' </summary>
    Private Sub SynchronizeTimePeriodsAndAppointments(sender As Object, e As System.ComponentModel.PropertyChangedEventArgs)
        'We are going to be reloading all events objects. We need to do a check here to see whether we have any appointments created from 
        'timearea, as we no longer need them anymore
        If e.PropertyName = "TimeZoneTimePeriods" Then
            If _timeZone IsNot Nothing Then
                ' Gathers appointments whose period has been dropped from the time zone. Removal
                ' waits until the loop ends because Appointments is being enumerated.
                Dim removedAppointments As New List(Of TimeZoneAppointment)
                For Each tza As TimeZoneAppointment In Appointments
                    If Not _timeZone.TimeZoneTimePeriods.Contains(tza.TimePeriod) Then
                        removedAppointments.Add(tza)
                    End If
                Next
                ' Add appointments whose times no longer match their time periods
                If _timeZone.Type = Enums.ScheduleTypes.TimeArea Then
                    ' This is combined in order to maintain rum count
                    Dim lst = Appointments.ToList
                    ' For time-area zones, an appointment whose start or end hour and minute no
                    ' longer match its period is also dropped, so the add loop below recreates it
                    ' with the new times. Example: an appointment at 09:00–17:00 whose period now
                    ' starts at 09:30 fails the minute check and is replaced.
                    For Each Appointment In lst.FindAll(Function(x)
                                                             If x.TimePeriod IsNot Nothing Then
                                                                 Return Not (x.StartTime.Hour = x.TimePeriod.StartTime.Hours AndAlso
                                                                     x.StartTime.Minute = x.TimePeriod.StartTime.Minutes AndAlso
                                                                     x.EndTime.Hour = x.TimePeriod.EndTime.Hours AndAlso
                                                                     x.EndTime.Minute = x.TimePeriod.EndTime.Minutes)
                                                             Else
                                                                 ' Appointments with no period are not picked up by
                                                                 ' this check.
                                                                 Return False
                                                             End If
                                                         End Function)
                        ' Skips appointments the first pass already queued, so each one is removed
                        ' once.
                        If Not removedAppointments.Contains(Appointment) Then
                            removedAppointments.Add(Appointment)
                        End If
                    Next
                End If
                'remove from the observable collection
                For Each tza As TimeZoneAppointment In removedAppointments
                    If Appointments.Contains(tza) Then Appointments.Remove(tza)
                Next
                'This should add any newly created time periods.
                For Each tp As TimePeriod In _timeZone.TimeZoneTimePeriods

                    ' Copied to a local so the lambda below captures this iteration's period.
                    Dim tParam As TimePeriod = tp
                    Dim tza As TimeZoneAppointment = Nothing

                    'Try getting by the timeperiod first
                    Dim appt = Appointments.ToList.FindAll(Function(x) x.TimePeriod IsNot Nothing AndAlso x.TimePeriod.Equals(tParam))
                    ' A single match is reused. Several matches for the same period are all
                    ' removed, which leaves tza as Nothing, so one fresh appointment is created
                    ' below.
                    If appt IsNot Nothing AndAlso appt.Count > 0 Then
                        If appt.Count = 1 Then
                            If appt(0).TimePeriod IsNot Nothing Then
                                tza = (appt(0))
                            Else
                                Appointments.Remove(tza)
                            End If
                        Else
                            For Each a In appt
                                Appointments.Remove(a)
                            Next
                        End If
                    End If

                    If tza Is Nothing Then
                        Appointments.Add(New TimeZoneAppointment(tp, _timeZone))
                    Else
                        ' Points the reused appointment at the period instance the time zone now
                        ' holds.
                        tza.TimePeriod = tp
                    End If


                Next
            Else
                ' With no time zone there are no periods, so every appointment is removed.
                Appointments.Clear()
            End If
            '***********************************************Holidays**********************************************
        ElseIf e.PropertyName = "HolidayTimePeriods" Then
            'sync holidaytimeperiods
            If _timeZone IsNot Nothing Then
                If Me.HolidayAppointments IsNot Nothing Then
                    'First, deal with the deletions
                    Dim removedHolidayAppointments As New List(Of List(Of TimeZoneAppointment))
                    For i As Integer = 0 To Me.HolidayAppointments.Count - 1
                        removedHolidayAppointments.Add(New List(Of TimeZoneAppointment))
                        For Each tza In Me.HolidayAppointments(i).Appointments
                            Dim pParam As TimeZoneAppointment = tza
                            ' Holiday view model i is checked against the time zone's holiday list
                            ' at the same position.
                            Dim tp = _timeZone.HolidayTimePeriods(i).Find(Function(x) x.Equals(pParam.TimePeriod))
                            If tp Is Nothing Then
                                removedHolidayAppointments(i).Add(tza)
                            End If
                        Next
                    Next
                    ' Adds a view model and an empty removal list for each holiday list beyond the
                    ' current count, so the index loops below stay in range. Example: with 1 view
                    ' model and 3 holiday lists, k runs from 1 to 2 and creates view models with
                    ' indices 1 and 2.
                    For k As Integer = Me.HolidayAppointments.Count To _timeZone.HolidayTimePeriods.Count - 1
                        Me.HolidayAppointments.Add(New HolidayAppointmentViewModel(k, New ObservableCollection(Of TimeZoneAppointment), _timeZoneSettingsBySite))
                        removedHolidayAppointments.Add(New List(Of TimeZoneAppointment))
                    Next
                    For j As Integer = 0 To _timeZone.HolidayTimePeriods.Count - 1
                        'remove from the observable collection
                        For Each tza As TimeZoneAppointment In removedHolidayAppointments(j)
                            Dim tzaParam As TimeZoneAppointment = tza
                            ' An appointment is removed only if it is still in that holiday's
                            ' collection.
                            Dim tzap = Me.HolidayAppointments(j).Appointments.FirstOrDefault(Function(x) x.Equals(tzaParam))
                            If tzap IsNot Nothing Then
                                Me.HolidayAppointments(j).Appointments.Remove(tza)
                            End If
                        Next

                    Next
                    'This should add any newly created time periods.
                    For t As Integer = 0 To _timeZone.HolidayTimePeriods.Count - 1
                        ' Appointments are matched to periods with Equals. A period with no match
                        ' gets a new holiday appointment (third argument True); a matched
                        ' appointment is pointed at the current period.
                        For Each tp As TimePeriod In _timeZone.HolidayTimePeriods(t)
                            Dim tza As TimeZoneAppointment = Me.HolidayAppointments(t).Appointments.FirstOrDefault(Function(x) x.TimePeriod IsNot Nothing AndAlso x.TimePeriod.Equals(tp))
                            If tza Is Nothing Then
                                Me.HolidayAppointments(t).Appointments.Add(New TimeZoneAppointment(tp, _timeZone, True))
                            Else
                                tza.TimePeriod = tp
                            End If
                        Next
                    Next
                End If
            Else
                If Me.HolidayAppointments IsNot Nothing Then
                    Me.HolidayAppointments.Clear()
                End If
            End If
        End If
    End Sub


    ''' <summary>
    ''' Builds both collections from the given time zone. A Nothing time zone leaves them empty and
    ''' subscribes to nothing.
    ''' </summary>
    Public Sub New(ByVal timeZone As TimeZone)
        Me.New()
        Me._timeZone = timeZone
        If _timeZone IsNot Nothing Then
            ID = _timeZone.ID

            For Each tp In _timeZone.TimeZoneTimePeriods
                Appointments.Add(New TimeZoneAppointment(tp, _timeZone))
            Next


            ' Each inner list of holiday periods becomes one HolidayAppointmentViewModel, whose
            ' index is its position in HolidayTimePeriods.
            Dim c As List(Of List(Of TimePeriod)) = _timeZone.HolidayTimePeriods
            Dim index As Integer = 0
            For Each child As List(Of TimePeriod) In c
                Dim l As New ObservableCollection(Of TimeZoneAppointment)
                For Each tp In child
                    l.Add(New TimeZoneAppointment(tp, _timeZone, True))
                Next

                Me.HolidayAppointments.Add(New HolidayAppointmentViewModel(index, l, Me._timeZoneSettingsBySite))
                index += 1
            Next

            'Subscribe to the TimeZones TimePeriods property
            AddHandler CType(_timeZone, UniqueBase).PropertyChanged, AddressOf SynchronizeTimePeriodsAndAppointments
        End If

    End Sub

    Public Property Appointments As TimeZoneAppointmentsList


    Public Property HolidayAppointments As ObservableCollection(Of HolidayAppointmentViewModel)

    ''' <summary>
    ''' Holiday1, Holiday2 and Holiday3 return the first three holiday view models by position, or
    ''' Nothing when there are fewer lists. They are computed on each read, so the TimeZone setter
    ''' must raise their change notifications after it rebuilds HolidayAppointments.
    ''' </summary>
    Public ReadOnly Property Holiday1 As HolidayAppointmentViewModel
        Get
            If Me.HolidayAppointments.Count > 0 Then
                Return Me.HolidayAppointments(0)
            Else
                Return Nothing
            End If
        End Get
    End Property

    Public ReadOnly Property Holiday2 As HolidayAppointmentViewModel
        Get
            If Me.HolidayAppointments.Count > 1 Then
                Return Me.HolidayAppointments(1)
            Else
                Return Nothing
            End If
        End Get
    End Property

    Public ReadOnly Property Holiday3 As HolidayAppointmentViewModel
        Get
            If Me.HolidayAppointments.Count > 2 Then
                Return Me.HolidayAppointments(2)
            Else
                Return Nothing
            End If
        End Get
    End Property

    ''' <summary>
    ''' Evaluated on every read, so bindings get the current date and time rather than a fixed
    ''' value.
    ''' </summary>
    Public ReadOnly Property Today As Date
        Get
            Return Now
        End Get
    End Property

#Region "Properties"

    Public Property TimeZone As TimeZone
        Get
            Return _timeZone
        End Get
        Set(value As TimeZone)
            ' Detaches the handler from the old time zone first, so its later changes no longer
            ' resync this view model.
            If _timeZone IsNot Nothing Then
                RemoveHandler CType(_timeZone, UniqueBase).PropertyChanged, AddressOf SynchronizeTimePeriodsAndAppointments
            End If
            _timeZone = value
            ' Both collections are rebuilt from scratch rather than synchronized, so the existing
            ' appointment objects are discarded.
            Me.HolidayAppointments.Clear()
            Me.Appointments.Clear()
            If _timeZone IsNot Nothing Then
                ID = _timeZone.ID
                For Each tp As TimePeriod In _timeZone.TimeZoneTimePeriods
                    Appointments.Add(New TimeZoneAppointment(tp, _timeZone))
                Next

                Dim c As List(Of List(Of TimePeriod)) = _timeZone.HolidayTimePeriods
                Dim index As Integer = 0
                For Each child As List(Of TimePeriod) In c
                    Dim l As New ObservableCollection(Of TimeZoneAppointment)
                    For Each tp In child
                        l.Add(New TimeZoneAppointment(tp, _timeZone, True))
                    Next
                    Me.HolidayAppointments.Add(New HolidayAppointmentViewModel(index, l, _timeZoneSettingsBySite))
                    index += 1
                Next

                'Subscribe to the TimeZones TimePeriods property
                AddHandler CType(_timeZone, UniqueBase).PropertyChanged, AddressOf SynchronizeTimePeriodsAndAppointments
            End If
            ' Holiday1, Holiday2 and Holiday3 are raised too because they derive from the rebuilt
            ' HolidayAppointments.
            RaisePropertyChangedEvent(Me, TimeZonePropertyChangedEventArgs)
            RaisePropertyChangedEvent(Me, Holiday1PropertyChangedEventArgs)
            RaisePropertyChangedEvent(Me, Holiday2PropertyChangedEventArgs)
            RaisePropertyChangedEvent(Me, Holiday3PropertyChangedEventArgs)
        End Set
    End Property

    Public Property TimeZoneSettingsBySite As TimeZoneSettingsBySite
        Get
            Return _timeZoneSettingsBySite
        End Get
        Set(value As TimeZoneSettingsBySite)
            ' The field is set before the TimeZone setter runs, so the holiday view models built
            ' there receive the new settings object.
            _timeZoneSettingsBySite = value
            If value IsNot Nothing Then
                Me.TimeZone = _timeZoneSettingsBySite.TimeZone
            Else
                Me.TimeZone = Nothing
            End If
            RaisePropertyChangedEvent(Me, TimeZoneSettingsBySitePropertyChangedEventArgs)

        End Set
    End Property

#End Region

#Region "Undo/Redo"

    ''' <summary>
    ''' Undo applies the recorded values in their recorded roles; Redoer below passes False to swap
    ''' them.
    ''' </summary>
    Private Sub Undoer(ByVal e As StateMomentoEventArgs)
        RestoreState(e.StateMomento.PropertyStates, True)
    End Sub

    Private Sub Redoer(ByVal e As StateMomentoEventArgs)
        RestoreState(e.StateMomento.PropertyStates, False)
    End Sub

    ''' <summary>
    ''' Replays each recorded property state. The undo flag only decides which array is treated as
    ''' the original values.
    ''' </summary>
    Private Sub RestoreState(ByVal propertyStates() As PropertyStateMomento, ByVal undo As Boolean)
        For Each p As PropertyStateMomento In propertyStates
            Dim originalValues As Object()
            Dim newValues As Object()
            ' Example: for a state with OriginalValues A and NewValues B, undo gives
            ' originalValues A, while redo gives originalValues B.
            If undo Then
                originalValues = p.OriginalValues
                newValues = p.NewValues
            Else
                originalValues = p.NewValues
                newValues = p.OriginalValues
            End If

            If p IsNot Nothing AndAlso p.ObjectEffected IsNot Nothing Then
                For i As Integer = 0 To p.PropertyNames.Length - 1
                    Dim effectedTimeZone As TimeZone = p.ObjectEffected
                    Select Case p.PropertyNames(i)
                        ' When the state being restored had no time periods, the period list is
                        ' emptied directly.
                        Case "TimeZoneTimePeriods"
                            'We must remove TimeZoneTimePeriods first, before we restore previous state
                            If originalValues Is Nothing Then
                                effectedTimeZone.TimeZoneTimePeriods.Clear()
                            Else
                            End If

                        ' Continue For moves on to this state's next property name, so deletions
                        ' are not handled here.
                        Case "Deleted"
                            'not going to handle this here.
                            Continue For

                    End Select
                Next

                ' Only affected objects that are FrameworkElements are asked to redraw.
                If TypeOf p.ObjectEffected Is FrameworkElement Then
                    CType(p.ObjectEffected, FrameworkElement).InvalidateVisual()
                End If
            End If
        Next


    End Sub

#End Region
End Class
