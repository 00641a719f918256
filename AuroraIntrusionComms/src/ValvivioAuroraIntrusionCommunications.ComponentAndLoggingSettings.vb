' Hosts a Windows service class together with shared database helpers built on DAL.Common.
' ScheduleOn decides whether a moment falls inside a time zone's schedule. It first checks whether
' the site has a holiday on that date, then tests the matching holiday or weekday window of each
' schedule row. GetLoggingSettings and GetTransSettingsResponseInstructions each read one settings
' record and reduce it to a one-letter code. ConvertDateFromUTCDate turns a UTC value into this
' machine's local time.
Partial Friend Class ValvivioAuroraIntrusionCommunications
    Inherits System.ServiceProcess.ServiceBase

#Region " Component Designer generated code "

    'UserService overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        ' The Finally block ensures the base class is disposed even if disposing the component
        ' container throws.
        Try
            If disposing Then
                ' When the container was never created there is nothing of ours to release, so
                ' only the base dispose runs.
                If Not (components Is Nothing) Then
                    components.Dispose()
                End If
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    ' The main entry point for the process
    <MTAThread()> _
    <System.Diagnostics.DebuggerNonUserCode()> _
    Shared Sub Main()
        Dim ServicesToRun() As System.ServiceProcess.ServiceBase

        ' More than one NT Service may run within the same process. To add
        ' another service to this process, change the following line to
        ' create a second service object.
        ServicesToRun = New System.ServiceProcess.ServiceBase() {New ValvivioAuroraIntrusionCommunications}

        ' Run hands the array to the service control manager and blocks until the services stop,
        ' so nothing after this line runs while the service is active.
        System.ServiceProcess.ServiceBase.Run(ServicesToRun)

    End Sub

    'Required by the Component Designer

    ' NOTE: The following procedure is required by the Component Designer
    ' It can be modified using the Component Designer.  Do not modify it
    ' using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.EventLog1 = New System.Diagnostics.EventLog()
        CType(Me.EventLog1, System.ComponentModel.ISupportInitialize).BeginInit()
        '
        'ValvivioAuroraIntrusionCommunications
        '
        Me.ServiceName = "Valvivio Aurora Intrustion Communications"
        CType(Me.EventLog1, System.ComponentModel.ISupportInitialize).EndInit()

    End Sub

#End Region


    ''' <summary>
    ''' Declared without a return type, so callers receive an Object holding a Boolean. The result
    ''' is True as soon as one schedule row's window for that day covers the hour and minute of
    ''' TransDate, and False otherwise. TransDate is compared as given, with no time zone conversion
    ''' here.
    ''' </summary>
    Public Shared Function ScheduleOn(TZ_ID As Guid, TransDate As DateTime, Site_ID As Guid)

        ' Selects the site's holidays that may apply to TransDate. These are a single date (mode
        ' 0), the same month and day every year (mode 1), a date range (mode 0), or a yearly range
        ' whose month and day bounds are checked separately (mode 1). Rows with no HolidayDate are
        ' always returned, and the loop below works out whether they fall on TransDate.
        Dim Strsql = "SELECT SiteHolidays.HolidayType, Holiday.* FROM SiteHolidays INNER JOIN Holiday ON Holiday.ID = SiteHolidays.Holiday_ID WHERE SiteHolidays.Site_ID = @Site_ID AND ((Holiday.HolidayDate = @TransDate AND Holiday.RecurrenceMode = 0) OR (DATEPART(MONTH, Holiday.HolidayDate) = DATEPART(MONTH, @TransDate) AND DATEPART(DAY, Holiday.HolidayDate) = DATEPART(DAY, @TransDate) AND Holiday.RecurrenceMode = 1) OR (Holiday.HolidayDate IS NULL) OR (@TransDate BETWEEN Holiday.HolidayDate AND Holiday.HolidayEndDate AND Holiday.RecurrenceMode = 0) OR (DATEPART(MONTH, @TransDate) BETWEEN DATEPART(MONTH, Holiday.HolidayDate) AND DATEPART(MONTH,Holiday.HolidayEndDate) AND DATEPART(DAY, @TransDate) BETWEEN DATEPART(DAY, Holiday.HolidayDate) AND DATEPART(DAY,Holiday.HolidayEndDate) AND Holiday.RecurrenceMode = 1)) "

        ' OnHoliday and HolType stay False and 0 unless a matching holiday row is found. HolType
        ' later chooses which of the three holiday column sets is read.
        Dim OnHoliday As Boolean = False
        Dim HolType As Integer
        Using connection As Common.DbConnection = DAL.Common.GetNewConnection
            Using command As Common.DbCommand = DAL.Common.GetNewCommand(Strsql, connection)
                command.Parameters.Add(DAL.Common.CreateParameterWithValue("@Site_ID", DbDataType.UniqueIdentifier, 16, Site_ID))
                ' Only the calendar date is sent, so the query's date comparisons see midnight and
                ' ignore the time of day.
                command.Parameters.Add(DAL.Common.CreateParameterWithValue("@TransDate", DbDataType.DateTime, 8, Format(TransDate.Date, "yyyy-MM-dd")))
                connection.Open()
                Using reader As Common.DbDataReader = command.ExecuteReader()
                    If reader.HasRows Then
                        While reader.Read
                            ' A row that has a HolidayDate has already been matched by the query,
                            ' so the first such row decides the holiday type and the search stops.
                            If IsDBNull(reader("HolidayDate")) = False Then
                                HolType = reader("HolidayType")
                                OnHoliday = True
                                Exit While
                            Else
                                ' Date-less rows are resolved only in mode 2, as the Nth weekday
                                ' of a month. Date-less rows in any other mode are skipped.
                                If reader("RecurrenceMode") = 2 Then
                                    Dim RecStart As Date
                                    Dim FirstTransDOW As Date
                                    Dim NewMonth As Integer
                                    ' The occurrence is computed in the year of TransDate.
                                    ' NewMonth holds that year, not a month.
                                    NewMonth = TransDate.Year
                                    RecStart = New Date(NewMonth, reader("RecurrenceMonth"), 1)
                                    ' RecurrenceDay is compared with DayOfWeek, so it uses the
                                    ' .NET numbering, Sunday 0 through Saturday 6. The loop
                                    ' advances from the 1st to the first such weekday of the
                                    ' month.
                                    If RecStart.DayOfWeek <> reader("RecurrenceDay") Then
                                        Do Until RecStart.DayOfWeek = reader("RecurrenceDay")
                                            RecStart = RecStart.AddDays(1)
                                        Loop
                                    End If
                                    ' The occurrence is moved on by whole weeks. For example, if
                                    ' the 1st is a Saturday and RecurrenceDay is 4 (Thursday), the
                                    ' loop lands on day 6, and RecurrenceWeek 3 adds 14 days to
                                    ' reach day 20.
                                    Dim AddDays As Object = (7 * (reader("RecurrenceWeek") - 1))
                                    RecStart = RecStart.AddDays(AddDays)

                                    ' Week 5 acts as the last occurrence. With the example above,
                                    ' day 6 plus 28 days spills into the next month, so 7 days are
                                    ' taken back to reach day 27.
                                    If reader("RecurrenceWeek") = 5 Then
                                        If RecStart.Month <> reader("RecurrenceMonth") Then
                                            RecStart = RecStart.AddDays(-7)
                                        End If
                                    End If
                                    ' The formatted string is converted to a Date for the
                                    ' comparison. RecStart carries no time, so the test is a
                                    ' whole-day match.
                                    If RecStart = Format(TransDate.Date, "yyyy-MM-dd") Then
                                        HolType = reader("HolidayType")
                                        OnHoliday = True
                                        Exit While
                                    End If
                                End If
                            End If
                        End While
                    End If
                End Using
                ' Close is explicit here, and leaving the Using block would also release the
                ' connection.
                connection.Close()
            End Using
        End Using

        ' The command and adapter here are class-scope members, not the Using variable above,
        ' which is out of scope. This query gets a new connection of its own and reads only
        ' schedules not flagged IsDefaultOffSchedule.
        command = DAL.Common.GetNewCommand("SELECT Schedule.* FROM [TimeZone] INNER JOIN Schedule ON Schedule.TimeZone_ID = [TimeZone].ID WHERE [TimeZone].ID = @TZ_ID AND Schedule.IsDefaultOffSchedule = 0 ", DAL.Common.GetNewConnection)
        command.Parameters.Add(DAL.Common.CreateParameterWithValue("@TZ_ID", DbDataType.UniqueIdentifier, 16, TZ_ID))
        adapter.SelectCommand = command
        Dim ds = New DataTable
        Dim StartHour As Integer
        Dim StartMinute As Integer
        Dim StopHour As Integer
        Dim StopMinute As Integer

        Try
            ' Fill opens the closed connection itself and closes it again when done.
            adapter.Fill(ds)
        Finally
            ' The Finally block releases the connection and command even when Fill throws.
            command.Connection.Dispose()
            command.Dispose()
        End Try
        ' Each row is tested on its own, and the first row whose window covers the time returns
        ' True.
        For Each row As DataRow In ds.Rows
            If OnHoliday Then
                ' A HolType outside 0 to 2 matches no case, so the four values keep whatever the
                ' previous row set, or 0 for the first row.
                Select Case HolType
                    Case 0
                        If IsDBNull(row("Holiday1Start")) = False Then
                            ' In DatePart, "h" takes the hour and "n" the minute of the stored
                            ' time. A null column counts as 00:00.
                            StartHour = DatePart("h", row("Holiday1Start"))
                            StartMinute = DatePart("n", row("Holiday1Start"))
                        Else
                            StartHour = 0
                            StartMinute = 0
                        End If
                        If IsDBNull(row("Holiday1Stop")) = False Then
                            StopHour = DatePart("h", row("Holiday1Stop"))
                            StopMinute = DatePart("n", row("Holiday1Stop"))
                        Else
                            StopHour = 0
                            StopMinute = 0
                        End If
                    Case 1
                        If IsDBNull(row("Holiday2Start")) = False Then
                            StartHour = DatePart("h", row("Holiday2Start"))
                            StartMinute = DatePart("n", row("Holiday2Start"))
                        Else
                            StartHour = 0
                            StartMinute = 0
                        End If
                        If IsDBNull(row("Holiday2Stop")) = False Then
                            StopHour = DatePart("h", row("Holiday2Stop"))
                            StopMinute = DatePart("n", row("Holiday2Stop"))
                        Else
                            StopHour = 0
                            StopMinute = 0
                        End If
                    Case 2
                        If IsDBNull(row("Holiday3Start")) = False Then
                            StartHour = DatePart("h", row("Holiday3Start"))
                            StartMinute = DatePart("n", row("Holiday3Start"))
                        Else
                            StartHour = 0
                            StartMinute = 0
                        End If
                        If IsDBNull(row("Holiday3Stop")) = False Then
                            StopHour = DatePart("h", row("Holiday3Stop"))
                            StopMinute = DatePart("n", row("Holiday3Stop"))
                        Else
                            StopHour = 0
                            StopMinute = 0
                        End If
                End Select
            Else
                ' On a non-holiday date the weekday of TransDate picks the column pair, for
                ' example MondayStart and MondayStop.
                Select Case TransDate.DayOfWeek
                    Case DayOfWeek.Sunday
                        If IsDBNull(row("SundayStart")) = False Then
                            StartHour = DatePart("h", row("SundayStart"))
                            StartMinute = DatePart("n", row("SundayStart"))
                        Else
                            StartHour = 0
                            StartMinute = 0
                        End If
                        If IsDBNull(row("SundayStop")) = False Then
                            StopHour = DatePart("h", row("SundayStop"))
                            StopMinute = DatePart("n", row("SundayStop"))
                        Else
                            StopHour = 0
                            StopMinute = 0
                        End If
                    Case DayOfWeek.Monday
                        If IsDBNull(row("MondayStart")) = False Then
                            StartHour = DatePart("h", row("MondayStart"))
                            StartMinute = DatePart("n", row("MondayStart"))
                        Else
                            StartHour = 0
                            StartMinute = 0
                        End If
                        If IsDBNull(row("MondayStop")) = False Then
                            StopHour = DatePart("h", row("MondayStop"))
                            StopMinute = DatePart("n", row("MondayStop"))
                        Else
                            StopHour = 0
                            StopMinute = 0
                        End If
                    Case DayOfWeek.Tuesday
                        If IsDBNull(row("TuesdayStart")) = False Then
                            StartHour = DatePart("h", row("TuesdayStart"))
                            StartMinute = DatePart("n", row("TuesdayStart"))
                        Else
                            StartHour = 0
                            StartMinute = 0
                        End If
                        If IsDBNull(row("TuesdayStop")) = False Then
                            StopHour = DatePart("h", row("TuesdayStop"))
                            StopMinute = DatePart("n", row("TuesdayStop"))
                        Else
                            StopHour = 0
                            StopMinute = 0
                        End If
                    Case DayOfWeek.Wednesday
                        If IsDBNull(row("WednesdayStart")) = False Then
                            StartHour = DatePart("h", row("WednesdayStart"))
                            StartMinute = DatePart("n", row("WednesdayStart"))
                        Else
                            StartHour = 0
                            StartMinute = 0
                        End If
                        If IsDBNull(row("WednesdayStop")) = False Then
                            StopHour = DatePart("h", row("WednesdayStop"))
                            StopMinute = DatePart("n", row("WednesdayStop"))
                        Else
                            StopHour = 0
                            StopMinute = 0
                        End If
                    Case DayOfWeek.Thursday
                        If IsDBNull(row("ThursdayStart")) = False Then
                            StartHour = DatePart("h", row("ThursdayStart"))
                            StartMinute = DatePart("n", row("ThursdayStart"))
                        Else
                            StartHour = 0
                            StartMinute = 0
                        End If
                        If IsDBNull(row("ThursdayStop")) = False Then
                            StopHour = DatePart("h", row("ThursdayStop"))
                            StopMinute = DatePart("n", row("ThursdayStop"))
                        Else
                            StopHour = 0
                            StopMinute = 0
                        End If
                    Case DayOfWeek.Friday
                        If IsDBNull(row("FridayStart")) = False Then
                            StartHour = DatePart("h", row("FridayStart"))
                            StartMinute = DatePart("n", row("FridayStart"))
                        Else
                            StartHour = 0
                            StartMinute = 0
                        End If
                        If IsDBNull(row("FridayStop")) = False Then
                            StopHour = DatePart("h", row("FridayStop"))
                            StopMinute = DatePart("n", row("FridayStop"))
                        Else
                            StopHour = 0
                            StopMinute = 0
                        End If
                    Case DayOfWeek.Saturday
                        If IsDBNull(row("SaturdayStart")) = False Then
                            StartHour = DatePart("h", row("SaturdayStart"))
                            StartMinute = DatePart("n", row("SaturdayStart"))
                        Else
                            StartHour = 0
                            StartMinute = 0
                        End If
                        If IsDBNull(row("SaturdayStop")) = False Then
                            StopHour = DatePart("h", row("SaturdayStop"))
                            StopMinute = DatePart("n", row("SaturdayStop"))
                        Else
                            StopHour = 0
                            StopMinute = 0
                        End If
                End Select
            End If
            ' A start and stop of 00:00 both mean no window for that day, so a schedule stored as
            ' exactly 00:00 to 00:00 is never on.
            If StartHour = 0 And StartMinute = 0 And StopHour = 0 And StopMinute = 0 Then
                'Nothing scheduled for that day.
            Else
                ' A start later than the stop is an overnight window. With 22:00 to 06:00, both
                ' 23:15 and 05:59 are True, while 06:00 and 21:59 are False.
                If StartHour > StopHour Or (StartHour = StopHour And StartMinute > StopMinute) Then
                    If TransDate.Hour > StartHour Or (TransDate.Hour = StartHour And TransDate.Minute >= StartMinute) Then
                        Return True
                    Else
                        If TransDate.Hour < StopHour Or (TransDate.Hour = StopHour And TransDate.Minute < StopMinute) Then
                            Return True
                        End If
                    End If
                Else
                    ' In a same-day window, as above, the start minute itself is inside and the
                    ' stop minute is not. For example, with 08:00 to 17:00, 08:00 is True and 17:00
                    ' is False.
                    If (TransDate.Hour > StartHour Or (TransDate.Hour = StartHour And TransDate.Minute >= StartMinute)) AndAlso (TransDate.Hour < StopHour Or (TransDate.Hour = StopHour And TransDate.Minute < StopMinute)) Then
                        Return True
                    End If
                End If
            End If
        Next
        ' Reached when there are no schedule rows, or when no row's window covers the time.
        Return False
    End Function

    ''' <summary>
    ''' Declared without a return type, so the letter comes back as an Object holding a String. Only
    ''' "N", "C" or "D" is ever returned.
    ''' </summary>
    Public Shared Function GetLoggingSettings(Settings_ID As Guid)
        Dim LoggingType As Integer = 0
        Using connection As Common.DbConnection = DAL.Common.GetNewConnection
            Using command As Common.DbCommand = DAL.Common.GetNewCommand("SELECT LoggingSettings.Type FROM LoggingSettings WHERE LoggingSettings.ID = @Settings_ID ", connection)
                command.Parameters.Add(DAL.Common.CreateParameterWithValue("@Settings_ID", DbDataType.UniqueIdentifier, 16, Settings_ID))
                connection.Open()
                Using reader As Common.DbDataReader = command.ExecuteReader()
                    ' If several rows match, the last one read wins. With no row, LoggingType
                    ' stays 0.
                    If reader.HasRows = True Then
                        While reader.Read
                            LoggingType = reader("Type")
                        End While
                    End If
                End Using
                connection.Close()
            End Using
        End Using
        ' For an Integer, Nothing compares as 0, so Type 0 skips the Select and reaches the final
        ' "N". Any value other than 0, 1 or 2 also falls through to "N".
        If LoggingType <> Nothing Then
            Select Case LoggingType
                Case 0
                    Return ("N")
                Case 1
                    Return ("C")
                Case 2
                    Return ("D")
            End Select
        End If
        Return ("N")
    End Function

    ''' <summary>
    ''' Returns "N" when the first ResponseInstruction of the transaction settings carries anything.
    ''' That means a non-empty Location or Instruction, a Map_ID, at least one linked contact, or at
    ''' least one emergency contact. Otherwise it returns "C".
    ''' </summary>
    Public Shared Function GetTransSettingsResponseInstructions(TransSetting_ID As Guid)

        Using connection As Common.DbConnection = DAL.Common.GetNewConnection
            ' The two subqueries count the linked contacts and emergency contacts per instruction,
            ' so the reader sees plain numbers, never nulls.
            Using command As Common.DbCommand = DAL.Common.GetNewCommand("SELECT ResponseInstruction.Location, ResponseInstruction.Instruction, ResponseInstruction.Map_ID, (SELECT COUNT(Contact_ID) " & _
            " FROM ResponseInstructionContacts WHERE ResponseInstruction_ID = ResponseInstruction.ID) AS Contact, " & _
            " (SELECT COUNT(ID)  FROM EmergencyContact WHERE ResponseInstruction_ID = ResponseInstruction.ID) AS EmergencyContact  FROM ResponseInstruction WHERE ResponseInstruction.TransactionSettings_ID = @TransSetting_ID ", connection)
                command.Parameters.Add(DAL.Common.CreateParameterWithValue("@TransSetting_ID", DbDataType.UniqueIdentifier, 16, TransSetting_ID))
                connection.Open()
                Using reader As Common.DbDataReader = command.ExecuteReader()
                    If reader.HasRows Then
                        While reader.Read
                            ' A null or empty Location and Instruction both count as absent. Both
                            ' branches return, so only the first row is ever examined.
                            If (IsDBNull(reader("Location")) = False AndAlso (Not reader("Location") = "")) Or (IsDBNull(reader("Instruction")) = False AndAlso (Not reader("Instruction") = "")) Or IsDBNull(reader("Map_ID")) = False Or reader("Contact") > 0 Or reader("EmergencyContact") > 0 Then
                                ' Returning inside the Using blocks still disposes the reader,
                                ' command and connection. The explicit Close below is skipped in
                                ' that case.
                                Return ("N")
                            Else
                                Return ("C")
                            End If
                        End While
                    End If
                End Using
                connection.Close()
            End Using
        End Using
        ' Reached when the settings have no ResponseInstruction rows.
        Return ("C")
    End Function

    Shared Function ConvertDateFromUTCDate(dateToConvert As DateTime) As DateTime
        Dim newDate As DateTime
        ' SpecifyKind relabels the value as UTC without shifting its clock time, so any Kind it
        ' came with is ignored. On a machine at UTC+2, for example, 10:00 becomes 12:00.
        newDate = TimeZoneInfo.ConvertTimeFromUtc(DateTime.SpecifyKind(dateToConvert, DateTimeKind.Utc), TimeZoneInfo.Local)
        Return newDate
    End Function

End Class
