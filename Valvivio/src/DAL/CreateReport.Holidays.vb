' Builds report data for one site's holidays, reading the Holiday and SiteHolidays tables through
' the shared DbConnection helpers of this partial class. Holidays returns one flat display table
' and passes a type legend back through its ByRef argument. HolidayDetails returns a DataSet with
' four tables: display rows, the selected raw holiday rows, the site's doors, and schedule rows
' for each holiday and door. Both methods get the next occurrence from
' Valvivio.Holiday.GetUpcomingDate. Both drop holidays that have no upcoming date unless past
' holidays are requested, and both return Nothing when the connection cannot be opened.
Imports Valvivio.Enums
Imports System.Data.Common
Imports System.Threading
Namespace DAL
Partial Friend Class CreateReport


    ''' <summary>
    ''' Returns Nothing if the connection fails, leaving addLegend as the caller passed it. If no
    ''' row includes BEST or EPlex, addLegend also keeps the caller's value.
    ''' </summary>
    Friend Shared Function Holidays(ByVal siteID As Guid, ByVal includePastHolidays As Boolean, ByRef addLegend As String) As DataTable
        ' These three flags collect over all rows, and only the block after the loop uses them to
        ' choose the final legend.
        Dim hasBESTHolidays As Boolean
        Dim hasEPlexHolidays As Boolean
        Dim hasBothHolidays As Boolean


        ' Every display column is a String, so dates and types arrive already formatted. SortDate
        ' is the only typed column and exists just to order the rows.
        Dim holidaysTable As New DataTable("Holidays")
        holidaysTable.Columns.Add(New DataColumn("HolidayID", GetType(Guid)))
        holidaysTable.Columns.Add(New DataColumn("SiteID", GetType(Guid)))
        holidaysTable.Columns.Add(New DataColumn("HolidayDate", GetType(String)))
        holidaysTable.Columns.Add(New DataColumn("Name", GetType(String)))
        holidaysTable.Columns.Add(New DataColumn("DayObserved", GetType(String)))
        holidaysTable.Columns.Add(New DataColumn("RecurrenceMode", GetType(String)))
        holidaysTable.Columns.Add(New DataColumn("HolidayType", GetType(String)))
        holidaysTable.Columns.Add(New DataColumn("SortDate", GetType(Date)))

        ' The ORDER BY sorts on the stored date, not the computed upcoming date, so the table is
        ' sorted again after the reader closes.
        Dim sql As String = "SELECT Holiday.*, SiteHolidays.HolidayType, SiteHolidays.IncludeInBEST, SiteHolidays.IncludeInEPlex " _
                            & "FROM Holiday INNER JOIN SiteHolidays ON SiteHolidays.Holiday_ID = Holiday.ID " _
                            & "WHERE SiteHolidays.Site_ID = @ID AND Holiday.Deleted = 0 " _
                            & "ORDER BY Holiday.HolidayDate"

        Using cn As DbConnection = GetNewConnection()
            If OpenConnection(cn) Then
                Using cmd As DbCommand = GetNewCommand(sql, cn, ReportTimeout)
                    ' Null recurrence fields are passed as -1, and null dates as Nothing, which
                    ' for Date is Date.MinValue.
                    cmd.Parameters.Add(CreateParameterWithValue("@ID", Enums.DbDataType.UniqueIdentifier, 16, "ID", siteID))
                    Using dr As DbDataReader = cmd.ExecuteReader
                        If dr.HasRows Then
                            Do While dr.Read
                                ' GetUpcomingDate works out the next occurrence from the
                                ' recurrence mode and its day, week and month fields, or from the
                                ' stored start and end dates.
                                Dim upcomingDate As Date = Global.Valvivio.Holiday.GetUpcomingDate(CType(dr("RecurrenceMode"), HolidayRecurrenceMode), If(IsDBNull(dr("RecurrenceDay")), -1, CInt(dr("RecurrenceDay"))), If(IsDBNull(dr("RecurrenceWeek")), -1, CInt(dr("RecurrenceWeek"))), If(IsDBNull(dr("RecurrenceMonth")), -1, CInt(dr("RecurrenceMonth"))), If(IsDBNull(dr("HolidayDate")), Nothing, CDate(dr("HolidayDate"))), If(IsDBNull(dr("HolidayEndDate")), Nothing, CDate(dr("HolidayEndDate"))))
                                ' The code treats a default Date as "no upcoming occurrence", so
                                ' such holidays are kept only when includePastHolidays is True.
                                If upcomingDate <> Nothing OrElse includePastHolidays Then
                                    Dim row As DataRow = holidaysTable.NewRow
                                    row("HolidayID") = dr("ID")
                                    row("SiteID") = siteID
                                    ' Past holidays that are kept get no SortDate. In an ascending
                                    ' DataView sort, DBNull sorts before any date, so these rows
                                    ' come first.
                                    If upcomingDate <> Nothing Then
                                        ' This formatted date survives only for recurrence modes
                                        ' outside the Select Case below, because each listed mode
                                        ' overwrites HolidayDate.
                                        row("HolidayDate") = upcomingDate.ToString("dd MMM yyyy")
                                        row("SortDate") = upcomingDate
                                    End If
                                    row("Name") = dr("Name")
                                    ' The mode's enum name is turned into display text through
                                    ' GetEnumResource, not shown as the raw name.
                                    Dim recurrenceMode As HolidayRecurrenceMode = CType(CInt(dr("RecurrenceMode")), HolidayRecurrenceMode)
                                    row("RecurrenceMode") = GetEnumResource(recurrenceMode.ToString)
                                    Dim recurrenceDay, recurrenceWeek, recurrenceMonth As Integer
                                    ' The pattern case needs the recurrence fields again, using
                                    ' the same -1 for null as the GetUpcomingDate call above.
                                    Select Case recurrenceMode
                                        Case HolidayRecurrenceMode.Once
                                            ' Once and Annually build their date and observed-day
                                            ' texts from the computed upcoming date plus the
                                            ' optional end date.
                                            row("HolidayDate") = Global.Valvivio.Holiday.GetUpcomingOnceDates(upcomingDate, If(IsDBNull(dr("HolidayEndDate")), Nothing, CDate(dr("HolidayEndDate"))))
                                            row("DayObserved") = Global.Valvivio.Holiday.GetObservedOnceDates(upcomingDate, If(IsDBNull(dr("HolidayEndDate")), Nothing, CDate(dr("HolidayEndDate"))))
                                        Case HolidayRecurrenceMode.Annually
                                            row("HolidayDate") = Global.Valvivio.Holiday.GetUpcomingAnnualDates(upcomingDate, If(IsDBNull(dr("HolidayEndDate")), Nothing, CDate(dr("HolidayEndDate"))))
                                            row("DayObserved") = Global.Valvivio.Holiday.GetObservedAnnualDates(upcomingDate, If(IsDBNull(dr("HolidayEndDate")), Nothing, CDate(dr("HolidayEndDate"))))
                                        Case HolidayRecurrenceMode.AnnuallyBasedOnPattern
                                            recurrenceDay = If(IsDBNull(dr("RecurrenceDay")), -1, CInt(dr("RecurrenceDay")))
                                            recurrenceWeek = If(IsDBNull(dr("RecurrenceWeek")), -1, CInt(dr("RecurrenceWeek")))
                                            recurrenceMonth = If(IsDBNull(dr("RecurrenceMonth")), -1, CInt(dr("RecurrenceMonth")))
                                            row("HolidayDate") = Global.Valvivio.Holiday.GetUpcommingAnnualPatternDates(recurrenceDay, recurrenceWeek, recurrenceMonth)
                                            row("DayObserved") = Global.Valvivio.Holiday.GetObservedAnnualPatternDates(recurrenceDay, recurrenceWeek, recurrenceMonth)
                                    End Select

                                    ' The stored type is shown one higher: a stored 0 appears as
                                    ' "1". The + works on the Object value, and the String column
                                    ' then holds the text.
                                    row("HolidayType") = dr("HolidayType") + 1
                                    ' Tags are appended to the type text. A holiday in both
                                    ' systems reads like "2 - B E", and one in BEST only reads "2
                                    ' - B".
                                    If dr("IncludeInBEST") = True AndAlso dr("IncludeInEPlex") = True Then
                                        row("HolidayType") += " - B E"
                                        hasBothHolidays = True
                                        addLegend = String.Format("{0} - {1}B ({2}) {1}E ({3})", GetResource("Type"), Environment.NewLine, GetResource("IncludeInBEST"), GetResource("IncludeInEPlex"))
                                    Else
                                        If dr("IncludeInBEST") = True Then
                                            row("HolidayType") += " - B"
                                            hasBESTHolidays = True
                                            addLegend = String.Format("{0} - {1}B ({2})", GetResource("Type"), Environment.NewLine, GetResource("IncludeInBEST"))
                                        End If
                                        If dr("IncludeInEPlex") = True Then
                                            row("HolidayType") += " - E"
                                            hasEPlexHolidays = True
                                            addLegend = String.Format("{0} - {1}E ({2})", GetResource("Type"), Environment.NewLine, GetResource("IncludeInEPlex"))
                                        End If
                                    End If

                                    ' The row is added only inside the include check, so skipped
                                    ' holidays leave no trace in the table.
                                    holidaysTable.Rows.Add(row)
                                End If
                            Loop
                        End If
                    End Using
                    ' The sort must run after the reader loop has finished. DefaultView.ToTable
                    ' then copies the rows in sorted order into a new table.
                    holidaysTable.DefaultView.Sort = "SortDate ASC"
                    holidaysTable = holidaysTable.DefaultView.ToTable
                    ' SortDate is removed from the sorted copy so the report sees only display
                    ' columns.
                    holidaysTable.Columns.Remove("SortDate")
                End Using
            Else
                ' The Using block still disposes the connection on this early return.
                Return Nothing
            End If
        End Using

        ' The final legend depends on the flags for the whole table and replaces any value set
        ' inside the loop. Both letters appear if any row had both flags, or if B and E came from
        ' different rows.
        If hasBothHolidays OrElse (hasBESTHolidays AndAlso hasEPlexHolidays) Then
            addLegend = String.Format("{0}: {1}B ({2}) {1}E ({3})", GetResource("Type"), Environment.NewLine, GetResource("IncludeAsBESTHoliday"), GetResource("IncludeAsEPlexHoliday"))
        Else
            If hasBESTHolidays Then
                addLegend = String.Format("{0}: {1}B ({2})", GetResource("Type"), Environment.NewLine, GetResource("IncludeAsBESTHoliday"))
            End If
            ' If only BEST holidays exist, the previous branch sets the B legend. If only EPlex
            ' holidays exist, this branch sets the E legend.
            If hasEPlexHolidays Then
                addLegend = String.Format("{0}: {1}E ({2})", GetResource("Type"), Environment.NewLine, GetResource("IncludeAsEPlexHoliday"))
            End If

        End If
        Return holidaysTable
    End Function

    ''' <summary>
    ''' Reads the site's holidays, the rows for the requested holidayIDs, and the site's doors on
    ''' one open connection. It then builds a Schedules table with at least one row for each
    ''' requested holiday and door pair. With 2 matched holidays and 3 doors, Schedules gets at
    ''' least 6 rows.
    ''' </summary>
    Friend Shared Function HolidayDetails(ByVal siteID As Guid, holidayIDs As List(Of Guid), ByVal includePastHolidays As Boolean, includeNASchedules As Boolean) As DataSet

        ''--1. Retrieve the holiday and site holiday record and get the schedules for each site holiday
        Dim params As String() = holidayIDs.Select(Function(s, i) "@ID" & i.ToString).ToArray() ''create the parameters array
        Dim IDsParameters As String = String.Join(",", params) ''create the parameters as string

        ' The Holidays table holds display rows for every site holiday. The requested IDs only
        ' choose which holidays get schedule rows.
        Dim holidays As New DataTable("Holidays")
        holidays.Columns.Add(New DataColumn("HolidayID", GetType(Guid)))
        holidays.Columns.Add(New DataColumn("SiteID", GetType(Guid)))
        ' This column is a Date, so the sort before the table joins the DataSet orders by date.
        holidays.Columns.Add(New DataColumn("HolidayDate", GetType(Date)))
        holidays.Columns.Add(New DataColumn("HolidayName", GetType(String)))
        holidays.Columns.Add(New DataColumn("Name", GetType(String)))
        holidays.Columns.Add(New DataColumn("RecurrenceMode", GetType(String)))
        ' HolidayType is an Integer here, unlike the String column in Holidays, so the one-higher
        ' value stays numeric.
        holidays.Columns.Add(New DataColumn("HolidayType", GetType(Integer)))

        ' This table is named "Holiday". The schedule loop later finds it in the DataSet by that
        ' name.
        Dim siteHolidays As New DataTable("Holiday")
        Dim ds As New DataSet

        ''--1.a Getting the schedules changes for the site
        Dim dt As DataTable
        Using cn As DbConnection = Common.GetNewConnection(True) ''create a new connection for the schedules
            If OpenConnection(cn) Then
                ''--1.a.1 Get the holiday dates
                Using cmd As DbCommand = GetNewCommand("SELECT Holiday.*, SiteHolidays.HolidayType, SiteHolidays.IncludeInBEST, SiteHolidays.IncludeInEPlex FROM Holiday INNER JOIN SiteHolidays ON SiteHolidays.Holiday_ID = Holiday.ID WHERE SiteHolidays.Site_ID = @Site_ID AND Holiday.Deleted = 0 ORDER BY Holiday.HolidayDate", cn, ReportTimeout)
                    cmd.Parameters.Add(CreateParameterWithValue("@Site_ID", Enums.DbDataType.UniqueIdentifier, siteID))
                    Using dr As DbDataReader = cmd.ExecuteReader
                        If dr.HasRows Then
                            Dim recurrenceDay, recurrenceWeek, recurrenceMonth As Integer
                            Do While (dr.Read)
                                ' The recurrence fields are read once per row because both
                                ' GetUpcomingDate and the pattern caption use them.
                                recurrenceDay = If(IsDBNull(dr("RecurrenceDay")), -1, CInt(dr("RecurrenceDay")))
                                recurrenceWeek = If(IsDBNull(dr("RecurrenceWeek")), -1, CInt(dr("RecurrenceWeek")))
                                recurrenceMonth = If(IsDBNull(dr("RecurrenceMonth")), -1, CInt(dr("RecurrenceMonth")))

                                Dim upcomingDate As Date = Global.Valvivio.Holiday.GetUpcomingDate(CType(dr("RecurrenceMode"), HolidayRecurrenceMode), recurrenceDay, recurrenceWeek, recurrenceMonth, If(IsDBNull(dr("HolidayDate")), Nothing, CDate(dr("HolidayDate"))), If(IsDBNull(dr("HolidayEndDate")), Nothing, CDate(dr("HolidayEndDate"))))
                                ' Skipped past holidays are missing from holidays. Later, such a
                                ' holiday gets no date for its schedule lookup and falls back to
                                ' its raw Name for HolidayName.
                                If upcomingDate <> Nothing OrElse includePastHolidays Then
                                    Dim row As DataRow = holidays.NewRow
                                    row("HolidayID") = dr("ID")
                                    row("SiteID") = siteID
                                    If upcomingDate <> Nothing Then
                                        ' The date text goes into a Date column, so DataRow
                                        ' converts it back to a Date value before the sort.
                                        row("HolidayDate") = upcomingDate.ToString("dd MMM yyyy")
                                    End If
                                    row("Name") = dr("Name")

                                    Dim recurrenceMode As HolidayRecurrenceMode = CType(CInt(dr("RecurrenceMode")), HolidayRecurrenceMode)
                                    row("RecurrenceMode") = GetEnumResource(recurrenceMode.ToString)
                                    row("HolidayType") = dr("HolidayType") + 1

                                    Dim result As String
                                    Dim strPos As String
                                    Select Case recurrenceMode
                                        Case HolidayRecurrenceMode.Once
                                            ' The display text is built as "dates, two spaces,
                                            ' name, then ' - ', the Type resource and the number".
                                            ' Date.MinValue here stands for a missing end date,
                                            ' the same value Nothing gives in Holidays.
                                            row("HolidayName") = String.Format("{0}  {1} - {2} {3}", Global.Valvivio.Holiday.GetUpcomingOnceDates(upcomingDate, If(IsDBNull(dr("HolidayEndDate")), Date.MinValue, Date.Parse(CStr(dr("HolidayEndDate"))))), row("Name"), GetResource("Type"), row("HolidayType"))
                                        Case HolidayRecurrenceMode.Annually
                                            row("HolidayName") = String.Format("{0}  {1} - {2} {3}", Global.Valvivio.Holiday.GetUpcomingAnnualDates(upcomingDate, If(IsDBNull(dr("HolidayEndDate")), Date.MinValue, Date.Parse(CStr(dr("HolidayEndDate"))))), row("Name"), GetResource("Type"), row("HolidayType"))
                                        Case HolidayRecurrenceMode.AnnuallyBasedOnPattern
                                            strPos = String.Empty
                                            ' Weeks 1 to 4 are ordinal words and 5 means the last
                                            ' week of the month. Any other value leaves the
                                            ' position word empty.
                                            Select Case recurrenceWeek
                                                Case 1
                                                    strPos = GetResource("First")
                                                Case 2
                                                    strPos = GetResource("Second")
                                                Case 3
                                                    strPos = GetResource("Third")
                                                Case 4
                                                    strPos = GetResource("Fourth")
                                                Case 5
                                                    strPos = GetResource("Last")
                                            End Select
                                            ' The day value is cast to DayOfWeek, where 0 is
                                            ' Sunday, and named in the current thread culture.
                                            ' With week 2, day 1, month 9 in an English culture,
                                            ' this gives the Second resource text, "Monday", the
                                            ' In1 resource text and "September".
                                            result = strPos & " " & Thread.CurrentThread.CurrentCulture.DateTimeFormat.GetDayName(CType(recurrenceDay, DayOfWeek)) & " " & GetResource("In1") & " " & MonthName(recurrenceMonth)
                                            row("HolidayName") = String.Format("{0}  {1}  ({2}) - {3} {4}", Global.Valvivio.Holiday.GetUpcommingAnnualPatternDates(recurrenceDay, recurrenceWeek, recurrenceMonth), row("Name"), result, GetResource("Type"), row("HolidayType"))
                                    End Select
                                    ' Each system flag adds its own line under the caption, so a
                                    ' holiday in both systems shows two extra lines.
                                    If dr("IncludeInBEST") = True Then
                                        row("HolidayName") += Environment.NewLine & GetResource("IncludeAsBESTHoliday")
                                    End If
                                    If dr("IncludeInEPlex") = True Then
                                        row("HolidayName") += Environment.NewLine & GetResource("IncludeAsEPlexHoliday")
                                    End If
                                    holidays.Rows.Add(row)
                                End If
                            Loop
                        End If
                    End Using
                    ' The sorted copy replaces holidays, so the copy placed in the DataSet is also
                    ' the one the later lookups search.
                    holidays.DefaultView.Sort = "HolidayDate ASC"
                    holidays = holidays.DefaultView.ToTable
                    ds.Tables.Add(holidays)
                End Using
                ''--1.a.2 Get the site holiday record
                Using cmd2 As DbCommand = Common.GetNewCommand($"SELECT Holiday.*, Holiday.ID AS HolidayID, SiteHolidays.HolidayType FROM Holiday INNER JOIN SiteHolidays ON SiteHolidays.Holiday_ID = Holiday.ID WHERE Holiday.ID IN ({IDsParameters}) AND SiteHolidays.Site_ID = @Site_ID", cn)
                    For i = 0 To params.Length - 1
                        ''set parameter to the holiday ID.
                        cmd2.Parameters.Add(CreateParameterCheckValue(params(i), Enums.DbDataType.UniqueIdentifier, holidayIDs(i)))
                    Next
                    cmd2.Parameters.Add(CreateParameterWithValue("@Site_ID", Enums.DbDataType.UniqueIdentifier, siteID))
                    ' The command has no timeout of its own, so ReportTimeout is passed to the
                    ' adapter instead.
                    Using da As DbDataAdapter = GetNewDataAdapter(cmd2, ReportTimeout)
                        da.Fill(siteHolidays)
                    End Using
                End Using
                ' siteHolidays is added by reference, so the HolidayName column added after the
                ' Using block also shows up in the returned DataSet.
                ds.Tables.Add(siteHolidays)

                Using cmd As DbCommand = GetNewCommand()
                    ' Only doors on panels that are not deleted are listed. Each door comes with
                    ' its time zone, which decides how its schedule rows are built.
                    Dim sql As String = "SELECT Panel.Name AS PanelName, Door.ID AS DoorID, Door.Name AS DoorName, [TimeZone].ID AS TimeZoneID, [TimeZone].Name AS TimeZoneName " _
                                       & "FROM Door INNER JOIN [TimeZone] ON Door.TimeZone_ID = [TimeZone].ID " _
                                       & "INNER JOIN Panel ON Door.Panel_ID = Panel.ID " _
                                       & "WHERE Panel.Site_ID = @Site_ID AND Panel.Deleted = 0 "
                    ' Without NA schedules, doors whose time zone is the NA zone are left out. The
                    ' parameter is added only when the query text uses it.
                    If Not includeNASchedules Then
                        sql &= "AND Door.TimeZone_ID <> @TimeZone_ID "
                        cmd.Parameters.Add(CreateParameterWithValue("@TimeZone_ID", Enums.DbDataType.UniqueIdentifier, TimeZone.NATimeZoneID))
                    End If
                    cmd.Parameters.Add(CreateParameterWithValue("@Site_ID", Enums.DbDataType.UniqueIdentifier, siteID))
                    cmd.CommandText = sql
                    cmd.Connection = cn
                    Using da As DbDataAdapter = GetNewDataAdapter(cmd, ReportTimeout)
                        ' Fill creates the "Doors" table inside the DataSet, and the schedule loop
                        ' reads it back by that name.
                        da.Fill(ds, "Doors")
                    End Using
                End Using

            Else
                Return Nothing
            End If

            ' The rows below fill this table by column position. Reordering these columns would
            ' silently put values in the wrong fields.
            dt = New DataTable("Schedules")
            dt.Columns.Add(New DataColumn("StatusTimes", GetType(String)))
            dt.Columns.Add(New DataColumn("HolidayID", GetType(Guid)))
            dt.Columns.Add(New DataColumn("HolidayType", GetType(Integer)))
            dt.Columns.Add(New DataColumn("TimeZoneID", GetType(Guid)))
            dt.Columns.Add(New DataColumn("DoorID", GetType(Guid)))
            dt.Columns.Add(New DataColumn("Status", GetType(Integer)))

            ' Only the holidays returned for holidayIDs get schedule rows. Every door is paired
            ' with each one.
            For Each h As DataRow In ds.Tables("Holiday").AsEnumerable.ToArray() '' for each holiday
                Dim holidayType As Integer = h("HolidayType")
                Dim holidayID As Guid = h("HolidayID")
                Dim eHolidayDate As Date = Nothing

                ''find the holiday date
                For Each holidayRow As DataRow In holidays.AsEnumerable.Where(Function(r) r("HolidayID") = holidayID).ToArray ' get the holiday date
                    ' If holidays contains several rows with this ID, the last one with a date
                    ' wins. If it has none, eHolidayDate stays Nothing.
                    If Not IsDBNull(holidayRow("HolidayDate")) Then eHolidayDate = CDate(holidayRow("HolidayDate"))
                Next

                Dim newRow As DataRow = Nothing
                For Each door As DataRow In ds.Tables("Doors").AsEnumerable.ToArray() ''go through each door and get its schedules.
                    Dim timeZoneID As Guid = CType(door("TimeZoneID"), Guid)
                    Dim doorID As Guid = CType(door("DoorID"), Guid)
                    ' Not Applicable and All Day zones get one fixed row, always off or always on,
                    ' without reading any schedule data.
                    Select Case timeZoneID
                        Case Global.Valvivio.TimeZone.NotApplicable.ID ''Nothing needed to find so just create the NA schedules
                            newRow = dt.NewRow
                            newRow(0) = "00:00  00:00 " & GetResource("Off")
                            newRow(1) = holidayID
                            newRow(2) = holidayType
                            newRow(3) = timeZoneID
                            newRow(4) = doorID
                            newRow(5) = ScheduleStatus.IsOff

                            dt.Rows.Add(newRow)
                        Case Global.Valvivio.TimeZone.AllDay.ID
                            newRow = dt.NewRow
                            newRow(0) = "00:00  00:00 " & GetResource("On1")
                            newRow(1) = holidayID
                            newRow(2) = holidayType
                            newRow(3) = timeZoneID
                            newRow(4) = doorID
                            newRow(5) = ScheduleStatus.IsOn

                            dt.Rows.Add(newRow)

                        Case Else
                            ' Without a holiday date there is no earlier schedule to look up, so
                            ' the status is Unknown and no database call is made. The open
                            ' connection and the display table are passed along for the lookup.
                            Dim lastStatus As ScheduleStatus = If(eHolidayDate = Nothing, ScheduleStatus.Unknown, GetPreviousScheduleStatus(cn, siteID, timeZoneID, holidays, eHolidayDate))
                            ' An unknown previous status gives one "Unknown" row instead of time
                            ' ranges.
                            If lastStatus = ScheduleStatus.Unknown Then ''unknown status
                                newRow = dt.NewRow
                                newRow(0) = GetResource("Unknown")
                                newRow(1) = holidayID
                                newRow(2) = holidayType
                                newRow(3) = timeZoneID
                                newRow(4) = doorID
                                newRow(5) = ScheduleStatus.Unknown

                                dt.Rows.Add(newRow)
                            Else
                                Dim strStatusTimes As List(Of String) = Nothing
                                Dim lstStatus As List(Of ScheduleStatus) = Nothing
                                ' GetSchedules takes the status carried in from before the holiday
                                ' and fills two matching lists: time texts and their statuses.
                                GetSchedules(cn, timeZoneID, holidayType, lastStatus, strStatusTimes, lstStatus)

                                ' The row count follows strStatusTimes, and lstStatus is read at
                                ' the same index, so both lists must have matching lengths.
                                For i = 0 To strStatusTimes.Count - 1
                                    newRow = dt.NewRow
                                    newRow(0) = strStatusTimes(i)
                                    newRow(1) = holidayID
                                    newRow(2) = holidayType
                                    newRow(3) = timeZoneID
                                    newRow(4) = doorID
                                    newRow(5) = lstStatus(i)
                                    dt.Rows.Add(newRow)
                                Next
                            End If
                    End Select

                Next
            Next
            ' Schedules is added last, after every holiday and door pair has been processed on the
            ' still-open connection.
            ds.Tables.Add(dt)

        End Using

        ' The column is added after Fill, so it starts empty and is set for every row below.
        siteHolidays.Columns.Add("HolidayName")
        For Each hdr As DataRow In siteHolidays.Rows
            ' Each raw row is matched to the display row for the same ID. ElementAtOrDefault(0)
            ' gives Nothing when the holiday was filtered out.
            Dim filteredHoliday As DataRow = holidays.AsEnumerable.Where(Function(r) r("HolidayID") = CType(hdr("ID"), Guid)).ElementAtOrDefault(0)
            ' Filtered-out holidays show their plain Name, with no dates or type text.
            If filteredHoliday Is Nothing Then
                hdr.Item("HolidayName") = hdr.Item("Name")
            Else
                hdr.Item("HolidayName") = filteredHoliday.Item("HolidayName")
            End If
        Next
        ' The DataSet holds, in order: Holidays, Holiday, Doors and Schedules.
        Return ds

    End Function

End Class
End Namespace
