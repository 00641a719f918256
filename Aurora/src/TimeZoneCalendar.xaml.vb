Imports System.ComponentModel.DataAnnotations
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Input
Imports System.Windows.Markup
Imports Valvivio.Enums
Imports Valvivio.ResourceTools.LocalizationExtension
Imports Telerik.Windows.Controls
Imports Telerik.Windows.Controls.ScheduleView


Partial Public Class TimeZoneCalendar

    Private stylesDictionary As New ResourceDictionary
    Private copiedAppointments As New List(Of TimeZoneAppointment)
    Private vmPropertyChangedHandler As System.ComponentModel.PropertyChangedEventHandler = AddressOf TimeZoneVMPropertyChanged

#Region "Properties"
    ''' <summary>
    ''' XAML and bindings set this through SetValue, bypassing the CLR wrapper below. Changes
    ''' therefore reach SetWidth, which sizes the containers. The default NaN leaves them sized by
    ''' layout.
    ''' </summary>
    Public Shared ReadOnly ScheduleViewWidthProperty As DependencyProperty = DependencyProperty.Register("ScheduleViewWidth", GetType(Double), GetType(TimeZoneCalendar), New UIPropertyMetadata(Double.NaN, AddressOf ScheduleViewWidthPropertyChanged))

    Public ReadOnly Property UIIsValid()
        Get
            ' Only the name box's validation is reflected here; the schedules are not consulted.
            Return Not Me.txt_Name.GetBindingExpression(TextBox.TextProperty).HasError
        End Get
    End Property

    ''' <summary>
    ''' This is untyped, so it reads and writes Object. It sets the four views' widths directly and
    ''' does not touch the dependency property.
    ''' </summary>
    Public Property ScheduleViewWidth
        Get
            Return schv.Width
        End Get
        Set(ByVal value)
            schv.Width = CDbl(value)
            holiday1Schv.Width = CDbl(value)
            holiday2Schv.Width = CDbl(value)
            holiday3Schv.Width = CDbl(value)
        End Set
    End Property

    Private Shared Sub ScheduleViewWidthPropertyChanged(ByVal sender As System.Windows.DependencyObject, ByVal e As System.Windows.DependencyPropertyChangedEventArgs)
        Dim c As TimeZoneCalendar = CType(sender, TimeZoneCalendar)
        ' e.NewValue is an Object converted to Double on the call, so a value that cannot convert
        ' throws here.
        c.SetWidth(e.NewValue)
    End Sub

    Private Sub SetWidth(ByVal value As Double)
        SchedulesContainer.Width = value
        HolidaySchedulesContainer.Width = value
        schv.InvalidateMeasure()
        holiday1Schv.InvalidateMeasure()
        holiday2Schv.InvalidateMeasure()
        holiday3Schv.InvalidateMeasure()
        HolidaySchedulesContainer.InvalidateMeasure()
    End Sub

#End Region

    Public Sub New()
        InitializeComponent()
        Me.stylesDictionary.Source = New Uri("pack://application:,,,/Resources/Styles/RadScheduleViewForTimeZones.xaml")
        ' This must follow InitializeComponent, because ClearAllSelections uses all four views.
        Me.ClearAllSelections()
    End Sub

#Region "Timezones"

    Private Sub TimeZoneCalendar_DataContextChanged(ByVal sender As Object, ByVal e As System.Windows.DependencyPropertyChangedEventArgs) Handles Me.DataContextChanged


        ' Every time the data context changes, we need to clear all selected appointments
        Me.ClearAllSelections()

        Dim oldVm As TimeZoneViewModel = TryCast(e.OldValue, TimeZoneViewModel)
        If oldVm IsNot Nothing Then
            RemoveHandler oldVm.PropertyChanged, vmPropertyChangedHandler
        End If

        If TypeOf Me.DataContext Is TimeZoneViewModel Then
            Dim vm As TimeZoneViewModel = TryCast(Me.DataContext, TimeZoneViewModel)
            If vm IsNot Nothing Then
                AddHandler vm.PropertyChanged, vmPropertyChangedHandler
            End If

        ElseIf TypeOf Me.DataContext Is TimeZone Then
            'If we are reverting to our original time zone object, then we will want to 
            'refresh the new view model
            Dim origTimeZone As TimeZone = TryCast(Me.DataContext, TimeZone)
            Dim vm As New TimeZoneViewModel(origTimeZone)
            ' The new view model goes on the inner grid only. Me.DataContext stays the TimeZone,
            ' so the CurrentDate block below is skipped for this case.
            Me.TZDetails.DataContext = vm
        End If

        ' Set the CurrentDate of every schedule view so that its appointments are displayed
        If Not Me.DataContext Is Nothing Then

            If TypeOf Me.DataContext Is TimeZoneViewModel Then
                ' Cast datacontext to our ViewModel object
                Dim vm As TimeZoneViewModel = TryCast(Me.DataContext, TimeZoneViewModel)

                If Not Me.schv Is Nothing Then
                    ' Each view only shows appointments near its CurrentDate. The weekly view
                    ' moves to the view model's week, and each holiday view moves to its own
                    ' holiday date.
                    Me.schv.CurrentDate = vm.Today
                End If

                If Not Me.holiday1Schv Is Nothing Then
                    Me.holiday1Schv.CurrentDate = vm.Holiday1.HolidayViewModelDate
                End If

                If Not Me.holiday2Schv Is Nothing Then
                    Me.holiday2Schv.CurrentDate = vm.Holiday2.HolidayViewModelDate
                End If

                If Not Me.holiday3Schv Is Nothing Then
                    Me.holiday3Schv.CurrentDate = vm.Holiday3.HolidayViewModelDate
                End If

            End If
        End If

        Me.txt_Name.Focus()

    End Sub

    Private Sub TimeZoneVMPropertyChanged(ByVal sender As TimeZoneViewModel, ByVal e As System.ComponentModel.PropertyChangedEventArgs)

        ' Every time a property of the view model changes, we need to clear all selected appointments
        Me.ClearAllSelections()

    End Sub

    Private Sub schv_AppointmentCreated(ByVal sender As Object, ByVal e As Telerik.Windows.Controls.AppointmentCreatedEventArgs) Handles schv.AppointmentCreated


        Dim vm As TimeZoneViewModel = CType(CType(sender, ScheduleViewBase).DataContext, TimeZoneViewModel)
        If vm IsNot Nothing Then


            ' Check if they have reached the maximum allowed time zones for a site. If so then no more time zones can be added
            Dim numOfTimeZones As Integer = CType(vm.TimeZoneSettingsBySite.Parent, Site).TimeZones.NumberOfSchedules
            ' Times are encoded as a time of week: TimeSpan days hold the DayOfWeek (Sunday = 0)
            ' and the rest holds the time of day. For example, Wednesday 14:30 becomes 3.14:30:00.
            ' Every comparison between periods in this class relies on this encoding.
            Dim newStartTime As TimeSpan = CType(e.CreatedAppointment, TimeZoneAppointment).Start.TimeOfDay.Add(New TimeSpan(CInt(e.CreatedAppointment.Start.DayOfWeek), 0, 0, 0))
            Dim newEndTime As TimeSpan = CType(e.CreatedAppointment, TimeZoneAppointment).End.TimeOfDay.Add(New TimeSpan(CInt(e.CreatedAppointment.End.DayOfWeek), 0, 0, 0))
            Dim tp As New TimePeriod(e.CreatedAppointment.Start.DayOfWeek, newStartTime, newEndTime, e.CreatedAppointment.End.DayOfWeek)

            Try
                'if adding new appointment not occurrence, add to given dataContext timezone with associating timeperiod
                vm.TimeZone.AddTimePeriod(tp)

            Catch veex As ValidationException

                ' Any ValidationException from the add is reported with this fixed text, not with
                ' the exception's own message.
                MessageBox.Show(GetResource("UnspportedMultiDayTimeBlocksSpan", Nothing), GetResource("TimeZone", Nothing), MessageBoxButton.OK, MessageBoxImage.Error)

            End Try

            ' The limit check runs after the add. Reaching exactly 510 warns only when this
            ' creation changed the count. Going above 510 warns every time that the settings will
            ' not be saved.
            If numOfTimeZones <> CType(vm.TimeZoneSettingsBySite.Parent, Site).TimeZones.NumberOfSchedules AndAlso CType(vm.TimeZoneSettingsBySite.Parent, Site).TimeZones.NumberOfSchedules = 510 Then
                MessageBox.Show(GetResource("ReachedMaxTimeZones", Nothing), GetResource("TimeZone", Nothing), MessageBoxButton.OK, MessageBoxImage.Error)
            ElseIf CType(vm.TimeZoneSettingsBySite.Parent, Site).TimeZones.NumberOfSchedules > 510 Then
                MessageBox.Show(GetResource("ReachedMaxSchedules", Nothing) & Environment.NewLine & GetResource("CurrentTimeZoneSettingsWillNotBeSaved", Nothing), GetResource("TimeZone", Nothing), MessageBoxButton.OK, MessageBoxImage.Error)
            End If
        End If

    End Sub

    Private Sub schv_AppointmentDeleted(ByVal sender As Object, ByVal e As AppointmentDeletedEventArgs) Handles schv.AppointmentDeleted

        DeleteAppointment(CType(e.Appointment, TimeZoneAppointment))


    End Sub

    ''' <summary>
    ''' Dragging/resizing appointment in scheulview or accessing appointment attributes will bind the values to the occurence. 
    ''' Subsequently changes of appointment attributes will not update visual tree value until datacontext is reset. 
    ''' This enforces the binded occurence to update ensuring visuals are connected to the viewmodel
    ''' </summary>
    Private Sub schv_AppointmentEdited(ByVal sender As Object, ByVal e As Telerik.Windows.Controls.AppointmentEditedEventArgs) Handles schv.AppointmentEdited

        Dim appt As TimeZoneAppointment = CType(e.Appointment, TimeZoneAppointment)

        ' In a case where an existing recurring appointment was edited, we have to be extra special
        ' careful because of the way the release/recreate of the appointment occurs (reason below)
        If Not Me.schv.EditedOccurrence Is Nothing AndAlso Not Me.schv.EditedOccurrence Is e.Appointment Then

            ' The point of this block of code is to release the existing occurrence    
            ' and then completely create a new OCCURRENCE and appointment on the fly

            Dim tza As TimeZoneAppointment = CType(Me.schv.EditedOccurrence.Appointment, TimeZoneAppointment)

            Dim vm As TimeZoneViewModel = TryCast(Me.DataContext, TimeZoneViewModel)
            If vm IsNot Nothing Then


                Dim tempStartTime As TimeSpan = tza.Start.TimeOfDay.Add(New TimeSpan(CInt(tza.Start.DayOfWeek), 0, 0, 0))

                Dim tempEndTime As TimeSpan = tza.End.TimeOfDay.Add(New TimeSpan(CInt(tza.End.DayOfWeek), 0, 0, 0))
                ' For the two EPlex types, a block whose time of week ends before it starts is
                ' refused. For example, Sat 22:00 to Sun 02:00 gives 6.22:00 > 0.02:00. The edit
                ' is then marked handled and left.
                If (vm.TimeZone.Type = ScheduleTypes.EPlex2Schedules OrElse vm.TimeZone.Type = ScheduleTypes.EPlexSchedules1) AndAlso tempStartTime > tempEndTime Then
                    MessageBox.Show(Utils.GetDataValidationResource("UnspportedMultiDayTimeBlocksSpan"), GetResource("TimeZone", Nothing), MessageBoxButton.OK, MessageBoxImage.Error)
                    e.Handled = True
                    Return
                End If
                Dim tp As New TimePeriod(tza.Start.DayOfWeek, tempStartTime, tempEndTime, tza.End.DayOfWeek)


                ' In this code body, we do assume that there is a 1 to 1 relationship between AppointmentItem and MasterAppointment OF THE TIMEZONE DETAIL PAGE
                ' One Appointment Item, ONE master appointment and ONE master appointment occurrence.  This does NOT hold true for the main screen CALENDAR

                appt.Delete()
                tza.Delete()
                ' The period is added only after both visual items are deleted, so the rebuilt
                ' block is the only one left for this time.
                vm.TimeZone.AddTimePeriod(tp)
            End If

        Else


            Dim tempStartTime As TimeSpan = e.Appointment.Start.TimeOfDay.Add(New TimeSpan(CInt(e.Appointment.Start.DayOfWeek), 0, 0, 0))

            Dim tempEndTime As TimeSpan = e.Appointment.End.TimeOfDay.Add(New TimeSpan(CInt(e.Appointment.End.DayOfWeek), 0, 0, 0))
            ' For the two EPlex types, a block whose time of week ends before it starts is
            ' refused. For example, Sat 22:00 to Sun 02:00 gives 6.22:00 > 0.02:00.
            If (appt.ValvivioTimeZone.Type = ScheduleTypes.EPlex2Schedules OrElse appt.ValvivioTimeZone.Type = ScheduleTypes.EPlexSchedules1) AndAlso tempStartTime > tempEndTime Then
                MessageBox.Show(Utils.GetDataValidationResource("UnspportedMultiDayTimeBlocksSpan"), GetResource("TimeZone", Nothing), MessageBoxButton.OK, MessageBoxImage.Error)
                e.Handled = True
                Return
            End If

            ' The days part of each TimeSpan already holds the DayOfWeek, so casting Days back
            ' gives the start and end day.
            Dim tp As New TimePeriod(CType(tempStartTime.Days, DayOfWeek), tempStartTime, tempEndTime, CType(tempEndTime.Days, DayOfWeek))
            ' A changed period is updated in place. An unchanged one is removed and re-added as a
            ' new TimeZoneAppointment so that the visuals rebind to the view model.
            If Not tp.Equals(appt.TimePeriod) Then
                appt.TimePeriod.ResetTimePeriod(tp)
            Else
                CType(Me.schv.AppointmentsSource, TimeZoneAppointmentsList).Remove(appt)
                CType(Me.schv.AppointmentsSource, TimeZoneAppointmentsList).Add(New TimeZoneAppointment(appt.TimePeriod, appt.ValvivioTimeZone, appt.IsHolidayTimeZoneAppointment))
            End If


        End If
        ' FreezeTimes was set when the edit began and must be cleared on every path that gets
        ' here. The early returns above leave it set.
        appt.FreezeTimes = False

    End Sub

    Private Sub schv_AppointmentEditing(ByVal sender As Object, ByVal e As AppointmentEditingEventArgs) Handles schv.AppointmentEditing


        Dim tempStartTime As TimeSpan = New TimeSpan(CInt(e.Appointment.Start.DayOfWeek), e.Appointment.Start.Hour, e.Appointment.Start.Minute, e.Appointment.Start.Second)
        Dim tempEndTime As TimeSpan = New TimeSpan(CInt(e.Appointment.End.DayOfWeek), e.Appointment.End.Hour, e.Appointment.End.Minute, e.Appointment.End.Second)

        Dim tp As New TimePeriod(e.Appointment.Start.DayOfWeek, tempStartTime, tempEndTime, e.Appointment.End.DayOfWeek)
        Dim appt As TimeZoneAppointment = CType(e.Appointment, TimeZoneAppointment)
        ' FreezeTimes is held from here until AppointmentEdited clears it.
        appt.FreezeTimes = True

    End Sub

    Private Sub schv_Loaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles schv.Loaded

        ' Clear Selections
        Me.ClearAllSelections()

        Me.txt_Name.Focus()

    End Sub

    Private Sub schv_PreviewKeyDown(ByVal sender As Object, ByVal e As System.Windows.Input.KeyEventArgs) Handles schv.PreviewKeyDown


        ' The main UI leverages the rad selection of the control.
        ' We can check for keystrokes, and so in order to leverage more generic copying and pasting utilities for the main UI 
        ' we can perform pasting of items via the keystrokes

        ' In the case where they hit Ctrl+C, flag the current selected appointments to copy
        If e.KeyboardDevice.Modifiers = ModifierKeys.Control And e.Key = System.Windows.Input.Key.C Then

            ' First, we can leverage the Rad selection to flag appointments to copy/paste
            If Me.schv.SelectedAppointments.Count = 0 Then
                SelectAppointments(Me.schv)
            End If

            CopyAppointments(Me.schv)
            e.Handled = True

            ' For pasting, they simply must have something selected
        ElseIf e.KeyboardDevice.Modifiers = ModifierKeys.Control And e.Key = System.Windows.Input.Key.V Then

            PasteAppointments(Me.schv)
            e.Handled = True

            ' For inserting, they simply must have something selected
            ' Then, we can insert a new time period
        ElseIf e.KeyboardDevice.Modifiers = ModifierKeys.Control And e.Key = System.Windows.Input.Key.N Then

            InsertNewTimePeriod(Me.schv)
            e.Handled = True

        ElseIf e.Key = System.Windows.Input.Key.Delete Then
            Me.SelectAppointments(Me.schv)

            ' ToList iterates a copy, so the loop does not depend on SelectedAppointments staying
            ' unchanged while periods are removed.
            For Each item As IOccurrence In (Me.schv.SelectedAppointments).ToList

                If TypeOf item Is TimeZoneAppointment Then
                    Me.DeleteAppointment(CType(item, TimeZoneAppointment))
                ElseIf TypeOf item Is Occurrence Then
                    'get corresponding appointment from the view model appointments and delete
                    Dim advm As TimeZoneViewModel = CType(CType(sender, FrameworkElement).DataContext, TimeZoneViewModel)
                    ' The occurrence is matched to a view model appointment by day of week and
                    ' start time only; the date and end are ignored. The first match wins.
                    Dim itemToDelete = advm.Appointments.FirstOrDefault(Function(appt) appt.Start.DayOfWeek = (CType(item, Occurrence)).Start.DayOfWeek And appt.Start.Hour = (CType(item, Occurrence)).Start.Hour And appt.Start.Minute = (CType(item, Occurrence)).Start.Minute And appt.Start.Second = (CType(item, Occurrence)).Start.Second)
                    If Not itemToDelete Is Nothing Then
                        'Should be relevant to the original series of data stored in tz
                        DeleteAppointment(itemToDelete)
                    End If
                End If
            Next

            schv.SelectedAppointments.Clear()

        End If

        ' Every Control combination is swallowed here, including ones not handled above, so none
        ' of them reach the schedule view.
        If e.KeyboardDevice.Modifiers = ModifierKeys.Control Then
            e.Handled = True
        End If

    End Sub

    Private Sub schv_ShowDialog(ByVal sender As Object, ByVal e As Telerik.Windows.Controls.ShowDialogEventArgs) Handles schv.ShowDialog

        ' This restricts the decision of to delete an occurrence or an entire series
        If e.DialogViewModel.GetType Is GetType(Telerik.Windows.Controls.RecurrenceChoiceDialogViewModel) Then
            Dim dvm As RecurrenceChoiceDialogViewModel = CType(e.DialogViewModel, RecurrenceChoiceDialogViewModel)
            dvm.IsSeriesModeSelected = True
            e.DefaultDialogResult = True
            e.Cancel = True

        ElseIf e.DialogViewModel.GetType Is GetType(AppointmentDialogViewModel) Then
            Dim dvm As AppointmentDialogViewModel = CType(e.DialogViewModel, AppointmentDialogViewModel)

        ElseIf e.DialogViewModel.GetType Is GetType(ConfirmDialogViewModel) Then
            'Disallow delete occurence behavior and choicebox
            e.Handled = True
            e.Cancel = True

        End If

    End Sub

    Private Sub DialogViewModelDeleteConfirmed(ByVal sender As Object, ByVal e As EventArgs)
        For Each item In CType(sender, ConfirmDialogViewModel).Appointments

            If TypeOf item Is Occurrence Then
                Me.DeleteAppointment(CType(CType(item, Occurrence).Appointment, TimeZoneAppointment))

            ElseIf TypeOf item Is TimeZoneAppointment Then
                Me.DeleteAppointment(CType(item, TimeZoneAppointment))

            End If

        Next
    End Sub


    ''' <summary>
    ''' The argument must not be Nothing: its ValvivioTimeZone is read before the check. Removal
    ''' goes through the time zone, and the appointment list follows from that.
    ''' </summary>
    Private Sub DeleteAppointment(ByVal appointmentToDelete As TimeZoneAppointment)
        ' this appointment should already be coming from the view model so it should already have a 
        ' valvivioTimeZone object satisfying the "Is Not Nothing" block below
        Dim sc As TimeZone = appointmentToDelete.ValvivioTimeZone

        ' Remember, ONE valviviotimezone is associated to many appointments that contain the same name,
        ' So the appointment that we are deleting has to be within this block since this "valviviotimezone" variable link
        ' can grab ALL valviviotimezones and NOT SPECIFICALLY the one that contains this appointment
        If Not sc Is Nothing AndAlso Not appointmentToDelete Is Nothing Then
            sc.RemoveTimePeriod(appointmentToDelete.TimePeriod)
        End If
    End Sub

#End Region


#Region "Holiday TimeZones"

    Private Sub holidayScheduleView_AppointmentCreated(ByVal sender As Object, ByVal e As Telerik.Windows.Controls.AppointmentCreatedEventArgs)

        Dim appt As HolidayAppointmentViewModel = CType(CType(sender, ScheduleViewBase).DataContext, HolidayAppointmentViewModel)
        If appt IsNot Nothing Then

            Dim numOfTimeZones As Integer = CType(appt.TimeZoneSettingsBySite.Parent, Site).TimeZones.NumberOfSchedules

            Dim newStartTime As TimeSpan = ((CType(e.CreatedAppointment, TimeZoneAppointment)).Start.TimeOfDay).Add(New TimeSpan(CInt(e.CreatedAppointment.Start.DayOfWeek), 0, 0, 0))

            Dim newEndTime As TimeSpan = ((CType(e.CreatedAppointment, TimeZoneAppointment)).End.TimeOfDay).Add(New TimeSpan(CInt(e.CreatedAppointment.End.DayOfWeek), 0, 0, 0))

            ' Next, we're going to create the time period from that
            Dim tp As New TimePeriod(e.CreatedAppointment.Start.DayOfWeek, newStartTime, newEndTime, e.CreatedAppointment.End.DayOfWeek)


            Try
                ' Next, messy hard coded part... getting the DayOfWeek to determine which holiday 
                ' we are adding to
                ' For the TimeZone object data model, there is a function that adds a time period to a certain holiday number
                appt.TimeZoneSettingsBySite.TimeZone.AddHolidayTimePeriod(tp, CInt(e.CreatedAppointment.Start.DayOfWeek))

                ' The limit check runs only after a successful add. Reaching exactly 510 warns
                ' once, when the count has just changed. Going above 510 warns on every creation
                ' that the settings will not be saved.
                If numOfTimeZones <> CType(appt.TimeZoneSettingsBySite.Parent, Site).TimeZones.NumberOfSchedules AndAlso CType(appt.TimeZoneSettingsBySite.Parent, Site).TimeZones.NumberOfSchedules = 510 Then
                    MessageBox.Show(GetResource("ReachedMaxTimeZones", Nothing), GetResource("TimeZone", Nothing), MessageBoxButton.OK, MessageBoxImage.Error)

                ElseIf CType(appt.TimeZoneSettingsBySite.Parent, Site).TimeZones.NumberOfSchedules > 510 Then
                    MessageBox.Show(GetResource("ReachedMaxSchedules", Nothing) & Environment.NewLine & GetResource("CurrentTimeZoneSettingsWillNotBeSaved", Nothing), GetResource("TimeZone", Nothing), MessageBoxButton.OK, MessageBoxImage.Error)

                End If
                CType(sender, ScheduleViewBase).SelectedAppointment = CType(e.CreatedAppointment, IOccurrence)
            Catch vex As ValidationException

                MessageBox.Show(vex.Message, GetResource("TimeZone", Nothing), MessageBoxButton.OK, MessageBoxImage.Error)

            End Try


        End If
    End Sub


    Private Sub holidayScheduleView_AppointmentDeleted(ByVal sender As Object, ByVal e As Telerik.Windows.Controls.AppointmentDeletedEventArgs)

        DeleteHolidayAppointment(CType(e.Appointment, TimeZoneAppointment))

    End Sub

    Private Sub holidayScheduleView_AppointmentEdited(ByVal sender As Object, ByVal e As Telerik.Windows.Controls.AppointmentEditedEventArgs)

        'we are selecting the appointment item and occurence again
        CType(sender, ScheduleViewBase).SelectedAppointment = e.Appointment
        Dim sv As ScheduleViewBase = CType(sender, ScheduleViewBase)
        Dim appt As TimeZoneAppointment = TryCast(e.Appointment, TimeZoneAppointment)
        If Not appt Is Nothing Then

            ' In a case where an existing recurring appointment was edited, we have to be extra special
            ' careful because of the way the release/recreate of the appointment occurs (reason below)
            'were not editing recurring appoointments currently at all.

            If Not sv.EditedOccurrence Is Nothing AndAlso Not (sv.EditedOccurrence Is e.Appointment) Then

                ' The point of this block of code is to release the existing occurrence    
                ' and then completely create a new OCCURRENCE and appointment on the fly

                Dim occ As TimeZoneAppointment = CType(sv.EditedOccurrence.Appointment, TimeZoneAppointment)
                Dim vm As HolidayAppointmentViewModel = TryCast(sv.DataContext, HolidayAppointmentViewModel)
                If vm IsNot Nothing Then
                    Dim tz As TimeZone = vm.TimeZoneSettingsBySite.TimeZone

                    Dim trueStart As TimeSpan = occ.Start.TimeOfDay.Add(New TimeSpan(CInt(occ.Start.DayOfWeek), 0, 0, 0))
                    Dim trueEnd As TimeSpan = occ.End.TimeOfDay.Add(New TimeSpan(CInt(occ.End.DayOfWeek), 0, 0, 0))
                    Dim tperiod = New TimePeriod(occ.Start.DayOfWeek, trueStart, trueEnd, occ.End.DayOfWeek)


                    ' In this code body, we do assume that there is a 1 to 1 relationship between AppointmentItem and MasterAppointment OF THE TIMEZONE DETAIL PAGE
                    ' One Appointment Item, ONE master appointment and ONE master appointment occurrence.  This does NOT hold true for the main screen CALENDAR

                    appt.Delete()
                    occ.Delete()

                    ' The old holiday period is removed and the rebuilt one is added under this
                    ' view's holiday number.
                    tz.RemoveHolidayTimePeriod(appt.TimePeriod)
                    tz.AddHolidayTimePeriod(tperiod, vm.HolidayNumber)
                End If

            Else

                Dim trueStart As TimeSpan = appt.Start.TimeOfDay.Add(New TimeSpan(CInt(appt.Start.DayOfWeek), 0, 0, 0))
                Dim trueEnd As TimeSpan = appt.End.TimeOfDay.Add(New TimeSpan(CInt(appt.End.DayOfWeek), 0, 0, 0))
                ' The days part holds the DayOfWeek, so Days gives the start and end day of the
                ' rebuilt period.
                appt.TimePeriod.ResetTimePeriod(New TimePeriod(CType(trueStart.Days, DayOfWeek), trueStart, trueEnd, CType(trueEnd.Days, DayOfWeek)))

            End If
            appt.FreezeTimes = False
        End If


    End Sub

    Private Sub holidayScheduleView_AppointmentEditing(ByVal sender As Object, ByVal e As AppointmentEditingEventArgs)

        Dim appt As TimeZoneAppointment = CType(e.Appointment, TimeZoneAppointment)
        appt.FreezeTimes = True

    End Sub

    Private Sub holidayScheduleView_ShowDialog(ByVal sender As Object, ByVal e As ShowDialogEventArgs)

        If e.DialogViewModel.GetType() Is GetType(RecurrenceChoiceDialogViewModel) Then

            CType(e.DialogViewModel, RecurrenceChoiceDialogViewModel).IsSeriesModeSelected = True
            e.DefaultDialogResult = True
            e.Cancel = True
        ElseIf e.DialogViewModel.GetType() Is GetType(ConfirmDialogViewModel) Then
            Dim dvm As ConfirmDialogViewModel = CType(e.DialogViewModel, ConfirmDialogViewModel)
            ' On confirmation, every selected block is removed through the time zone. The dialog
            ' is then cancelled with a positive result so that the schedule view does not delete
            ' anything itself.
            For Each item In (CType(sender, RadScheduleView)).SelectedAppointments.ToList
                If TypeOf item Is TimeZoneAppointment Then

                    DeleteHolidayAppointment(CType(item, TimeZoneAppointment))

                ElseIf TypeOf item Is Occurrence Then

                    Dim avm As HolidayAppointmentViewModel = CType(CType(sender, FrameworkElement).DataContext, HolidayAppointmentViewModel)
                    Dim itemToDelete As TimeZoneAppointment = Nothing
                    ' Holiday occurrences are matched on the full start date and time, unlike the
                    ' weekly view, which matches on day of week and time.
                    itemToDelete = avm.Appointments.FirstOrDefault(Function(appt) appt.Start = CType(item, Occurrence).Start)
                    If Not itemToDelete Is Nothing Then
                        DeleteHolidayAppointment(itemToDelete)

                    End If

                End If
            Next
            e.DefaultDialogResult = True
            e.Cancel = True
        End If
    End Sub

    Private Sub HolidayDialogViewModelConfirmed(ByVal sender As Object, ByVal e As EventArgs)
        'Just the one appointment
        For Each item In CType(sender, ConfirmDialogViewModel).Appointments

            If TypeOf item Is Occurrence Then
                Me.DeleteHolidayAppointment(CType(CType(item, Occurrence).Appointment, TimeZoneAppointment))

            ElseIf TypeOf item Is TimeZoneAppointment Then
                Me.DeleteHolidayAppointment(CType(item, TimeZoneAppointment))

            End If

        Next
    End Sub

    Private Sub DeleteHolidayAppointment(ByVal appointmentToDelete As TimeZoneAppointment)
        ' this appointment should already be coming from the view model so it should already have a 
        ' valvivioTimeZone object satisfying the "Is Not Nothing" block below
        Dim sc As TimeZone = appointmentToDelete.ValvivioTimeZone


        ' Remember, ONE valviviotimezone is associated to many appointments that contain the same name,
        ' So the appointment that we are deleting has to be within this block since this "valviviotimezone" variable link
        ' can grab ALL valviviotimezones and NOT SPECIFICALLY the one that contains this appointment
        If Not sc Is Nothing AndAlso Not appointmentToDelete Is Nothing Then
            sc.RemoveHolidayTimePeriod(appointmentToDelete.TimePeriod)
        End If

    End Sub

    ''' <summary>
    ''' There is no Delete branch here. Delete reaches the control and ends in
    ''' holidayScheduleView_ShowDialog.
    ''' </summary>
    Private Sub holiday_PreviewKeyDown(ByVal sender As Object, ByVal e As System.Windows.Input.KeyEventArgs)

        ' The holiday schedule views share this handler, so we work on the view that raised the event.
        ' There is no fixed "1st schedule view": the user can click on any time slot on any of those views
        Dim scheduleView As ScheduleViewBase = TryCast(sender, ScheduleViewBase)
        If Not scheduleView Is Nothing Then

            If e.KeyboardDevice.Modifiers = System.Windows.Input.ModifierKeys.Control And e.Key = System.Windows.Input.Key.C Then

                ' First, we can leverage the Rad selection to flag appointments to copy/paste
                If scheduleView.SelectedAppointments.Count = 0 Then
                    SelectAppointments(scheduleView)
                End If

                CopyAppointments(scheduleView)

            ElseIf e.KeyboardDevice.Modifiers = System.Windows.Input.ModifierKeys.Control And e.Key = System.Windows.Input.Key.V Then

                PasteAppointments(scheduleView, True)


            ElseIf e.KeyboardDevice.Modifiers = System.Windows.Input.ModifierKeys.Control And e.Key = System.Windows.Input.Key.N Then

                InsertNewTimePeriod(scheduleView, True)

            End If

        End If

        ' Every Control combination is swallowed, so unhandled ones never reach the holiday view.
        If e.KeyboardDevice.Modifiers = System.Windows.Input.ModifierKeys.Control Then
            e.Handled = True
        End If



    End Sub

#End Region

#Region "Helper methods"

    Private Sub ClearAllSelections()
        ' This function iterates over all existing schedule views and clears all selected items

        For Each view As ScheduleViewBase In New ScheduleViewBase() {Me.schv, Me.holiday1Schv, Me.holiday2Schv, Me.holiday3Schv}

            view.SelectedAppointment = Nothing
            view.SelectedAppointments.Clear()
            view.SelectedSlot = Nothing
        Next

    End Sub

    Private Sub SelectAppointments(ByVal sView As ScheduleViewBase)

        ' Fundamentally, this function scans a selected slot (start + end time), and then selects any appointments
        ' within the selected slot
        ' We are in a multiview calendar model, where knowing which view contains the selected slot is extremely valuable
        ' to knowing which appointments to select

        Dim dst As Telerik.Windows.Controls.ScheduleView.Slot = sView.SelectedSlot

        ' If the slot is not nothing (which is true if we click on an unoccupied time slot from the UI)
        ' Then we will iterate through all the appointments in the schedule view
        If Not dst Is Nothing Then


            ' AppointmentsSource must hold only TimeZoneAppointment items, or this cast throws. A
            ' block is selected when its start or its end lies inside the slot, bounds included.
            ' For example, with a slot of 09:00-12:00, a block of 08:00-10:00 is selected but
            ' 08:00-13:00 is not.
            For Each appointmentItem As TimeZoneAppointment In sView.AppointmentsSource
                ' Even if this slot does not have the appointment take up the ENTIRE slot, the "within the range" conditions
                ' check to see if the starttime OR endtime of the selection occurs within this slot.  (If this condition is
                ' true, either the appt start OR endtime occurs within the selected slot, then obviously this appointment is
                ' being selected by the user
                ' You cannot rely on the RadScheduleView to populate the select appointments based on the slot selected in code, 
                ' you must do it yourself 
                If (appointmentItem.Start >= dst.Start And appointmentItem.Start <= dst.[End]) OrElse _
                   (appointmentItem.[End] >= dst.Start And appointmentItem.[End] <= dst.[End]) Then
                    sView.SelectedAppointments.Add(appointmentItem)
                End If
            Next

        End If

        ' The SelectedSlot must be set to nothing so that we essentially choose an appointment (rather than a slot) when we copy schedule views

        sView.SelectedSlot = Nothing

    End Sub

    Private Sub CopyAppointments(ByVal sView As ScheduleViewBase)

        ' This function takes the appointments that are currently selected within the schedule view and places them
        ' into the Copied Appointments collection, so that when we want to paste them, we can add them
        Me.copiedAppointments.Clear()

        ' Sorting by start makes copiedAppointments(0) the earliest block, which PasteAppointments
        ' uses as the anchor for the offset.
        For Each cItem As IOccurrence In sView.SelectedAppointments.OrderBy(Function(o) o.Start)

            ' We basically want to take the apppointments and convert it into an appointment item

            If TypeOf cItem Is Occurrence Then
                ' Occurrences are resolved to their master appointment, so the copied list holds
                ' only TimeZoneAppointment items.
                Me.copiedAppointments.Add(CType(CType(cItem, Occurrence).Appointment, TimeZoneAppointment))
            ElseIf TypeOf cItem Is TimeZoneAppointment Then
                Me.copiedAppointments.Add(CType(cItem, TimeZoneAppointment))
            End If

        Next

    End Sub

    Private Sub InsertNewTimePeriod(ByVal sView As ScheduleViewBase, Optional ByVal isHoliday As Boolean = False)


        Try

            Dim sSlot As Slot = sView.SelectedSlot

            ' Do an insertion of a new time period, but ensure that we do all the insert stuff
            ' that has to be verified (like overlapping timezones)
            If sSlot IsNot Nothing Then

                Dim vm As TimeZoneViewModel = TryCast(Me.DataContext, TimeZoneViewModel)
                If vm Is Nothing Then vm = TryCast(Me.TZDetails.DataContext, TimeZoneViewModel)
                Dim startDay As DayOfWeek = sSlot.Start.DayOfWeek
                Dim endDay As DayOfWeek = sSlot.End.DayOfWeek

                If isHoliday Then
                    ' Badly hard coded, but here's the behaviour.  Each holiday view corresponds to a DayOfWeek:
                    ' Holiday 1 is Sunday, Holiday 2 is Monday and Holiday 3 is Tuesday
                    If sView Is holiday1Schv Then
                        startDay = System.DayOfWeek.Sunday
                        endDay = System.DayOfWeek.Sunday
                    ElseIf sView Is holiday2Schv Then
                        startDay = System.DayOfWeek.Monday
                        endDay = System.DayOfWeek.Monday
                    ElseIf sView Is holiday3Schv Then
                        startDay = System.DayOfWeek.Tuesday
                        endDay = System.DayOfWeek.Tuesday
                    Else
                        Throw New NotSupportedException
                    End If
                End If

                ' Basically, we remap the selected slot to the appropriate day (sunday, monday, tuesday, etc) and construct a time period out of it
                Dim selectedStartTime As New TimeSpan(CInt(startDay), sSlot.Start.Hour, sSlot.Start.Minute, sSlot.Start.Second)
                Dim selectedEndTime As New TimeSpan(CInt(endDay), sSlot.End.Hour, sSlot.End.Minute, sSlot.End.Second)
                Dim tp As New TimePeriod(CType(selectedStartTime.Days, DayOfWeek), selectedStartTime, selectedEndTime, CType(selectedEndTime.Days, DayOfWeek))

                Dim hasPrompted As Boolean = False
                If Not isHoliday Then

                    If Not CheckForOverlap(True, vm.TimeZone, tp, hasPrompted) Then

                        Try
                            ' We add the time period directly to the view model
                            ' We need the view model to correspond to the UI
                            vm.TimeZone.AddTimePeriod(tp)

                        Catch vex As ValidationException

                            MessageBox.Show(vex.Message, GetResource("TimeZone", Nothing), MessageBoxButton.OK)

                        End Try

                    End If
                Else
                    ' The holiday number is the remapped start day: 0 for holiday1Schv, 1 for
                    ' holiday2Schv, 2 for holiday3Schv.
                    If Not CheckForOverlap(True, vm.TimeZone, tp, hasPrompted, selectedStartTime.Days) Then
                        vm.TimeZone.AddHolidayTimePeriod(tp, selectedStartTime.Days)
                    End If

                End If

            End If


        Catch ex As Exception

            MessageBox.Show(ex.Message, GetResource("TimeZone", Nothing), MessageBoxButton.OK, MessageBoxImage.Error)
        End Try

        ' The SelectedSlot must be set to nothing so that we essentially choose an appointment (rather than a slot) when we copy schedule views
        sView.SelectedSlot = Nothing


    End Sub

    Private Function PasteAppointments(ByVal sView As ScheduleViewBase, Optional ByVal isHolidayScheduleView As Boolean = False) As Boolean

        ' This function takes the first element in the copiedAppointments and uses the difference between its start and the
        ' selected slot to shift every copied appointment

        Dim hasCancelled As Boolean = False
        Dim promptMessage As String = String.Format("{0}{1}{2}", GetResource("NewTimeBlocksWillMergeWithExisting", Nothing), Environment.NewLine, GetResource("WouldYouLikeToContinue", Nothing))
        Dim messageTitle As String = GetResource("TimeZone", Nothing)

        Dim sSlot As Slot = sView.SelectedSlot

        ' We need both something copied and a selected slot to paste into
        If copiedAppointments.Count > 0 And sSlot IsNot Nothing Then

            Dim vm As TimeZoneViewModel = TryCast(Me.DataContext, TimeZoneViewModel)
            If vm Is Nothing Then vm = TryCast(Me.TZDetails.DataContext, TimeZoneViewModel)

            ' For pasting, we need to find the difference between where we have copied and the Selected Slot of where we are pasting
            ' In other words, find the difference in timespan between where the selected slot starts, versus the copied item starts
            ' and then align with the difference accordingly

            Dim selectedPeriodDifference As TimeSpan = _
            New TimeSpan(CInt(sSlot.Start.DayOfWeek), sSlot.Start.Hour, sSlot.Start.Minute, 0) - _
            New TimeSpan(CInt(copiedAppointments(0).Start.DayOfWeek), copiedAppointments(0).Start.Hour, copiedAppointments(0).Start.Minute, 0)

            ' HasChecked flag to ensure that if we have at least one occurence of overlap, we then
            ' only show the message once to the user
            Dim hasChecked As Boolean = False


            If Not isHolidayScheduleView Then
                ' For the general calendar view, the timeblocks occurs at various times every week.  Thus, 
                ' we want to determine if the appointment overlaps with some other timeperiod at SOME POINT in time.  This behaviour
                ' is NOT the behaviour for specific holiday views, in which the holiday view actually aligns itself to a day of the week

                Dim newPeriods As New List(Of TimePeriod)
                Dim needConfirmation As Boolean = False

                For Each apptToPaste As TimeZoneAppointment In Me.copiedAppointments

                    ' We're going to create a new timeperiod using this "selectedPeriodDifference"
                    ' So, take the copied appointment time period
                    Dim copiedTimePeriod As TimePeriod = apptToPaste.TimePeriod

                    ' Now, take the start day of the copied appointment and determine the difference
                    ' We want to continously work with the difference in time span
                    Dim startDayDifference As Integer = CInt(apptToPaste.StartDay.DayOfWeek) + selectedPeriodDifference.Days

                    ' Validate dif
                    Do While startDayDifference >= 7
                        startDayDifference -= 7
                    Loop

                    Dim endDayDifference As Integer = CInt(apptToPaste.EndDay.DayOfWeek) + selectedPeriodDifference.Days

                    ' Validate dif
                    Do While endDayDifference >= 7
                        endDayDifference -= 7
                    Loop

                    ' The TimeSpan constructor accepts hours past 23, minutes past 59 and negative
                    ' components, and carries them over. For example, day 1 with hour 22 + 3
                    ' becomes 2.01:00:00, so a shift can move a block into the next day.
                    Dim tempStartTime As New TimeSpan(startDayDifference, apptToPaste.StartTime.Hour + selectedPeriodDifference.Hours, apptToPaste.StartTime.Minute + selectedPeriodDifference.Minutes, apptToPaste.StartTime.Second + selectedPeriodDifference.Seconds)
                    Dim tempEndTime As New TimeSpan(endDayDifference, apptToPaste.EndTime.Hour + selectedPeriodDifference.Hours, apptToPaste.EndTime.Minute + selectedPeriodDifference.Minutes, apptToPaste.EndTime.Second + selectedPeriodDifference.Seconds)

                    ' Special case - if the timeperiod that we are pasting is identical to the timeperiod that is existing, then don't create the new object and add it
                    Dim tp As New TimePeriod(CType(tempStartTime.Days, DayOfWeek), tempStartTime, tempEndTime, CType(tempEndTime.Days, DayOfWeek))
                    ' A copy that lands exactly on its own source is skipped, so pasting in place
                    ' adds nothing.
                    If Not tp.Equals(copiedTimePeriod) Then

                        newPeriods.Add(tp)

                        ' A holiday number of -1 checks against the weekly periods. Any non-zero
                        ' result means the new block would merge with an existing one.
                        If vm.TimeZone.CheckTimePeriodOverlap(tp, -1) <> 0 Then
                            needConfirmation = True
                        End If
                    End If

                Next

                ' The user is asked once for the whole batch. No cancels everything, and nothing
                ' is added.
                If Not needConfirmation OrElse MessageBox.Show(promptMessage, messageTitle, System.Windows.MessageBoxButton.YesNo) = MessageBoxResult.Yes Then

                    For Each tz In newPeriods
                        ' Adding stops at the first ValidationException, and the periods added
                        ' before it stay in the time zone.
                        Try
                            vm.TimeZone.AddTimePeriod(tz)
                        Catch vex As ValidationException
                            MessageBox.Show(vex.Message, messageTitle)
                            hasCancelled = True
                            Exit For
                        End Try
                    Next
                Else
                    hasCancelled = True
                End If

            Else
                ' We paste into holidays by moving every copied time period to the day of week of the holiday view,
                ' shifted by the difference between the selected slot and the first copied appointment
                Dim newPeriods As New List(Of TimePeriod)

                Dim avm As HolidayAppointmentViewModel = TryCast(CType(sView, FrameworkElement).DataContext, HolidayAppointmentViewModel)
                If avm IsNot Nothing Then

                    If copiedAppointments.Count > 0 Then


                        Dim holidayDayOfWeek As DayOfWeek = avm.HolidayDayOfWeek
                        ' This uses the day of the month as the days part. When that differs from
                        ' the holiday's day of week it is replaced by it, so only the time of day
                        ' of the selected slot is kept. For example, a slot on the 14th at 10:00
                        ' in the Monday view becomes 1.10:00:00.
                        Dim newStart As New TimeSpan(sSlot.Start.Day, sSlot.Start.Hour, sSlot.Start.Minute, sSlot.Start.Second)

                        'need validation when clicking into empty region 
                        If newStart.Days <> holidayDayOfWeek Then
                            newStart = newStart.Subtract(New TimeSpan(newStart.Days, 0, 0, 0, 0))
                            newStart = newStart.Add(New TimeSpan(CInt(holidayDayOfWeek), 0, 0, 0))
                        End If

                        ' Next, find the difference between the first item on the list of copied appointments and create the "selectedPeriodDifference"
                        selectedPeriodDifference = newStart - New TimeSpan(CInt(holidayDayOfWeek), copiedAppointments(0).StartTime.Hour, copiedAppointments(0).StartTime.Minute, copiedAppointments(0).StartTime.Second)

                        ' Now, for all elems in the copiedAppointments collection, we add a new timeperiod to the newPeriods collection
                        For Each copiedAppt As TimeZoneAppointment In Me.copiedAppointments

                            ' This is the number of days from the start date to the end date. For
                            ' example, 22:00 on the 5th to 02:00 on the 6th gives 1, and the end
                            ' is placed one day after the holiday day.
                            Dim dayDifference As Integer = (copiedAppt.End.Date - copiedAppt.Start.Date).Days

                            Dim tempStartTime As TimeSpan = New TimeSpan(CInt(holidayDayOfWeek), copiedAppt.StartTime.Hour, copiedAppt.StartTime.Minute, copiedAppt.StartTime.Second)

                            Dim tempEndTime As TimeSpan = New TimeSpan(CInt(holidayDayOfWeek) + dayDifference, copiedAppt.End.Hour, copiedAppt.End.Minute, copiedAppt.End.Second)

                            Dim validStartTime As TimeSpan = tempStartTime + selectedPeriodDifference
                            Dim validEndTime As TimeSpan = tempEndTime + selectedPeriodDifference

                            ' Blocks whose shifted start leaves the holiday's day are dropped
                            ' without a message. For example, a 23:00 block shifted by +2 hours
                            ' starts on the next day and is skipped.
                            If validStartTime.Days = CInt(holidayDayOfWeek) Then
                                Dim tp As New TimePeriod(CType(validStartTime.Days, DayOfWeek), validStartTime, validEndTime, CType(validEndTime.Days, DayOfWeek))
                                newPeriods.Add(tp)

                                ' For holiday time periods, there will almost never be overlaps.  You can't double book 
                                ' a specific day.  However, if by chance we have one, the user is warned once and may cancel
                                If Not hasChecked AndAlso CheckForOverlap(True, vm.TimeZone, tp, hasChecked, validStartTime.Days) Then
                                    hasCancelled = True
                                    Exit For
                                End If
                            End If
                        Next

                        ' Now, parse thru the entire newPeriods (thus, we add multiple entries into the holidays)
                        If Not hasCancelled Then
                            For Each tz In newPeriods
                                Try
                                    vm.TimeZone.AddHolidayTimePeriod(tz, avm.HolidayNumber)
                                Catch vex As ValidationException
                                    MessageBox.Show(vex.Message, GetResource("TimeZone", Nothing), MessageBoxButton.OK, MessageBoxImage.Error)
                                    hasCancelled = True
                                    Exit For
                                End Try

                            Next
                        End If

                    End If
                End If

            End If

            ' Selections are cleared after every paste attempt, including a cancelled one.
            Me.ClearAllSelections()
        End If

        Return hasCancelled

    End Function

    ''' <summary>
    ''' This overload copies each block to every listed day rather than shifting it by an offset.
    ''' isWeekDayAppointment picks the weekly branch over the holiday branch, and
    ''' checkHolidayConflicts adds overlap checks against the three holiday schedules. It returns
    ''' True when the user cancelled or a block was refused.
    ''' </summary>
    Private Function PasteAppointments(ByVal sView As ScheduleViewBase, ByVal daysToCopyTo As List(Of DayOfWeek), ByVal isWeekDayAppointment As Boolean, ByVal checkHolidayConflicts As Boolean) As Boolean


        ' For this case, the way the copy and paste works is completley different.  We take a timeperiod start and end and then we propagate to the
        ' days that we want to copy (like monday to Friday).

        Dim hasCancelled As Boolean = False
        Dim promptMessage As String = String.Format("{0}{1}{2}", GetResource("NewTimeBlocksWillMergeWithExisting", Nothing), Environment.NewLine, GetResource("WouldYouLikeToContinue", Nothing))
        Dim messageTitle As String = GetResource("TimeZone", Nothing)

        ' whether or not the pasted block would span too many days
        Dim badlyCrosses As Boolean = False

        ' whether or not we show the prompt telling the user that there are overlaps and asking if they want to merge away the blocks
        Dim checked As Boolean = False

        If copiedAppointments.Count > 0 Then

            Dim newPeriods As New List(Of TimePeriod)
            If isWeekDayAppointment Then
                Dim vm As TimeZoneViewModel = TryCast(Me.DataContext, TimeZoneViewModel)
                If vm Is Nothing Then vm = TryCast(Me.TZDetails.DataContext, TimeZoneViewModel)

                For Each appt As TimeZoneAppointment In copiedAppointments

                    ' So, take the copied appointment time period
                    Dim copiedTimePeriod As TimePeriod = appt.TimePeriod

                    ' Now, find the difference in terms of the start and end days.
                    ' Ie, if we selected Monday's appointment, and want to copy it over to Tuesday, Wednesday, Thursday, Friday, we basically
                    ' want to take the length in terms of days of the appointment, and add it to different days
                    Dim dayDifferenceSpan As TimeSpan = (New DateTime(appt.EndDay.Year, appt.EndDay.Month, appt.EndDay.Day) - New DateTime(appt.StartDay.Year, appt.StartDay.Month, appt.StartDay.Day))
                    Dim dayDifference As Integer = dayDifferenceSpan.Days
                    For Each x In daysToCopyTo

                        ' The start day is the day we copy to, the end day keeps the length of the copied appointment
                        Dim startDay As DayOfWeek = x
                        ' endDay wraps past Saturday. For example, Saturday (6) with a one-day
                        ' block gives Sunday (0).
                        Dim endDay As Integer = (CInt(x) + dayDifference) Mod 7

                        Dim tempStartTime As New TimeSpan(startDay, appt.StartTime.Hour, appt.StartTime.Minute, appt.StartTime.Second)
                        Dim tempEndTime As New TimeSpan(endDay, appt.EndTime.Hour, appt.EndTime.Minute, appt.EndTime.Second)

                        ' Special case - if the timeperiod that we are pasting is identical to the timeperiod that is existing, then don't create the new object and add it
                        Dim tp As New TimePeriod(CType(tempStartTime.Days, DayOfWeek), tempStartTime, tempEndTime, CType(tempEndTime.Days, DayOfWeek))
                        ' A copy that lands on its source day is skipped, so the source block is
                        ' not duplicated.
                        If Not tp.Equals(copiedTimePeriod) Then
                            newPeriods.Add(tp)

                            If vm.TimeZone.CheckTimePeriodOverlap(tp, -1) <> 0 Then
                                checked = True
                            End If

                            ' If we want to make sure the time block isnt touching the holiday hours then we also check the holidays,
                            ' because their verification isnt handled on timezone for day of week 
                            If checkHolidayConflicts Then
                                ' Each weekly block is projected onto holiday numbers 0, 1 and 2
                                ' with the same hours and minutes, seconds dropped, so overlaps
                                ' with the three holiday schedules raise the same single prompt.
                                Dim holidaySpanDays As Integer = (CInt(tp.EndDay) - CInt(tp.Day) + 7) Mod 7
                                Dim tempHolidaySunday As New TimePeriod(DayOfWeek.Sunday, New TimeSpan(tp.StartTime.Hours, tp.StartTime.Minutes, 0), New TimeSpan(tp.EndTime.Hours, tp.EndTime.Minutes, 0), CType((CInt(DayOfWeek.Sunday) + holidaySpanDays) Mod 7, DayOfWeek))
                                Dim tempHolidayMonday As New TimePeriod(DayOfWeek.Monday, New TimeSpan(tp.StartTime.Hours, tp.StartTime.Minutes, 0), New TimeSpan(tp.EndTime.Hours, tp.EndTime.Minutes, 0), CType((CInt(DayOfWeek.Monday) + holidaySpanDays) Mod 7, DayOfWeek))
                                Dim tempHolidayTuesday As New TimePeriod(DayOfWeek.Tuesday, New TimeSpan(tp.StartTime.Hours, tp.StartTime.Minutes, 0), New TimeSpan(tp.EndTime.Hours, tp.EndTime.Minutes, 0), CType((CInt(DayOfWeek.Tuesday) + holidaySpanDays) Mod 7, DayOfWeek))


                                If vm.TimeZone.CheckTimePeriodOverlap(tempHolidaySunday, CInt(DayOfWeek.Sunday)) <> 0 Then
                                    checked = True
                                End If

                                If vm.TimeZone.CheckTimePeriodOverlap(tempHolidayMonday, CInt(DayOfWeek.Monday)) <> 0 Then
                                    checked = True
                                End If
                                If vm.TimeZone.CheckTimePeriodOverlap(tempHolidayTuesday, CInt(DayOfWeek.Tuesday)) <> 0 Then
                                    checked = True
                                End If

                            End If


                            ' Sometimes the selected time period combined with the offset causes a big time range,
                            ' eg 3pm-5pm over Wednesday to Friday becomes Wednesday 3pm to Friday 5pm (a multiday setting).
                            ' For all cases, keep the "crossing saturday" rule in mind
                            If Not tp.CrossesOverSaturday Then
                                If tp.EndDay - tp.Day > 1 Then
                                    badlyCrosses = True
                                ElseIf tp.EndDay - tp.Day > 0 Then

                                    Dim fStart As New TimeSpan(tp.StartTime.Hours, tp.StartTime.Minutes, 0)
                                    Dim fEnd As New TimeSpan(tp.EndTime.Hours, tp.EndTime.Minutes, 0)

                                    If fStart < fEnd Then
                                        badlyCrosses = True
                                    End If

                                End If
                            Else
                                ' The same two limits are applied here, with the end day
                                ' counted in the next week (end day plus 7).
                                If (tp.EndDay + 7) - tp.Day > 1 Then
                                    badlyCrosses = True
                                ElseIf (tp.EndDay + 7) - tp.Day > 0 Then

                                    Dim fStart As New TimeSpan(tp.StartTime.Hours, tp.StartTime.Minutes, 0)
                                    Dim fEnd As New TimeSpan(tp.EndTime.Hours, tp.EndTime.Minutes, 0)

                                    If fStart < fEnd Then
                                        badlyCrosses = True
                                    End If

                                End If

                            End If
                            If badlyCrosses Then
                                ' If we try to copy and paste a big time block, display this message
                                MessageBox.Show(GetResource("copyPasteBigTimeBlockError", Nothing), messageTitle, MessageBoxButton.OK)
                                ' This returns at once, before anything has been added, so one
                                ' oversized block aborts the whole paste. Returning True also
                                ' stops the holiday step in schv_copyToAll_Click.
                                Return True

                            End If

                        End If
                    Next
                Next


                ' One prompt covers all overlaps in the batch. No cancels everything, and nothing
                ' is added.
                If Not checked OrElse MessageBox.Show(promptMessage, messageTitle, System.Windows.MessageBoxButton.YesNo) = MessageBoxResult.Yes Then

                    For Each tz In newPeriods
                        ' Adding stops at the first ValidationException, and the periods added
                        ' before it stay in the time zone.
                        Try
                            vm.TimeZone.AddTimePeriod(tz)
                        Catch vex As ValidationException
                            MessageBox.Show(vex.Message, messageTitle)
                            hasCancelled = True
                            Exit For
                        End Try
                    Next
                Else
                    hasCancelled = True
                End If

            Else

                'Copy the time and put it into the correct holiday 

                Dim avm As HolidayAppointmentViewModel = TryCast(CType(sView, FrameworkElement).DataContext, HolidayAppointmentViewModel)
                ' The sender's DataContext must be a HolidayAppointmentViewModel; it is used
                ' without a check.
                Dim holidayDayOfWeek As DayOfWeek = avm.HolidayDayOfWeek

                For Each copiedAppt As TimeZoneAppointment In Me.copiedAppointments

                    Dim dayDifference As Integer = (copiedAppt.End.Date - copiedAppt.Start.Date).Days

                    Dim tempStartTime As TimeSpan = New TimeSpan(CInt(holidayDayOfWeek), copiedAppt.StartTime.Hour, copiedAppt.StartTime.Minute, copiedAppt.StartTime.Second)

                    Dim tempEndTime As TimeSpan = New TimeSpan(CInt(holidayDayOfWeek) + dayDifference, copiedAppt.End.Hour, copiedAppt.End.Minute, copiedAppt.End.Second)

                    ' Holiday copies keep their time of day unchanged. Only the day is moved to
                    ' the holiday's day of week.
                    Dim validStartTime As TimeSpan = tempStartTime
                    Dim validEndTime As TimeSpan = tempEndTime

                    If validStartTime.Days = CInt(holidayDayOfWeek) Then
                        Dim tp As New TimePeriod(CType(validStartTime.Days, DayOfWeek), validStartTime, validEndTime, CType(validEndTime.Days, DayOfWeek))

                        newPeriods.Add(tp)
                    End If

                Next


                'For user friendliness, parse thru the entire newPeriods
                For Each tz In newPeriods
                    ' A ValidationException from a holiday add is shown, and adding stops there.
                    Try
                        avm.TimeZoneSettingsBySite.TimeZone.AddHolidayTimePeriod(tz, avm.HolidayNumber)
                    Catch vex As ValidationException
                        MessageBox.Show(vex.Message, messageTitle, MessageBoxButton.OK, MessageBoxImage.Error)
                        hasCancelled = True
                        Exit For
                    End Try
                Next



            End If

            ' Selections stay as they were when the paste was cancelled.
            If Not hasCancelled Then

                ' The SelectedSlot must be set to nothing so that we essentially choose an appointment (rather than a slot) when we copy schedule views
                Me.ClearAllSelections()


            End If

        End If

        Return hasCancelled

    End Function

#End Region

#Region "ContextMenu code"

    Private Sub schv_insertNew_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        InsertNewTimePeriod(Me.schv)
    End Sub

    Private Sub schv_select_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        SelectAppointments(Me.schv)
    End Sub

    Private Sub schv_paste_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        PasteAppointments(Me.schv)
    End Sub

    Private Sub schv_copy_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)

        SelectAppointments(Me.schv)
        CopyAppointments(Me.schv)
    End Sub

    Private Sub schv_copyMondayToFriday_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)

        'show waitcursor because function can take a while depending on number of selections, even though we are checking for existing duplicates
        Using New WaitCursor()
            SelectAppointments(Me.schv)

            ' All weekdays getting copied
            CopyAppointments(Me.schv)

            Dim daysToCopyTo As List(Of DayOfWeek) = New List(Of DayOfWeek) From {DayOfWeek.Monday, DayOfWeek.Tuesday, DayOfWeek.Wednesday, DayOfWeek.Thursday, DayOfWeek.Friday}
            PasteAppointments(Me.schv, daysToCopyTo, True, False)

        End Using

    End Sub

    Private Sub schv_copyMondayToSunday_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)

        Using New WaitCursor()

            SelectAppointments(Me.schv)

            ' All weekdays getting copied
            CopyAppointments(Me.schv)

            Dim daysToCopyTo As List(Of DayOfWeek) = New List(Of DayOfWeek) From {DayOfWeek.Monday, DayOfWeek.Tuesday, DayOfWeek.Wednesday, DayOfWeek.Thursday, DayOfWeek.Friday, DayOfWeek.Saturday, DayOfWeek.Sunday}
            PasteAppointments(Me.schv, daysToCopyTo, True, False)

        End Using

    End Sub
    Private Sub schv_copyToAll_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)

        Using New WaitCursor()

            SelectAppointments(Me.schv)

            CopyAppointments(Me.schv)

            'Note for easy migration all days of week, 0:sunday 6:saturday etc
            Dim daysToCopyTo As List(Of DayOfWeek) = New List(Of DayOfWeek) From {DayOfWeek.Monday, DayOfWeek.Tuesday, DayOfWeek.Wednesday, DayOfWeek.Thursday, DayOfWeek.Friday, DayOfWeek.Saturday, DayOfWeek.Sunday}

            'Check for existing duplicates in weekday before copying blocks to holidays, break copy if true
            Dim hasCancelled As Boolean = PasteAppointments(Me.schv, daysToCopyTo, True, True)

            ' Holidays are filled only when the weekly paste went through. Their own results are
            ' not checked.
            If Not hasCancelled Then

                Dim holidaySunDaysToCopyTo As List(Of DayOfWeek) = New List(Of DayOfWeek) From {DayOfWeek.Sunday}
                Dim holidayMonDaysToCopyTo As List(Of DayOfWeek) = New List(Of DayOfWeek) From {DayOfWeek.Monday}

                Dim holidayTueDaysToCopyTo As List(Of DayOfWeek) = New List(Of DayOfWeek) From {DayOfWeek.Tuesday}

                PasteAppointments(Me.holiday1Schv, holidaySunDaysToCopyTo, False, True)

                PasteAppointments(Me.holiday2Schv, holidayMonDaysToCopyTo, False, True)

                PasteAppointments(Me.holiday3Schv, holidayTueDaysToCopyTo, False, True)
            End If
        End Using

    End Sub

    Private Sub holiday1Schv_insertNew_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        InsertNewTimePeriod(Me.holiday1Schv, True)
    End Sub

    Private Sub holiday1Schv_select_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        SelectAppointments(Me.holiday1Schv)
    End Sub

    Private Sub holiday1Schv_paste_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        PasteAppointments(Me.holiday1Schv, True)
    End Sub

    Private Sub holiday1Schv_copy_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        SelectAppointments(Me.holiday1Schv)
        CopyAppointments(Me.holiday1Schv)
    End Sub

    Private Sub holiday2Schv_insertNew_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        InsertNewTimePeriod(Me.holiday2Schv, True)
    End Sub

    Private Sub holiday2Schv_select_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        SelectAppointments(Me.holiday2Schv)
    End Sub

    Private Sub holiday2Schv_paste_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        PasteAppointments(Me.holiday2Schv, True)
    End Sub

    Private Sub holiday2Schv_copy_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        SelectAppointments(Me.holiday2Schv)
        CopyAppointments(Me.holiday2Schv)
    End Sub

    Private Sub holiday3Schv_insertNew_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        InsertNewTimePeriod(Me.holiday3Schv, True)
    End Sub

    Private Sub holiday3Schv_select_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        SelectAppointments(Me.holiday3Schv)
    End Sub

    Private Sub holiday3Schv_paste_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        PasteAppointments(Me.holiday3Schv, True)
    End Sub

    Private Sub holiday3Schv_copy_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        SelectAppointments(Me.holiday3Schv)
        CopyAppointments(Me.holiday3Schv)
    End Sub

#End Region

#Region "Focus and MouseUp"

    ''' <summary>
    ''' Clearing the other views keeps selection in a single view, so copy, paste and delete act on
    ''' one schedule only.
    ''' </summary>
    Private Sub schv_GotFocus(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles schv.GotFocus, holiday1Schv.GotFocus, holiday2Schv.GotFocus, holiday3Schv.GotFocus


        ' If we click on any schedule view, we want to make sure that any other schedule views that have selections
        ' are properly deselected.

        ' We thus push all the schedule views into an array and parse through them accordingly
        ' Then, if view we are parsing through is the same view that we are actually clicking on, then we don't have
        ' to clean up the selections

        For Each view As ScheduleViewBase In New ScheduleViewBase() {Me.schv, Me.holiday1Schv, Me.holiday2Schv, Me.holiday3Schv}

            If Not Object.Equals(sender, view) Then
                view.SelectedAppointment = Nothing
                view.SelectedAppointments.Clear()
                view.SelectedSlot = Nothing
            End If
        Next

    End Sub

    Private Sub schv_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs)


        Dim scw As ScheduleViewBase = TryCast(sender, ScheduleViewBase)
        If Not scw Is Nothing AndAlso Not scw.SelectedSlot Is Nothing Then


            ' Only a selection strictly longer than 15 minutes creates a block, so a plain click
            ' or a selection of exactly 15 minutes does not.
            Dim dur As New TimeSpan(0, 15, 0)
            ' If the user selects more than 15 minutes on a schedule view, we insert a new time period
            ' for the selection through our own logic


            Dim thisDur As TimeSpan = (CType(scw.SelectedSlot, DateSpan).[End] - CType(scw.SelectedSlot, DateSpan).Start)

            If thisDur > dur Then
                ' Holiday views are recognised by a lowercase "holiday" in the control name.
                ' Renaming a view changes which branch is used.
                InsertNewTimePeriod(scw, scw.Name.Contains("holiday"))
            End If

        End If

    End Sub

#End Region

    ''' <summary>
    ''' This runs only when the dialog closed with OK. Cancelling the event keeps the dialog open so
    ''' the user can correct the time.
    ''' </summary>
    Private Sub holidaySchv_DialogClosing(ByVal sender As System.Object, ByVal e As Telerik.Windows.Controls.CancelRoutedEventArgs) Handles holiday3Schv.DialogClosing, holiday2Schv.DialogClosing, holiday1Schv.DialogClosing
        ' Only if the closing result was OK do we want to update the controls and close the dialog
        If CType(e, CloseDialogEventArgs).DialogResult = True Then
            Dim tempSchv As ScheduleViewBase = CType(sender, ScheduleViewBase)
            Dim avm As HolidayAppointmentViewModel = CType(CType(tempSchv, FrameworkElement).DataContext, HolidayAppointmentViewModel)
            Dim tempDVM As Telerik.Windows.Controls.AppointmentDialogViewModel = CType(CType(e, DialogEventArgs).DialogViewModel, AppointmentDialogViewModel)

            ' time needs to be translated to the proper object appointment start and EndTime fields
            Dim o = TryCast(tempDVM.Occurrence.Appointment, TimeZoneAppointment)

            Dim tStart As TimeSpan = New TimeSpan(CInt(o.StartTime.DayOfWeek), o.StartTime.Hour, o.StartTime.Minute, o.StartTime.Second)
            Dim tEnd As TimeSpan = New TimeSpan(CInt(o.EndTime.DayOfWeek), o.EndTime.Hour, o.EndTime.Minute, o.EndTime.Second)

            Dim tp As New TimePeriod(o.StartTime.DayOfWeek, tStart, tEnd, o.EndTime.DayOfWeek)

            ' This check does not add or remove appointments from the view model or the visual tree;
            ' it only displays any prompting and cancels the dialog if needed.

            If CheckForOverlap(tempSchv.IsAdding, avm.TimeZoneSettingsBySite.TimeZone, tp, False, CInt(o.StartTime.DayOfWeek)) Then

                e.Cancel = True
                e.Handled = True
            End If


        End If

    End Sub

    Private Sub schv_DialogClosing(ByVal sender As System.Object, ByVal e As Telerik.Windows.Controls.CancelRoutedEventArgs) Handles schv.DialogClosing
        ' Only if the closing result was OK do we want to update the controls and close the dialog
        If CType(e, CloseDialogEventArgs).DialogResult = True Then

            Dim scheduleView As ScheduleViewBase = CType(sender, ScheduleViewBase)
            Dim vm As TimeZoneViewModel = CType(CType(scheduleView, FrameworkElement).DataContext, TimeZoneViewModel)
            If TypeOf CType(e, DialogEventArgs).DialogViewModel Is AppointmentDialogViewModel Then

                Dim tempDVM As Telerik.Windows.Controls.AppointmentDialogViewModel = CType(CType(e, DialogEventArgs).DialogViewModel, AppointmentDialogViewModel)

                ' time needs to be translated to the proper object appointment start and EndTime fields
                Dim o = TryCast(tempDVM.Occurrence.Appointment, TimeZoneAppointment)

                Dim tStart As TimeSpan = New TimeSpan(CInt(o.StartTime.DayOfWeek), o.StartTime.Hour, o.StartTime.Minute, o.StartTime.Second)
                Dim tEnd As TimeSpan = New TimeSpan(CInt(o.EndTime.DayOfWeek), o.EndTime.Hour, o.EndTime.Minute, o.EndTime.Second)
                Dim tp As New TimePeriod(o.StartTime.DayOfWeek, tStart, tEnd, o.EndTime.DayOfWeek)

                ' No holiday number is passed, so overlaps are checked against the weekly periods.
                If CheckForOverlap(scheduleView.IsAdding, vm.TimeZone, tp, False) Then

                    e.Cancel = True
                    e.Handled = True
                End If


            End If

        End If

    End Sub

    ''' <summary>
    ''' Returns True when the caller must cancel. It checks for an empty block, then a block
    ''' starting or ending at midnight, then the limits of the controller type, then the overlap
    ''' prompt. The midnight prompts only set the result and do not return, so the merge prompt can
    ''' still follow a No. hasPrompted is set to True only when the merge question is shown.
    ''' </summary>
    Private Function CheckForOverlap(ByVal addingTimePeriod As Boolean, ByVal tz As TimeZone, ByVal proposedTimePeriod As TimePeriod, ByRef hasPrompted As Boolean, Optional ByVal holidayNumber As Integer = -1) As Boolean
        ' This function handles the warning messages and cancellations for a proposed time period of the timezone

        Dim objectAppointment As TimePeriod = proposedTimePeriod
        Dim hasCancelled As Boolean = False

        'hasPrompted: whether or not we show the prompt telling the user that there are overlaps and asking if they want to merge away the blocks

        Dim overlapCode As Integer
        Dim msgTitle As String = GetResource("TimeZone", Nothing)

        ' An empty block is refused without offering to continue.
        If TimePeriod.IsZero(objectAppointment) Then

            'Refuse an empty time block
            Dim temp As String = String.Format("{1}{0}", Environment.NewLine, GetResource("EmptyTimeBlock", Nothing))

            MessageBox.Show(temp, msgTitle, MessageBoxButton.OK, MessageBoxImage.Warning)
            hasCancelled = True

        ElseIf (objectAppointment.EndTime.Hours = 0 And objectAppointment.EndTime.Minutes = 0 AndAlso tz.Type <> ScheduleTypes.EPlexSchedules1 AndAlso tz.Type <> ScheduleTypes.EPlex2Schedules) Then

            Dim promptMessage As String = String.Format("{1}{0}{0}{2}{0}", Environment.NewLine, GetResource("NoEndTimeTimeBlock", Nothing), GetResource("WouldYouLikeToContinue", Nothing))

            'Show the messagebox here, whether or not we continue will be based on this yes or no
            If MessageBox.Show(promptMessage, msgTitle, MessageBoxButton.YesNo, MessageBoxImage.Warning) = MessageBoxResult.No Then
                hasCancelled = True
            End If

        ElseIf objectAppointment.StartTime.Hours = 0 And objectAppointment.StartTime.Minutes = 0 AndAlso tz.Type <> ScheduleTypes.EPlexSchedules1 AndAlso tz.Type <> ScheduleTypes.EPlex2Schedules Then

            Dim promptMessage As String = String.Format("{1}{0}{0}{2}{0}", Environment.NewLine, GetResource("NoStartTimeTimeBlock", Nothing), GetResource("WouldYouLikeToContinue", Nothing))

            'Show the messagebox here, whether or not we continue will be based on this yes or no
            If MessageBox.Show(promptMessage, msgTitle, MessageBoxButton.YesNo, MessageBoxImage.Warning) = MessageBoxResult.No Then
                hasCancelled = True
            End If
        End If

        ' Now, we determine the overlap, depending on whether the tz period is a holiday one or not
        If holidayNumber < 0 Then
            ' For weekly periods of the two EPlex types, a block crossing over Saturday is refused
            ' outright.
            If (tz.Type = ScheduleTypes.EPlex2Schedules OrElse tz.Type = ScheduleTypes.EPlexSchedules1) AndAlso objectAppointment.CrossesOverSaturday Then
                MessageBox.Show(Utils.GetDataValidationResource("UnspportedMultiDayTimeBlocksSpan"), GetResource("TimeZone", Nothing), MessageBoxButton.OK, MessageBoxImage.Error)
                Return True
            End If

            overlapCode = tz.CheckTimePeriodOverlap(objectAppointment, -1)

        Else
            ' For holiday periods of the two EPlex types, a block that ends before it starts is
            ' refused outright.
            If (tz.Type = ScheduleTypes.EPlex2Schedules OrElse tz.Type = ScheduleTypes.EPlexSchedules1) AndAlso objectAppointment.StartTime > objectAppointment.EndTime Then
                MessageBox.Show(Utils.GetDataValidationResource("UnspportedMultiDayTimeBlocksSpan"), GetResource("TimeZone", Nothing), MessageBoxButton.OK, MessageBoxImage.Error)
                Return True
            End If
            overlapCode = tz.CheckTimePeriodOverlap(objectAppointment, holidayNumber)
        End If

        ' Now, we have to ensure that the user is adding the proper timespans.  Some cannot cross midnight

        If addingTimePeriod AndAlso tz.Type = ScheduleTypes.EPlexSchedules1 Then

            ' EPlexSchedules1 allows one period per day, so adding a second period on a day that
            ' already has one is refused.
            If tz.TimeZoneTimePeriods.Any(Function(x) x.Day.Equals(objectAppointment.Day)) Then
                MessageBox.Show(Utils.GetDataValidationResource("EPlexSchedules1TPperday"), GetResource("TimeZone", Nothing), MessageBoxButton.OK, MessageBoxImage.Error)

                Return True
            End If

            ' For EPlexSchedules1, a block that starts and ends on the same day must end after it
            ' starts.
            If (objectAppointment.Day = objectAppointment.EndDay AndAlso objectAppointment.StartTime >= objectAppointment.EndTime) Then
                MessageBox.Show(Utils.GetDataValidationResource("EPlexScheduleTPCannotCross"), GetResource("TimeZone", Nothing), MessageBoxButton.OK, MessageBoxImage.Error)
                Return True
            End If
        End If

        If addingTimePeriod AndAlso tz.Type = ScheduleTypes.EPlex2Schedules Then
            ' For EPlex2Schedules, a block that starts and ends on the same day must end after it
            ' starts.
            If objectAppointment.Day = objectAppointment.EndDay AndAlso objectAppointment.StartTime >= objectAppointment.EndTime Then
                MessageBox.Show(Utils.GetDataValidationResource("UnspportedMultiDayTimeBlocksSpan"), GetResource("TimeZone", Nothing), MessageBoxButton.OK, MessageBoxImage.Error)

                Return True
            End If
        End If

        'If they created a timeblock of an overlapping amount we want them to merge those blocks (not delete either one)

        If addingTimePeriod And overlapCode > 0 OrElse overlapCode > 1 Then

            ' Set before asking, so callers know the prompt was shown whatever the answer.
            hasPrompted = True

            ' Display the yes no box to the user, YES = We merge, NO = we cancel

            Dim temp As String = String.Format("{0}{1}{2}", GetResource("SpecifiedTimeOverlaps", Nothing), Environment.NewLine, GetResource("WouldYouLikeToMergeTheseTimeBlocks", Nothing))

            If MessageBox.Show(temp, msgTitle, MessageBoxButton.YesNo, MessageBoxImage.Question) = MessageBoxResult.No Then
                hasCancelled = True
            End If

        End If

        Return hasCancelled
    End Function

#Region "No Time Zone"

    Private Sub GlobalChk_DataContextChanged(ByVal sender As Object, ByVal e As System.Windows.DependencyPropertyChangedEventArgs) Handles GlobalChk.DataContextChanged
        ' When the data context changes we need to force the visibility bindings
        ' to update because otherwise they would keep their old values

        If Not GlobalChk.GetBindingExpression(System.Windows.Controls.CheckBox.VisibilityProperty) Is Nothing Then
            ' UpdateTarget re-reads the source, so visibility follows the new data context.
            GlobalChk.GetBindingExpression(System.Windows.Controls.CheckBox.VisibilityProperty).UpdateTarget()
        End If

        If Not HolidayGB.GetBindingExpression(System.Windows.Controls.GroupBox.VisibilityProperty) Is Nothing Then
            HolidayGB.GetBindingExpression(System.Windows.Controls.GroupBox.VisibilityProperty).UpdateTarget()
        End If

    End Sub

#End Region

#Region "Debug"

    Private Sub Debug_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        Dim dialog As New ValvivioDialogWindow

        Dim ctrl As New TimeZoneDebugControl

        ctrl.DataContext = Me.DataContext
        dialog.Content = ctrl

        dialog.Height = 800
        dialog.Width = 1024

        dialog.SizeToContent = System.Windows.SizeToContent.Manual

        dialog.Show()

    End Sub

#End Region

End Class
