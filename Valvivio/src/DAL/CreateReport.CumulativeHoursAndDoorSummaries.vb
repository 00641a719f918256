' Builds attendance and door-activity reports by querying the alarm, person, credential and door
' tables and shaping the results into DataSets and DataTables. Each method opens its own
' connection through Common and returns Nothing if that connection cannot be opened. Report dates
' are converted to UTC with Utils before they are compared with stored alarm times. Person lists
' go through a #PeopleIDs temporary table that each SQL batch creates, fills and drops for itself,
' while site and reader lists become numbered query parameters. The cumulative-hours report reads
' alarms in person and time order and pairs each In with the next Out through a second query,
' carrying running day and person totals from row to row.
Imports System.Data.Common

Namespace DAL
    Partial Friend Class CreateReport

#Region "Others Database Reports"


        ''' <summary>Returns the cumulative hours for selected sites and readers</summary>
        ''' <param name="siteIDs">Site ID</param>
        ''' <param name="peopleIDs">People ID</param>
        ''' <param name="readerIDs">Reader ID</param>
        ''' <param name="startDate">Start date</param>
        ''' <param name="endDate">End date</param>
        ''' <param name="printMiddleName">Print middle name</param>
        ''' <returns>DataSet</returns>
        Friend Shared Function CumulativeHours1000(ByVal siteIDs As List(Of Guid), ByVal peopleIDs As List(Of Guid), ByVal readerIDs As List(Of Guid), ByVal startDate As Date, ByVal endDate As Date, ByVal printMiddleName As Boolean) As DataSet
            ' The adapter fills the "Person" table first, so it sits ahead of the four tables
            ' built here and added at the end.
            Dim result As New DataSet()

            ' inTime holds the raw time of the latest In alarm that has no Out yet. It is cleared
            ' when an Out row is read or when a pair is completed. outTime holds the Out time of
            ' the current row or of the matched search result.
            Dim inTime As Date? = Nothing
            Dim outTime As Date? = Nothing
            ' Combined with an Out time, this gives the key stored in validatedAlarm.
            Dim credentialID As Guid = Guid.Empty
            Dim currentDate As Date? = Nothing
            ' Guid.Empty means no alarm row has been read yet, so the first row only sets the
            ' person and closes no earlier group.
            Dim currentPerson As Guid = Guid.Empty
            Dim currentPersonName As String = String.Empty
            ' Key (credential ID followed by out time) of the last Out already paired with an In,
            ' so the main loop does not report that Out a second time when it reaches it.
            Dim validatedAlarm As String = String.Empty

            ' hours/mins hold one in-out pair. dayHours/dayMins hold the current day and are
            ' brought below 60 minutes after each pair. totalHours/totalMins hold the current
            ' person; totalMins can go past 59 until the person is closed.
            Dim hours As Integer = 0
            Dim mins As Integer = 0
            Dim dayHours As Integer = 0
            Dim dayMins As Integer = 0
            Dim totalHours As Integer = 0
            Dim totalMins As Integer = 0

            ' The In rows stay referenced here so that a later matched Out can write its OutTime
            ' and TotalTime into the same rows.
            Dim newRowP1 As DataRow = Nothing
            Dim newRowP2 As DataRow = Nothing
            Dim newRowP3 As DataRow = Nothing
            Dim newRowP4 As DataRow = Nothing

            ' The alarm [DateTime] values are compared directly with these bounds, and values
            ' shown in the output are converted back with ConvertDateFromUTCDate.
            startDate = Utils.ConvertDateToUTCDate(startDate)
            endDate = Utils.ConvertDateToUTCDate(endDate)

            ' With three sites this gives "@Site_ID0,@Site_ID1,@Site_ID2". Each placeholder is
            ' bound below to the siteIDs item at the same index.
            Dim siteParamNames() As String = siteIDs.Select(Function(s, i) "@Site_ID" & i.ToString()).ToArray()
            Dim siteNames As String = String.Join(",", siteParamNames)
            Dim readerParamNames() As String = readerIDs.Select(Function(s, i) "@Reader_ID" & i.ToString()).ToArray()
            Dim readerNames As String = String.Join(",", readerParamNames)

            ' Holds one row per In or unpaired Out, plus one summary row per person. In the
            ' summary row, Name holds "name Total Time: h:mm" and the time columns stay empty.
            Dim dtP1 As New DataTable("CumulativeHours")
            dtP1.Columns.Add(New DataColumn("Name", GetType(String)))
            dtP1.Columns.Add(New DataColumn("InTime", GetType(Date)))
            dtP1.Columns.Add(New DataColumn("OutTime", GetType(Date)))
            dtP1.Columns.Add(New DataColumn("TotalTime", GetType(String)))

            ' One row per In or unpaired Out, keyed by PersonID and alarm date. OutTime and
            ' TotalTime are filled only when a matching Out is found.
            Dim dtP2 As New DataTable("DayDetails")
            dtP2.Columns.Add(New DataColumn("PersonID", GetType(Guid)))
            dtP2.Columns.Add(New DataColumn("InTime", GetType(Date)))
            dtP2.Columns.Add(New DataColumn("OutTime", GetType(Date)))
            dtP2.Columns.Add(New DataColumn("TotalTime", GetType(String)))
            dtP2.Columns.Add(New DataColumn("CurrentDate", GetType(Date)))

            ' One row per person per day, holding the summed pair times as "h:mm".
            Dim dtP3 As New DataTable("DayTotals")
            dtP3.Columns.Add(New DataColumn("PersonID", GetType(Guid)))
            dtP3.Columns.Add(New DataColumn("CurrentDate", GetType(Date)))
            dtP3.Columns.Add(New DataColumn("TotalTime", GetType(String)))

            ' One row per person, holding the summed pair times as "h:mm".
            Dim dtP4 As New DataTable("Totals")
            dtP4.Columns.Add(New DataColumn("PersonID", GetType(Guid)))
            dtP4.Columns.Add(New DataColumn("TotalTime", GetType(String)))

            ' Batch prefix shared by the person query and the alarm query. Each batch ends by
            ' dropping the table, so each one recreates and refills it. With an empty peopleIDs
            ' list the joins return no rows and all report tables stay empty.
            Dim sqlStr As String = "CREATE TABLE #PeopleIDs (ID uniqueidentifier NOT NULL);"
            For Each id As Guid In peopleIDs
                sqlStr &= "INSERT INTO #PeopleIDs (ID) VALUES ('" & id.ToString() & "');"
            Next
            Dim sqlPerson As String = sqlStr
            ' GetPersonName supplies the SQL expression for the display name, with or without the
            ' middle name.
            sqlPerson &= String.Format("SELECT Person.ID AS PersonID, {0} AS PersonName FROM Person JOIN #PeopleIDs p ON Person.ID = p.ID; DROP TABLE #PeopleIDs; ", GetPersonName(printMiddleName))

            Using conn As DbConnection = Common.GetNewConnection(True)
                If Common.OpenConnection(conn) = False Then
                    Return Nothing
                End If

                ' Fill datasets
                Using cmdFillPeople As DbCommand = Common.GetNewCommand(sqlPerson, conn, ReportTimeout)
                    Using da As DbDataAdapter = Common.GetNewDataAdapter(cmdFillPeople, ReportTimeout)
                        da.Fill(result, "Person")
                    End Using
                End Using

                Using cmd As DbCommand = Common.GetNewCommand(ReportTimeout)
                    Dim alarmSqlStr As String = sqlStr
                    ' Selects granted alarms (TransType 1 or 61) from device type 1 that have a
                    ' direction, for the listed people, inside the UTC window and at the listed
                    ' sites.
                    alarmSqlStr &= String.Format("SELECT Site_ID AS SiteID, Location AS DeviceName, Direction, [DateTime] AS AlarmDateTime, Person_ID AS PersonID, Credential_ID AS CredentialID, Credential_Number AS CredentialNumber, GivenName, Surname FROM Alarm JOIN #PeopleIDs p ON Alarm.Person_ID = p.ID WHERE ([DateTime] BETWEEN @StartDate AND @EndDate) AND DeviceType = 1 AND TransType IN (1, 61) AND Direction IS NOT NULL AND Site_ID IN ({0}) ", siteNames)

                    ' Add side parameter
                    For i As Integer = 0 To siteParamNames.Length - 1
                        ' Bound in the same index order as siteParamNames, so placeholder i
                        ' carries siteIDs(i).
                        cmd.Parameters.Add(Common.CreateParameterCheckValue(siteParamNames(i), Enums.DbDataType.UniqueIdentifier, siteIDs(i)))
                    Next
                    ' Add reader parameter
                    If readerIDs.Count > 0 Then
                        ' The reader filter is applied only when readers were given; otherwise
                        ' alarms from all readers at the sites count.
                        alarmSqlStr &= String.Format(" AND AccessType_ID IN ({0}) ", readerNames)
                        For i As Integer = 0 To readerParamNames.Length - 1
                            cmd.Parameters.Add(Common.CreateParameterCheckValue(readerParamNames(i), Enums.DbDataType.UniqueIdentifier, readerIDs(i)))
                        Next
                    End If

                    ' The loop below detects a new person or a new day only by comparing each row
                    ' with the previous one, so this ordering is required.
                    alarmSqlStr &= "ORDER BY Person_ID, [DateTime];"

                    ' The space before ORDER BY comes from the trailing space of the preceding
                    ' clause.
                    alarmSqlStr &= "DROP TABLE #PeopleIDs;"

                    cmd.Parameters.Add(Common.CreateParameterWithValue("@StartDate", Enums.DbDataType.DateTime, startDate))
                    cmd.Parameters.Add(Common.CreateParameterWithValue("@EndDate", Enums.DbDataType.DateTime, endDate))
                    ' Fill datasets
                    cmd.CommandText = alarmSqlStr
                    cmd.Connection = conn

                    Using reader As DbDataReader = cmd.ExecuteReader()
                        ' With no rows, no day, total or summary rows are written and the four
                        ' tables are returned empty.
                        If reader.HasRows Then
                            While reader.Read()
                                If reader("PersonID") IsNot Nothing Then
                                    If currentPerson <> Guid.Empty Then
                                        ' Closes a day for the same person. For example, when the
                                        ' first alarm dated the 4th follows alarms dated the 3rd,
                                        ' a DayTotals row for the 3rd is written and the day
                                        ' counters are reset.
                                        If currentDate.HasValue AndAlso currentDate < reader("AlarmDateTime").Date AndAlso currentPerson = reader("PersonID") Then
                                            ' new day
                                            newRowP3 = dtP3.NewRow()
                                            newRowP3("CurrentDate") = currentDate
                                            newRowP3("TotalTime") = String.Format("{0}:{1:00}", dayHours, dayMins)
                                            newRowP3("PersonID") = currentPerson
                                            dtP3.Rows.Add(newRowP3)

                                            dayHours = 0
                                            dayMins = 0
                                        End If
                                        ' A person change closes the previous person's last day
                                        ' here, because the day check above fires only for the
                                        ' same person. It also writes that person's Totals row and
                                        ' the summary row in CumulativeHours.
                                        If currentPerson <> reader("PersonID") Then
                                            ' new Person
                                            If totalMins >= 60 Then
                                                Dim tempValue As Integer = totalMins \ 60
                                                totalMins -= (tempValue * 60)
                                                If totalMins < 0 Then
                                                    tempValue -= 1
                                                    totalMins = 60 + totalMins
                                                End If
                                                totalHours += tempValue
                                            End If

                                            newRowP3 = dtP3.NewRow()
                                            newRowP3("CurrentDate") = currentDate
                                            newRowP3("TotalTime") = String.Format("{0}:{1:00}", dayHours, dayMins)
                                            newRowP3("PersonID") = currentPerson
                                            dtP3.Rows.Add(newRowP3)

                                            newRowP4 = dtP4.NewRow()
                                            newRowP4("PersonID") = currentPerson
                                            newRowP4("TotalTime") = String.Format("{0}:{1:00}", totalHours, totalMins)
                                            dtP4.Rows.Add(newRowP4)

                                            newRowP1 = dtP1.NewRow()
                                            newRowP1("Name") = String.Format("{0} {1}: {2}:{3:00}", currentPersonName, "Total Time", totalHours, totalMins)
                                            dtP1.Rows.Add(newRowP1)

                                            dayMins = 0
                                            dayHours = 0
                                            totalMins = 0
                                            totalHours = 0

                                            ' Late-bound assignment from the reader value. It
                                            ' starts the next person's group with zeroed counters.
                                            currentPerson = reader("PersonID")
                                            currentPersonName = String.Format("{0} {1}", reader("GivenName"), reader("Surname"))
                                        End If
                                    Else
                                        If reader("PersonID") IsNot Nothing Then
                                            ' First row: sets the person without writing any
                                            ' closing rows.
                                            currentPerson = New Guid(reader("PersonID").ToString())
                                            currentPersonName = String.Format("{0} {1}", reader("GivenName"), reader("Surname"))
                                        End If
                                    End If
                                End If

                                If reader("Direction") IsNot Nothing AndAlso reader("AlarmDateTime") IsNot Nothing Then
                                    If reader("Direction") = Enums.Direction.In Then
                                        ' in alarm
                                        inTime = reader("AlarmDateTime") ' keep the date - very important for when using deleted/merged people
                                        ' The day is taken from the raw stored value, not from the
                                        ' converted value shown in InTime.
                                        currentDate = reader("AlarmDateTime").Date
                                        credentialID = New Guid(reader("CredentialID").ToString())

                                        ' The In is written at once with only its in time. The
                                        ' search below may later complete these same rows.
                                        newRowP2 = dtP2.NewRow()
                                        newRowP2("InTime") = Utils.ConvertDateFromUTCDate(inTime.Value)
                                        newRowP2("CurrentDate") = currentDate
                                        newRowP2("PersonID") = currentPerson
                                        dtP2.Rows.Add(newRowP2)

                                        ' in time may need to be changed
                                        newRowP1 = dtP1.NewRow()
                                        newRowP1("Name") = currentPersonName
                                        newRowP1("InTime") = Utils.ConvertDateFromUTCDate(inTime.Value)
                                        dtP1.Rows.Add(newRowP1)
                                    ElseIf reader("Direction") = Enums.Direction.Out Then
                                        ' out alarm
                                        currentDate = reader("AlarmDateTime").Date
                                        ' An Out row clears inTime, so the ElseIf branch further
                                        ' down handles it as an unpaired Out unless it was already
                                        ' matched.
                                        credentialID = reader("CredentialID")
                                        currentPerson = reader("PersonID")
                                        currentPersonName = String.Format("{0} {1}", reader("GivenName"), reader("Surname"))
                                        inTime = Nothing

                                        outTime = reader("AlarmDateTime")
                                        ' If the search from the previous In already paired this
                                        ' Out, the key matches and outTime is cleared. For
                                        ' example, an In at 08:00 matched to an Out at 16:00 sets
                                        ' the key, so the 16:00 row adds no second Out row.
                                        If outTime.HasValue AndAlso validatedAlarm <> String.Empty Then
                                            ' if this alarm is already used then ignore for duplicated In so assigned Null value
                                            If validatedAlarm = credentialID.ToString() & outTime Then
                                                outTime = Nothing
                                            End If
                                        End If
                                    End If
                                End If

                                ' Reached only on an In row, because an Out row has just set
                                ' inTime to Nothing.
                                If inTime.HasValue Then
                                    ' matching previous in with out
                                    Using searchCmd As DbCommand = Common.GetNewCommand(ReportTimeout)
                                        ' Finds alarms strictly after this In and before the
                                        ' report end, for the same person, with the same site,
                                        ' reader and transaction filters. Only the earliest one is
                                        ' used.
                                        Dim tempSQLMatching As String = String.Format("SELECT [DateTime] AS AlarmDateTime, Direction FROM Alarm WHERE ([DateTime] > @InTime AND [DateTime] < @EndDate) AND DeviceType = 1 AND TransType IN (1, 61) AND Direction IS NOT NULL AND Site_ID IN ({0}) AND Person_ID = @PersonID ", siteNames)

                                        If readerIDs.Count > 0 Then
                                            tempSQLMatching &= String.Format("AND AccessType_ID IN ({0}) ", readerNames)

                                            For i As Integer = 0 To readerParamNames.Length - 1
                                                searchCmd.Parameters.Add(Common.CreateParameterCheckValue(readerParamNames(i), Enums.DbDataType.UniqueIdentifier, readerIDs(i)))
                                            Next
                                        End If
                                        tempSQLMatching &= "ORDER BY [DateTime]"

                                        For i As Integer = 0 To siteParamNames.Length - 1
                                            searchCmd.Parameters.Add(Common.CreateParameterCheckValue(siteParamNames(i), Enums.DbDataType.UniqueIdentifier, siteIDs(i)))
                                        Next

                                        ' currentPerson is the person from the In row being
                                        ' matched.
                                        searchCmd.Parameters.Add(Common.CreateParameterCheckValue("@PersonID", Enums.DbDataType.UniqueIdentifier, currentPerson))

                                        searchCmd.Parameters.Add(Common.CreateParameterWithValue("@InTime", Enums.DbDataType.DateTime, inTime))
                                        searchCmd.Parameters.Add(Common.CreateParameterWithValue("@EndDate", Enums.DbDataType.DateTime, endDate))

                                        searchCmd.CommandText = tempSQLMatching
                                        searchCmd.Connection = conn
                                        ' Opens a second reader on conn while the outer alarm
                                        ' reader is still open.
                                        Using searchReader As DbDataReader = searchCmd.ExecuteReader()
                                            ' Only the first later alarm is examined. If it is an
                                            ' In, or there is none, the In row keeps an empty
                                            ' OutTime and no time is added to the totals.
                                            If searchReader.HasRows AndAlso searchReader.Read() Then
                                                If searchReader("Direction") IsNot Nothing AndAlso searchReader("AlarmDateTime") IsNot Nothing Then
                                                    If searchReader("Direction") = Enums.Direction.Out Then
                                                        ' next Out found
                                                        outTime = searchReader("AlarmDateTime")
                                                        If inTime < outTime Then
                                                            ' complete one cycle
                                                            validatedAlarm = credentialID.ToString() & outTime
                                                            ' DateDiff with "n" counts minute boundaries
                                                            ' crossed. For example, 08:10 to 16:45 gives 515
                                                            ' minutes, which is 8 hours and 35 minutes, written
                                                            ' as "8:35".
                                                            Dim totalMinutes As Integer = DateDiff("n", inTime, outTime)
                                                            hours = totalMinutes \ 60
                                                            mins = totalMinutes - (hours * 60)

                                                            ' Completes the DayDetails and CumulativeHours rows
                                                            ' that were added for the In row.
                                                            newRowP2("OutTime") = Utils.ConvertDateFromUTCDate(outTime.Value)
                                                            newRowP2("TotalTime") = String.Format("{0}:{1:00}", hours, mins)

                                                            newRowP1("OutTime") = Utils.ConvertDateFromUTCDate(outTime.Value)
                                                            newRowP1("TotalTime") = String.Format("{0}:{1:00}", hours, mins)

                                                            totalHours += hours
                                                            totalMins += mins
                                                            dayHours += hours
                                                            dayMins += mins
                                                            ' Keeps the day total below 60 minutes. For example,
                                                            ' 50 minutes plus 35 minutes gives 85, which becomes
                                                            ' 1 more hour and 25 minutes.
                                                            If dayMins >= 60 Then
                                                                Dim tempValue As Integer = dayMins \ 60
                                                                dayMins -= (tempValue * 60)

                                                                dayHours += tempValue
                                                            End If

                                                            ' assigned Nothing for next loop
                                                            inTime = Nothing
                                                        End If
                                                    End If
                                                End If
                                            End If
                                        End Using
                                    End Using
                                ElseIf outTime.HasValue Then
                                    ' An Out with no earlier In paired to it. It is reported with
                                    ' only its out time and adds nothing to the totals.
                                    currentDate = reader("AlarmDateTime").Date
                                    credentialID = reader("CredentialID")
                                    currentPerson = reader("PersonID")
                                    currentPersonName = String.Format("{0} {1}", reader("GivenName"), reader("Surname"))

                                    newRowP2 = dtP2.NewRow()
                                    newRowP2("OutTime") = Utils.ConvertDateFromUTCDate(outTime.Value)
                                    newRowP2("CurrentDate") = currentDate
                                    newRowP2("PersonID") = currentPerson
                                    dtP2.Rows.Add(newRowP2)

                                    newRowP1 = dtP1.NewRow()
                                    newRowP1("Name") = currentPersonName
                                    newRowP1("OutTime") = Utils.ConvertDateFromUTCDate(outTime.Value)
                                    dtP1.Rows.Add(newRowP1)
                                End If
                            End While
                            ' After the last row, the final person is closed the same way a person
                            ' change closes the previous one.
                            If totalMins >= 60 Then
                                Dim tempValue As Integer = totalMins \ 60
                                totalMins -= (tempValue * 60)
                                If totalMins < 0 Then
                                    tempValue -= 1
                                    totalMins = 60 + totalMins
                                End If
                                totalHours += tempValue
                            End If

                            ' The final day row and totals use the values from the last row read.
                            newRowP3 = dtP3.NewRow()
                            newRowP3("CurrentDate") = currentDate
                            newRowP3("PersonID") = currentPerson
                            newRowP3("TotalTime") = String.Format("{0}:{1:00}", dayHours, dayMins)
                            dtP3.Rows.Add(newRowP3)

                            newRowP4 = dtP4.NewRow()
                            newRowP4("PersonID") = currentPerson
                            newRowP4("TotalTime") = String.Format("{0}:{1:00}", totalHours, totalMins)
                            dtP4.Rows.Add(newRowP4)

                            newRowP1 = dtP1.NewRow()
                            newRowP1("Name") = String.Format("{0} {1}: {2}:{3:00}", currentPersonName, "Total Time", totalHours, totalMins)
                            dtP1.Rows.Add(newRowP1)

                            totalMins = 0
                            totalHours = 0
                        End If
                    End Using
                End Using
            End Using

            ' The order added fixes the indexes: Person at 0, then DayDetails, DayTotals, Totals
            ' and CumulativeHours at 1 to 4.
            result.Tables.Add(dtP2)
            result.Tables.Add(dtP3)
            result.Tables.Add(dtP4)
            result.Tables.Add(dtP1)

            Return result
        End Function

        ''' <summary>Returns the details of deleted people</summary>
        ''' <param name="peopleIDs">People ID</param>
        ''' <param name="printMiddleName">Print middle name</param>
        ''' <returns>DataSet</returns>
        Friend Shared Function DeletedPeople(ByVal peopleIDs As List(Of Guid), ByVal printMiddleName As Boolean) As DataSet
            ' Same temp-table prefix as above. Each of the two batches below recreates the table
            ' and drops it at its end.
            Dim sqlStr As String = "CREATE TABLE #PeopleIDs (ID uniqueidentifier NOT NULL);"
            For Each id As Guid In peopleIDs
                sqlStr &= "INSERT INTO #PeopleIDs (ID) VALUES ('" & id.ToString() & "');"
            Next
            Dim sqlPeople As String = sqlStr
            ' Lists the listed people who are marked deleted, with their type, the name of the
            ' user who last updated them, and CredCount: the number of distinct deleted credential
            ' numbers in their credential history. Results are sorted by surname, then given name.
            sqlPeople &= String.Format("SELECT {0} AS PersonName, Person.ID AS PersonID, Person.LastUpdate, PersonType.Name AS PersonType, ValvivioPrincipal.Surname  + ' ' + ValvivioPrincipal.GivenName AS UserName, (SELECT COUNT(DISTINCT Credential.Number) " _
                    & " FROM Person pc " _
                    & " JOIN #PeopleIDs p ON pc.ID = p.ID " _
                    & " INNER JOIN PersonCredentialsHistory ON pc.ID = PersonCredentialsHistory.Person_ID " _
                    & " INNER JOIN Credential ON PersonCredentialsHistory.Credential_ID = Credential.ID " _
                    & " WHERE Credential.Deleted = 1 AND pc.ID = Person.ID) AS CredCount FROM Person " _
                    & "JOIN #PeopleIDs p ON Person.ID = p.ID " _
                    & "INNER JOIN PersonType ON Person.PersonType_ID = PersonType.ID INNER JOIN ValvivioPrincipal " _
                    & "ON Person.LastUpdateBy = ValvivioPrincipal.ID WHERE Person.Deleted = 1 ORDER BY Person.Surname, Person.GivenName; " _
                    & "DROP TABLE #PeopleIDs;", GetPersonName(printMiddleName))
            ' Returns the deleted credentials from the credential history of every listed person.
            ' It filters on Credential.Deleted only, so PersonID is what links each credential to
            ' a row in the People table.
            Dim sqlCreds As String = sqlStr
            sqlCreds &= "SELECT Credential.Number, Credential.Pin, Credential.Type, Credential.Name, " _
                        & "Person.ID AS PersonID FROM Person " _
                        & "JOIN #PeopleIDs p ON Person.ID = p.ID " _
                        & "INNER JOIN PersonCredentialsHistory ON Person.ID = PersonCredentialsHistory.Person_ID " _
                        & "INNER JOIN Credential ON PersonCredentialsHistory.Credential_ID = Credential.ID WHERE " _
                        & "Credential.Deleted = 1; DROP TABLE #PeopleIDs;"

            Dim result As New DataSet()
            Using conn As DbConnection = Common.GetNewConnection()
                ' Open the data connection
                If Common.OpenConnection(conn) = False Then
                    ' Returns Nothing rather than an empty DataSet when the connection cannot be
                    ' opened.
                    Return Nothing
                End If

                ' Setup the command
                Using cmd1 As DbCommand = Common.GetNewCommand(sqlPeople, conn)
                    Using da1 As DbDataAdapter = Common.GetNewDataAdapter(cmd1, ReportTimeout)
                        ' The two tables are filled one after the other on the same open
                        ' connection.
                        da1.Fill(result, "People")
                    End Using
                End Using

                Using cmd2 As DbCommand = Common.GetNewCommand(sqlCreds, conn)
                    Using da2 As DbDataAdapter = Common.GetNewDataAdapter(cmd2, ReportTimeout)
                        da2.Fill(result, "Credentials")
                    End Using
                End Using

                ' Returning inside the Using still disposes the connection.
                Return result
            End Using
        End Function

#End Region

#Region "Door Screen Database Reports"

        ''' <summary>Retrieves a summary of access granted by door in a given timeframe for the level and expanded sites.</summary>
        Friend Shared Function DoorAccessGrantedSummary(ByVal siteIDs As List(Of Guid), reportPeriod As Integer) As DataTable

            ' Placeholders are named "@ID0", "@ID1" and so on, and are bound by index to siteIDs
            ' below.
            Dim siteParamNames() As String = siteIDs.Select(Function(s, i) "@ID" & i.ToString()).ToArray()
            Dim siteNames As String = String.Join(",", siteParamNames)
            ' For example, a reportPeriod of 7 gives a start point seven days before the current
            ' local time, converted to UTC. The window has no upper bound.
            Dim startDate As Date = Utils.ConvertDateToUTCDate(DateAdd(DateInterval.Day, -reportPeriod, Now))

            ' One row per DoorReaders link at the listed sites, for doors not marked deleted. A
            ' door with two readers therefore appears twice. Totals counts granted alarms
            ' (TransType 1 or 61) on that reader since the start.
            Dim sqlStr As String = "SELECT [Site].Name AS SiteName, Panel.Name AS PanelName, Door.Name AS DoorName, " _
                & "(SELECT COUNT (TransType) FROM Alarm WHERE (TransType = 1 OR TransType = 61) AND " _
                & "Alarm.AccessType_ID = DoorReaders.Reader_ID AND Alarm.[DateTime] >= @StartDate) AS Totals " _
                & "FROM Door INNER JOIN DoorReaders ON DoorReaders.Door_ID = Door.ID  INNER JOIN Panel ON " _
                & "Panel.ID = Door.Panel_ID INNER JOIN [Site] ON [Site].ID = Panel.Site_ID WHERE [Site].ID " _
                & "IN ({0}) AND Door.Deleted = 0 ORDER BY SiteName, PanelName, DoorName"

            Dim result As New DataTable()
            Using conn As DbConnection = Common.GetNewConnection()
                ' Returns Nothing rather than an empty table when the connection cannot be opened.
                If Common.OpenConnection(conn) = False Then Return Nothing
                Using cmd As DbCommand = Common.GetNewCommand(String.Format(sqlStr, siteNames), conn)
                    For i As Integer = 0 To siteParamNames.Length - 1
                        cmd.Parameters.Add(Common.CreateParameterCheckValue(siteParamNames(i), Enums.DbDataType.UniqueIdentifier, siteIDs(i)))
                    Next
                    cmd.Parameters.Add(Common.CreateParameterWithValue("@StartDate", Enums.DbDataType.DateTime, startDate))
                    Using da As DbDataAdapter = Common.GetNewDataAdapter(cmd, ReportTimeout)
                        ' The result takes its columns from the query: SiteName, PanelName,
                        ' DoorName and Totals.
                        da.Fill(result)
                    End Using
                End Using
            End Using

            Return result
        End Function

        ''' <summary>Retrieves a report based on the rader (expanded = door) to count the total number of card reads defined in the right as IN, and the same for OUT</summary>
        Friend Shared Function DoorInOutSummary(ByVal readerIDs As List(Of Guid), ByVal startDate As Date, ByVal endDate As Date) As DataTable

            ' One row per reader and door link, with In and Out counts filled in by the per-reader
            ' query below.
            Dim dt1 As New DataTable("Readers")
            dt1.Columns.Add(New DataColumn("ID", GetType(Guid)))
            dt1.Columns.Add(New DataColumn("Name", GetType(String)))
            dt1.Columns.Add(New DataColumn("SiteID", GetType(Guid)))
            dt1.Columns.Add(New DataColumn("SiteName", GetType(String)))
            dt1.Columns.Add(New DataColumn("PanelName", GetType(String)))
            dt1.Columns.Add(New DataColumn("InCount", GetType(Integer)))
            dt1.Columns.Add(New DataColumn("OutCount", GetType(Integer)))

            Dim readerParamNames() As String = readerIDs.Select(Function(s, i) "@Reader_ID" & i.ToString()).ToArray()
            Dim readerNames As String = String.Join(",", readerParamNames)

            ' Name here is the door's name. A reader linked to several doors produces one row per
            ' door.
            Dim readersSQL As String = String.Format("SELECT Reader.ID, Door.Name, [Site].ID AS SiteID, [Site].Name AS SiteName, Panel.Name AS PanelName " _
                & "FROM Reader JOIN DoorReaders ON Reader.ID = DoorReaders.Reader_ID JOIN Door ON DoorReaders.Door_ID = Door.ID " _
                & "JOIN Panel ON Reader.Panel_ID = Panel.ID JOIN [Site] ON Panel.Site_ID = [Site].ID " _
                & "WHERE Reader.ID IN ({0}) ORDER BY Panel.Name, Door.Name", readerNames)

            Using dataConn As DbConnection = Common.GetNewConnection(True)
                If Common.OpenConnection(dataConn) = False Then Return Nothing

                Using readersCmd As DbCommand = Common.GetNewCommand(readersSQL, dataConn, ReportTimeout)
                    For i As Integer = 0 To readerParamNames.Length - 1
                        ' Bound by index, so placeholder i carries readerIDs(i).
                        readersCmd.Parameters.Add(Common.CreateParameterWithValue(readerParamNames(i), Enums.DbDataType.UniqueIdentifier, readerIDs(i)))
                    Next

                    ' Each reader row triggers its own count query, so a report with N rows runs N
                    ' + 1 queries.
                    Using readersReader As DbDataReader = readersCmd.ExecuteReader()
                        If readersReader.HasRows Then
                            While readersReader.Read()
                                Dim newRow As DataRow = dt1.NewRow()

                                newRow("ID") = readersReader("ID")
                                newRow("Name") = readersReader("Name")
                                newRow("SiteID") = readersReader("SiteID")
                                newRow("SiteName") = readersReader("SiteName")
                                newRow("PanelName") = readersReader("PanelName")
                                ' The counts start at 0, so a reader with no matching alarms in a
                                ' direction still shows 0.
                                newRow("InCount") = 0
                                newRow("OutCount") = 0

                                Using inOutCmd As DbCommand = Common.GetNewCommand(ReportTimeout)
                                    ' Counts transaction types 1, 61, 79 and 80 in the window.
                                    ' Grouping by reader and direction gives at most one row per
                                    ' direction.
                                    Dim inOutSql As String = "SELECT COUNT(AccessType_ID) AS GrantedCounter, Direction FROM Alarm " _
                                        & "WHERE AccessType_ID = @ReaderID AND TransType IN (1, 61, 79, 80) AND ([DateTime] " _
                                        & "BETWEEN @StartDate AND @EndDate) GROUP BY AccessType_ID, Direction"

                                    inOutCmd.Parameters.Add(Common.CreateParameterWithValue("@ReaderID", Enums.DbDataType.UniqueIdentifier, readersReader("ID")))
                                    ' The same UTC bounds are recomputed for every reader row.
                                    inOutCmd.Parameters.Add(Common.CreateParameterWithValue("@StartDate", Enums.DbDataType.DateTime, Utils.ConvertDateToUTCDate(startDate)))
                                    inOutCmd.Parameters.Add(Common.CreateParameterWithValue("@EndDate", Enums.DbDataType.DateTime, Utils.ConvertDateToUTCDate(endDate)))

                                    inOutCmd.CommandText = inOutSql
                                    inOutCmd.Connection = dataConn
                                    ' Runs while readersReader is still open on dataConn.
                                    Using inOutReader As DbDataReader = inOutCmd.ExecuteReader()
                                        If inOutReader.HasRows Then
                                            While inOutReader.Read()
                                                ' Only the In and Out groups are used; any other
                                                ' direction value is left out of the counts.
                                                If inOutReader("Direction") IsNot Nothing Then
                                                    If inOutReader("Direction") = Enums.Direction.In Then
                                                        newRow("InCount") = inOutReader("GrantedCounter")
                                                    ElseIf inOutReader("Direction") = Enums.Direction.Out Then
                                                        newRow("OutCount") = inOutReader("GrantedCounter")
                                                    End If
                                                End If
                                            End While
                                        End If
                                    End Using
                                End Using

                                ' The row is added only after both counts are set, whether or not
                                ' any alarms matched.
                                dt1.Rows.Add(newRow)
                            End While
                        End If
                    End Using
                End Using
            End Using

            ' Returns an empty table when no reader IDs match, and Nothing only when the
            ' connection fails.
            Return dt1
        End Function

#End Region

    End Class

End Namespace
