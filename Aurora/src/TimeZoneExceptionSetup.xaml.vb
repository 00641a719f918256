' Code-behind for a WPF control that edits the default off times of a TimeZone supplied as its
' DataContext. There are seven weekday lists and three holiday types. Read-only properties expose
' each list as a view sorted by end time. Click handlers add or remove entries only through the
' zone's own Add/Remove methods. When the DataContext becomes a TimeZone, the control subscribes
' to both of its collections and turns every CollectionChanged into PropertyChanged notifications,
' so bindings read the views again. End times are TimeSpans whose day part is the day-of-week
' number, or the holiday type minus one; holiday entries' Day values follow the same minus-one
' scheme.
Imports System.ComponentModel
Imports System.Windows.Controls

Public Class TimeZoneDefaultOffSetup
    Implements INotifyPropertyChanged

    ''' <summary>
    ''' Cached event args, one per view property, reused on every raise. Each string must match its
    ''' property name exactly, or bindings to that property will not refresh.
    ''' </summary>
    Private Shared MondayDefaultOffTimesPropertyChangedEventArgs As New PropertyChangedEventArgs("MondayDefaultOffTimes")
    Private Shared SundayDefaultOffTimesPropertyChangedEventArgs As New PropertyChangedEventArgs("SundayDefaultOffTimes")
    Private Shared TuesdayDefaultOffTimesPropertyChangedEventArgs As New PropertyChangedEventArgs("TuesdayDefaultOffTimes")
    Private Shared WednesdayDefaultOffTimesPropertyChangedEventArgs As New PropertyChangedEventArgs("WednesdayDefaultOffTimes")
    Private Shared ThursdayDefaultOffTimesPropertyChangedEventArgs As New PropertyChangedEventArgs("ThursdayDefaultOffTimes")
    Private Shared FridayDefaultOffTimesPropertyChangedEventArgs As New PropertyChangedEventArgs("FridayDefaultOffTimes")
    Private Shared SaturdayDefaultOffTimesPropertyChangedEventArgs As New PropertyChangedEventArgs("SaturdayDefaultOffTimes")
    Private Shared Holiday1DefaultOffTimesPropertyChangedEventArgs As New PropertyChangedEventArgs("Holiday1DefaultOffTimes")
    Private Shared Holiday2DefaultOffTimesPropertyChangedEventArgs As New PropertyChangedEventArgs("Holiday2DefaultOffTimes")
    Private Shared Holiday3DefaultOffTimesPropertyChangedEventArgs As New PropertyChangedEventArgs("Holiday3DefaultOffTimes")

    ''' <summary>
    ''' The Where query is a new object on every read, so GetDefaultView yields a view for that
    ''' query and the sort is applied to it each time. Bindings only see changes when
    ''' PropertyChanged for this name makes them read the property again.
    ''' </summary>
    Public ReadOnly Property SundayDefaultOffTimes As System.ComponentModel.ICollectionView
        Get
            If Me.DataContext IsNot Nothing AndAlso TypeOf (Me.DataContext) Is TimeZone Then
                Dim zone As TimeZone = Me.DataContext
                ' Sunday is 0, so a Sunday entry ending at 22:00 carries an end time of
                ' 0.22:00:00.
                Dim offTimesView = System.Windows.Data.CollectionViewSource.GetDefaultView(zone.DefaultOffTimes.Where(Function(offTime) offTime.Day = DayOfWeek.Sunday))
                ' Entries for one day share the same day part, so sorting by EndTime orders them
                ' by hour and then minute.
                offTimesView.SortDescriptions.Add(New System.ComponentModel.SortDescription("EndTime", System.ComponentModel.ListSortDirection.Ascending))

                Return offTimesView
            End If
            ' Without a TimeZone in the DataContext the view is Nothing, and a bound list shows no
            ' items.
            Return Nothing
        End Get
    End Property

    Public ReadOnly Property MondayDefaultOffTimes As System.ComponentModel.ICollectionView
        Get
            If Me.DataContext IsNot Nothing AndAlso TypeOf (Me.DataContext) Is TimeZone Then
                Dim zone As TimeZone = Me.DataContext
                Dim offTimesView = System.Windows.Data.CollectionViewSource.GetDefaultView(zone.DefaultOffTimes.Where(Function(offTime) offTime.Day = DayOfWeek.Monday))
                offTimesView.SortDescriptions.Add(New System.ComponentModel.SortDescription("EndTime", System.ComponentModel.ListSortDirection.Ascending))

                Return offTimesView
            End If
            Return Nothing
        End Get
    End Property

    Public ReadOnly Property TuesdayDefaultOffTimes As System.ComponentModel.ICollectionView
        Get
            If Me.DataContext IsNot Nothing AndAlso TypeOf (Me.DataContext) Is TimeZone Then
                Dim zone As TimeZone = Me.DataContext
                Dim offTimesView = System.Windows.Data.CollectionViewSource.GetDefaultView(zone.DefaultOffTimes.Where(Function(offTime) offTime.Day = DayOfWeek.Tuesday))
                offTimesView.SortDescriptions.Add(New System.ComponentModel.SortDescription("EndTime", System.ComponentModel.ListSortDirection.Ascending))

                Return offTimesView
            End If
            Return Nothing
        End Get
    End Property

    Public ReadOnly Property WednesdayDefaultOffTimes As System.ComponentModel.ICollectionView
        Get
            If Me.DataContext IsNot Nothing AndAlso TypeOf (Me.DataContext) Is TimeZone Then
                Dim zone As TimeZone = Me.DataContext
                Dim offTimesView = System.Windows.Data.CollectionViewSource.GetDefaultView(zone.DefaultOffTimes.Where(Function(offTime) offTime.Day = DayOfWeek.Wednesday))
                offTimesView.SortDescriptions.Add(New System.ComponentModel.SortDescription("EndTime", System.ComponentModel.ListSortDirection.Ascending))

                Return offTimesView
            End If
            Return Nothing
        End Get
    End Property

    Public ReadOnly Property ThursdayDefaultOffTimes As System.ComponentModel.ICollectionView
        Get
            If Me.DataContext IsNot Nothing AndAlso TypeOf (Me.DataContext) Is TimeZone Then
                Dim zone As TimeZone = Me.DataContext
                Dim offTimesView = System.Windows.Data.CollectionViewSource.GetDefaultView(zone.DefaultOffTimes.Where(Function(offTime) offTime.Day = DayOfWeek.Thursday))
                offTimesView.SortDescriptions.Add(New System.ComponentModel.SortDescription("EndTime", System.ComponentModel.ListSortDirection.Ascending))

                Return offTimesView
            End If
            Return Nothing
        End Get
    End Property

    Public ReadOnly Property FridayDefaultOffTimes As System.ComponentModel.ICollectionView
        Get
            If Me.DataContext IsNot Nothing AndAlso TypeOf (Me.DataContext) Is TimeZone Then
                Dim zone As TimeZone = Me.DataContext
                Dim offTimesView = System.Windows.Data.CollectionViewSource.GetDefaultView(zone.DefaultOffTimes.Where(Function(offTime) offTime.Day = DayOfWeek.Friday))
                offTimesView.SortDescriptions.Add(New System.ComponentModel.SortDescription("EndTime", System.ComponentModel.ListSortDirection.Ascending))

                Return offTimesView
            End If
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Saturday is 6, so its end times have a day part of 6, for example 6.18:00:00.
    ''' </summary>
    Public ReadOnly Property SaturdayDefaultOffTimes As System.ComponentModel.ICollectionView
        Get
            If Me.DataContext IsNot Nothing AndAlso TypeOf (Me.DataContext) Is TimeZone Then
                Dim zone As TimeZone = Me.DataContext
                Dim offTimesView = System.Windows.Data.CollectionViewSource.GetDefaultView(zone.DefaultOffTimes.Where(Function(offTime) offTime.Day = DayOfWeek.Saturday))
                offTimesView.SortDescriptions.Add(New System.ComponentModel.SortDescription("EndTime", System.ComponentModel.ListSortDirection.Ascending))

                Return offTimesView
            End If
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' The holiday views read DefaultHolidayOffTimes and match by Day. Holiday type 1 is stored
    ''' with Day Sunday (0), which is the type minus one.
    ''' </summary>
    Public ReadOnly Property Holiday1DefaultOffTimes As System.ComponentModel.ICollectionView
        Get
            If Me.DataContext IsNot Nothing AndAlso TypeOf (Me.DataContext) Is TimeZone Then
                Dim zone As TimeZone = Me.DataContext
                Dim offTimesView = System.Windows.Data.CollectionViewSource.GetDefaultView(zone.DefaultHolidayOffTimes.Where(Function(offTime) offTime.Day = DayOfWeek.Sunday))
                offTimesView.SortDescriptions.Add(New System.ComponentModel.SortDescription("EndTime", System.ComponentModel.ListSortDirection.Ascending))

                Return offTimesView
            End If
            Return Nothing
        End Get
    End Property

    Public ReadOnly Property Holiday2DefaultOffTimes As System.ComponentModel.ICollectionView
        Get
            If Me.DataContext IsNot Nothing AndAlso TypeOf (Me.DataContext) Is TimeZone Then
                Dim zone As TimeZone = Me.DataContext
                ' Holiday type 2 corresponds to Day Monday (1).
                Dim offTimesView = System.Windows.Data.CollectionViewSource.GetDefaultView(zone.DefaultHolidayOffTimes.Where(Function(offTime) offTime.Day = DayOfWeek.Monday))
                offTimesView.SortDescriptions.Add(New System.ComponentModel.SortDescription("EndTime", System.ComponentModel.ListSortDirection.Ascending))

                Return offTimesView
            End If
            Return Nothing
        End Get
    End Property

    Public ReadOnly Property Holiday3DefaultOffTimes As System.ComponentModel.ICollectionView
        Get
            If Me.DataContext IsNot Nothing AndAlso TypeOf (Me.DataContext) Is TimeZone Then
                Dim zone As TimeZone = Me.DataContext
                ' Holiday type 3 corresponds to Day Tuesday (2).
                Dim offTimesView = System.Windows.Data.CollectionViewSource.GetDefaultView(zone.DefaultHolidayOffTimes.Where(Function(offTime) offTime.Day = DayOfWeek.Tuesday))
                offTimesView.SortDescriptions.Add(New System.ComponentModel.SortDescription("EndTime", System.ComponentModel.ListSortDirection.Ascending))

                Return offTimesView
            End If
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Routes the add request to one method based on the day selector. A plain day adds a single
    ''' entry; the other choices add a holiday type or a group of days at the selected end time.
    ''' </summary>
    Private Sub AddDefaultOffTime_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        If (Me.DataContext IsNot Nothing) AndAlso TypeOf (Me.DataContext) Is TimeZone Then
            ' A DayOfWeek value means a single day was chosen. Anything else is handled as a
            ' ComboBoxItem whose text names a holiday type or a group.
            If TypeOf Me.daySelector.SelectedValue Is DayOfWeek Then
                Dim dow As DayOfWeek = CInt(Me.daySelector.SelectedValue)
                AddDefaultOffTime(dow)

            Else
                Dim selectedItem = DirectCast(Me.daySelector.SelectedValue, ComboBoxItem)
                ' The item text is compared case-insensitively with localized resource strings, so
                ' labels must match the current resources. The first match in this order wins, and
                ' text that matches none adds nothing.
                If String.Compare(CStr(selectedItem.Content), CStr(ResourceTools.LocalizationExtension.GetResource("Holiday1OffTime", Nothing)), True) = 0 Then
                    AddDefaultHolidayOffTime(1)
                ElseIf String.Compare(CStr(selectedItem.Content), CStr(ResourceTools.LocalizationExtension.GetResource("Holiday2OffTime", Nothing)), True) = 0 Then
                    AddDefaultHolidayOffTime(2)
                ElseIf String.Compare(CStr(selectedItem.Content), CStr(ResourceTools.LocalizationExtension.GetResource("Holiday3OffTime", Nothing)), True) = 0 Then
                    AddDefaultHolidayOffTime(3)
                ElseIf String.Compare(CStr(selectedItem.Content), CStr(ResourceTools.LocalizationExtension.GetResource("OffTimeMonToFri", Nothing)), True) = 0 Then
                    AddDefaultOffTimeMondayToFriday()
                ElseIf String.Compare(CStr(selectedItem.Content), CStr(ResourceTools.LocalizationExtension.GetResource("OffTimeMonToSun", Nothing)), True) = 0 Then
                    AddDefaultOffTimeMondayToSunday()
                ElseIf String.Compare(CStr(selectedItem.Content), CStr(ResourceTools.LocalizationExtension.GetResource("OffTimeAll", Nothing)), True) = 0 Then
                    AddDefaultOffTimeToAll()

                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Adds one weekday entry, using only the hour and minute of the selector, with seconds set to
    ''' zero. For example, Wednesday (3) at 07:45 produces 3.07:45:00.
    ''' </summary>
    Private Sub AddDefaultOffTime(dow As DayOfWeek)
        If (Me.DataContext IsNot Nothing) AndAlso TypeOf (Me.DataContext) Is TimeZone Then
            Dim zone As TimeZone = Me.DataContext
            If Not (zone Is Nothing) Then
                Dim endTime As New TimeSpan(dow, Me.endTimeSelector.Value.Value.Hour, Me.endTimeSelector.Value.Value.Minute, 0)
                zone.AddDefaultOffTime(dow, endTime)
            End If
        End If
    End Sub

    Private Sub AddDefaultHolidayOffTime(holidayType As Integer)
        If (Me.DataContext IsNot Nothing) AndAlso TypeOf (Me.DataContext) Is TimeZone Then
            Dim zone As TimeZone = Me.DataContext
            If Not (zone Is Nothing) Then
                ' The days part is the holiday type minus one, 0 to 2. For example, type 2 at 18:00
                ' gives 1.18:00:00.
                Dim endTime As New TimeSpan(holidayType - 1, Me.endTimeSelector.Value.Value.Hour, Me.endTimeSelector.Value.Value.Minute, 0)
                zone.AddDefaultHolidayOffTime(holidayType, endTime)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Adds the same hour and minute to each of the five weekdays, one AddDefaultOffTime call per
    ''' day. Each call can raise its own CollectionChanged.
    ''' </summary>
    Private Sub AddDefaultOffTimeMondayToFriday()
        If (Me.DataContext IsNot Nothing) AndAlso TypeOf (Me.DataContext) Is TimeZone Then
            Dim zone As TimeZone = Me.DataContext
            If Not (zone Is Nothing) Then
                Dim dows = New List(Of DayOfWeek)({DayOfWeek.Monday, DayOfWeek.Tuesday, DayOfWeek.Wednesday, DayOfWeek.Thursday, DayOfWeek.Friday})

                For Each dow As DayOfWeek In dows
                    Dim endTime As New TimeSpan(dow, Me.endTimeSelector.Value.Value.Hour, Me.endTimeSelector.Value.Value.Minute, 0)
                    zone.AddDefaultOffTime(dow, endTime)
                Next dow
            End If
        End If
    End Sub

    ''' <summary>
    ''' Same as the weekday loop, extended to Saturday and Sunday, with seven calls in Monday-first
    ''' order.
    ''' </summary>
    Private Sub AddDefaultOffTimeMondayToSunday()
        If (Me.DataContext IsNot Nothing) AndAlso TypeOf (Me.DataContext) Is TimeZone Then
            Dim zone As TimeZone = Me.DataContext
            If Not (zone Is Nothing) Then
                Dim dows = New List(Of DayOfWeek)({DayOfWeek.Monday, DayOfWeek.Tuesday, DayOfWeek.Wednesday, DayOfWeek.Thursday, DayOfWeek.Friday, DayOfWeek.Saturday, DayOfWeek.Sunday})

                For Each dow As DayOfWeek In dows
                    Dim endTime As New TimeSpan(dow, Me.endTimeSelector.Value.Value.Hour, Me.endTimeSelector.Value.Value.Minute, 0)
                    zone.AddDefaultOffTime(dow, endTime)
                Next dow
            End If
        End If
    End Sub

    ''' <summary>
    ''' Adds the selected time to all seven days and then to holiday types 1, 2 and 3.
    ''' </summary>
    Private Sub AddDefaultOffTimeToAll()
        If (Me.DataContext IsNot Nothing) AndAlso TypeOf (Me.DataContext) Is TimeZone Then
            Dim zone As TimeZone = Me.DataContext
            If Not (zone Is Nothing) Then
                Dim dows = New List(Of DayOfWeek)({DayOfWeek.Monday, DayOfWeek.Tuesday, DayOfWeek.Wednesday, DayOfWeek.Thursday, DayOfWeek.Friday, DayOfWeek.Saturday, DayOfWeek.Sunday})

                For Each dow As DayOfWeek In dows
                    Dim endTime As New TimeSpan(dow, Me.endTimeSelector.Value.Value.Hour, Me.endTimeSelector.Value.Value.Minute, 0)
                    zone.AddDefaultOffTime(dow, endTime)
                Next dow

                ' The day parts 0, 1 and 2 equal the holiday type minus one, matching what
                ' AddDefaultHolidayOffTime computes for the same type.
                Dim endTime1 As New TimeSpan(0, Me.endTimeSelector.Value.Value.Hour, Me.endTimeSelector.Value.Value.Minute, 0)
                zone.AddDefaultHolidayOffTime(1, endTime1)

                Dim endTime2 As New TimeSpan(1, Me.endTimeSelector.Value.Value.Hour, Me.endTimeSelector.Value.Value.Minute, 0)
                zone.AddDefaultHolidayOffTime(2, endTime2)

                Dim endTime3 As New TimeSpan(2, Me.endTimeSelector.Value.Value.Hour, Me.endTimeSelector.Value.Value.Minute, 0)
                zone.AddDefaultHolidayOffTime(3, endTime3)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Removes every weekday entry and then every holiday entry, each through the zone's remove
    ''' methods rather than by clearing the collections directly.
    ''' </summary>
    Private Sub ClearOffTimes_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        If (Me.DataContext IsNot Nothing) AndAlso TypeOf (Me.DataContext) Is TimeZone Then
            Dim zone As TimeZone = Me.DataContext
            If Not (zone Is Nothing) Then
                ' ToList takes a snapshot first, because each removal changes the collection being
                ' walked. Every removal also raises the PropertyChanged notifications for the day
                ' views.
                For Each _timeSpan In zone.DefaultOffTimes.ToList
                    zone.RemoveDefaultOffTime(_timeSpan.Day, _timeSpan.EndTime)
                Next
                For Each _holidayTimeSpan In zone.DefaultHolidayOffTimes.ToList
                    ' Day holds the holiday type minus one, so adding one restores the type. For
                    ' example, Day Monday (1) becomes holiday type 2.
                    zone.RemoveDefaultHolidayOffTime(CInt(_holidayTimeSpan.Day) + 1, _holidayTimeSpan.EndTime)
                Next
            End If
        End If
    End Sub

    ''' <summary>
    ''' Removes the weekday entry whose row button was clicked. The button's DataContext is that
    ''' row's TimePeriod, identified by its Day and EndTime.
    ''' </summary>
    Private Sub RemoveDefaultEndTime_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        If (Me.DataContext IsNot Nothing) AndAlso TypeOf (Me.DataContext) Is TimeZone Then
            Dim rBtn = DirectCast(sender, Button)
            ' TryCast returns Nothing for anything that is not a TimePeriod, and in that case
            ' nothing is removed.
            Dim period = TryCast(rBtn.DataContext, TimePeriod)
            If Not (period Is Nothing) Then
                Dim zone As TimeZone = Me.DataContext
                If Not (zone Is Nothing) Then
                    zone.RemoveDefaultOffTime(period.Day, period.EndTime)
                End If

            End If
        End If
    End Sub

    ''' <summary>
    ''' Removes the holiday entry for the clicked row. The row's Day is turned back into a holiday
    ''' type by adding one.
    ''' </summary>
    Private Sub RemoveHolidayEndTime_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        If (Me.DataContext IsNot Nothing) AndAlso TypeOf (Me.DataContext) Is TimeZone Then
            Dim rBtn = DirectCast(sender, Button)
            Dim period = TryCast(rBtn.DataContext, TimePeriod)
            If Not (period Is Nothing) Then
                Dim zone As TimeZone = Me.DataContext
                If Not (zone Is Nothing) Then
                    zone.RemoveDefaultHolidayOffTime(CInt(period.Day) + 1, period.EndTime)
                End If

            End If
        End If
    End Sub

    ''' <summary>
    ''' Subscribes to both collections of the new TimeZone and raises all ten notifications, so the
    ''' views are read for the new zone. This method only attaches handlers; detaching goes through
    ''' RemoveListener, which takes the zone as an argument.
    ''' </summary>
    Private Sub TimeZoneDefaultOffSetup_DataContextChanged(sender As Object, e As System.Windows.DependencyPropertyChangedEventArgs) Handles Me.DataContextChanged
        If (Me.DataContext IsNot Nothing) AndAlso TypeOf (Me.DataContext) Is TimeZone Then
            AddHandler DirectCast(Me.DataContext, TimeZone).DefaultOffTimes.CollectionChanged, AddressOf DefaultOffTimesCollectionChanged
            AddHandler DirectCast(Me.DataContext, TimeZone).DefaultHolidayOffTimes.CollectionChanged, AddressOf HolidayOffTimesCollectionChanged
            RaiseDefaultOffTimePropertyChangedEvents()
            RaiseHolidayOffTimePropertyChangedEvents()
        End If
    End Sub

    ''' <summary>
    ''' Any change to the weekday collection, of whatever kind, refreshes all seven weekday views.
    ''' </summary>
    Private Sub DefaultOffTimesCollectionChanged(sender As Object, e As System.Collections.Specialized.NotifyCollectionChangedEventArgs)
        RaiseDefaultOffTimePropertyChangedEvents()
    End Sub

    ''' <summary>
    ''' Any change to the holiday collection refreshes the three holiday views.
    ''' </summary>
    Private Sub HolidayOffTimesCollectionChanged(sender As Object, e As System.Collections.Specialized.NotifyCollectionChangedEventArgs)
        RaiseHolidayOffTimePropertyChangedEvents()
    End Sub

    ''' <summary>
    ''' Detaches the two handlers added in the DataContextChanged handler from the given zone, so
    ''' its collection events stop reaching this control. Nothing is done for Nothing.
    ''' </summary>
    Friend Sub RemoveListener(tz As TimeZone)
        If tz Is Nothing Then Return
        RemoveHandler tz.DefaultOffTimes.CollectionChanged, AddressOf DefaultOffTimesCollectionChanged
        RemoveHandler tz.DefaultHolidayOffTimes.CollectionChanged, AddressOf HolidayOffTimesCollectionChanged
    End Sub

    ''' <summary>
    ''' Raises one notification per weekday view, in Sunday-to-Saturday order, through the cached
    ''' args.
    ''' </summary>
    Private Sub RaiseDefaultOffTimePropertyChangedEvents()
        RaiseEvent PropertyChanged(Me, SundayDefaultOffTimesPropertyChangedEventArgs)
        RaiseEvent PropertyChanged(Me, MondayDefaultOffTimesPropertyChangedEventArgs)
        RaiseEvent PropertyChanged(Me, TuesdayDefaultOffTimesPropertyChangedEventArgs)
        RaiseEvent PropertyChanged(Me, WednesdayDefaultOffTimesPropertyChangedEventArgs)
        RaiseEvent PropertyChanged(Me, ThursdayDefaultOffTimesPropertyChangedEventArgs)
        RaiseEvent PropertyChanged(Me, FridayDefaultOffTimesPropertyChangedEventArgs)
        RaiseEvent PropertyChanged(Me, SaturdayDefaultOffTimesPropertyChangedEventArgs)
    End Sub

    ''' <summary>
    ''' Raises the three holiday notifications.
    ''' </summary>
    Private Sub RaiseHolidayOffTimePropertyChangedEvents()
        RaiseEvent PropertyChanged(Me, Holiday1DefaultOffTimesPropertyChangedEventArgs)
        RaiseEvent PropertyChanged(Me, Holiday2DefaultOffTimesPropertyChangedEventArgs)
        RaiseEvent PropertyChanged(Me, Holiday3DefaultOffTimesPropertyChangedEventArgs)
    End Sub

    ''' <summary>
    ''' InitializeComponent builds the elements from the markup, including daySelector and
    ''' endTimeSelector, which the click handlers read.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' Raised for the day and holiday view properties, so bindings re-read them after collection
    ''' changes.
    ''' </summary>
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
End Class
