' Gathers schedule and access data for reports from the Schedule, TimeZone, Credential, Reader and
' related tables. A look-back routine decides whether a schedule is on or off as a given day
' begins. It first walks back over consecutive holiday days and, if that gives no answer, over the
' weekday times. A segmenting routine takes a starting ScheduleStatus of that kind and splits one
' holiday's start and stop times into consecutive on/off segments whose text and status lists stay
' index-aligned. The two schedule routines use a connection the caller has already opened, while
' the person routine opens its own connection and returns its results as one DataSet.
Imports Valvivio.Enums
Imports Valvivio.Tools
Imports System.Data.Common

Namespace DAL

Partial Class CreateReport

    ''' <summary>
    ''' Returns the schedule's state carried into holidayDate: IsOn, IsOff, or Unknown when neither
    ''' the holiday walk nor the weekday scan finds usable times. The Schedule rows are selected by
    ''' scheduleID. The connection must already be open.
    ''' </summary>
    Friend Shared Function GetPreviousScheduleStatus(ByVal conn As DbConnection, ByVal siteID As Guid, ByVal scheduleID As Guid, ByVal holidaysTable As DataTable, ByVal holidayDate As Date) As ScheduleStatus
        Dim previousDayCheck As Boolean = False
        Dim open_time, start_time, finish_time As TimeSpan
        Dim holidayTypeNumber As Integer

        Dim firstOpenTime, firstCloseTime As New TimeSpan

        ' The look-back starts on the day before holidayDate and steps back one day per loop pass
        ' while those days remain holidays.
        Dim currentHolidayDate As Date = holidayDate.AddDays(-1)
        Dim previousDayScheduleStatus As ScheduleStatus = ScheduleStatus.Unknown

        ' TimeZone_ID is matched against scheduleID through the @TimeZoneID parameter, and rows
        ' marked deleted are ignored.
        Dim sqlGetSchedules As String = "SELECT * FROM Schedule WHERE TimeZone_ID = @TimeZoneID AND Schedule.Deleted = 0"

        'GET HOLIDAY TYPE ON DEFAULT HOLIDAY (NOT SITE HOLIDAY)
        Do While previousDayCheck = False
            ' The date must equal the row's HolidayDate exactly, time part included, and rows with
            ' a null date are skipped. The query is deferred, so the For Each and the Count each
            ' run it again.
            Dim holidayRows = From r In holidaysTable.Rows Where Not IsDBNull(r("HolidayDate")) AndAlso CDate(r("HolidayDate")) = currentHolidayDate

            ' When several holiday rows share the date, the type of the last one enumerated is
            ' used.
            For Each row In holidayRows
                holidayTypeNumber = CInt(row("HolidayType"))
            Next

            ' A non-holiday day ends the walk. Continue Do re-tests the loop condition, which is
            ' now True, so the loop exits without stepping further back and the status stays
            ' Unknown unless an earlier pass set it.
            If holidayRows.Count = 0 Then
                previousDayCheck = True
                Continue Do
            End If
            Using cmdTimeZones As DbCommand = GetNewCommand(sqlGetSchedules, conn, ReportTimeout)

                cmdTimeZones.Parameters.Add(CreateParameterWithValue("@TimeZoneID", DbDataType.UniqueIdentifier, 16, scheduleID))

                Using readerTimeZon As DbDataReader = cmdTimeZones.ExecuteReader()
                    While readerTimeZon.Read()

                        'CLEAR VARIABLES
                        start_time = New TimeSpan()
                        finish_time = New TimeSpan()

                        ' Types 1, 2 and 3 select the Holiday1, Holiday2 and Holiday3 column
                        ' pairs. Any other number leaves both times at zero, which ends as Unknown
                        ' and moves the walk one more day back.
                        Select Case holidayTypeNumber
                            Case 1
                                ' The column value is read late-bound for its hour and minute, so
                                ' seconds are dropped. A null column leaves the time at zero, so a
                                ' stored midnight cannot be told apart from no value.
                                If readerTimeZon("Holiday1Start") IsNot Nothing AndAlso readerTimeZon("Holiday1Start") IsNot DBNull.Value Then start_time = New TimeSpan(CInt(readerTimeZon("Holiday1Start").hour), CInt(readerTimeZon("Holiday1Start").minute), 0)
                                If readerTimeZon("Holiday1Stop") IsNot Nothing AndAlso readerTimeZon("Holiday1Stop") IsNot DBNull.Value Then finish_time = New TimeSpan(CInt(readerTimeZon("Holiday1Stop").hour), CInt(readerTimeZon("Holiday1Stop").minute), 0)
                            Case 2
                                If readerTimeZon("Holiday2Start") IsNot Nothing AndAlso readerTimeZon("Holiday2Start") IsNot DBNull.Value Then start_time = New TimeSpan(CInt(readerTimeZon("Holiday2Start").hour), CInt(readerTimeZon("Holiday2Start").minute), 0)
                                If readerTimeZon("Holiday2Stop") IsNot Nothing AndAlso readerTimeZon("Holiday2Stop") IsNot DBNull.Value Then finish_time = New TimeSpan(CInt(readerTimeZon("Holiday2Stop").hour), CInt(readerTimeZon("Holiday2Stop").minute), 0)
                            Case 3
                                If readerTimeZon("Holiday3Start") IsNot Nothing AndAlso readerTimeZon("Holiday3Start") IsNot DBNull.Value Then start_time = New TimeSpan(CInt(readerTimeZon("Holiday3Start").hour), CInt(readerTimeZon("Holiday3Start").minute), 0)
                                If readerTimeZon("Holiday3Stop") IsNot Nothing AndAlso readerTimeZon("Holiday3Stop") IsNot DBNull.Value Then finish_time = New TimeSpan(CInt(readerTimeZon("Holiday3Stop").hour), CInt(readerTimeZon("Holiday3Stop").minute), 0)
                        End Select

                        'CHECK IF ANY EMPTY VALUES AND POSSIBLY OVERVALIDATE
                        If start_time.Ticks = 0 AndAlso finish_time.Ticks = 0 Then
                            ' With no start and no stop time, open_time stays zero and the day
                            ' gives no decision.
                            open_time = New TimeSpan(0, 0, 0)
                        ElseIf start_time.Ticks = 0 AndAlso finish_time.Ticks <> 0 Then
                            ' A stop time alone counts as positive, so the day ends Off.
                            open_time = finish_time
                        ElseIf finish_time.Ticks = 0 AndAlso start_time.Ticks <> 0 Then
                            ' A start time alone becomes negative, so the day ends On.
                            open_time = New TimeSpan(0, 0, 0) - start_time
                        Else
                            ' With both times set, the sign shows which one is later in the day.
                            ' For example, start 22:00 and stop 06:00 give -16h, so the schedule
                            ' is On at midnight. Start 08:00 and stop 17:00 give +9h, so it is
                            ' Off.
                            open_time = finish_time - start_time
                        End If

                        ' Zero means either no times at all or equal start and stop times. Only
                        ' the equal, nonzero case is decided, and it counts as Off.
                        If open_time.Ticks = 0 Then
                            If start_time = finish_time AndAlso start_time.Ticks <> 0 AndAlso finish_time.Ticks <> 0 Then
                                'checking previous day schedule
                                previousDayScheduleStatus = ScheduleStatus.IsOff
                                firstOpenTime = New TimeSpan(0, 0, 0)
                                If firstCloseTime <= finish_time Then firstCloseTime = finish_time
                                ' Setting this flag ends the holiday walk once the current reader
                                ' loop and the day step have finished.
                                previousDayCheck = True
                            Else
                                ' Unknown leaves the flag False, so the walk moves to the
                                ' preceding day if that day is still a holiday.
                                previousDayScheduleStatus = ScheduleStatus.Unknown
                            End If
                        Else
                            If open_time.Ticks < 0 Then
                                ' Because the start comes after the stop, the schedule is switched
                                ' on when the day ends.
                                previousDayScheduleStatus = ScheduleStatus.IsOn
                                If firstOpenTime >= start_time Then firstOpenTime = start_time
                                firstCloseTime = New TimeSpan(0, 0, 0)
                            Else
                                ' Because the stop comes at or after the start, the schedule is
                                ' off when the day ends.
                                previousDayScheduleStatus = ScheduleStatus.IsOff
                                firstOpenTime = New TimeSpan(0, 0, 0)
                                If firstCloseTime <= finish_time Then firstCloseTime = finish_time
                            End If

                            ' Any nonzero open_time ends the walk. If there are more Schedule
                            ' rows, they are still read and can overwrite the status.
                            previousDayCheck = True
                        End If
                    End While

                End Using
            End Using

            ' The step back also runs after a decision, but the loop condition then stops further
            ' passes.
            currentHolidayDate = currentHolidayDate.AddDays(-1)

        Loop

        ' A holiday-based decision wins. Otherwise the weekday columns of the same schedule are
        ' consulted.
        If previousDayScheduleStatus <> ScheduleStatus.Unknown Then
            Return previousDayScheduleStatus
        End If

        'CHECK DEFAULT SCHEDULE FOR PREVIOUS DAY (under Site)
        Using cmdTimeZones As DbCommand = GetNewCommand(sqlGetSchedules, conn, ReportTimeout)

            ' This is the same Schedule query as the holiday walk and it is bound to the same
            ' scheduleID.
            cmdTimeZones.Parameters.Add(CreateParameterWithValue("@TimeZoneID", DbDataType.UniqueIdentifier, 16, scheduleID))

            Using readerTimeZon As DbDataReader = cmdTimeZones.ExecuteReader()
                While readerTimeZon.Read()
                    ' h = 0 examines the weekday before holidayDate, and each higher h examines
                    ' one day earlier, so up to seven weekdays are tried.
                    For h As Integer = 0 To 6
                        'CLEAR VARIABLES
                        start_time = New TimeSpan
                        finish_time = New TimeSpan

                        Dim intHolidayCheck As Integer
                        ' This computes (DayOfWeek - 1 - h) modulo 7. For a Wednesday (3): h=0
                        ' gives 2 (Tuesday), h=2 gives 0 (Sunday), and h=3 gives 7+2-3 = 6
                        ' (Saturday). For a Sunday (0), h=0 gives 6 (Saturday).
                        If (CInt(holidayDate.DayOfWeek) - 1) >= h Then
                            intHolidayCheck = CInt(holidayDate.DayOfWeek) - 1 - h
                        Else
                            intHolidayCheck = 7 + (CInt(holidayDate.DayOfWeek) - 1) - h
                        End If

                        ' The case numbers follow the DayOfWeek numbering, with Sunday as 0 and
                        ' Saturday as 6.
                        Select Case intHolidayCheck
                            Case 0  'SUNDAY
                                If readerTimeZon("SundayStart") IsNot Nothing AndAlso readerTimeZon("SundayStart") IsNot DBNull.Value Then start_time = New TimeSpan(CInt(readerTimeZon("SundayStart").hour), CInt(readerTimeZon("SundayStart").minute), 0)
                                If readerTimeZon("SundayStop") IsNot Nothing AndAlso readerTimeZon("SundayStop") IsNot DBNull.Value Then finish_time = New TimeSpan(CInt(readerTimeZon("SundayStop").hour), CInt(readerTimeZon("SundayStop").minute), 0)
                            Case 1  'MONDAY
                                If readerTimeZon("MondayStart") IsNot Nothing AndAlso readerTimeZon("MondayStart") IsNot DBNull.Value Then start_time = New TimeSpan(CInt(readerTimeZon("MondayStart").hour), CInt(readerTimeZon("MondayStart").minute), 0)
                                If readerTimeZon("MondayStop") IsNot Nothing AndAlso readerTimeZon("MondayStop") IsNot DBNull.Value Then finish_time = New TimeSpan(CInt(readerTimeZon("MondayStop").hour), CInt(readerTimeZon("MondayStop").minute), 0)
                            Case 2  'TUESDAY
                                If readerTimeZon("TuesdayStart") IsNot Nothing AndAlso readerTimeZon("TuesdayStart") IsNot DBNull.Value Then start_time = New TimeSpan(CInt(readerTimeZon("TuesdayStart").hour), CInt(readerTimeZon("TuesdayStart").minute), 0)
                                If readerTimeZon("TuesdayStop") IsNot Nothing AndAlso readerTimeZon("TuesdayStop") IsNot DBNull.Value Then finish_time = New TimeSpan(CInt(readerTimeZon("TuesdayStop").hour), CInt(readerTimeZon("TuesdayStop").minute), 0)
                            Case 3  'WEDNESDAY
                                If readerTimeZon("WednesdayStart") IsNot Nothing AndAlso readerTimeZon("WednesdayStart") IsNot DBNull.Value Then start_time = New TimeSpan(CInt(readerTimeZon("WednesdayStart").hour), CInt(readerTimeZon("WednesdayStart").minute), 0)
                                If readerTimeZon("WednesdayStop") IsNot Nothing AndAlso readerTimeZon("WednesdayStop") IsNot DBNull.Value Then finish_time = New TimeSpan(CInt(readerTimeZon("WednesdayStop").hour), CInt(readerTimeZon("WednesdayStop").minute), 0)
                            Case 4  'THURSDAY
                                If readerTimeZon("ThursdayStart") IsNot Nothing AndAlso readerTimeZon("ThursdayStart") IsNot DBNull.Value Then start_time = New TimeSpan(CInt(readerTimeZon("ThursdayStart").hour), CInt(readerTimeZon("ThursdayStart").minute), 0)
                                If readerTimeZon("ThursdayStop") IsNot Nothing AndAlso readerTimeZon("ThursdayStop") IsNot DBNull.Value Then finish_time = New TimeSpan(CInt(readerTimeZon("ThursdayStop").hour), CInt(readerTimeZon("ThursdayStop").minute), 0)
                            Case 5  'FRIDAY
                                If readerTimeZon("FridayStart") IsNot Nothing AndAlso readerTimeZon("FridayStart") IsNot DBNull.Value Then start_time = New TimeSpan(CInt(readerTimeZon("FridayStart").hour), CInt(readerTimeZon("FridayStart").minute), 0)
                                If readerTimeZon("FridayStop") IsNot Nothing AndAlso readerTimeZon("FridayStop") IsNot DBNull.Value Then finish_time = New TimeSpan(CInt(readerTimeZon("FridayStop").hour), CInt(readerTimeZon("FridayStop").minute), 0)
                            Case 6  'SATURDAY
                                If readerTimeZon("SaturdayStart") IsNot Nothing AndAlso readerTimeZon("SaturdayStart") IsNot DBNull.Value Then start_time = New TimeSpan(CInt(readerTimeZon("SaturdayStart").hour), CInt(readerTimeZon("SaturdayStart").minute), 0)
                                If readerTimeZon("SaturdayStop") IsNot Nothing AndAlso readerTimeZon("SaturdayStop") IsNot DBNull.Value Then finish_time = New TimeSpan(CInt(readerTimeZon("SaturdayStop").hour), CInt(readerTimeZon("SaturdayStop").minute), 0)
                        End Select

                        'CHECK IF ANY EMPTY VALUES AND POSSIBLY OVERVALIDATE
                        If start_time.Ticks = 0 AndAlso finish_time.Ticks = 0 Then
                            open_time = New TimeSpan(0, 0, 0)
                        ElseIf start_time.Ticks = 0 AndAlso finish_time.Ticks <> 0 Then
                            open_time = finish_time
                        ElseIf finish_time.Ticks = 0 AndAlso start_time.Ticks <> 0 Then
                            open_time = New TimeSpan(0, 0, 0) - start_time
                        Else
                            open_time = finish_time - start_time
                        End If

                        ' The same rules as the holiday walk apply: equal nonzero times mean Off,
                        ' a negative span means On, a positive span means Off, and no times mean
                        ' Unknown.
                        If open_time.Ticks = 0 Then
                            If start_time = finish_time AndAlso start_time.Ticks <> 0 AndAlso finish_time.Ticks <> 0 Then
                                'checking previous day schedule
                                previousDayScheduleStatus = ScheduleStatus.IsOff
                                firstOpenTime = New TimeSpan(0, 0, 0)
                                If firstCloseTime <= finish_time Then firstCloseTime = finish_time
                                ' Exit For ends the weekday scan for this row only. The While loop
                                ' still reads any further Schedule rows, which can replace the
                                ' result.
                                Exit For
                            Else
                                ' Unknown sends the scan to the next earlier weekday.
                                previousDayScheduleStatus = ScheduleStatus.Unknown
                            End If
                        Else
                            If open_time.Ticks < 0 Then
                                previousDayScheduleStatus = ScheduleStatus.IsOn
                                If firstOpenTime >= start_time Then firstOpenTime = start_time
                                firstCloseTime = New TimeSpan(0, 0, 0)
                            Else
                                previousDayScheduleStatus = ScheduleStatus.IsOff
                                firstOpenTime = New TimeSpan(0, 0, 0)
                                If firstCloseTime <= finish_time Then firstCloseTime = finish_time
                            End If

                            Exit For
                        End If
                    Next
                End While

            End Using
        End Using

        ' The result stays Unknown when no Schedule row exists or when all seven weekdays lack
        ' start and stop times.
        Return previousDayScheduleStatus
    End Function

    ''' <summary>
    ''' Splits one day of a holiday schedule into consecutive time segments. It starts from
    ''' previousStatus, the state at midnight. Each entry in scheduleTimes has the form "from  to
    ''' label", and the matching entry in status holds the state of that segment.
    ''' </summary>
    Private Shared Sub GetSchedules(ByVal conn As DbConnection, ByVal scheduleID As Guid, ByVal holidayType As Integer, ByVal previousStatus As ScheduleStatus, ByRef scheduleTimes As List(Of String), ByRef status As List(Of ScheduleStatus))

        Dim timefieldStart As String = String.Empty     'Holiday1Start, Holiday2Start or Holiday3Start
        Dim timefieldEnd As String = String.Empty       'Holiday1Stop, Holiday2Stop or Holiday3Stop
        ' dayStart holds the start of the segment currently open. It begins at midnight and moves
        ' to each boundary that switches the state.
        Dim dayStart As String = "00:00"

        ' Both ByRef arguments are replaced with new lists, so the caller always gets lists back,
        ' even when a return happens early.
        scheduleTimes = New List(Of String)
        status = New List(Of ScheduleStatus)

        'SET HOLIDAY TYPE
        Select Case holidayType
            ' Here types 0, 1 and 2 select the Holiday1, Holiday2 and Holiday3 column pairs.
            Case 0
                timefieldStart = "Holiday1Start"
                timefieldEnd = "Holiday1Stop"
            Case 1
                timefieldStart = "Holiday2Start"
                timefieldEnd = "Holiday2Stop"
            Case 2
                timefieldStart = "Holiday3Start"
                timefieldEnd = "Holiday3Stop"
        End Select

        ' Each result row is one boundary, either a start or a stop, and its time is text cut to
        ' HH:mm by style 108 and varchar(5). The text is zero-padded, so ordering it sorts the
        ' times chronologically. UNION removes duplicate rows.
        Using cmd As DbCommand = GetNewCommand(String.Format("SELECT TimeZone_ID, CONVERT(varchar(5), {0}, 108) AS TZTime, 'Start' AS TZStatus FROM Schedule WHERE TimeZone_ID = @TimeZoneID UNION " &
                                                             "SELECT TimeZone_ID, CONVERT(varchar(5), {1}, 108) AS TZTime, 'Stop' AS TZStatus FROM Schedule WHERE TimeZone_ID = @TimeZoneID ORDER BY TZTime", timefieldStart, timefieldEnd), conn, ReportTimeout)

            cmd.Parameters.Add(CreateParameterWithValue("@TimeZoneID", DbDataType.UniqueIdentifier, 16, scheduleID))
            Using reader As DbDataReader = cmd.ExecuteReader()
                If reader.HasRows Then
                    While reader.Read
                        If reader("TZTime") IsNot Nothing Then
                            ' A boundary at the current segment start is skipped, so no
                            ' zero-length segment is written.
                            If reader("TZTime") <> dayStart Then
                                ' This is a two-state machine. While On, only a Stop boundary
                                ' closes the segment. While Off, only a Start boundary closes it.
                                ' Boundaries that do not change the state are ignored.
                                Select Case previousStatus
                                    Case ScheduleStatus.IsOn
                                        If reader("TZStatus") = "Stop" Then
                                            ' The label comes from the resource key "On1". The
                                            ' closed segment keeps the state it had, and the state
                                            ' then flips.
                                            scheduleTimes.Add(dayStart & "  " & reader("TZTime") & " " & Utils.GetResource("On1"))
                                            dayStart = CStr(reader("TZTime"))
                                            status.Add(previousStatus)
                                            previousStatus = ScheduleStatus.IsOff
                                        End If
                                    Case ScheduleStatus.IsOff
                                        If reader("TZStatus") = "Start" Then
                                            scheduleTimes.Add(dayStart & "  " & reader("TZTime") & " " & Utils.GetResource("Off"))
                                            dayStart = CStr(reader("TZTime"))
                                            status.Add(previousStatus)
                                            previousStatus = ScheduleStatus.IsOn
                                        End If
                                    ' An Unknown starting state returns immediately with both
                                    ' lists empty and without the closing segment.
                                    Case Else
                                        Return
                                End Select
                            End If
                        End If
                    End While
                End If
            End Using
        End Using

        'CHECKING EMPTY TIME ON STARTING TIME ON DAY
        Select Case previousStatus
            ' This closes the last segment at midnight, which is written as "00:00". For example,
            ' with a start of IsOff and times of Start 08:00 and Stop 17:00, the segments are
            ' "00:00  08:00" Off, "08:00  17:00" On and "17:00  00:00" Off.
            Case ScheduleStatus.IsOn
                scheduleTimes.Add(dayStart & "  00:00" & " " & Utils.GetResource("On1"))
                status.Add(ScheduleStatus.IsOn)
            Case ScheduleStatus.IsOff
                scheduleTimes.Add(dayStart & "  00:00" & " " & Utils.GetResource("Off"))
                status.Add(ScheduleStatus.IsOff)
        End Select

    End Sub

    ''' <summary>
    ''' Fills the tables "Sites", "Credentials" and "CYVORIALs", and "Schedules" only when
    ''' includeSheduleDetails is set.
    ''' </summary>
    Friend Shared Function PersonReaderAccess(ByVal personID As Guid, ByVal siteIDs As List(Of Guid), ByVal includeSheduleDetails As Boolean, ByVal printMiddleName As Boolean) As DataSet

        ' One parameter name is built per site, in list order. For example, three sites give @ID0,
        ' @ID1 and @ID2, which are joined into the IN list used by every query.
        Dim siteIDsVal() As String = siteIDs.Select(Function(s As Guid, i As Integer) "@ID" & i.ToString).ToArray
        Dim siteConditionVal As String = String.Join(",", siteIDsVal)

        Dim sqlGetSites As String = "SELECT Name AS SiteName, ID AS SiteID FROM Site WHERE ID IN ({0}) ORDER BY Name"
        ' A credential linked to the person appears once for each requested site that has settings
        ' for it. Credentials marked deleted are left out.
        Dim sqlGetCreds As String = "SELECT [Credential].ID AS CredentialID, [Credential].Number, [Credential].IsActive, css.Site_ID AS SiteID FROM PersonCredentials INNER JOIN [Credential] ON [Credential].ID = PersonCredentials.Credential_ID INNER JOIN CredentialSettingsBySite css ON css.Credential_ID = PersonCredentials.Credential_ID WHERE PersonCredentials.Person_ID = @Person_ID AND css.Site_ID IN ({0}) AND [Credential].Deleted = 0"
        ' Only active groups are included. ReaderName joins the reader number, padded to at least
        ' two digits by '#00', two spaces and the door name. Rows are ordered by panel, reader
        ' number and group name.
        Dim sqlGetCYVORIALs As String = "SELECT csg.Group_ID, csg.Site_ID AS SiteID, csg.Credential_ID AS CredentialID, dgal.TimeZone_ID AS TimeZoneID, Reader.Direction, Reader.ID AS ReaderID, [Group].Name AS GroupName, TimeZone.Name AS TimeZoneName, Format(Reader.Number,'#00')+'  '+(SELECT Door.Name FROM Door INNER JOIN DoorReaders ON DoorReaders.Door_ID = Door.ID INNER JOIN Reader ON Reader.ID = DoorReaders.Reader_ID WHERE Reader.ID = dgal.Reader_ID) AS ReaderName FROM CredentialSiteGroups csg INNER JOIN DoorGroupAccessLevel dgal ON dgal.Site_ID = csg.Site_ID AND dgal.Group_ID = csg.Group_ID INNER JOIN Reader ON Reader.ID = dgal.Reader_ID INNER JOIN [Group] ON [Group].ID = dgal.Group_ID INNER JOIN TimeZone ON TimeZone.ID = dgal.TimeZone_ID INNER JOIN PersonCredentials ON PersonCredentials.Credential_ID = csg.Credential_ID WHERE csg.Site_ID IN ({0}) AND [Group].Active = 1 AND PersonCredentials.Person_ID = @Person_ID ORDER BY Reader.Panel_ID, Reader.Number, [Group].Name"
        ' The schedule rows come from time zones assigned to any requested site, with every
        ' Schedule column alongside the zone name and ID.
        Dim sqlGetSchedules As String = "SELECT [TimeZone].Name, [TimeZone].ID AS TimeZoneID, Schedule.* FROM [TimeZone] INNER JOIN Schedule ON [TimeZone].ID = Schedule.TimeZone_ID INNER JOIN SiteTimeZones ON SiteTimeZones.TimeZone_ID = [TimeZone].ID WHERE SiteTimeZones.Site_ID IN ({0})"

        Dim retDS As New DataSet

        Using conn As DbConnection = GetNewConnection(True)
            If Not OpenConnection(conn) Then
                ' When the connection cannot be opened, the method returns Nothing rather than an
                ' empty DataSet, so callers must check for it.
                Return Nothing
            End If

            Using cmd As DbCommand = GetNewCommand(String.Format(sqlGetSites, siteConditionVal), conn) 'Creates new Sites DataTable
                ' Each command needs its own parameter objects. The i-th name is bound to the i-th
                ' site ID, which matches the IN list built above.
                For i As Integer = 0 To siteIDsVal.Length - 1
                    cmd.Parameters.Add(CreateParameterCheckValue(siteIDsVal(i), DbDataType.UniqueIdentifier, siteIDs(i)))
                Next

                Using adapter As DbDataAdapter = GetNewDataAdapter(cmd, ReportTimeout)
                    ' Fill creates the named table inside retDS and fills it. The column aliases
                    ' give several tables the shared names SiteID and CredentialID.
                    adapter.Fill(retDS, "Sites")
                End Using
            End Using

            Using cmd As DbCommand = GetNewCommand(String.Format(sqlGetCreds, siteConditionVal), conn) 'Creates new Credential DataTable
                For i As Integer = 0 To siteIDsVal.Length - 1
                    cmd.Parameters.Add(CreateParameterCheckValue(siteIDsVal(i), DbDataType.UniqueIdentifier, siteIDs(i)))
                Next

                ' The person filter is added after the site parameters. The SQL refers to every
                ' parameter by name.
                cmd.Parameters.Add(CreateParameterWithValue("@Person_ID", DbDataType.UniqueIdentifier, personID))

                Using adapter As DbDataAdapter = GetNewDataAdapter(cmd, ReportTimeout)
                    adapter.Fill(retDS, "Credentials")
                End Using
            End Using

            Using cmd As DbCommand = GetNewCommand(String.Format(sqlGetCYVORIALs, siteConditionVal), conn) 'Creates new DGAL DataTable
                For i As Integer = 0 To siteIDsVal.Length - 1
                    cmd.Parameters.Add(CreateParameterCheckValue(siteIDsVal(i), DbDataType.UniqueIdentifier, siteIDs(i)))
                Next

                cmd.Parameters.Add(CreateParameterWithValue("@Person_ID", DbDataType.UniqueIdentifier, personID))

                Using adapter As DbDataAdapter = GetNewDataAdapter(cmd, ReportTimeout)
                    adapter.Fill(retDS, "CYVORIALs")
                End Using
            End Using

            ' The Schedules table is only queried and added when includeSheduleDetails is True, so
            ' callers must not expect it otherwise.
            If includeSheduleDetails Then
                Using cmd As DbCommand = GetNewCommand(String.Format(sqlGetSchedules, siteConditionVal), conn) 'Creates Schedules DataTable
                    For i As Integer = 0 To siteIDsVal.Length - 1
                        cmd.Parameters.Add(CreateParameterCheckValue(siteIDsVal(i), DbDataType.UniqueIdentifier, siteIDs(i)))
                    Next

                    Using adapter As DbDataAdapter = GetNewDataAdapter(cmd, ReportTimeout)
                        adapter.Fill(retDS, "Schedules")
                    End Using
                End Using
            End If

        End Using

        ' The connection is closed by the Using block before the filled DataSet is returned.
        Return retDS

    End Function

End Class

End Namespace
