' Decides whether a given moment falls inside a time zone's schedule for a site, and turns two
' settings rows into one-letter codes. ScheduleOn first asks the database which of the site's
' holidays apply to the transaction date, and works out pattern-based holidays (such as "fourth
' Thursday") in code. It then reads the time zone's schedule rows and, for each row, takes either
' the holiday window chosen by the holiday type or the window for the weekday. It returns True at
' the first row whose window contains the time of day. GetLoggingSettings and
' GetTransSettingsResponseInstructions are shared; each opens its own connection, reads a few
' columns and maps them to a letter.
Imports System.ServiceProcess
Imports GalriVex.DAL
Imports System.Data.Common
Imports System.Data.SqlClient
Imports System.Security.Cryptography
Imports System.Linq

Partial Friend Class Service1
    Inherits System.ServiceProcess.ServiceBase

#Region "Scheduling"

    ''' <summary>
    ''' Returns True when TransDate's time of day lies inside the window of any schedule row for
    ''' TZ_ID, leaving out default-off schedules. The holiday check runs first and must finish
    ''' before the schedule loop, because it decides which columns every row is read from. The
    ''' schedule query uses command and adapter, which are not locals of this method.
    ''' </summary>
    Public Function ScheduleOn(ByVal TZ_ID As Guid, ByVal TransDate As Date, ByVal Site_ID As Guid, ByVal Panel_ID As Guid)

        ' Stays False unless some holiday row matches. Once True, every schedule row is read from
        ' its Holiday columns instead of its weekday columns.
        Dim HolidayTrue As Boolean = False

        ' Set from the first matching holiday only, because each match exits the read loop. It is
        ' read only when HolidayTrue is True.
        Dim HolidayType As Integer

        ' With IsCYVORIA set or panel firmware at or above 9.47, date ranges (HolidayDate to
        ' HolidayEndDate) are matched, both one-off (mode 0) and yearly (mode 1). Otherwise only
        ' single-day holidays with a null end date match. In both cases, rows with a null
        ' HolidayDate always come back and are resolved in code below.
        Using DBConn = GetNewConnection(), HolidayCommand = GetNewCommand("IF @IsCYVORIA = 1 OR (SELECT TOP 1 FirmwareVersion FROM Panel WHERE Deleted = 0 and ID = @Panel_ID) >= 9.47 " &
                                                                          "BEGIN " &
                                                                              "SELECT SiteHolidays.HolidayType, Holiday.* FROM SiteHolidays INNER JOIN Holiday ON Holiday.ID = SiteHolidays.Holiday_ID " &
                                                                              "WHERE SiteHolidays.Site_ID = @Site_ID AND ((Holiday.HolidayDate = @TransDate AND Holiday.RecurrenceMode = 0) OR " &
                                                                              "(DATEPART(MONTH, Holiday.HolidayDate) = DATEPART(MONTH, @TransDate) AND DATEPART(DAY, Holiday.HolidayDate) = DATEPART(DAY, @TransDate) AND Holiday.RecurrenceMode = 1) OR " &
                                                                              "(Holiday.HolidayDate IS NULL) OR (@TransDate BETWEEN Holiday.HolidayDate AND Holiday.HolidayEndDate AND Holiday.RecurrenceMode = 0) OR " &
                                                                              "(DATEPART(MONTH, @TransDate) BETWEEN DATEPART(MONTH, Holiday.HolidayDate) AND DATEPART(MONTH,Holiday.HolidayEndDate) AND " &
                                                                              "DATEPART(DAY, @TransDate) BETWEEN DATEPART(DAY, Holiday.HolidayDate) AND DATEPART(DAY,Holiday.HolidayEndDate) AND Holiday.RecurrenceMode = 1)) " &
                                                                          "END " &
                                                                          "ELSE " &
                                                                          "BEGIN " &
                                                                              "SELECT SiteHolidays.HolidayType, Holiday.* FROM SiteHolidays INNER JOIN Holiday ON Holiday.ID = SiteHolidays.Holiday_ID " &
                                                                              "WHERE SiteHolidays.Site_ID = @Site_ID AND ((Holiday.HolidayDate = @TransDate AND Holiday.RecurrenceMode = 0 AND Holiday.HolidayEndDate IS NULL) OR " &
                                                                              "(DATEPART(MONTH, Holiday.HolidayDate) = DATEPART(MONTH, @TransDate) AND DATEPART(DAY, Holiday.HolidayDate) = DATEPART(DAY, @TransDate) AND Holiday.RecurrenceMode = 1 AND Holiday.HolidayEndDate IS NULL) OR " &
                                                                              "(Holiday.HolidayDate IS NULL)) " &
                                                                          "END ", DBConn)
            ' Only the firmware subquery uses this. If the panel has no undeleted row, the
            ' subquery yields NULL, the comparison is not true, and the ELSE branch runs unless
            ' IsCYVORIA is set.
            HolidayCommand.Parameters.Add(CreateParameterWithValue("@Panel_ID", DbDataType.UniqueIdentifier, 16, Panel_ID))
            HolidayCommand.Parameters.Add(CreateParameterWithValue("@Site_ID", DbDataType.UniqueIdentifier, 16, Site_ID))
            ' Only the date part, as a yyyy-MM-dd string, is sent, so the equality and BETWEEN
            ' tests in SQL compare whole days. The time of day from TransDate is used later, in
            ' the schedule comparisons.
            HolidayCommand.Parameters.Add(CreateParameterWithValue("@TransDate", DbDataType.DateTime, 8, Format(TransDate.Date, "yyyy-MM-dd")))
            HolidayCommand.Parameters.Add(CreateParameterWithValue("@IsCYVORIA", DbDataType.Bit, 1, IsCYVORIA))
            DBConn.Open()
            Using HolidayReader = HolidayCommand.ExecuteReader()

                ' With no rows the loop is skipped, HolidayTrue stays False, and the weekday
                ' columns are used.
                If HolidayReader.HasRows Then

                    While HolidayReader.Read()
                        ' A row with a non-null HolidayDate can only come back through one of the
                        ' SQL date conditions, so it already matches and is taken as is.
                        If Not IsDBNull(HolidayReader.Item("HolidayDate")) Then
                            HolidayType = HolidayReader.Item("HolidayType")
                            HolidayTrue = True
                            Exit While
                        Else
                            ' Rows with a null HolidayDate are matched here. Only the
                            ' AnnuallyBasedOnPattern mode is worked out; rows with any other mode
                            ' are passed over, and the loop moves to the next row.
                            If HolidayReader.Item("RecurrenceMode") = HolidayRecurrenceMode.AnnuallyBasedOnPattern Then
                                Dim TempStartDate As Date
                                ' The target month is taken in the year of TransDate.
                                TempStartDate = New Date(TransDate.Year, HolidayReader.Item("RecurrenceMonth"), 1)
                                ' Walks forward from the 1st of the month to the first day whose
                                ' DayOfWeek equals RecurrenceDay, where Sunday is 0. For example,
                                ' if the 1st is a Tuesday and RecurrenceDay is Thursday (4), two
                                ' days are added, giving the 3rd.
                                If TempStartDate.DayOfWeek <> HolidayReader.Item("RecurrenceDay") Then
                                    While TempStartDate.DayOfWeek <> HolidayReader.Item("RecurrenceDay")
                                        TempStartDate = TempStartDate.AddDays(1)
                                    End While
                                End If
                                ' RecurrenceWeek 1 adds no days and each further week adds 7.
                                ' Continuing the example, week 4 adds 21 days, moving from the 3rd
                                ' to the 24th.
                                Dim TempDays = 7 * (HolidayReader.Item("RecurrenceWeek") - 1)
                                TempStartDate = TempStartDate.AddDays(TempDays)
                                ' Week 5 stands for the last occurrence in the month. Adding 28
                                ' days to the 3rd gives the 31st, which stays put in a 31-day
                                ' month. In a 30-day month it lands on the 1st of the next month,
                                ' so a week is taken off, giving the 24th.
                                If HolidayReader.Item("RecurrenceWeek") = 5 Then
                                    If TempStartDate.Month <> HolidayReader.Item("RecurrenceMonth") Then
                                        TempStartDate = TempStartDate.AddDays(-7)
                                    End If
                                End If

                                ' The formatted string is converted to a Date at midnight for this
                                ' comparison. TempStartDate is also at midnight, so this matches
                                ' exactly when the computed day is the transaction's day.
                                If TempStartDate = Format(TransDate.Date, "yyyy-MM-dd") Then
                                    HolidayType = HolidayReader.Item("HolidayType")
                                    HolidayTrue = True
                                    Exit While
                                End If
                            End If
                        End If
                    End While

                End If
            End Using
            ' The Using block would close the connection anyway. This only closes it before the
            ' schedule query starts.
            DBConn.Close()

        End Using


        ' Every schedule row of the time zone except the default-off ones is fetched. Each row is
        ' an independent window, and any one of them is enough to return True. Fill opens and
        ' closes the new connection itself, because the connection is not opened here.
        command = GetNewCommand("SELECT Schedule.* FROM [TimeZone] WITH (NOLOCK) INNER JOIN Schedule WITH (NOLOCK) ON " &
                                                        "Schedule.TimeZone_ID = [TimeZone].ID WHERE [TimeZone].ID = @TimeZone_ID AND Schedule.IsDefaultOffSchedule = 0 ", GetNewConnection())
        command.Parameters.Add(CreateParameterWithValue("@TimeZone_ID", DbDataType.UniqueIdentifier, 16, TZ_ID))
        adapter.SelectCommand = command

        Dim ScheduleTable As New DataTable

        adapter.Fill(ScheduleTable)

        ' Each row's start and stop are brought down to an hour and a minute. Seconds and the date
        ' part of the stored values are ignored.
        For Each r As DataRow In ScheduleTable.Rows

            Dim Start_Hour As Integer
            Dim Start_Minutes As Integer
            Dim Stop_Hour As Integer
            Dim Stop_Minutes As Integer

            ' The choice between holiday and weekday columns is made once for the whole method, so
            ' all rows follow the same branch.
            If HolidayTrue = True Then

                ' HolidayType 0, 1 and 2 select the Holiday1, Holiday2 and Holiday3 column pairs.
                Select Case HolidayType 'Changed for SCI upgrade
                    Case 0

                        ' A null start or stop is read as 00:00. If both are null, the row counts
                        ' as having no window further down.
                        If IsDBNull(r.Item("Holiday1Start")) = False Then
                            Start_Hour = DatePart("h", r.Item("Holiday1Start"))
                            Start_Minutes = DatePart("n", r.Item("Holiday1Start"))
                        Else
                            Start_Hour = 0
                            Start_Minutes = 0
                        End If
                        If IsDBNull(r.Item("Holiday1Stop")) = False Then
                            Stop_Hour = DatePart("h", r.Item("Holiday1Stop"))
                            Stop_Minutes = DatePart("n", r.Item("Holiday1Stop"))

                        Else
                            Stop_Hour = 0
                            Stop_Minutes = 0

                        End If
                    Case 1

                        If IsDBNull(r.Item("Holiday2Start")) = False Then
                            Start_Hour = DatePart("h", r.Item("Holiday2Start"))
                            Start_Minutes = DatePart("n", r.Item("Holiday2Start"))
                        Else
                            Start_Hour = 0
                            Start_Minutes = 0
                        End If
                        If IsDBNull(r.Item("Holiday2Stop")) = False Then
                            Stop_Hour = DatePart("h", r.Item("Holiday2Stop"))
                            Stop_Minutes = DatePart("n", r.Item("Holiday2Stop"))
                        Else
                            Stop_Hour = 0
                            Stop_Minutes = 0
                        End If

                    Case 2

                        If IsDBNull(r.Item("Holiday3Start")) = False Then
                            Start_Hour = DatePart("h", r.Item("Holiday3Start"))
                            Start_Minutes = DatePart("n", r.Item("Holiday3Start"))
                        Else
                            Start_Hour = 0
                            Start_Minutes = 0
                        End If
                        If IsDBNull(r.Item("Holiday3Stop")) = False Then
                            Stop_Hour = DatePart("h", r.Item("Holiday3Stop"))
                            Stop_Minutes = DatePart("n", r.Item("Holiday3Stop"))
                        Else
                            Stop_Hour = 0
                            Stop_Minutes = 0
                        End If
                End Select


            ElseIf HolidayTrue = False Then

                ' The weekday column is chosen from TransDate, as are the hour and minute
                ' comparisons below.
                Select Case TransDate.DayOfWeek
                    Case DayOfWeek.Sunday
                        If IsDBNull(r.Item("SundayStart")) = False Then
                            Start_Hour = DatePart("h", r.Item("SundayStart"))
                            Start_Minutes = DatePart("n", r.Item("SundayStart"))
                        Else
                            Start_Hour = 0
                            Start_Minutes = 0
                        End If
                        If IsDBNull(r.Item("SundayStop")) = False Then
                            Stop_Hour = DatePart("h", r.Item("SundayStop"))
                            Stop_Minutes = DatePart("n", r.Item("SundayStop"))
                        Else
                            Stop_Hour = 0
                            Stop_Minutes = 0
                        End If
                    Case DayOfWeek.Monday
                        If IsDBNull(r.Item("MondayStart")) = False Then
                            Start_Hour = DatePart("h", r.Item("MondayStart"))
                            Start_Minutes = DatePart("n", r.Item("MondayStart"))
                        Else
                            Start_Hour = 0
                            Start_Minutes = 0
                        End If
                        If IsDBNull(r.Item("MondayStop")) = False Then
                            Stop_Hour = DatePart("h", r.Item("MondayStop"))
                            Stop_Minutes = DatePart("n", r.Item("MondayStop"))
                        Else
                            Stop_Hour = 0
                            Stop_Minutes = 0
                        End If
                    Case DayOfWeek.Tuesday
                        If IsDBNull(r.Item("TuesdayStart")) = False Then
                            Start_Hour = DatePart("h", r.Item("TuesdayStart"))
                            Start_Minutes = DatePart("n", r.Item("TuesdayStart"))
                        Else
                            Start_Hour = 0
                            Start_Minutes = 0
                        End If
                        If IsDBNull(r.Item("TuesdayStop")) = False Then
                            Stop_Hour = DatePart("h", r.Item("TuesdayStop"))
                            Stop_Minutes = DatePart("n", r.Item("TuesdayStop"))
                        Else
                            Stop_Hour = 0
                            Stop_Minutes = 0
                        End If
                    Case DayOfWeek.Wednesday
                        If IsDBNull(r.Item("WednesdayStart")) = False Then
                            Start_Hour = DatePart("h", r.Item("WednesdayStart"))
                            Start_Minutes = DatePart("n", r.Item("WednesdayStart"))
                        Else
                            Start_Hour = 0
                            Start_Minutes = 0
                        End If
                        If IsDBNull(r.Item("WednesdayStop")) = False Then
                            Stop_Hour = DatePart("h", r.Item("WednesdayStop"))
                            Stop_Minutes = DatePart("n", r.Item("WednesdayStop"))
                        Else
                            Stop_Hour = 0
                            Stop_Minutes = 0
                        End If
                    Case DayOfWeek.Thursday
                        If IsDBNull(r.Item("ThursdayStart")) = False Then
                            Start_Hour = DatePart("h", r.Item("ThursdayStart"))
                            Start_Minutes = DatePart("n", r.Item("ThursdayStart"))
                        Else
                            Start_Hour = 0
                            Start_Minutes = 0
                        End If
                        If IsDBNull(r.Item("ThursdayStop")) = False Then
                            Stop_Hour = DatePart("h", r.Item("ThursdayStop"))
                            Stop_Minutes = DatePart("n", r.Item("ThursdayStop"))
                        Else
                            Stop_Hour = 0
                            Stop_Minutes = 0
                        End If
                    Case DayOfWeek.Friday
                        If IsDBNull(r.Item("FridayStart")) = False Then
                            Start_Hour = DatePart("h", r.Item("FridayStart"))
                            Start_Minutes = DatePart("n", r.Item("FridayStart"))
                        Else
                            Start_Hour = 0
                            Start_Minutes = 0
                        End If
                        If IsDBNull(r.Item("FridayStop")) = False Then
                            Stop_Hour = DatePart("h", r.Item("FridayStop"))
                            Stop_Minutes = DatePart("n", r.Item("FridayStop"))
                        Else
                            Stop_Hour = 0
                            Stop_Minutes = 0
                        End If
                    Case DayOfWeek.Saturday
                        If IsDBNull(r.Item("SaturdayStart")) = False Then
                            Start_Hour = DatePart("h", r.Item("SaturdayStart"))
                            Start_Minutes = DatePart("n", r.Item("SaturdayStart"))
                        Else
                            Start_Hour = 0
                            Start_Minutes = 0
                        End If
                        If IsDBNull(r.Item("SaturdayStop")) = False Then
                            Stop_Hour = DatePart("h", r.Item("SaturdayStop"))
                            Stop_Minutes = DatePart("n", r.Item("SaturdayStop"))
                        Else
                            Stop_Hour = 0
                            Stop_Minutes = 0
                        End If

                End Select
            End If

            ' When start and stop are both 00:00, for instance because both columns are null, this
            ' row is skipped and the next one is checked. So 00:00–00:00 means no window, not the
            ' whole day.
            If Start_Hour = 0 And Start_Minutes = 0 And Stop_Hour = 0 And Stop_Minutes = 0 Then


            ElseIf Start_Hour > Stop_Hour Or (Start_Hour = Stop_Hour And Start_Minutes > Stop_Minutes) Then 'IT STARTS BEFORE MIDNIGHT

                ' When the start is later than the stop, the window wraps past midnight. For
                ' 22:00–06:00, 23:15 passes the first test and 05:59 passes the second, while
                ' 06:00 and 12:00 fail both and fall through to the next row.
                If TransDate.Hour > Start_Hour Or (TransDate.Hour = Start_Hour And TransDate.Minute >= Start_Minutes) Then 'TRANS IS AFTER START
                    Return True
                ElseIf TransDate.Hour < Stop_Hour Or (TransDate.Hour = Stop_Hour And TransDate.Minute < Stop_Minutes) Then 'TRANS IS BEFORE STOP
                    Return True
                End If

            ElseIf TransDate.Hour > Start_Hour Or (TransDate.Hour = Start_Hour And TransDate.Minute >= Start_Minutes) Then 'IT STARTS AFTER MIDNIGHT

                ' For a window within one day, start is inclusive and stop is exclusive, as above.
                ' For 08:00–17:00, 08:00 is True and 17:00 is False. A time before the start falls
                ' through to the next row.
                If TransDate.Hour < Stop_Hour Or (TransDate.Hour = Stop_Hour And TransDate.Minute < Stop_Minutes) Then 'TRANS IS BEFORE STOP
                    ' When start equals stop, for example 09:00–09:00, the row reaches this
                    ' branch, and no time can be both at or after 09:00 and before 09:00, so such
                    ' a row never matches.
                    Return True
                End If

            End If

        Next

        ' Reached when the time zone has no non-default-off rows, or when no row's window contains
        ' the time of day.
        Return False

    End Function

#End Region

    ''' <summary>
    ''' Maps the logging settings Type to a letter: 0 to "N", 1 to "R" and 2 to "D". If no row
    ''' exists, or the Type is none of these, the result is "N". The return type is not declared, so
    ''' the String comes back as an Object.
    ''' </summary>
    Public Shared Function GetLoggingSettings(ByVal Settings_ID As Guid)

        ' Left as Nothing unless a known Type is found. The check after the query turns that case
        ' into "N".
        Dim LoggingSetting As String

        Using DBConn As DbConnection = GetNewConnection(), LoggingCommand As DbCommand = GetNewCommand("SELECT LoggingSettings.Type FROM LoggingSettings WITH (NOLOCK) " &
                                                          "WHERE LoggingSettings.ID = @Settings_ID " _
                                                          , DBConn)
            LoggingCommand.Parameters.Add(CreateParameterWithValue("@Settings_ID", DbDataType.UniqueIdentifier, 16, Settings_ID))

            DBConn.Open()
            Using LoggingType As DbDataReader = LoggingCommand.ExecuteReader()

                ' Rows whose Type is not 0, 1 or 2 assign nothing, so the loop moves on to any
                ' further row for the same ID.
                If LoggingType.HasRows Then
                    While LoggingType.Read()

                        Select Case LoggingType.Item("Type")
                            Case 0
                                LoggingSetting = "N"
                                Exit While
                            Case 1
                                LoggingSetting = "R"
                                Exit While
                            Case 2
                                LoggingSetting = "D"
                                Exit While
                        End Select

                    End While
                End If
            End Using
            ' The connection is closed before the Using block disposes it. The reader is already
            ' disposed by this point.
            DBConn.Close()

        End Using

        ' This default covers three cases: no row for Settings_ID, no rows at all, and only
        ' unknown Type values.
        If LoggingSetting Is Nothing Then
            LoggingSetting = "N"
        End If

        Return LoggingSetting

    End Function

#Region "Security"

    ''' <summary>
    ''' Returns "N" when the first response instruction read for the transaction setting has any
    ''' content: a non-empty Location or Instruction, a Map_ID, or at least one contact or emergency
    ''' contact. Otherwise it returns "C", and it also returns "C" when the setting has no
    ''' instructions at all. The return type is not declared, so the result is an Object holding the
    ''' letter.
    ''' </summary>
    Public Shared Function GetTransSettingsResponseInstructions(TransSetting_ID As Guid)

        ' The two subqueries count linked contacts and emergency contacts for each instruction.
        ' This lets the content test below be made from a single row, without further queries.
        Using DBConn As DbConnection = GetNewConnection(), InstructionCommand As DbCommand = GetNewCommand("SELECT ResponseInstruction.Location, ResponseInstruction.Instruction, ResponseInstruction.Map_ID, " &
                                                                                                "(SELECT COUNT(Contact_ID)  FROM ResponseInstructionContacts WITH (NOLOCK) " &
                                                                                                "WHERE ResponseInstruction_ID = ResponseInstruction.ID) AS Contact, " &
                                                                                                " (SELECT COUNT(ID)  FROM EmergencyContact WITH (NOLOCK) " &
                                                                                                "WHERE ResponseInstruction_ID = ResponseInstruction.ID) AS EmergencyContact " &
                                                                                                " FROM ResponseInstruction WITH (NOLOCK) " &
                                                                                                "WHERE ResponseInstruction.TransactionSettings_ID = @TransSetting_ID " _
                                                                                                , DBConn)
            InstructionCommand.Parameters.Add(CreateParameterWithValue("@TransSetting_ID", DbDataType.UniqueIdentifier, 16, TransSetting_ID))

            DBConn.Open()
            Using InstructionReader As DbDataReader = InstructionCommand.ExecuteReader()

                If InstructionReader.HasRows Then
                    While InstructionReader.Read()
                        ' AndAlso keeps each string comparison from running on a DBNull value. The
                        ' outer Or operators do not short-circuit, so every part is evaluated; the
                        ' COUNT columns are never null.
                        If (Not IsDBNull(InstructionReader.Item("Location")) AndAlso Not InstructionReader.Item("Location") = "") _
                                Or (Not IsDBNull(InstructionReader.Item("Instruction")) AndAlso Not InstructionReader.Item("Instruction") = "") _
                                Or Not IsDBNull(InstructionReader.Item("Map_ID")) _
                                Or InstructionReader.Item("Contact") > 0 _
                                Or InstructionReader.Item("EmergencyContact") > 0 Then

                            ' Both branches return on the first row, so any further instructions
                            ' for the same setting are never examined. Returning from inside the
                            ' Using blocks still disposes the reader and the connection.
                            Return "N"
                        Else
                            Return "C"
                        End If
                    End While
                End If
            End Using
            ' Reached only when the reader had no rows, because any row causes a return from
            ' within the loop.
            DBConn.Close()
        End Using

        ' With no instructions for the setting, the result is the same "C" as for an instruction
        ' with no content.
        Return "C"

    End Function

#End Region

End Class
