' Decides from database tables whether a time zone's schedule is active at a given moment, and
' reads two single-letter settings codes. ScheduleOn first looks for a site holiday on the
' transaction date. It then walks the time zone's schedules, taking each row's window from the
' holiday columns when a holiday matched and from the weekday columns otherwise, and returns True
' at the first window that holds the time. The two Shared functions each run one parameterised
' query on a new connection and map the first row read to a letter, with a default letter when
' nothing matches. ScheduleOn also uses the IsCYVORIA value and the command and adapter objects,
' which it does not declare itself.
Partial Friend Class ValvivioBrivoNo
    Inherits System.ServiceProcess.ServiceBase

    ''' <summary>
    ''' Returns True as soon as one schedule row's window contains TransDate's hour and minute, and
    ''' False otherwise, including when the time zone has no schedules other than the default-off
    ''' one. The date part of TransDate picks the holiday and the weekday; only the time of day is
    ''' tested against the windows.
    ''' </summary>
    Function ScheduleOn(ByVal TZ_ID As Guid, ByVal TransDate As Date, ByVal Site_ID As Guid, ByVal Panel_ID As Guid)
          ' Holds the SiteHolidays.HolidayType of the matched holiday; values 0, 1 and 2 select
          ' the Holiday1, Holiday2 or Holiday3 column pair below.
          Dim HolType As Integer
          Dim schedTable As DataTable
          ' hst and hsn are the start hour and minute of the row being tested, and hfin and hfn
          ' are its stop hour and minute.
          Dim hst As Integer
          Dim hsn As Integer
          Dim hfin As Integer
          Dim hfn As Integer
          ' Once set, every schedule row is read from its holiday columns instead of its weekday
          ' columns.
          Dim FoundHoliday As Boolean = False


        ' Firmware 9.47 or later, or IsCYVORIA, also matches holidays that span a HolidayDate to
        ' HolidayEndDate range. Older panels match only single-day holidays with no end date. If
        ' no live panel row exists, the subquery yields NULL and the older branch runs. Rows with
        ' a NULL HolidayDate are always returned and are resolved in code.
        Using holcon As System.Data.Common.DbConnection = DAL.Common.GetNewConnection(),
      holcom As System.Data.Common.DbCommand = DAL.Common.GetNewCommand("IF @IsCYVORIA = 1 OR (SELECT TOP 1 FirmwareVersion FROM Panel WHERE Deleted = 0 and ID = @Panel_ID) >= 9.47 BEGIN SELECT SiteHolidays.HolidayType, Holiday.* FROM SiteHolidays INNER JOIN Holiday ON Holiday.ID = SiteHolidays.Holiday_ID WHERE SiteHolidays.Site_ID = @Site_ID AND ((Holiday.HolidayDate = @TransDate AND Holiday.RecurrenceMode = 0) OR (DATEPART(MONTH, Holiday.HolidayDate) = DATEPART(MONTH, @TransDate) AND DATEPART(DAY, Holiday.HolidayDate) = DATEPART(DAY, @TransDate) AND Holiday.RecurrenceMode = 1) OR (Holiday.HolidayDate IS NULL) OR (@TransDate BETWEEN Holiday.HolidayDate AND Holiday.HolidayEndDate AND Holiday.RecurrenceMode = 0) OR (DATEPART(MONTH, @TransDate) BETWEEN DATEPART(MONTH, Holiday.HolidayDate) AND DATEPART(MONTH,Holiday.HolidayEndDate) AND DATEPART(DAY, @TransDate) BETWEEN DATEPART(DAY, Holiday.HolidayDate) AND DATEPART(DAY,Holiday.HolidayEndDate) AND Holiday.RecurrenceMode = 1)) END ELSE BEGIN SELECT SiteHolidays.HolidayType, Holiday.* FROM SiteHolidays INNER JOIN Holiday ON Holiday.ID = SiteHolidays.Holiday_ID WHERE SiteHolidays.Site_ID = @Site_ID AND ((Holiday.HolidayDate = @TransDate AND Holiday.RecurrenceMode = 0 AND Holiday.HolidayEndDate IS NULL) OR (DATEPART(MONTH, Holiday.HolidayDate) = DATEPART(MONTH, @TransDate) AND DATEPART(DAY, Holiday.HolidayDate) = DATEPART(DAY, @TransDate) AND Holiday.RecurrenceMode = 1 AND Holiday.HolidayEndDate IS NULL) OR (Holiday.HolidayDate IS NULL)) END ", holcon)

            holcom.Parameters.Add(DAL.Common.CreateParameterWithValue("@Panel_ID", DbDataType.UniqueIdentifier, 16, Panel_ID))
            holcom.Parameters.Add(DAL.Common.CreateParameterWithValue("@Site_ID", DbDataType.UniqueIdentifier, 16, Site_ID))
            ' TransDate is sent as date-only text, so the SQL equality and BETWEEN tests compare
            ' against midnight of that day and ignore the time of day.
            holcom.Parameters.Add(DAL.Common.CreateParameterWithValue("@TransDate", DbDataType.DateTime, 8, Format(TransDate.Date, "yyyy-MM-dd")))
            ' When IsCYVORIA is true, the query takes the date-range branch whatever the panel's
            ' firmware is.
            holcom.Parameters.Add(DAL.Common.CreateParameterWithValue("@IsCYVORIA", DbDataType.Bit, 1, IsCYVORIA))

            holcon.Open()
            Using holdr As System.Data.Common.DbDataReader = holcom.ExecuteReader
                If holdr.HasRows Then
                    While holdr.Read
                        ' A row with a HolidayDate has already passed the query's date tests, so
                        ' the first such row settles the holiday type and ends the search. The
                        ' query has no ORDER BY, so if two such holidays match, which type wins is
                        ' not fixed.
                        If Not IsDBNull(holdr("HolidayDate")) Then
                            HolType = holdr("HolidayType")
                            FoundHoliday = True
                            Exit While
                        Else
                            ' Rows with no HolidayDate and a RecurrenceMode other than 2 are
                            ' passed over without matching.
                            If holdr("RecurrenceMode") = 2 Then
                                ' RecurrenceMode 2 rows have no HolidayDate. The date is rebuilt
                                ' as the Nth RecurrenceDay weekday of RecurrenceMonth, in the
                                ' year of TransDate.
                                Dim tmpDate As Date = New Date(TransDate.Year, holdr("RecurrenceMonth"), 1)
                                ' RecurrenceDay is compared with DayOfWeek as an integer, Sunday 0
                                ' through Saturday 6. For Thursday (4) in November 2024, the month
                                ' starts on a Friday, so the loop walks forward to 7 November.
                                If Not tmpDate.DayOfWeek = holdr("RecurrenceDay") Then
                                    Do Until tmpDate.DayOfWeek = holdr("RecurrenceDay")
                                        tmpDate = tmpDate.AddDays(1)
                                    Loop
                                End If
                                ' Each extra week adds 7 days. RecurrenceWeek 4 adds 21, which
                                ' turns 7 November into 28 November, the fourth Thursday.
                                Dim tmpWeek = 7 * (holdr("RecurrenceWeek") - 1)
                                tmpDate = tmpDate.AddDays(tmpWeek)
                                ' For the last Monday of May 2024, the first Monday is 6 May and
                                ' adding 28 days gives 3 June. That has left May, so the date
                                ' steps back to 27 May.
                                If holdr("RecurrenceWeek") = 5 Then                               'For month occurances, RecurrenceWeek if 5 means last week of the month
                                    If Not tmpDate.Month = holdr("RecurrenceMonth") Then          'This addition is NOT correct for any other month occurances
                                        tmpDate = tmpDate.AddDays(-7)
                                    End If
                                End If
                                ' tmpDate is at midnight and the formatting round trip strips
                                ' TransDate's time, so only the calendar dates are compared.
                                If tmpDate = CType(Format(TransDate.Date, "yyyy-MM-dd"), Date) Then
                                    HolType = holdr("HolidayType")
                                    FoundHoliday = True
                                    Exit While
                                End If
                            End If


                        End If
                    End While
                End If
            End Using
            holcon.Close()
        End Using

          ' Loads every schedule of the time zone except the default-off one. The command and
          ' adapter objects are reassigned on each call, and the NOLOCK hints read without waiting
          ' on locks.
          command = DAL.Common.GetNewCommand("SELECT Schedule.* FROM [TimeZone] WITH (NOLOCK) INNER JOIN Schedule WITH (NOLOCK) ON Schedule.TimeZone_ID = [TimeZone].ID WHERE [TimeZone].ID = @TimeZone_ID AND Schedule.IsDefaultOffSchedule = 0 ", DAL.Common.GetNewConnection)
          command.Parameters.Add(DAL.Common.CreateParameterWithValue("@TimeZone_ID", DbDataType.UniqueIdentifier, 16, TZ_ID))
          adapter.SelectCommand = command
          schedTable = New DataTable
          adapter.Fill(schedTable)
          For Each row As DataRow In schedTable.Rows
            If FoundHoliday = True Then
                ' A NULL start or stop reads as 00:00.
                Select Case HolType
                    Case 0
                        If Not IsDBNull(row("Holiday1Start")) Then
                            hst = DatePart("h", row("Holiday1Start"))
                            hsn = DatePart("n", row("Holiday1Start"))
                        Else
                            hst = 0
                            hsn = 0
                        End If
                        If Not IsDBNull(row("Holiday1Stop")) Then
                            hfin = DatePart("h", row("Holiday1Stop"))
                            hfn = DatePart("n", row("Holiday1Stop"))
                        Else
                            hfin = 0
                            hfn = 0
                        End If
                    Case 1
                        If Not IsDBNull(row("Holiday2Start")) Then
                            hst = DatePart("h", row("Holiday2Start"))
                            hsn = DatePart("n", row("Holiday2Start"))
                        Else
                            hst = 0
                            hsn = 0
                        End If
                        If Not IsDBNull(row("Holiday2Stop")) Then
                            hfin = DatePart("h", row("Holiday2Stop"))
                            hfn = DatePart("n", row("Holiday2Stop"))
                        Else
                            hfin = 0
                            hfn = 0
                        End If
                    Case 2
                        If Not IsDBNull(row("Holiday3Start")) Then
                            hst = DatePart("h", row("Holiday3Start"))
                            hsn = DatePart("n", row("Holiday3Start"))
                        Else
                            hst = 0
                            hsn = 0
                        End If
                        If Not IsDBNull(row("Holiday3Stop")) Then
                            hfin = DatePart("h", row("Holiday3Stop"))
                            hfn = DatePart("n", row("Holiday3Stop"))
                        Else
                            hfin = 0
                            hfn = 0
                        End If
                End Select
            Else
                ' Only the hour and minute of the stored start and stop values are used; seconds
                ' are dropped.
                Select Case TransDate.DayOfWeek
                    Case DayOfWeek.Sunday
                        If Not IsDBNull(row("SundayStart")) Then
                            hst = DatePart("h", row("SundayStart"))
                            hsn = DatePart("n", row("SundayStart"))
                        Else
                            hst = 0
                            hsn = 0
                        End If
                        If Not IsDBNull(row("SundayStop")) Then
                            hfin = DatePart("h", row("SundayStop"))
                            hfn = DatePart("n", row("SundayStop"))
                        Else
                            hfin = 0
                            hfn = 0
                        End If
                    Case DayOfWeek.Monday
                        If Not IsDBNull(row("MondayStart")) Then
                            hst = DatePart("h", row("MondayStart"))
                            hsn = DatePart("n", row("MondayStart"))
                        Else
                            hst = 0
                            hsn = 0
                        End If
                        If Not IsDBNull(row("MondayStop")) Then
                            hfin = DatePart("h", row("MondayStop"))
                            hfn = DatePart("n", row("MondayStop"))
                        Else
                            hfin = 0
                            hfn = 0
                        End If
                    Case DayOfWeek.Tuesday
                        If Not IsDBNull(row("TuesdayStart")) Then
                            hst = DatePart("h", row("TuesdayStart"))
                            hsn = DatePart("n", row("TuesdayStart"))
                        Else
                            hst = 0
                            hsn = 0
                        End If
                        If Not IsDBNull(row("TuesdayStop")) Then
                            hfin = DatePart("h", row("TuesdayStop"))
                            hfn = DatePart("n", row("TuesdayStop"))
                        Else
                            hfin = 0
                            hfn = 0
                        End If
                    Case DayOfWeek.Wednesday
                        If Not IsDBNull(row("WednesdayStart")) Then
                            hst = DatePart("h", row("WednesdayStart"))
                            hsn = DatePart("n", row("WednesdayStart"))
                        Else
                            hst = 0
                            hsn = 0
                        End If
                        If Not IsDBNull(row("WednesdayStop")) Then
                            hfin = DatePart("h", row("WednesdayStop"))
                            hfn = DatePart("n", row("WednesdayStop"))
                        Else
                            hfin = 0
                            hfn = 0
                        End If
                    Case DayOfWeek.Thursday
                        If Not IsDBNull(row("ThursdayStart")) Then
                            hst = DatePart("h", row("ThursdayStart"))
                            hsn = DatePart("n", row("ThursdayStart"))
                        Else
                            hst = 0
                            hsn = 0
                        End If
                        If Not IsDBNull(row("ThursdayStop")) Then
                            hfin = DatePart("h", row("ThursdayStop"))
                            hfn = DatePart("n", row("ThursdayStop"))
                        Else
                            hfin = 0
                            hfn = 0
                        End If
                    Case DayOfWeek.Friday
                        If Not IsDBNull(row("FridayStart")) Then
                            hst = DatePart("h", row("FridayStart"))
                            hsn = DatePart("n", row("FridayStart"))
                        Else
                            hst = 0
                            hsn = 0
                        End If
                        If Not IsDBNull(row("FridayStop")) Then
                            hfin = DatePart("h", row("FridayStop"))
                            hfn = DatePart("n", row("FridayStop"))
                        Else
                            hfin = 0
                            hfn = 0
                        End If
                    Case DayOfWeek.Saturday
                        If Not IsDBNull(row("SaturdayStart")) Then
                            hst = DatePart("h", row("SaturdayStart"))
                            hsn = DatePart("n", row("SaturdayStart"))
                        Else
                            hst = 0
                            hsn = 0
                        End If
                        If Not IsDBNull(row("SaturdayStop")) Then
                            hfin = DatePart("h", row("SaturdayStop"))
                            hfn = DatePart("n", row("SaturdayStop"))
                        Else
                            hfin = 0
                            hfn = 0
                        End If
                End Select
            End If

            ' A row whose start and stop are both 00:00, including one where both are NULL, has no
            ' window and is skipped rather than read as a whole day.
            If hst = 0 And hsn = 0 And hfin = 0 And hfn = 0 Then
                Continue For
            Else
                ' A start later than the stop means the window crosses midnight, so the time is
                ' inside if it is at or after the start or before the stop. With 22:00 to 06:00,
                ' 23:30 and 05:59 are inside, and 06:00 and 21:59 are outside. With 22:00 to
                ' 00:00, only the evening part can match. Equal non-zero start and stop, such as
                ' 08:00 to 08:00, fall to the same-day test and match nothing.
                If hst > hfin Or (hst = hfin And hsn > hfn) Then
                    If TransDate.Hour > hst Or (TransDate.Hour = hst And TransDate.Minute >= hsn) Then
                        Return True
                    Else
                        If TransDate.Hour < hfin Or (TransDate.Hour = hfin And TransDate.Minute < hfn) Then
                            Return True
                        End If
                    End If
                Else
                    ' In a same-day window the start minute is inclusive and the stop minute is
                    ' exclusive, as above. With 08:00 to 17:00, 08:00 is inside and 17:00 is outside.
                    If (TransDate.Hour > hst Or (TransDate.Hour = hst And TransDate.Minute >= hsn)) AndAlso _
                (TransDate.Hour < hfin Or (TransDate.Hour = hfin And TransDate.Minute < hfn)) Then
                        Return True
                    End If
                End If
            End If
          Next
        ' Reached when no row's window holds the time, when every row was skipped, or when no
        ' schedule rows were loaded.
        Return False
    End Function

    ''' <summary>
    ''' Maps LoggingSettings.Type 0, 1 and 2 to "N", "R" and "D". The function has no declared
    ''' return type, so it returns Object. A missing row or a Type outside 0 to 2 ends at the final
    ''' "N".
    ''' </summary>
    Public Shared Function GetLoggingSettings(ByVal Settings_ID As Guid)

        Using lscon As System.Data.Common.DbConnection = DAL.Common.GetNewConnection(),
      lscom As System.Data.Common.DbCommand = DAL.Common.GetNewCommand("SELECT LoggingSettings.Type FROM LoggingSettings WITH (NOLOCK) WHERE LoggingSettings.ID = @Settings_ID ", lscon)
            lscom.Parameters.Add(DAL.Common.CreateParameterWithValue("@Settings_ID", DbDataType.UniqueIdentifier, 16, Settings_ID))

            lscon.Open()
            Using lsdr As System.Data.Common.DbDataReader = lscom.ExecuteReader
                If lsdr.HasRows Then
                    While lsdr.Read
                        ' Returning from inside the Using blocks still disposes the reader and the
                        ' connection, so the Close call below runs only when nothing was returned.
                        Select Case lsdr("Type")
                            Case 0
                                Return "N"
                            Case 1
                                Return "R"
                            Case 2
                                Return "D"
                        End Select
                    End While
                End If
            End Using
            lscon.Close()
        End Using
        Return "N"
    End Function
    

    ''' <summary>
    ''' Returns "N" when the first response instruction read for the transaction setting has any
    ''' content, and "C" when it has none or when there are no rows. Like the function above, it
    ''' returns Object.
    ''' </summary>
    Public Shared Function GetTransSettingsResponseInstructions(ByVal TransSetting_ID As Guid)

        Using tscon As System.Data.Common.DbConnection = DAL.Common.GetNewConnection(),
    tscom As System.Data.Common.DbCommand = DAL.Common.GetNewCommand("SELECT ResponseInstruction.Location, ResponseInstruction.Instruction, ResponseInstruction.Map_ID, " &
                        "(SELECT COUNT(Contact_ID)  FROM ResponseInstructionContacts WITH (NOLOCK) WHERE ResponseInstruction_ID = ResponseInstruction.ID) AS Contact, " &
                        " (SELECT COUNT(ID)  FROM EmergencyContact WITH (NOLOCK) WHERE ResponseInstruction_ID = ResponseInstruction.ID) AS EmergencyContact " &
                        " FROM ResponseInstruction WITH (NOLOCK) WHERE ResponseInstruction.TransactionSettings_ID = @TransSetting_ID ", tscon)

            tscom.Parameters.Add(DAL.Common.CreateParameterWithValue("@TransSetting_ID", DbDataType.UniqueIdentifier, 16, TransSetting_ID))

            tscon.Open()
            Using tsdr As System.Data.Common.DbDataReader = tscom.ExecuteReader
                If tsdr.HasRows Then
                    While tsdr.Read
                        ' AndAlso binds tighter than Or, so each text field counts only when it is
                        ' non-NULL and not empty. Or does not short-circuit, so every operand is
                        ' read, and the COUNT subqueries always give a number. With an empty
                        ' Location, a NULL Instruction, no map and one contact, the result is "N".
                        If Not IsDBNull(tsdr("Location")) AndAlso Not tsdr("Location") = "" Or
                            Not IsDBNull(tsdr("Instruction")) AndAlso Not tsdr("Instruction") = "" Or
                            Not IsDBNull(tsdr("Map_ID")) Or tsdr("Contact") > 0 Or tsdr("EmergencyContact") > 0 Then
                            ' Both branches return, so only the first row read decides, even when
                            ' the setting has several response instructions.
                            Return "N"
                        Else
                            Return "C"
                        End If


                    End While
                End If
            End Using
            tscon.Close()
        End Using
        Return "C"
    End Function

End Class
