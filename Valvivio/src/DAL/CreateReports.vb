' Builds the dataset behind a cumulative hours report from door alarm events. It loads the
' selected people, then reads in/out alarms for the chosen sites, people and readers over a UTC
' range, ordered by person and time, and walks them once. Each entry triggers a second query for
' that person's next alarm; when that alarm is an exit, the two become one row with its worked
' time, and a remembered credential-and-time key drops that exit when the main read reaches it.
' Running day and person totals are flushed into separate tables whenever the date or person
' changes, and once more after the last row.
Imports System.Data.Common
Imports Valvivio.Enums
Imports VistaDB.DDA
Imports VistaDB
Imports Telerik.Reporting

Namespace DAL
    Partial Friend Class CreateReport

        ''' <summary>
        ''' Returns Nothing when the connection cannot be opened. Otherwise it returns a dataset
        ''' holding the adapter-filled "Person" table, followed by DayDetails, DayTotals, Totals and
        ''' CumulativeHours. An empty peopleIDs or readerIDs list means no filter on that field,
        ''' while siteIDs is always placed in an IN list. Dates go through ConvertDateToUTCDate
        ''' before querying, and every time written to a row goes back through
        ''' ConvertDateFromUTCDate.
        ''' </summary>
        Friend Shared Function CumulativeHours(siteIDs As List(Of Guid), peopleIDs As List(Of Guid), readerIDs As List(Of Guid), startDate As DateTime, endDate As DateTime, printMiddleName As Boolean) As DataSet

            Dim cumulativeDataSet = New DataSet
            ' inTime holds the current entry until a matching exit is found, and outTime holds an
            ' exit that may still need its own row. curDate and curPersonID identify the day and
            ' person whose totals are being accumulated.
            Dim inTime As DateTime? = Nothing
            Dim outTime As DateTime? = Nothing
            Dim credentialID As Guid = Nothing
            Dim curDate As DateTime? = Nothing
            Dim curPersonID As Guid = Nothing
            Dim personName As String = String.Empty
            ' Key of the last paired exit, built as the credential ID text followed by the exit
            ' time text.
            Dim previousPersonCred As String = String.Empty
            ' hoursIn and minutesIn hold one pair's duration. totalHours and totalMinutes
            ' accumulate the current day, and totalHoursTotal and totalMinutesTotal accumulate the
            ' current person across all days.
            Dim hoursIn As Integer = 0
            Dim minutesIn As Integer = 0
            Dim totalHours As Integer = 0
            Dim totalMinutes As Integer = 0
            Dim totalHoursTotal As Integer = 0
            Dim totalMinutesTotal As Integer = 0
            Dim dtRow As DataRow = Nothing
            Dim totalRow As DataRow = Nothing
            Dim totalsRow As DataRow = Nothing
            Dim dayDetailsRow As DataRow = Nothing
            ' Alarm times are compared in UTC, so both bounds are converted before they become
            ' query parameters.
            startDate = ConvertDateToUTCDate(startDate)
            endDate = ConvertDateToUTCDate(endDate)

            ' Makes one numbered placeholder per list entry, so two sites give
            ' "@Site_ID0,@Site_ID1". The index lines up with siteIDs(i) when the values are added
            ' below.
            Dim siteParams As String() = siteIDs.Select(Function(s, i) "@Site_ID" & i.ToString).ToArray()
            Dim siteClause As String = String.Join(",", siteParams)
            Dim personParams As String() = peopleIDs.Select(Function(s, i) "@Person_ID" & i.ToString).ToArray()
            Dim personsClause As String = String.Join(",", personParams)
            Dim readerParams As String() = readerIDs.Select(Function(s, i) "@Reader_ID" & i.ToString).ToArray()
            Dim readerClause As String = String.Join(",", readerParams)

            ' Gets one row per entry or unpaired exit, plus one "Total Time" summary row per
            ' person, in the same order as the alarm rows.
            Dim cumulativeDataTable = New DataTable("CumulativeHours")
            cumulativeDataTable.Columns.Add(New DataColumn("Name", GetType(String)))
            cumulativeDataTable.Columns.Add(New DataColumn("InTime", GetType(DateTime)))
            cumulativeDataTable.Columns.Add(New DataColumn("OutTime", GetType(DateTime)))
            cumulativeDataTable.Columns.Add(New DataColumn("TotalTime", GetType(String)))

            ' Per-event detail rows; an entry row gets its OutTime and TotalTime filled in later
            ' if a matching exit is found.
            Dim dayDetailsTable = New DataTable("DayDetails")
            dayDetailsTable.Columns.Add(New DataColumn("PersonID", GetType(Guid)))
            dayDetailsTable.Columns.Add(New DataColumn("InTime", GetType(DateTime)))
            dayDetailsTable.Columns.Add(New DataColumn("OutTime", GetType(DateTime)))
            dayDetailsTable.Columns.Add(New DataColumn("TotalTime", GetType(String)))
            dayDetailsTable.Columns.Add(New DataColumn("CurrentDate", GetType(DateTime)))

            ' One row per person per day; CurrentDate is the date part of the raw UTC alarm time,
            ' not of the converted display time.
            Dim dayTotalsTable = New DataTable("DayTotals")
            dayTotalsTable.Columns.Add(New DataColumn("PersonID", GetType(Guid)))
            dayTotalsTable.Columns.Add(New DataColumn("CurrentDate", GetType(DateTime)))
            dayTotalsTable.Columns.Add(New DataColumn("TotalTime", GetType(String)))

            ' One grand-total row per person, as hours:minutes text.
            Dim totalsTable = New DataTable("Totals")
            totalsTable.Columns.Add(New DataColumn("PersonID", GetType(Guid)))
            totalsTable.Columns.Add(New DataColumn("TotalTime", GetType(String)))

            Using connection As DbConnection = GetNewConnection(True)
                If OpenConnection(connection) Then
                    Using cmd As DbCommand = GetNewCommand()
                        ' Person lookup, filled into the dataset as "Person"; without a people
                        ' filter every person is loaded.
                        Dim strSQL As String = String.Format("SELECT ID AS PersonID, {0} AS PersonName FROM Person", GetPersonName(printMiddleName))
                        If peopleIDs.Count > 0 Then
                            strSQL = String.Format("{0} WHERE ID IN ({1}) ", strSQL, personsClause)
                            For i As Integer = 0 To personParams.Length - 1
                                cmd.Parameters.Add(CreateParameterCheckValue(personParams(i), DbDataType.UniqueIdentifier, peopleIDs(i)))
                            Next
                        End If
                        cmd.CommandText = strSQL
                        cmd.Connection = connection
                        Using da As DbDataAdapter = GetNewDataAdapter(cmd, ReportTimeout)
                            da.Fill(cumulativeDataSet, "Person")
                        End Using
                    End Using

                    Using cmd As DbCommand = GetNewCommand(ReportTimeout)
                        ' Main event query: alarms with a direction, DeviceType 1 and TransType 1
                        ' or 61, in the UTC range and the selected sites. Each fragment ends in a
                        ' space so the next one can be appended directly.
                        Dim strSQL As String = String.Format("SELECT Site_ID AS SiteID, Location AS DeviceName, Direction, " _
                                 & "[DateTime] AS AlarmDateTime, Person_ID AS PersonID, Credential_ID AS CredentialID, Credential_Number AS CredentialNumber, " _
                                 & "GivenName, Surname FROM Alarm WHERE ([DateTime] BETWEEN @StartDate AND @EndDate) AND DeviceType = 1 AND TransType IN (1, 61)" _
                                 & " AND Direction IS NOT NULL AND Site_ID IN ({0}) ", siteClause)
                        For i As Integer = 0 To siteParams.Length - 1
                            cmd.Parameters.Add(CreateParameterCheckValue(siteParams(i), DbDataType.UniqueIdentifier, siteIDs(i)))
                        Next
                        If peopleIDs.Count > 0 Then
                            strSQL = String.Format("{0} AND Person_ID IN ({1}) ", strSQL, personsClause)
                            For i As Integer = 0 To personParams.Length - 1
                                cmd.Parameters.Add(CreateParameterCheckValue(personParams(i), DbDataType.UniqueIdentifier, peopleIDs(i)))
                            Next
                        End If
                        If readerIDs.Count > 0 Then
                            strSQL = String.Format("{0} AND AccessType_ID IN ({1}) ", strSQL, readerClause)
                            For i As Integer = 0 To readerParams.Length - 1
                                cmd.Parameters.Add(CreateParameterCheckValue(readerParams(i), DbDataType.UniqueIdentifier, readerIDs(i)))
                            Next
                        End If
                        ' The loop relies on this ordering. Each person's rows are contiguous, so
                        ' a new Person_ID closes the previous person, and times rise, so a later
                        ' date closes the day.
                        strSQL = strSQL & "ORDER BY Person_ID, [DateTime]"
                        cmd.Parameters.Add(CreateParameterWithValue("@StartDate", DbDataType.DateTime, startDate))
                        cmd.Parameters.Add(CreateParameterWithValue("@EndDate", DbDataType.DateTime, endDate))
                        cmd.CommandText = strSQL
                        cmd.Connection = connection


                        Using dr As DbDataReader = cmd.ExecuteReader()
                            If dr.HasRows Then
                                While dr.Read
                                    If dr("PersonID") IsNot Nothing Then
                                        If Not curPersonID = Guid.Empty Then
                                            ' Same person on a later date, so the finished day is
                                            ' written as "h:mm" and the day counters restart. For
                                            ' example, curDate 3 March and a row dated 4 March
                                            ' writes 3 March's total, such as "7:45". This check
                                            ' runs before the row is handled, so the total never
                                            ' includes this row.
                                            If curDate.HasValue AndAlso curDate < dr("AlarmDateTime").Date AndAlso curPersonID = CType(dr("PersonID"), Guid) Then
                                                totalRow = dayTotalsTable.NewRow()
                                                totalRow("CurrentDate") = curDate
                                                totalRow("TotalTime") = String.Format("{0}:{1:00}", totalHours, totalMinutes)
                                                totalRow("PersonID") = curPersonID
                                                dayTotalsTable.Rows.Add(totalRow)
                                                totalHours = 0
                                                totalMinutes = 0
                                            End If
                                            ' Person change: the person's minutes are normalised,
                                            ' then the last day's total, the grand total and a
                                            ' "Name Total Time: h:mm" summary row are written, and
                                            ' only after that does the method switch to the new
                                            ' person.
                                            If Not curPersonID = CType(dr("PersonID"), Guid) Then
                                                ' Minutes are summed per pair without carrying, so
                                                ' they are carried here. For example, 15 hours and
                                                ' 130 minutes gives calHours 2, which leaves 10
                                                ' minutes and 17 hours, written as "17:10".
                                                If totalMinutesTotal >= 60 Then
                                                    Dim calHours As Integer = totalMinutesTotal \ 60
                                                    totalMinutesTotal = totalMinutesTotal - (calHours * 60)
                                                    If totalMinutesTotal < 0 Then
                                                        calHours = calHours - 1
                                                        totalMinutesTotal = 60 + totalMinutesTotal
                                                    End If
                                                    totalHoursTotal = totalHoursTotal + calHours
                                                End If
                                                'New Person, Add total row and reset the totals to zero
                                                totalRow = dayTotalsTable.NewRow()
                                                ' curDate and the day counters still belong to the
                                                ' previous person's last day, because this row has
                                                ' not updated them yet.
                                                totalRow("CurrentDate") = curDate
                                                totalRow("TotalTime") = String.Format("{0}:{1:00}", totalHours, totalMinutes)
                                                totalRow("PersonID") = curPersonID
                                                dayTotalsTable.Rows.Add(totalRow)

                                                totalsRow = totalsTable.NewRow()
                                                totalsRow("PersonID") = curPersonID
                                                totalsRow("TotalTime") = String.Format("{0}:{1:00}", totalHoursTotal, totalMinutesTotal)
                                                totalsTable.Rows.Add(totalsRow)

                                                ' The summary row sets only Name, so its InTime,
                                                ' OutTime and TotalTime stay empty.
                                                dtRow = cumulativeDataTable.NewRow()
                                                dtRow("Name") = String.Format("{0} {1}: {2}:{3:00}", personName, "Total Time", totalHoursTotal, totalMinutesTotal)
                                                cumulativeDataTable.Rows.Add(dtRow)
                                                totalMinutes = 0
                                                totalHours = 0
                                                totalMinutesTotal = 0
                                                totalHoursTotal = 0
                                                curPersonID = CType(dr("PersonID"), Guid)
                                                ' The displayed name comes from the alarm row's
                                                ' GivenName and Surname, not from the Person table
                                                ' loaded above.
                                                personName = String.Format("{0} {1}", dr("GivenName"), dr("Surname"))
                                            End If
                                        Else
                                            ' This is reached only when curPersonID is still
                                            ' Guid.Empty, that is, on the first row, which just
                                            ' records the first person and name.
                                            If dr("PersonID") IsNot Nothing Then
                                                curPersonID = New Guid(dr("PersonID").ToString())
                                                personName = String.Format("{0} {1}", dr("GivenName"), dr("Surname"))
                                            End If
                                        End If
                                    End If
                                    ' An entry creates a detail row and a report row at once. Both
                                    ' references stay in dayDetailsRow and dtRow so the lookup
                                    ' below can add the exit to these same rows.
                                    If dr("Direction") IsNot Nothing AndAlso dr("AlarmDateTime") IsNot Nothing AndAlso dr("Direction") = Direction.In Then
                                        inTime = CType(dr("AlarmDateTime"), DateTime?)
                                        curDate = CType(dr("AlarmDateTime").Date, DateTime?)
                                        credentialID = New Guid(dr("CredentialID").ToString())

                                        dayDetailsRow = dayDetailsTable.NewRow()
                                        dayDetailsRow("InTime") = ConvertDateFromUTCDate(inTime.Value)
                                        dayDetailsRow("CurrentDate") = curDate
                                        dayDetailsRow("PersonID") = curPersonID
                                        dayDetailsTable.Rows.Add(dayDetailsRow)

                                        dtRow = cumulativeDataTable.NewRow()
                                        dtRow("Name") = personName
                                        dtRow("InTime") = ConvertDateFromUTCDate(inTime.Value)
                                        cumulativeDataTable.Rows.Add(dtRow)

                                    ElseIf dr("Direction") IsNot Nothing AndAlso dr("AlarmDateTime") IsNot Nothing AndAlso dr("Direction") = Direction.Out Then
                                        ' An exit read in the main pass clears any pending entry.
                                        ' Its time is kept in outTime unless it is the exit
                                        ' already paired with an earlier entry.
                                        curDate = CType(dr("AlarmDateTime").Date, DateTime?)
                                        credentialID = CType(dr("CredentialID"), Guid)
                                        curPersonID = CType(dr("PersonID"), Guid)
                                        personName = String.Format("{0} {1}", dr("GivenName"), dr("Surname"))
                                        inTime = Nothing
                                        outTime = CType(dr("AlarmDateTime"), Date?)
                                        If outTime.HasValue AndAlso Not previousPersonCred = String.Empty Then
                                            ' A match needs the same credential and the same time
                                            ' text. Only the latest pair's key is kept, and an
                                            ' exit on a different credential from its entry does
                                            ' not match, so it is shown again as its own row.
                                            If previousPersonCred = credentialID.ToString() & outTime Then
                                                outTime = Nothing
                                            End If
                                        End If
                                    End If


                                    ' An entry always reaches this block, since its branch has
                                    ' just set inTime, and an exit never does, since its branch
                                    ' clears it. A new command is built and run for each entry.
                                    If inTime.HasValue Then
                                        'Get the out time for this record
                                        Using cmd1 As DbCommand = GetNewCommand(ReportTimeout)
                                            ' This lookup takes rows strictly after the entry
                                            ' and before the end date.
                                            Dim strSQL1 As String = String.Format("SELECT [DateTime] AS AlarmDateTime, Direction FROM Alarm WHERE " _
                                                                                  & "([DateTime] > @InTime AND [DateTime] < @EndDate) AND DeviceType = 1 AND TransType IN (1, 61) " _
                                                                                  & "AND Direction IS NOT NULL AND Site_ID IN ({0}) AND Person_ID = @PersonID ", siteClause)
                                            ' Uses the same reader filter as the main query. The
                                            ' parameters are added again because each command has
                                            ' its own collection.
                                            If readerIDs.Count > 0 Then
                                                strSQL1 = strSQL1 & String.Format("AND AccessType_ID IN ({0}) ", readerClause)
                                                For i As Integer = 0 To readerParams.Length - 1
                                                    cmd1.Parameters.Add(CreateParameterCheckValue(readerParams(i), DbDataType.UniqueIdentifier, readerIDs(i)))
                                                Next
                                            End If
                                            ' Ascending order makes the first row read the
                                            ' person's next alarm after the entry, up to but
                                            ' excluding endDate.
                                            strSQL1 = strSQL1 & "ORDER BY [DateTime]"
                                            For i As Integer = 0 To siteParams.Length - 1
                                                cmd1.Parameters.Add(CreateParameterCheckValue(siteParams(i), DbDataType.UniqueIdentifier, siteIDs(i)))
                                            Next
                                            ' The lookup matches on person, not credential, so an
                                            ' exit on another card of the same person still pairs.
                                            cmd1.Parameters.Add(CreateParameterCheckValue("@PersonID", DbDataType.UniqueIdentifier, curPersonID))
                                            cmd1.Parameters.Add(CreateParameterWithValue("@InTime", DbDataType.DateTime, inTime))
                                            cmd1.Parameters.Add(CreateParameterWithValue("@EndDate", DbDataType.DateTime, endDate))
                                            cmd1.CommandText = strSQL1
                                            cmd1.Connection = connection
                                            Using dr1 As DbDataReader = cmd1.ExecuteReader()
                                                ' Only the first row is inspected. If the next alarm
                                                ' is another entry, or there is none, the entry
                                                ' keeps a blank OutTime and TotalTime and adds
                                                ' nothing to the totals.
                                                If dr1.HasRows AndAlso dr1.Read() AndAlso dr1("Direction") IsNot Nothing AndAlso dr1("AlarmDateTime") IsNot Nothing Then
                                                    If dr1("Direction") = Direction.Out Then
                                                        outTime = CType(dr1("AlarmDateTime"), Date?)
                                                        If inTime < outTime Then
                                                            ' This key is what later stops the same exit from
                                                            ' becoming a second, stand-alone row.
                                                            previousPersonCred = credentialID.ToString() & outTime
                                                            'Show the total time for the day worked.
                                                            Dim totalMinutes2 As Integer = CInt(DateDiff("n", inTime, outTime))
                                                            ' DateDiff with "n" counts the minute boundaries
                                                            ' crossed, and the count is then split into hours
                                                            ' and minutes. For example, in at 08:15 and out at
                                                            ' 16:47 gives 512 minutes, so hoursIn is 8 and
                                                            ' minutesIn is 32, shown as "8:32".
                                                            hoursIn = totalMinutes2 \ 60
                                                            minutesIn = totalMinutes2 - (hoursIn * 60)
                                                            ' Fills the rows created for this entry, so the pair
                                                            ' appears as a single line in both tables.
                                                            dayDetailsRow("OutTime") = ConvertDateFromUTCDate(outTime.Value)
                                                            dayDetailsRow("TotalTime") = String.Format("{0}:{1:00}", hoursIn, minutesIn)
                                                            dtRow("OutTime") = ConvertDateFromUTCDate(outTime.Value)
                                                            dtRow("TotalTime") = String.Format("{0}:{1:00}", hoursIn, minutesIn)
                                                            totalHoursTotal = totalHoursTotal + hoursIn
                                                            totalMinutesTotal = totalMinutesTotal + minutesIn
                                                            totalHours = totalHours + hoursIn
                                                            totalMinutes = totalMinutes + minutesIn
                                                            ' Day minutes are carried after every pair. For
                                                            ' example, a day at 2:40 plus a 1:35 pair gives 3
                                                            ' hours 75 minutes, carried to 4:15.
                                                            If totalMinutes >= 60 Then
                                                                Dim calHours As Integer = totalMinutes \ 60
                                                                totalMinutes = totalMinutes - (calHours * 60)
                                                                totalHours = totalHours + calHours
                                                            End If
                                                            inTime = Nothing
                                                        End If
                                                    End If
                                                End If
                                                ' Every entry skips the exit block below, whether or
                                                ' not it was paired, so an outTime left from an
                                                ' earlier exit is not written again under this
                                                ' entry.
                                                Continue While
                                            End Using
                                        End Using
                                    End If ' "If inTime.HasValue Then" statement for finding the out time

                                    ' For an exit whose key did not match, outTime still holds its
                                    ' time, and it is written as a row with only OutTime. It adds
                                    ' nothing to the day or person totals.
                                    If outTime.HasValue Then
                                        curDate = CType(dr("AlarmDateTime").Date, DateTime?)
                                        credentialID = CType(dr("CredentialID"), Guid)
                                        curPersonID = CType(dr("PersonID"), Guid)
                                        personName = String.Format("{0} {1}", dr("GivenName"), dr("Surname"))

                                        dayDetailsRow = dayDetailsTable.NewRow()
                                        dayDetailsRow("OutTime") = ConvertDateFromUTCDate(outTime.Value)
                                        dayDetailsRow("CurrentDate") = curDate
                                        dayDetailsRow("PersonID") = curPersonID
                                        dayDetailsTable.Rows.Add(dayDetailsRow)

                                        dtRow = cumulativeDataTable.NewRow()
                                        dtRow("Name") = personName
                                        dtRow("OutTime") = ConvertDateFromUTCDate(outTime.Value)
                                        cumulativeDataTable.Rows.Add(dtRow)
                                    End If
                                End While 'End dr.Read() While loop
                                ' After the last row, the final person is closed the same way as
                                ' on a person change. This runs only when the reader returned
                                ' rows.
                                If totalMinutesTotal >= 60 Then
                                    Dim calHours As Integer = totalMinutesTotal \ 60
                                    totalMinutesTotal = totalMinutesTotal - (calHours * 60)
                                    If totalMinutesTotal < 0 Then
                                        calHours = calHours - 1
                                        totalMinutesTotal = 60 + totalMinutesTotal
                                    End If
                                    totalHoursTotal = totalHoursTotal + calHours
                                End If
                                'Add the last total to the tables.
                                totalRow = dayTotalsTable.NewRow()
                                ' curDate and curPersonID still hold the last row's day and
                                ' person.
                                totalRow("CurrentDate") = curDate
                                totalRow("PersonID") = curPersonID
                                totalRow("TotalTime") = String.Format("{0}:{1:00}", totalHours, totalMinutes)
                                dayTotalsTable.Rows.Add(totalRow)

                                totalsRow = totalsTable.NewRow()
                                totalsRow("PersonID") = curPersonID
                                totalsRow("TotalTime") = String.Format("{0}:{1:00}", totalHoursTotal, totalMinutesTotal)
                                totalsTable.Rows.Add(totalsRow)

                                dtRow = cumulativeDataTable.NewRow()
                                dtRow("Name") = String.Format("{0} {1}: {2}:{3:00}", personName, "Total Time", totalHoursTotal, totalMinutesTotal)
                                cumulativeDataTable.Rows.Add(dtRow)
                                totalMinutesTotal = 0
                                totalHoursTotal = 0
                            End If

                        End Using
                    End Using

                Else
                    ' A failed connection yields Nothing rather than an empty dataset, so callers
                    ' must check for it.
                    Return Nothing
                End If
            End Using

            ' These four tables follow the adapter's "Person" table in the set. When there were no
            ' alarm rows, they are added empty.
            cumulativeDataSet.Tables.Add(dayDetailsTable)
            cumulativeDataSet.Tables.Add(dayTotalsTable)
            cumulativeDataSet.Tables.Add(totalsTable)
            cumulativeDataSet.Tables.Add(cumulativeDataTable)

            Return cumulativeDataSet
        End Function
    End Class ' CreateReport
End Namespace ' Valvivio.DAL
