' Builds report data for visits and ePlex doors by running parameterised SQL through the shared
' Common helpers, returning DataTables or DataSets. Each method opens its own connection in a
' Using block. Each returns Nothing when Common.OpenConnection fails, so callers must tell that
' apart from an empty result. VisitInformation picks one of five query shapes by report type. It
' converts the caller's dates with Utils.ConvertDateToUTCDate for the query and, in the detailed
' report, converts stored times back. The door methods read door lists, per-door access rows and
' low-battery locks, either for one site or for the current principal's working sites.
Imports System.Data.Common
Imports Valvivio.BusinessLogic
Imports Valvivio.Enums

Namespace DAL
Partial Class CreateReport

    ''' <summary>
    ''' reportType selects the query. 0 and 1 list people with exactly one, or more than one,
    ''' matching visit in the range. 2 and 3 count distinct visitors per month or per week, with a
    ''' running total. 4 lists every person-visit row. Any other reportType matches no Case and
    ''' returns an empty table with no columns. A negative visitStatus means no status filter, and a
    ''' null or blank givenName or surname means no name filter. Only the detailed report reads
    ''' reportOptionalField.
    ''' </summary>
    Friend Shared Function VisitInformation(ByVal reportType As Integer, _
                                            ByVal visitStatus As Integer, _
                                            ByVal startDate As Date, _
                                            ByVal endDate As Date, _
                                            ByVal givenName As String, _
                                            ByVal surname As String, _
                                            ByVal printMiddleName As Boolean, _
                                            ByVal reportOptionalField As OptionalField) As DataTable

        ' Created before the connection so the trend and detailed cases can add their own columns,
        ' while cases 0 and 1 let the adapter build columns from the query.
        Dim theDataTable As New DataTable

        ' Every query in this method shares this one connection, including the per-bucket commands
        ' of the trend reports.
        Using myConnection As DbConnection = Common.GetNewConnection()

            If Common.OpenConnection(myConnection) Then

                Select Case reportType

                    Case 0 ' Single Visit

                        Using myCommand As DbCommand = Common.GetNewCommand()

                            ' The person-name expression from GetPersonName is spliced in as text
                            ' rather than passed as a parameter, because it is a column
                            ' expression; printMiddleName decides which form is used. DISTINCT
                            ' removes duplicate person-visit rows, and Visit.* brings every visit
                            ' column into the result.
                            Dim mySQL As String = String.Format("SELECT DISTINCT PeopleByVisit.Person_ID, {0} AS PersonName, Visit.* " &
                                                                "FROM Visit " &
                                                                "JOIN PeopleByVisit ON Visit.ID = PeopleByVisit.Visit_ID " &
                                                                "JOIN Person on Person.ID = PeopleByVisit.Person_ID ",
                                                                GetPersonName(printMiddleName))

                            ' The subquery keeps people with exactly one qualifying visit in the
                            ' range, and the outer WHERE repeats the same date and status tests so
                            ' only that visit's row comes back. For example, a person with two
                            ' visits inside the range has COUNT 2 and is dropped, while a person
                            ' with one visit inside and one outside stays. Arrival and Departure
                            ' must both fall inside the range, so a visit crossing either edge
                            ' does not count.
                            If visitStatus >= 0 Then
                                mySQL = mySQL &
                                       "WHERE PeopleByVisit.Person_ID IN " &
                                       "   (SELECT DISTINCT PeopleByVisit.Person_ID " &
                                       "     FROM Visit " &
                                       "JOIN PeopleByVisit ON Visit.ID = PeopleByVisit.Visit_ID " &
                                       "    WHERE Arrival >= @StartDate AND Departure <= @EndDate " &
                                       "    AND Visit.Status = @VisitStatus " &
                                       "    GROUP BY PeopleByVisit.Person_ID HAVING COUNT(PeopleByVisit.Person_ID) = 1) " &
                                       "AND Arrival >= @StartDate AND Departure <= @EndDate " &
                                       "AND Visit.Status = @VisitStatus "
                                ' Added only in this branch because only this branch builds text
                                ' that uses @VisitStatus.
                                myCommand.Parameters.Add(Common.CreateParameterWithValue("@VisitStatus", DbDataType.Int, visitStatus))
                            Else
                                ' Same shape as above without the status test, so visits of every
                                ' status count toward the single-visit check.
                                mySQL = mySQL &
                                       "WHERE PeopleByVisit.Person_ID IN " &
                                       "   (SELECT DISTINCT PeopleByVisit.Person_ID " &
                                       "     FROM Visit " &
                                       "JOIN PeopleByVisit ON Visit.ID = PeopleByVisit.Visit_ID " &
                                       "    WHERE Arrival >= @StartDate AND Departure <= @EndDate " &
                                       "    GROUP BY PeopleByVisit.Person_ID HAVING COUNT(PeopleByVisit.Person_ID) = 1) " &
                                       "AND Arrival >= @StartDate AND Departure <= @EndDate "
                            End If

                            ' Each name filter wraps the text in % wildcards, so it matches
                            ' anywhere in the name: 'ann' matches both Ann and Joanne. The value
                            ' goes in as a parameter and never enters the SQL text.
                            If Not String.IsNullOrWhiteSpace(givenName) Then
                                mySQL = mySQL & "AND Person.GivenName LIKE @GivenName "
                                myCommand.Parameters.Add(Common.CreateParameterWithValue("@GivenName", DbDataType.NVarChar, 52, "%" & givenName & "%"))
                            End If

                            If Not String.IsNullOrWhiteSpace(surname) Then
                                mySQL = mySQL & "AND Person.Surname LIKE @Surname "
                                myCommand.Parameters.Add(Common.CreateParameterWithValue("@Surname", DbDataType.NVarChar, 52, "%" & surname & "%"))
                            End If

                            ' Visit.ID after Arrival keeps the rows of one visit together when
                            ' several visits share an arrival time; people are then listed by
                            ' name.
                            mySQL = mySQL & "ORDER BY Visit.Arrival, Visit.ID, PersonName"

                            ' The date parameters are added once each, after the text is complete,
                            ' even though @StartDate and @EndDate each appear twice in the SQL.
                            myCommand.Parameters.Add(Common.CreateParameterWithValue("@StartDate", DbDataType.DateTime, Utils.ConvertDateToUTCDate(startDate)))
                            myCommand.Parameters.Add(Common.CreateParameterWithValue("@EndDate", DbDataType.DateTime, Utils.ConvertDateToUTCDate(endDate)))
                            myCommand.CommandText = mySQL
                            myCommand.Connection = myConnection

                            ' The adapter creates the result columns from the query, so this
                            ' table's shape follows the SELECT list.
                            Using myAdapter As DbDataAdapter = Common.GetNewDataAdapter(myCommand, ReportTimeout)
                                myAdapter.Fill(theDataTable)
                            End Using
                        End Using

                    Case 1 ' Multiple Visits

                        Using myCommand As DbCommand = Common.GetNewCommand()

                            ' Only the person ID and name are selected, so DISTINCT collapses each
                            ' person's several visits into one row.
                            Dim mySQL As String = String.Format("SELECT DISTINCT PeopleByVisit.Person_ID, {0} AS PersonName " &
                                                                "FROM Visit " &
                                                                "JOIN PeopleByVisit ON Visit.ID = PeopleByVisit.Visit_ID " &
                                                                "JOIN Person on Person.ID = PeopleByVisit.Person_ID ",
                                                                GetPersonName(printMiddleName))

                            ' Same structure as the single-visit case, but HAVING COUNT > 1 keeps
                            ' people with at least two qualifying visits in the range.
                            If visitStatus >= 0 Then
                                mySQL = mySQL &
                                        "WHERE PeopleByVisit.Person_ID IN " &
                                        "   (SELECT DISTINCT PeopleByVisit.Person_ID " &
                                        "     FROM Visit " &
                                        "JOIN PeopleByVisit ON Visit.ID = PeopleByVisit.Visit_ID " &
                                        "    WHERE Arrival >= @StartDate AND Departure <= @EndDate " &
                                        "    AND Visit.Status = @VisitStatus " &
                                        "    GROUP BY PeopleByVisit.Person_ID HAVING COUNT(PeopleByVisit.Person_ID) > 1) " &
                                        "AND Arrival >= @StartDate AND Departure <= @EndDate " &
                                        "AND Visit.Status = @VisitStatus "
                                myCommand.Parameters.Add(Common.CreateParameterWithValue("@VisitStatus", DbDataType.Int, visitStatus))
                            Else
                                mySQL = mySQL &
                                        "WHERE PeopleByVisit.Person_ID IN " &
                                        "   (SELECT DISTINCT PeopleByVisit.Person_ID " &
                                        "     FROM Visit " &
                                        "JOIN PeopleByVisit ON Visit.ID = PeopleByVisit.Visit_ID " &
                                        "    WHERE Arrival >= @StartDate AND Departure <= @EndDate " &
                                        "    GROUP BY PeopleByVisit.Person_ID HAVING COUNT(PeopleByVisit.Person_ID) > 1) " &
                                        "AND Arrival >= @StartDate AND Departure <= @EndDate "
                            End If

                            If Not String.IsNullOrWhiteSpace(givenName) Then
                                mySQL = mySQL & "AND Person.GivenName LIKE @GivenName "
                                myCommand.Parameters.Add(Common.CreateParameterWithValue("@GivenName", DbDataType.NVarChar, 52, "%" & givenName & "%"))
                            End If

                            If Not String.IsNullOrWhiteSpace(surname) Then
                                mySQL = mySQL & "AND Person.Surname LIKE @Surname "
                                myCommand.Parameters.Add(Common.CreateParameterWithValue("@Surname", DbDataType.NVarChar, 52, "%" & surname & "%"))
                            End If

                            ' Sorted by name only, since no visit columns are returned here.
                            mySQL = mySQL & "ORDER BY PersonName"

                            myCommand.Parameters.Add(Common.CreateParameterWithValue("@StartDate", DbDataType.DateTime, Utils.ConvertDateToUTCDate(startDate)))
                            myCommand.Parameters.Add(Common.CreateParameterWithValue("@EndDate", DbDataType.DateTime, Utils.ConvertDateToUTCDate(endDate)))
                            myCommand.CommandText = mySQL
                            myCommand.Connection = myConnection

                            Using myAdapter As DbDataAdapter = Common.GetNewDataAdapter(myCommand, ReportTimeout)
                                myAdapter.Fill(theDataTable)
                            End Using
                        End Using

                    Case 2 ' Trend - By Month

                        ' Month buckets are computed from the converted dates. Each bucket's start
                        ' and end are passed to the query as they are, with no second conversion.
                        Dim utcStartDate As Date = Utils.ConvertDateToUTCDate(startDate)
                        Dim utcEndDate As Date = Utils.ConvertDateToUTCDate(endDate)

                        ' Widens the range to whole months: the start moves to the first day at
                        ' midnight and the end to the last day at 23:59:59.
                        Dim firstDayOfStartMonth As Date = New Date(utcStartDate.Year, utcStartDate.Month, 1, 0, 0, 0)
                        Dim lastDayOfEndMonth As Date = New Date(utcEndDate.Year, utcEndDate.Month, Date.DaysInMonth(utcEndDate.Year, utcEndDate.Month), 23, 59, 59)

                        ' Counts the month steps between the two months. The loop runs from 0 to
                        ' this value inclusive, giving one more bucket than the difference. For
                        ' example, November to the following February gives 1 * 12 + (2 - 11) = 3,
                        ' so four buckets: November, December, January and February.
                        Dim loopCount As Integer = (lastDayOfEndMonth.Year - firstDayOfStartMonth.Year) * 12 + (lastDayOfEndMonth.Month - firstDayOfStartMonth.Month)
                        Dim firstDayBy As Date
                        Dim lastDayBy As Date
                        ' Sum of every bucket's count so far, written to Totals. A person seen in
                        ' several months adds to it once per month.
                        Dim runningTotal As Integer = 0

                        ' The trend table is built by hand because rows are added one bucket at a
                        ' time rather than filled by an adapter.
                        theDataTable.Columns.Add(New DataColumn("StartDate", GetType(Date)))
                        theDataTable.Columns.Add(New DataColumn("EndDate", GetType(Date)))
                        theDataTable.Columns.Add(New DataColumn("TotalVisitors", GetType(Integer)))
                        theDataTable.Columns.Add(New DataColumn("Totals", GetType(Integer)))

                        Dim myDataRow As DataRow = Nothing

                        For by As Integer = 0 To loopCount

                            firstDayBy = firstDayOfStartMonth.AddMonths(by)
                            ' Example: March gives 1 Mar 00:00 to 31 Mar 23:59:59.
                            lastDayBy = firstDayBy.AddMonths(1).AddSeconds(-1)

                            ' A new command per bucket, bound to the same open connection, so the
                            ' parameters are rebuilt each time.
                            Using myCommand = Common.GetNewCommand(ReportTimeout)

                                ' COUNT(DISTINCT) counts each person once per bucket, even with
                                ' several visits in it. The subquery has no date or status filter
                                ' and admits every person linked to any visit, so the outer tests
                                ' decide which visits count.
                                Dim mySQL As String = "SELECT COUNT (DISTINCT PeopleByVisit.Person_ID) AS VisitorCount " &
                                                      "FROM Visit " &
                                                      "JOIN PeopleByVisit ON Visit.ID = PeopleByVisit.Visit_ID " &
                                                      "JOIN Person on Person.ID = PeopleByVisit.Person_ID " &
                                                      "WHERE PeopleByVisit.Person_ID IN " &
                                                      "   (SELECT DISTINCT PeopleByVisit.Person_ID " &
                                                      "    FROM Visit " &
                                                      "JOIN PeopleByVisit ON Visit.ID = PeopleByVisit.Visit_ID) " &
                                                      "AND Arrival >= @StartDate AND Departure <= @EndDate "

                                ' Same optional filters as the list cases, appended only when
                                ' supplied.
                                If visitStatus >= 0 Then
                                    mySQL = mySQL & "AND Visit.Status = @VisitStatus "
                                    myCommand.Parameters.Add(Common.CreateParameterWithValue("@VisitStatus", DbDataType.Int, visitStatus))
                                End If

                                If Not String.IsNullOrWhiteSpace(givenName) Then
                                    mySQL = mySQL & "AND Person.GivenName LIKE @GivenName "
                                    myCommand.Parameters.Add(Common.CreateParameterWithValue("@GivenName", DbDataType.NVarChar, 52, "%" & givenName & "%"))
                                End If

                                If Not String.IsNullOrWhiteSpace(surname) Then
                                    mySQL = mySQL & "AND Person.Surname LIKE @Surname "
                                    myCommand.Parameters.Add(Common.CreateParameterWithValue("@Surname", DbDataType.NVarChar, 52, "%" & surname & "%"))
                                End If

                                myCommand.Parameters.Add(Common.CreateParameterWithValue("@StartDate", DbDataType.DateTime, firstDayBy))
                                myCommand.Parameters.Add(Common.CreateParameterWithValue("@EndDate", DbDataType.DateTime, lastDayBy))
                                myCommand.CommandText = mySQL
                                myCommand.Connection = myConnection

                                ' An aggregate without GROUP BY yields one row, so each bucket
                                ' adds a row even when its count is zero.
                                Using myReader As DbDataReader = myCommand.ExecuteReader()
                                    If myReader.HasRows AndAlso myReader.Read() Then

                                        myDataRow = theDataTable.NewRow()

                                        myDataRow("StartDate") = firstDayBy
                                        myDataRow("EndDate") = lastDayBy
                                        myDataRow("TotalVisitors") = myReader("VisitorCount")
                                        runningTotal += myReader("VisitorCount")
                                        ' Totals is cumulative: buckets counting 3, 0 and 5 give
                                        ' Totals of 3, 3 and 8.
                                        myDataRow("Totals") = runningTotal
                                        theDataTable.Rows.Add(myDataRow)

                                    End If
                                End Using
                            End Using
                        Next

                    Case 3 ' Trend - By Week

                        ' Week buckets are computed from the converted dates, as in the monthly
                        ' case.
                        Dim utcStartDate As Date = Utils.ConvertDateToUTCDate(startDate)
                        Dim utcEndDate As Date = Utils.ConvertDateToUTCDate(endDate)

                        ' Moves back to the Monday of the start week. DayOfWeek numbers Sunday as
                        ' 0, so Sunday is treated as 7. A Wednesday (3) moves 1 - 3 = -2 days, and
                        ' a Sunday moves -6 days to the Monday before it. The time of day is kept.
                        Dim firstDayOfStartWeek As Date = utcStartDate.AddDays(1 - IIf(utcStartDate.DayOfWeek = DayOfWeek.Sunday, 7, utcStartDate.DayOfWeek))
                        ' Moves forward to the Sunday that ends the end week: a Wednesday moves 7
                        ' - 3 = 4 days, and a Sunday moves 0 days.
                        Dim lastDayOfEndWeek As Date = utcEndDate.AddDays(7 - IIf(utcEndDate.DayOfWeek = DayOfWeek.Sunday, 7, utcEndDate.DayOfWeek))

                        ' DateDiff with WeekOfYear and Sunday as the first day counts the Sundays
                        ' crossed from the start Monday to the end Sunday, which equals the number
                        ' of weeks covered. A range inside one week gives 1.
                        Dim loopCount As Integer = CInt(DateDiff(DateInterval.WeekOfYear, firstDayOfStartWeek, lastDayOfEndWeek, FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1))
                        Dim firstDayBy As Date
                        Dim lastDayBy As Date
                        Dim runningTotal As Integer = 0

                        theDataTable.Columns.Add(New DataColumn("StartDate", GetType(Date)))
                        theDataTable.Columns.Add(New DataColumn("EndDate", GetType(Date)))
                        theDataTable.Columns.Add(New DataColumn("TotalVisitors", GetType(Integer)))
                        theDataTable.Columns.Add(New DataColumn("Totals", GetType(Integer)))

                        Dim myDataRow As DataRow = Nothing

                        ' Runs loopCount times, one bucket per week, so a one-week range gives a
                        ' single bucket.
                        For by As Integer = 0 To loopCount - 1

                            ' Each bucket starts a whole number of weeks after the start Monday.
                            firstDayBy = firstDayOfStartWeek.AddDays(by * 7)
                            ' Only whole days are added, so each bucket keeps the time of day of
                            ' the converted start date. The query runs to one second before the
                            ' next bucket, so late Sunday visits are counted.
                            lastDayBy = firstDayBy.AddDays(6)

                            Using myCommand = Common.GetNewCommand(ReportTimeout)

                                Dim mySQL As String = "SELECT COUNT (DISTINCT PeopleByVisit.Person_ID) AS VisitorCount " &
                                                      "FROM Visit " &
                                                      "JOIN PeopleByVisit ON Visit.ID = PeopleByVisit.Visit_ID " &
                                                      "JOIN Person on Person.ID = PeopleByVisit.Person_ID " &
                                                      "WHERE PeopleByVisit.Person_ID IN " &
                                                      "   (SELECT DISTINCT PeopleByVisit.Person_ID " &
                                                      "    FROM Visit " &
                                                      "JOIN PeopleByVisit ON Visit.ID = PeopleByVisit.Visit_ID) " &
                                                      "AND Arrival >= @StartDate AND Departure <= @EndDate "

                                If visitStatus >= 0 Then
                                    mySQL = mySQL & "AND Visit.Status = @VisitStatus "
                                    myCommand.Parameters.Add(Common.CreateParameterWithValue("@VisitStatus", DbDataType.Int, visitStatus))
                                End If

                                If Not String.IsNullOrWhiteSpace(givenName) Then
                                    mySQL = mySQL & "AND Person.GivenName LIKE @GivenName "
                                    myCommand.Parameters.Add(Common.CreateParameterWithValue("@GivenName", DbDataType.NVarChar, 52, "%" & givenName & "%"))
                                End If

                                If Not String.IsNullOrWhiteSpace(surname) Then
                                    mySQL = mySQL & "AND Person.Surname LIKE @Surname "
                                    myCommand.Parameters.Add(Common.CreateParameterWithValue("@Surname", DbDataType.NVarChar, 52, "%" & surname & "%"))
                                End If

                                myCommand.Parameters.Add(Common.CreateParameterWithValue("@StartDate", DbDataType.DateTime, firstDayBy))
                                myCommand.Parameters.Add(Common.CreateParameterWithValue("@EndDate", DbDataType.DateTime, firstDayBy.AddDays(7).AddSeconds(-1)))
                                myCommand.CommandText = mySQL
                                myCommand.Connection = myConnection

                                Using myReader As DbDataReader = myCommand.ExecuteReader()
                                    If myReader.HasRows AndAlso myReader.Read() Then

                                        myDataRow = theDataTable.NewRow()

                                        myDataRow("StartDate") = firstDayBy
                                        ' The EndDate column shows six days after the bucket start
                                        ' at the same time of day, not the later value used as
                                        ' @EndDate in the query.
                                        myDataRow("EndDate") = lastDayBy
                                        myDataRow("TotalVisitors") = myReader("VisitorCount")
                                        runningTotal += myReader("VisitorCount")
                                        myDataRow("Totals") = runningTotal
                                        theDataTable.Rows.Add(myDataRow)

                                    End If
                                End Using
                            End Using
                        Next

                    Case 4 ' Detailed

                        ' Columns are created up front so the reader loop can copy, convert and
                        ' translate values. The Value column exists even when no optional field
                        ' was requested, and then stays empty.
                        theDataTable.Columns.Add(New DataColumn("Surname", GetType(String)))
                        theDataTable.Columns.Add(New DataColumn("MiddleName", GetType(String)))
                        theDataTable.Columns.Add(New DataColumn("GivenName", GetType(String)))
                        theDataTable.Columns.Add(New DataColumn("PersonName", GetType(String)))
                        theDataTable.Columns.Add(New DataColumn("Arrival", GetType(Date)))
                        theDataTable.Columns.Add(New DataColumn("Departure", GetType(Date)))
                        theDataTable.Columns.Add(New DataColumn("Status", GetType(String)))
                        theDataTable.Columns.Add(New DataColumn("Value", GetType(String)))

                        Dim myDataRow As DataRow = Nothing

                        Using myCommand As DbCommand = Common.GetNewCommand(ReportTimeout)

                            ' {0} stays in the text and is filled only after every clause is
                            ' appended. Appended text must not contain braces, or String.Format
                            ' would treat them as placeholders.
                            Dim mySQL As String = "SELECT Person.Surname, Person.MiddleName, Person.GivenName, {0} AS PersonName, Visit.Arrival, Visit.Departure, Visit.[Status] "

                            ' This column, the join below and the Value read in the loop all
                            ' depend on the same test, so all three must stay in step.
                            If reportOptionalField IsNot Nothing Then mySQL = mySQL & ", PersonOptionalFields.Value "

                            mySQL = mySQL & "FROM Visit " &
                                            "JOIN PeopleByVisit ON Visit.ID = PeopleByVisit.Visit_ID " &
                                            "JOIN Person on Person.ID = PeopleByVisit.Person_ID "

                            If reportOptionalField IsNot Nothing Then
                                ' LEFT OUTER JOIN keeps people with no value for this field, and
                                ' their Value is DBNull. The field ID sits in the ON clause rather
                                ' than the WHERE, so filtering on it does not drop those people.
                                mySQL = mySQL & "LEFT OUTER JOIN PersonOptionalFields ON Person.ID = PersonOptionalFields.Person_ID AND PersonOptionalFields.OptionalField_ID = @OptionalField_ID "
                                myCommand.Parameters.Add(Common.CreateParameterCheckValue("@OptionalField_ID", DbDataType.UniqueIdentifier, reportOptionalField.ID))
                            End If

                            ' The WHERE is written directly, without the single- or multiple-visit
                            ' subquery, so every qualifying person-visit pair becomes a row.
                            mySQL = mySQL & "WHERE Arrival >= @StartDate AND Departure <= @EndDate "

                            If visitStatus >= 0 Then
                                mySQL = mySQL & "AND Visit.Status = @VisitStatus "
                                myCommand.Parameters.Add(Common.CreateParameterWithValue("@VisitStatus", DbDataType.Int, visitStatus))
                            End If

                            If Not String.IsNullOrWhiteSpace(givenName) Then
                                mySQL = mySQL & "AND Person.GivenName LIKE @GivenName "
                                myCommand.Parameters.Add(Common.CreateParameterWithValue("@GivenName", DbDataType.NVarChar, 52, "%" & givenName & "%"))
                            End If

                            If Not String.IsNullOrWhiteSpace(surname) Then
                                mySQL = mySQL & "AND Person.Surname LIKE @Surname "
                                myCommand.Parameters.Add(Common.CreateParameterWithValue("@Surname", DbDataType.NVarChar, 52, "%" & surname & "%"))
                            End If

                            ' Visit.ID after Arrival keeps the people of one visit together when
                            ' visits share an arrival time; within a visit, people sort by surname
                            ' then given name.
                            mySQL = mySQL & "ORDER BY Visit.Arrival, Visit.ID, Person.Surname, Person.GivenName"

                            myCommand.Parameters.Add(Common.CreateParameterWithValue("@StartDate", DbDataType.DateTime, Utils.ConvertDateToUTCDate(startDate)))
                            myCommand.Parameters.Add(Common.CreateParameterWithValue("@EndDate", DbDataType.DateTime, Utils.ConvertDateToUTCDate(endDate)))

                            ' The person-name expression is inserted here, once the text is
                            ' complete.
                            myCommand.CommandText = String.Format(mySQL, GetPersonName(printMiddleName))
                            myCommand.Connection = myConnection

                            ' A reader loop is used instead of an adapter so each row can be
                            ' converted as it is copied.
                            Using myReader As DbDataReader = myCommand.ExecuteReader()
                                If myReader.HasRows Then
                                    Do While myReader.Read()
                                        myDataRow = theDataTable.NewRow()
                                        myDataRow("Surname") = myReader("Surname")
                                        myDataRow("MiddleName") = myReader("MiddleName")
                                        myDataRow("GivenName") = myReader("GivenName")
                                        myDataRow("PersonName") = myReader("PersonName")
                                        ' Stored times are converted back with
                                        ' ConvertDateFromUTCDate, the counterpart of the
                                        ' conversion applied to the query's date parameters.
                                        ' DirectCast needs an actual Date here, so a DBNull
                                        ' Arrival or Departure throws InvalidCastException.
                                        myDataRow("Arrival") = Utils.ConvertDateFromUTCDate(DirectCast(myReader("Arrival"), Date))
                                        myDataRow("Departure") = Utils.ConvertDateFromUTCDate(DirectCast(myReader("Departure"), Date))
                                        ' The stored integer is cast to the VisitStatus enum and
                                        ' then to its resource text, so the table holds display
                                        ' text rather than the number.
                                        myDataRow("Status") = Utils.GetEnumResource(CType(CInt(myReader("Status")), Valvivio.Enums.VisitStatus))
                                        If Not reportOptionalField Is Nothing Then
                                            myDataRow("Value") = myReader("Value")
                                        End If
                                        theDataTable.Rows.Add(myDataRow)
                                    Loop
                                End If
                            End Using
                        End Using
                End Select
            Else
                ' Returns Nothing, not an empty table, when the connection cannot be opened.
                Return Nothing
            End If
        End Using

        ' Assigning to the function name sets the return value. A reportType with no matching Case
        ' reaches here with a table that has no columns.
        VisitInformation = theDataTable

    End Function

    ''' <summary>
    ''' Returns one row per non-deleted door whose door group belongs to siteID, ordered by group
    ''' name then door name, or Nothing when the connection cannot be opened.
    ''' </summary>
    Friend Shared Function GetEPlexDoors(ByVal siteID As Guid) As DataTable

        ' The columns and primary key are defined before Fill, so Fill maps query columns onto
        ' these by name. With ID as the key, a returned ID already in the table updates that row
        ' instead of adding a second one.
        Dim theEPlexDoors As New DataTable("EPlexLiveDoors")
        theEPlexDoors.Columns.Add("ID", GetType(Guid))
        theEPlexDoors.Columns.Add("Name", GetType(String))
        theEPlexDoors.Columns.Add("LockModel", GetType(Integer))
        theEPlexDoors.Columns.Add("IsWireless", GetType(Boolean))
        theEPlexDoors.Columns.Add("GatewayName", GetType(String))
        theEPlexDoors.Columns.Add("DoorGroupName", GetType(String))
        theEPlexDoors.PrimaryKey = New DataColumn() {theEPlexDoors.Columns(0)}

        ' Gateway is LEFT joined so doors without a gateway still appear with a null GatewayName.
        ' DoorGroup is INNER joined because the site is reached through the group. WITH(NOLOCK)
        ' reads without waiting on locks, so rows in the middle of a change may be seen
        ' uncommitted.
        Dim mySql As String = "SELECT EPlexDoor.ID, EPlexDoor.Name, EPlexDoor.LockModel, EPlexDoor.IsWireless, " &
                              "Gateway.Name AS GatewayName, DoorGroup.Name AS DoorGroupName " &
                              "FROM EPlexDoor WITH(NOLOCK) " &
                              "LEFT JOIN Gateway WITH(NOLOCK) ON Gateway.ID = EPlexDoor.Gateway_ID " &
                              "INNER JOIN DoorGroup WITH(NOLOCK) ON DoorGroup.ID = EPlexDoor.DoorGroup_ID " &
                              "WHERE DoorGroup.Site_ID = @Site_ID AND EPlexDoor.Deleted = 0 " &
                              "ORDER BY DoorGroup.Name, EPlexDoor.Name "

        Using myConnection As DbConnection = Common.GetNewConnection(True)
            If Common.OpenConnection(myConnection) Then

                Using myCommand As DbCommand = Common.GetNewCommand(mySql, myConnection)
                    myCommand.Parameters.Add(Common.CreateParameterWithValue("@Site_ID", DbDataType.UniqueIdentifier, siteID))

                    Using myAdapter As DbDataAdapter = Common.GetNewDataAdapter(myCommand)
                        myAdapter.Fill(theEPlexDoors)
                    End Using
                End Using
            Else
                Return Nothing
            End If
        End Using

        Return theEPlexDoors

    End Function

    ''' <summary>
    ''' Returns a DataSet with two tables. EPlexDoors lists doors at SiteID. EPlexPeople lists rows
    ''' linking people's credentials, through their groups' access levels, to time zones and doors
    ''' at that site. When AllDoors is True, DoorIDs is never read; otherwise both queries are
    ''' limited to the listed doors, and DoorIDs must not be Nothing.
    ''' </summary>
    Friend Shared Function EPlexDoorAccess(ByVal SiteID As Guid, ByVal DoorIDs As List(Of Guid), ByVal AllDoors As Boolean) As DataSet

        Dim TheResultSet As New DataSet

        Using Conn As DbConnection = Common.GetNewConnection(True)

            If Common.OpenConnection(Conn) Then

                ' Lists non-deleted doors in non-deleted groups of the site. The text ends in a
                ' space so the door filter and ORDER BY can be appended directly.
                Using Cmd As DbCommand = Common.GetNewCommand("SELECT EPD.ID AS Door_ID, EPD.Name AS Door_Name FROM DoorGroup DG " &
                                                      " INNER JOIN EPlexDoor EPD ON EPD.DoorGroup_ID = DG.ID" &
                                                      " WHERE DG.Deleted = 0 AND EPD.Deleted = 0 AND DG.Site_ID = @Site_ID ", Conn)
                    Cmd.Parameters.Add(Common.CreateParameterCheckValue("@Site_ID", DbDataType.UniqueIdentifier, SiteID))

                    'Do we need to check the door ID table
                    If AllDoors = False Then
                        ' Builds an OR list with one numbered parameter per door. For two doors
                        ' the text becomes AND (EPD.ID = @Door_ID0 OR EPD.ID = @Door_ID1 ), and
                        ' two parameters are added. The IDs never enter the SQL text.
                        Cmd.CommandText &= "AND ("

                        For i As Integer = 0 To DoorIDs.Count - 1

                            Dim DoorParameter As String = String.Format("@Door_ID{0}", i)

                            If (i = 0) Then Cmd.CommandText &= String.Format("EPD.ID = {0} ", DoorParameter) Else Cmd.CommandText &= String.Format("OR EPD.ID = {0} ", DoorParameter)

                            Cmd.Parameters.Add(Common.CreateParameterCheckValue(DoorParameter, DbDataType.UniqueIdentifier, DoorIDs(i)))
                        Next

                        Cmd.CommandText &= ")"

                    End If

                    Cmd.CommandText &= "ORDER BY EPD.Name "

                    'Run the query
                    Using DA As DbDataAdapter = Common.GetNewDataAdapter(Cmd, ReportTimeout)
                        ' Filling with a table name creates EPlexDoors in the DataSet from the
                        ' query's columns.
                        DA.Fill(TheResultSet, "EPlexDoors")
                    End Using
                End Using

                'Build the main report SQL now
                Using Cmd As DbCommand = Common.GetNewCommand("SELECT CSBS.Site_ID, CONCAT(Person.GivenName, ' ', Person.Surname) AS Person_Name," &
                                                        " Cred.Number, GP.Name AS Group_Name ," &
                                                        " TZ.Name AS TimeZone_Name, TZ.ID AS TimeZone_ID," &
                                                        " EPD.Name AS Door_Name, EPD.ID AS Door_ID" &
                                                        " FROM [Credential] Cred" &
                                                        " INNER JOIN PersonCredentials PC ON PC.Credential_ID = Cred.ID" &
                                                        " INNER JOIN CredentialSettingsBySite CSBS ON CSBS.Credential_ID = Cred.ID" &
                                                        " INNER JOIN [CredentialSiteGroups] csg on csg.Credential_ID = Cred.ID AND csg.Site_ID = csbs.Site_ID" &
                                                        " INNER JOIN Person ON Person.ID = PC.Person_ID" &
                                                        " INNER JOIN EPlexGroupAccessLevel EPGAL ON EPGAL.Group_ID = csg.Group_ID" &
                                                        " INNER JOIN [Group] GP ON GP.ID = csg.Group_ID" &
                                                        " INNER JOIN TimeZone TZ ON TZ.ID = EPGAL.TimeZone_ID" &
                                                        " INNER JOIN EPlexDoor EPD ON EPD.ID = EPGAL.EPlexDoor_ID" &
                                                        " LEFT JOIN [CardFormat] CF ON CF.ID = Cred.CardFormat_ID" &
                                                        " WHERE Person.Deleted = 0 AND Cred.Deleted = 0 AND EPGAL.TimeZone_ID != '846E966E-0000-0000-0000-0000846E966E' AND EPGAL.Site_ID = @Site_ID AND (CF.[Type] = 1 OR Cred.CardFormat_ID IS NULL)", Conn)

                    ' The query above joins each credential to its person, its site settings and
                    ' its groups at the same site, then through each group's access levels to time
                    ' zones and doors. It keeps rows only for non-deleted people and credentials,
                    ' for access levels at SiteID other than the one excluded time zone ID, and
                    ' for credentials whose card format has Type 1 or that have no card format.
                    ' The LEFT JOIN on CardFormat is what lets the IS NULL test match. Person_Name
                    ' joins given name and surname with one space.
                    Cmd.Parameters.Add(Common.CreateParameterCheckValue("@Site_ID", DbDataType.UniqueIdentifier, SiteID))

                    'Do we need to check the door ID table
                    If AllDoors = False Then
                        ' The same door filter is rebuilt on this new command, with the same
                        ' parameter names, because parameters belong to each command.
                        Cmd.CommandText &= "AND ("

                        For i As Integer = 0 To DoorIDs.Count - 1

                            Dim DoorParameter As String = String.Format("@Door_ID{0}", i)

                            If (i = 0) Then Cmd.CommandText &= String.Format("EPD.ID = {0} ", DoorParameter) Else Cmd.CommandText &= String.Format("OR EPD.ID = {0} ", DoorParameter)

                            Cmd.Parameters.Add(Common.CreateParameterCheckValue(DoorParameter, DbDataType.UniqueIdentifier, DoorIDs(i)))

                        Next

                        Cmd.CommandText &= ")"

                    End If

                    ' The leading space separates ORDER BY from the closing parenthesis or the
                    ' last WHERE test. Rows sort by surname then given name, even though
                    ' Person_Name shows the given name first.
                    Cmd.CommandText &= " ORDER BY Person.Surname, Person.GivenName"

                    'Run the query
                    Using DA As DbDataAdapter = Common.GetNewDataAdapter(Cmd, ReportTimeout)
                        ' Adds EPlexPeople as the second table of the same DataSet.
                        DA.Fill(TheResultSet, "EPlexPeople")
                    End Using
                End Using

            Else
                ' When the connection fails, Nothing is returned and no partial DataSet is handed
                ' back.
                Return Nothing
            End If

        End Using

        Return TheResultSet

    End Function

    ''' <summary>
    ''' Lists non-deleted wireless locks that have a gateway and a BatteryStatus of 2 or more. Only
    ''' sites recorded in ValvivioPrincipalWorkingSites for the current principal and session are
    ''' included.
    ''' </summary>
    Friend Shared Function EPlexLowBatteries() As DataSet
        ' Returns Nothing before any connection is opened when the thread principal is not a
        ' ValvivioPrincipal.
        Dim myPrincipal = TryCast(Threading.Thread.CurrentPrincipal, Global.Valvivio.ValvivioPrincipal)
        If myPrincipal Is Nothing Then
            Return Nothing
        End If

        Dim myResultSet As New DataSet

        Using Conn As DbConnection = Common.GetNewConnection(True)
            If Common.OpenConnection(Conn) Then

                ' DeviceStatus is INNER joined, so a lock with no status row is left out. Site and
                ' door group IDs are returned alongside their names so callers can group locks by
                ' site and group.
                Using Cmd As DbCommand = Common.GetNewCommand("SELECT EPlexDoor.Name, EPlexDoor.LockModel, DeviceStatus.BatteryStatus, DeviceStatus.BatteryVoltage, " &
                                                        "DoorGroup.ID AS DG_ID, DoorGroup.Name AS DGName, EPlexDoor.BatteriesLastChanged, Site.ID AS Site_ID, Site.Name AS SiteName " &
                                                        "FROM EPlexDoor WITH(NOLOCK) " &
                                                        "INNER JOIN DeviceStatus WITH(NOLOCK) ON DeviceStatus.Device_ID = EPlexDoor.ID " &
                                                        "INNER JOIN DoorGroup WITH(NOLOCK) ON DoorGroup.ID = EPlexDoor.DoorGroup_ID " &
                                                        "INNER JOIN Site WITH(NOLOCK) ON Site.ID = DoorGroup.Site_ID " &
                                                        "INNER JOIN ValvivioPrincipalWorkingSites WITH(NOLOCK) ON ValvivioPrincipalWorkingSites.Site_ID = DoorGroup.Site_ID " &
                                                        "WHERE EPlexDoor.Deleted = 0 " &
                                                        "And EPlexDoor.IsWireless = 1 " &
                                                        "And DeviceStatus.BatteryStatus >= 2 " &
                                                        "And Gateway_ID IS NOT NULL " &
                                                        "AND ValvivioPrincipalWorkingSites.ValvivioPrincipal_ID = @Principal_ID " &
                                                        "AND ValvivioPrincipalWorkingSites.Session_ID = @Session_ID", Conn)

                    ' Both the principal ID and the session ID must match, so sites recorded under
                    ' another session of the same principal are not included.
                    Cmd.Parameters.Add(Common.CreateParameterWithValue("@Principal_ID", DbDataType.UniqueIdentifier, 16, myPrincipal.ID))
                    Cmd.Parameters.Add(Common.CreateParameterWithValue("@Session_ID", DbDataType.UniqueIdentifier, 16, myPrincipal.SessionID))

                    Using myAdapter As DbDataAdapter = Common.GetNewDataAdapter(Cmd, ReportTimeout)
                        ' The result table is named LockInfo.
                        myAdapter.Fill(myResultSet, "LockInfo")
                    End Using
                End Using
            Else
                ' Returns Nothing when the connection fails, the same result as when no principal
                ' is set.
                Return Nothing
            End If
        End Using

        Return myResultSet
    End Function

End Class
End Namespace
