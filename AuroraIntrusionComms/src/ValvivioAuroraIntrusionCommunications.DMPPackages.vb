' Works through the queue of pending server packages for one alarm panel. It reads up to five
' packages and turns each action code into a text command sent over Socket. It reads the panel's
' reply through DMPGetResponse and writes what the reply confirms into DeviceStatus. Every command
' starts with "@", the account number padded to five characters and an action letter, and most
' replies are judged by their characters 9 and 10. Each package ends at status 10 when confirmed,
' or at status 20 with a system log entry when the send, the reply or the action code fails. The
' panel comes from ICUL(0), and the select runs on the class-level command and adapter.
Imports Valvivio.DAL.Common
Imports Valvivio.Enums.DbDataType
Imports Chilkat

Partial Friend Class ValvivioAuroraIntrusionCommunications
    Inherits System.ServiceProcess.ServiceBase

#Region "Declarations"



#End Region
    ''' <summary>
    ''' Handles one batch per call, and packages beyond the first five stay at status 1 for a later
    ''' call. Each row goes through send, reply and database update before the next row is sent, so
    ''' the reply read for a package follows that package's own command.
    ''' </summary>
    Public Sub ProcessPackageDMP()
        ' Picks only packages still at status 1 for this panel, and only when the site's polling
        ' is not suspended and the panel's DeviceStatus.Status is 0. Rows come in Priority order,
        ' with ties taken oldest DateCreated first. READPAST skips rows that other sessions hold
        ' locked instead of waiting for them.
        Dim sql As String = "SELECT Top 5 ServerPackage.*, Panel.AccountNumber " &
                            "FROM ServerPackage WITH (READPAST) " &
                            "INNER JOIN Panel WITH (READPAST) ON Panel.ID = ServerPackage.Panel_ID " &
                            "INNER JOIN DeviceStatus WITH (READPAST) ON  DeviceStatus.Device_ID = Panel.ID " &
                            "INNER JOIN Site WITH (READPAST) ON Site.ID = Panel.Site_ID " &
                            "WHERE Site.PollingSuspended = 0 AND ServerPackage.Status = 1 " &
                            "AND ServerPackage.Panel_ID = @Panel_ID " &
                            "AND DeviceStatus.Status = 0 " &
                            "ORDER BY ServerPackage.[Priority], ServerPackage.DateCreated "

        ' Builds the select on the class-level command field with a new connection and gives it to
        ' the class-level adapter.
        command = GetNewCommand(sql, GetNewConnection)
        ' The panel ID comes from ICUL(0), and the same ICUL(0).ID is used for the DeviceStatus
        ' updates below; only the Set Time lookup uses the Panel_ID read from each row.
        command.Parameters.Add(CreateParameterWithValue("@Panel_ID", UniqueIdentifier, 16, ICUL(0).ID))
        adapter.SelectCommand = command
        Dim PackageData As New DataSet
        ' Fill loads the rows into a new DataSet, so the loop works on a snapshot that the later
        ' status updates do not change.
        adapter.Fill(PackageData)
        ' Only the first table is read, and an empty result leaves every package untouched.
        For Each Row As DataRow In PackageData.Tables(0).Rows
            ' PackageState starts False and becomes True only through a confirmed reply or an
            ' action that needs no panel exchange, so any path that falls through marks the
            ' package failed.
            Dim PackageState As Boolean = False
            Dim PackageStatus As String = Nothing
            Dim ID As Guid = CType(Row("ID"), Guid)
            Dim RequestedAction As Long = CLng(Row("RequestedAction"))
            Dim Site_ID As Guid = CType(Row("Site_ID"), Guid)
            Dim Panel_ID As Guid = Guid.Empty
            ' A null Panel_ID becomes Guid.Empty, and the Set Time lookup would then find no Panel
            ' row.
            If Not IsDBNull(Row("Panel_ID")) Then Panel_ID = CType(Row("Panel_ID"), Guid)
            Dim Package As String
            If Not IsDBNull(Row("Package")) Then Package = CStr(Row("Package"))
            ' A null account number keeps the default "00000". Otherwise the number is left-padded
            ' with spaces, not zeros, to five characters, so account 123 is sent as "  123".
            Dim AccountNumber As String = "00000"
            If Not IsDBNull(Row("AccountNumber")) Then AccountNumber = Row("AccountNumber").ToString.PadLeft(5, " ")
            ' A null MemoryLocation becomes 0, which the arm cases treat as the whole panel. Area
            ' commands pad this number to two digits and zone commands to three, so 7 becomes "07"
            ' or "007".
            Dim MemoryLocation As Long = If(IsDBNull(Row("MemoryLocation")), Nothing, Row("MemoryLocation"))        'MemoryLocation contains block number 
            Dim MemoryBank As Long = If(IsDBNull(Row("MemoryBank")), 0, Row("MemoryBank"))        'MemoryBank contains position in block
            ' DSCResponse is class-level state and is cleared before every package.
            DSCResponse = ""

            ' Each action code maps to one command. A code with no Case here, such as 410 or 413,
            ' sends nothing and the package is marked failed below.
            Select Case RequestedAction
                Case 401                    'Arm Area (Level 2 Command)
                    Dim SendCommand As String
                    ' For account "12345" and area 3 this sends "@12345!C03,YY" and a carriage
                    ' return. The reply must carry "+C" at characters 9 and 10 before anything is
                    ' written to the database.
                    SendCommand = String.Format("@{0}!C{1},YY{2}", AccountNumber, MemoryLocation.ToString.PadLeft(2, "0"), vbCr)
                    ' A False return from SendString skips the wait for a reply, and the package
                    ' fails.
                    PackageState = Socket.SendString(SendCommand)
                    Dim Response As String
                    If PackageState Then
                        ' Resetting PackageState here means that a command which was sent but got
                        ' no reply, or the wrong reply, still counts as a failure.
                        PackageState = False
                        Response = DMPGetResponse()
                        If Response IsNot Nothing Then
                            If Mid(Response, 9, 2) = "+C" Then      'Response Action Code
                                PackageState = True
                                ' A positive MemoryLocation arms one area. A value of 0 means the
                                ' command addressed the whole panel, so every area row of the
                                ' panel is marked armed.
                                If MemoryLocation > 0 Then
                                    'Area armed
                                    Using dbConnection = GetNewConnection()
                                        ' Finds the area by its Number within this panel. If no
                                        ' IntrusionArea matches, the subquery yields null, no row
                                        ' is updated, and the package still counts as done.
                                        Using updateCommand = GetNewCommand("UPDATE DeviceStatus SET ArmedStatus = 1 " &
                                                                            "WHERE Device_ID = (SELECT ID FROM IntrusionArea WITH (NOLOCK) WHERE Number = @Number AND Panel_ID = @Panel_ID) ", dbConnection)
                                            updateCommand.Parameters.Add(CreateParameterWithValue("@Panel_ID", UniqueIdentifier, 16, ICUL(0).ID))
                                            updateCommand.Parameters.Add(CreateParameterWithValue("@Number", Int, 4, MemoryLocation))
                                            dbConnection.Open()
                                            updateCommand.ExecuteNonQuery()
                                            dbConnection.Close()
                                        End Using
                                    End Using
                                Else
                                    'Panel armed
                                    Using dbConnection = GetNewConnection()
                                        ' The join on Area limits the update to DeviceStatus rows
                                        ' whose device is an area of this panel.
                                        Using updateCommand = GetNewCommand("UPDATE DeviceStatus SET ArmedStatus = 1 " &
                                                                        "FROM DeviceStatus INNER JOIN Area ON Area.ID = DeviceStatus.Device_ID " &
                                                                        "where Area.Panel_ID = @Panel_ID", dbConnection)
                                            updateCommand.Parameters.Add(CreateParameterWithValue("@Panel_ID", UniqueIdentifier, 16, ICUL(0).ID))
                                            dbConnection.Open()
                                            updateCommand.ExecuteNonQuery()
                                            dbConnection.Close()
                                        End Using
                                    End Using
                                End If
                            End If
                        End If
                    End If
                    Exit Select

                Case 402                'Force Arm Area (Level 2 Command)
                    Dim SendCommand As String
                    ' Has the same shape as the arm command but uses the letter O and no YY
                    ' suffix, so area 12 is sent as "@12345!O12," and a carriage return.
                    SendCommand = String.Format("@{0}!O{1},{2}", AccountNumber, MemoryLocation.ToString.PadLeft(2, "0"), vbCr)
                    PackageState = Socket.SendString(SendCommand)
                    Dim Response As String
                    If PackageState Then
                        PackageState = False
                        Response = DMPGetResponse()
                        If Response IsNot Nothing Then
                            ' After the "+O" echo, the database update is the same as for a normal
                            ' arm, so both arm paths record ArmedStatus 1.
                            If Mid(Response, 9, 2) = "+O" Then      'Response Action Code
                                PackageState = True
                                If MemoryLocation > 0 Then
                                    'Area armed
                                    Using dbConnection = GetNewConnection()
                                        Using updateCommand = GetNewCommand("UPDATE DeviceStatus SET ArmedStatus = 1 " &
                                                                            "WHERE Device_ID = (SELECT ID FROM IntrusionArea WITH (NOLOCK) WHERE Number = @Number AND Panel_ID = @Panel_ID) ", dbConnection)
                                            updateCommand.Parameters.Add(CreateParameterWithValue("@Panel_ID", UniqueIdentifier, 16, ICUL(0).ID))
                                            updateCommand.Parameters.Add(CreateParameterWithValue("@Number", Int, 4, MemoryLocation))
                                            dbConnection.Open()
                                            updateCommand.ExecuteNonQuery()
                                            dbConnection.Close()
                                        End Using
                                    End Using
                                Else
                                    'Panel armed
                                    Using dbConnection = GetNewConnection()
                                        Using updateCommand = GetNewCommand("UPDATE DeviceStatus SET ArmedStatus = 1 " &
                                                                        "FROM DeviceStatus INNER JOIN Area ON Area.ID = DeviceStatus.Device_ID " &
                                                                        "where Area.Panel_ID = @Panel_ID", dbConnection)
                                            updateCommand.Parameters.Add(CreateParameterWithValue("@Panel_ID", UniqueIdentifier, 16, ICUL(0).ID))
                                            dbConnection.Open()
                                            updateCommand.ExecuteNonQuery()
                                            dbConnection.Close()
                                        End Using
                                    End Using
                                End If
                            End If
                        End If
                    End If
                    Exit Select

                Case 403                'Set Time (Level 2 Command)
                    'We need to convert the timezone to the 2 digit code our panel expects
                    Dim RegionalTimeZone As String
                    ' Reads the panel's stored time zone name by the row's Panel_ID. When there is
                    ' no Panel row, the server's own standard zone name is used instead.
                    Using dbConnection = GetNewConnection()
                        Using command = GetNewCommand("SELECT RegionalTimeZone FROM Panel WHERE ID = @Panel_ID ", dbConnection)
                            command.Parameters.Add(CreateParameterWithValue("@Panel_ID", UniqueIdentifier, 16, Panel_ID))
                            dbConnection.Open()
                            Using Reader = command.ExecuteReader
                                If Reader.HasRows Then
                                    Reader.Read()
                                    RegionalTimeZone = Reader("RegionalTimeZone")
                                Else
                                    RegionalTimeZone = TimeZoneInfo.Local.StandardName
                                End If
                            End Using
                            dbConnection.Close()
                        End Using
                    End Using

                    Dim Time As Date
                    Dim TimeDifference As Integer
                    ' Matches the stored value against each system zone's StandardName, so it must
                    ' hold that exact name; the first match ends the search.
                    For Each timezone In TimeZoneInfo.GetSystemTimeZones
                        If timezone.StandardName = RegionalTimeZone Then
                            ' Now() is the server's local time, converted here into the matched
                            ' zone to get the clock the panel should show.
                            Time = TimeZoneInfo.ConvertTime(Now(), timezone)
                            ' The offset code is the UTC offset with its sign flipped, wrapped
                            ' into 0 to 23. A zone at UTC-5 gives 5, and one at UTC+2 gives 24 - 2
                            ' = 22. Only whole hours count, so a +5:30 zone reads as 5 hours and
                            ' gives 19.
                            Select Case timezone.BaseUtcOffset.Hours
                                ' These offsets set no code, so TimeDifference keeps its default
                                ' of 0.
                                Case -12, -11, 14       'Not supported by DMP panels
                                Case -10
                                    TimeDifference = 10
                                Case -9
                                    TimeDifference = 9
                                Case -8
                                    TimeDifference = 8
                                Case -7
                                    TimeDifference = 7
                                Case -6
                                    TimeDifference = 6
                                Case -5
                                    TimeDifference = 5
                                Case -4
                                    TimeDifference = 4
                                Case -3
                                    TimeDifference = 3
                                Case -2
                                    TimeDifference = 2
                                Case -1
                                    TimeDifference = 1
                                Case 0
                                    TimeDifference = 0
                                Case 1
                                    TimeDifference = 23
                                Case 2
                                    TimeDifference = 22
                                Case 3
                                    TimeDifference = 21
                                Case 4
                                    TimeDifference = 20
                                Case 5
                                    TimeDifference = 19
                                Case 6
                                    TimeDifference = 18
                                Case 7
                                    TimeDifference = 17
                                Case 8
                                    TimeDifference = 16
                                Case 9
                                    TimeDifference = 15
                                Case 10
                                    TimeDifference = 14
                                Case 11
                                    TimeDifference = 13
                                Case 12
                                    TimeDifference = 12
                                Case 13
                                    TimeDifference = 11
                            End Select
                            Exit For
                        End If
                    Next
                    ' When no system zone matched the stored name, Time keeps Date.MinValue,
                    ' nothing is sent, and the package is marked failed.
                    If Time = Date.MinValue Then Exit Select
                    Dim Hour24Format As Integer
                    ' Hours from 12 onward are sent as the hour plus 68, so 14 becomes 82, while 9
                    ' passes through and is padded to "09".
                    If Time.Hour >= 12 Then Hour24Format = Time.Hour + 68 Else Hour24Format = Time.Hour
                    Dim SendCommand As String
                    ' After the D come hour, minute, second, month, day, the last two digits of
                    ' the year, day of week and offset code, with no separators. Day of week is
                    ' DayOfWeek + 1, so Sunday is 1 and Tuesday is 3.
                    SendCommand = String.Format("@{0}!D{1}{2}{3}{4}{5}{6}{7}{8}" & vbCr, AccountNumber, Hour24Format.ToString.PadLeft(2, "0"),
                                                Time.Minute.ToString.PadLeft(2, "0"), Time.Second.ToString.PadLeft(2, "0"),
                                                Time.Month.ToString.PadLeft(2, "0"), Time.Day.ToString.PadLeft(2, "0"),
                                                Mid(Time.Year.ToString, 3, 2).PadLeft(2, "0"), Time.DayOfWeek + 1, TimeDifference.ToString.PadLeft(2, "0"))
                    PackageState = Socket.SendString(SendCommand)
                    Dim Response As String
                    If PackageState Then
                        PackageState = False
                        Response = DMPGetResponse()
                        If Response IsNot Nothing Then
                            ' Only the "+D" echo confirms the clock was set, and this action
                            ' writes nothing to the database.
                            If Mid(Response, 9, 2) = "+D" Then          'Response Action Code
                                PackageState = True
                            End If
                        End If
                    End If
                    Exit Select

                Case 404                'UnBypass Zone (Level 2 Command)
                    Dim SendCommand As String
                    ' Zone commands pad the number to three digits, so zone 5 is sent as
                    ' "@12345!X005," and a carriage return.
                    SendCommand = String.Format("@{0}!X{1},{2}", AccountNumber, MemoryLocation.ToString.PadLeft(3, "0"), vbCr)
                    PackageState = Socket.SendString(SendCommand)
                    Dim Response As String
                    If PackageState Then
                        PackageState = False
                        Response = DMPGetResponse()
                        If Response IsNot Nothing Then
                            If Mid(Response, 9, 2) = "+X" Then          'Response Action Code
                                PackageState = True
                                'Zone Unbypassed
                                Using dbConnection = GetNewConnection()
                                    ' A confirmed unbypass writes Status 607 to the zone's
                                    ' DeviceStatus row, the same value the Zone Status query
                                    ' writes for an "X" reply.
                                    Using updateCommand = GetNewCommand("UPDATE DeviceStatus SET Status = 607 " &
                                                                        "WHERE Device_ID = (SELECT ID FROM IntrusionZone WHERE Number = @Number AND Panel_ID = @Panel_ID) ", dbConnection)
                                        updateCommand.Parameters.Add(CreateParameterWithValue("@Panel_ID", UniqueIdentifier, 16, ICUL(0).ID))
                                        updateCommand.Parameters.Add(CreateParameterWithValue("@Number", Int, 4, MemoryLocation))
                                        dbConnection.Open()
                                        updateCommand.ExecuteNonQuery()
                                        dbConnection.Close()
                                    End Using
                                End Using
                            End If
                        End If
                    End If
                    Exit Select

                Case 405                'Bypass Zone (Level 2 Command)
                    Dim SendCommand As String
                    SendCommand = String.Format("@{0}!Y{1},{2}", AccountNumber, MemoryLocation.ToString.PadLeft(3, "0"), vbCr)
                    PackageState = Socket.SendString(SendCommand)
                    Dim Response As String
                    If PackageState Then
                        PackageState = False
                        Response = DMPGetResponse()
                        If Response IsNot Nothing Then
                            If Mid(Response, 9, 2) = "+Y" Then          'Response Action Code
                                PackageState = True
                                'Zone bypassed
                                Using dbConnection = GetNewConnection()
                                    ' A confirmed bypass writes Status 4, the same value the Zone
                                    ' Status query writes for an "N" reply.
                                    Using updateCommand = GetNewCommand("UPDATE DeviceStatus SET Status = 4 " &
                                                                        "WHERE Device_ID = (SELECT ID FROM IntrusionZone WHERE Number = @Number AND Panel_ID = @Panel_ID) ", dbConnection)
                                        updateCommand.Parameters.Add(CreateParameterWithValue("@Panel_ID", UniqueIdentifier, 16, ICUL(0).ID))
                                        updateCommand.Parameters.Add(CreateParameterWithValue("@Number", Int, 4, MemoryLocation))
                                        dbConnection.Open()
                                        updateCommand.ExecuteNonQuery()
                                        dbConnection.Close()
                                    End Using
                                End Using
                            End If
                        End If
                    End If
                    Exit Select

                Case 406                'Reset Sensors (Punched Code 41)
                    ' This action and the two after it exchange nothing with the panel and are
                    ' simply marked done.
                    PackageState = True
                    Exit Select

                Case 407                'Reset Fire Alarms (Punched Code 41)
                    PackageState = True
                    Exit Select

                Case 408                'Zone Status
                    Dim SendCommand As String
                    ' Sends a query rather than a Level 2 command: "?WB**Y" plus the three-digit
                    ' zone number, for example "?WB**Y012" for zone 12.
                    SendCommand = String.Format("@{0}?WB**Y{1}" & vbCr, AccountNumber, MemoryLocation.ToString.PadLeft(3, "0"))
                    PackageState = Socket.SendString(SendCommand)
                    Dim Response As String
                    If PackageState Then
                        PackageState = False
                        Response = DMPGetResponse()
                        If Response IsNot Nothing Then
                            ' A reply with "*WB-" at characters 9 to 12 is taken as a refusal, and
                            ' the package fails.
                            If Mid(Response, 9, 4) <> "*WB-" Then          'We have a proper response
                                ' Looks for the zone's own entry, "L" plus the padded number,
                                ' anywhere in the reply. If the zone is not listed, the package
                                ' fails.
                                Dim Position = Response.IndexOf(String.Format("L{0}", MemoryLocation.ToString.PadLeft(3, "0")))
                                If Position <> -1 Then
                                    'We have got to here without errors
                                    PackageState = True
                                    ' IndexOf counts from zero while Mid counts from one, so
                                    ' adding 5 makes Mid read the character just after the
                                    ' four-character entry. If "L012" starts at index 10, Mid
                                    ' reads position 15, which is index 14.
                                    Position += 5
                                    ' Each state letter maps to a status code that UpdateStatus
                                    ' receives with the panel ID and zone number. Any other letter
                                    ' writes nothing, but the package still counts as done.
                                    Select Case Mid(Response, Position, 1)
                                        Case "N"
                                            UpdateStatus(4, ICUL(0).ID, MemoryLocation, 0)
                                        Case "O"
                                            UpdateStatus(609, ICUL(0).ID, MemoryLocation, 0)      'Zone is in test
                                        Case "S"
                                            UpdateStatus(1, ICUL(0).ID, MemoryLocation, 0)        'Zone has been tampered
                                        Case "X"
                                            UpdateStatus(607, ICUL(0).ID, MemoryLocation, 0)      'Zone tamper restored
                                        Case "L"
                                            UpdateStatus(2, ICUL(0).ID, MemoryLocation, 0)        'Zone fault
                                        Case "M"
                                            UpdateStatus(3, ICUL(0).ID, MemoryLocation, 0)        'Zone is in fault
                                    End Select
                                End If
                            End If
                        End If
                    End If
                    Exit Select

                Case 409                'Reset Area Status
                    Dim SendCommand As String
                    ' Asks for one area's status, with the area padded to two digits. The three
                    ' characters from position 9 of the reply must equal DMPRespondAreaStatus.
                    SendCommand = String.Format("@{0}?WA{1}" & vbCr, AccountNumber, MemoryLocation.ToString.PadLeft(2, "0"))
                    PackageState = Socket.SendString(SendCommand)
                    Dim Response As String
                    If PackageState Then
                        PackageState = False
                        Response = DMPGetResponse()
                        If Response IsNot Nothing Then
                            If Mid(Response, 9, 3) = DMPRespondAreaStatus Then          'We have a proper response
                                If Mid(Response, 12, 2) <> "--" Then            'This is an actual area
                                    PackageState = True
                                    Dim intStatus As Integer = CInt(Mid(Response, 12, 2))      'The area that the zone is assigned to
                                    sql = Nothing
                                    ' The armed flag is the character right after the two-digit
                                    ' area field. "Y" stores ArmedStatus 1, "N" stores 2, and any
                                    ' other letter stores nothing.
                                    Select Case Mid(Response, 14, 1)
                                        Case "Y"                    'It is armed
                                            sql = "UPDATE DeviceStatus SET  ArmedStatus = 1 " &
                                                  "where Device_ID = (SELECT ID FROM IntrusionArea WITH (NOLOCK) WHERE Number = @Number AND Panel_ID = @Panel_ID) "
                                        Case "N"                    'It is disarmed
                                            sql = "UPDATE DeviceStatus SET  ArmedStatus = 2 " &
                                                  "where Device_ID = (SELECT ID FROM IntrusionArea WITH (NOLOCK) WHERE Number = @Number AND Panel_ID = @Panel_ID) "
                                    End Select
                                    ' Visual Basic treats Nothing as an empty string when
                                    ' comparing strings, so this is True only when one of the
                                    ' cases above chose a statement.
                                    If sql <> Nothing Then
                                        Using dbConnection = GetNewConnection()
                                            Using updateCommand = GetNewCommand(sql, dbConnection)
                                                updateCommand.Parameters.Add(CreateParameterWithValue("@Panel_ID", UniqueIdentifier, 16, ICUL(0).ID))
                                                updateCommand.Parameters.Add(CreateParameterWithValue("@Number", Int, 4, MemoryLocation))
                                                dbConnection.Open()
                                                updateCommand.ExecuteNonQuery()
                                                dbConnection.Close()
                                            End Using
                                        End Using
                                    End If
                                End If
                            End If
                        End If
                    End If
                    Exit Select

                Case 411                'Reset System Status
                    Dim SendCommand As String
                    ' Asks for the system status, whose reply must start at position 9 with
                    ' DMPRespondSystemStatus. Fields are read by fixed position: 15 for AC, 17 and
                    ' 18 for the two fire states, 20 for battery and 25 for tamper.
                    SendCommand = String.Format("@{0}?WS" & vbCr, AccountNumber)
                    PackageState = Socket.SendString(SendCommand)
                    Dim Response As String
                    If PackageState Then
                        PackageState = False
                        Response = DMPGetResponse()
                        If Response IsNot Nothing Then
                            If Mid(Response, 9, 3) = DMPRespondSystemStatus Then          'We have a proper response
                                PackageState = True
                                ' The checks below run in order, and each "T" overwrites the code
                                ' before it. So battery failure (829) outranks AC failure (810),
                                ' which outranks tamper (812), and 4 is written when none is set.
                                Dim intStatus As Integer = 4                'First, determine the System tamper state (OK)
                                Select Case Mid(Response, 25, 1)
                                    Case "T"                                    'Tampered
                                        intStatus = 812
                                End Select
                                Select Case Mid(Response, 15, 1)                'Check for AC Fail
                                    Case "T"
                                        intStatus = 810
                                End Select
                                Select Case Mid(Response, 20, 1)                'Check for battery Fail
                                    Case "T"
                                        intStatus = 829
                                End Select
                                Using dbConnection = GetNewConnection()
                                    ' The combined result goes to the partition numbered 9 of this
                                    ' panel.
                                    Using updateCommand = GetNewCommand("UPDATE DeviceStatus SET Status = @Status " &
                                                                        "WHERE Device_ID = (SELECT ID FROM IntrusionPartition WHERE Number = 9 AND Panel_ID = @Panel_ID) ", dbConnection)
                                        updateCommand.Parameters.Add(CreateParameterWithValue("@Panel_ID", UniqueIdentifier, 16, ICUL(0).ID))
                                        updateCommand.Parameters.Add(CreateParameterWithValue("@Status", Int, 4, intStatus))
                                        dbConnection.Open()
                                        updateCommand.ExecuteNonQuery()
                                        dbConnection.Close()
                                    End Using
                                End Using

                                'Now, check for Fire Status
                                sql = Nothing
                                ' "N" and "R" write 4 to partition 11, "T" writes 800, and any
                                ' other letter leaves that partition unchanged.
                                Select Case Mid(Response, 18, 1)            'Check for Panel Fire
                                    Case "N", "R"                                 'No Trouble or trouble restore
                                        sql = "UPDATE DeviceStatus SET Status = 4 " &
                                              "WHERE Device_ID = (SELECT ID FROM IntrusionPartition WHERE Number = 11 AND Panel_ID = @Panel_ID) "
                                    Case "T"
                                        sql = "UPDATE DeviceStatus SET Status = 800 " &
                                              "WHERE Device_ID = (SELECT ID FROM IntrusionPartition WHERE Number = 11 AND Panel_ID = @Panel_ID) "
                                End Select
                                If sql <> Nothing Then
                                    Using dbConnection = GetNewConnection()
                                        Using updateCommand = GetNewCommand(sql, dbConnection)
                                            updateCommand.Parameters.Add(CreateParameterWithValue("@Panel_ID", UniqueIdentifier, 16, ICUL(0).ID))
                                            dbConnection.Open()
                                            updateCommand.ExecuteNonQuery()
                                            dbConnection.Close()
                                        End Using
                                    End Using
                                End If

                                sql = Nothing
                                ' The character at position 17 follows the same rule for partition
                                ' 10, with 802 written for "T".
                                Select Case Mid(Response, 17, 1)            'Check for Common Alarm Fire
                                    Case "N", "R"                                 'No Trouble or trouble restore
                                        sql = "UPDATE DeviceStatus SET Status = 4 " &
                                              "WHERE Device_ID = (SELECT ID FROM IntrusionPartition WHERE Number = 10 AND Panel_ID = @Panel_ID) "
                                    Case "T"
                                        sql = "UPDATE DeviceStatus SET Status = 802 " &
                                              "WHERE Device_ID = (SELECT ID FROM IntrusionPartition WHERE Number = 10 AND Panel_ID = @Panel_ID) "
                                End Select
                                If sql <> Nothing Then
                                    Using dbConnection = GetNewConnection()
                                        Using updateCommand = GetNewCommand(sql, dbConnection)
                                            updateCommand.Parameters.Add(CreateParameterWithValue("@Panel_ID", UniqueIdentifier, 16, ICUL(0).ID))
                                            dbConnection.Open()
                                            updateCommand.ExecuteNonQuery()
                                            dbConnection.Close()
                                        End Using
                                    End Using
                                End If
                            End If
                        End If
                    End If
                    Exit Select

                Case 412                'Zone / Area Bypass Status (Level 2 Command)
                    Dim SendCommand As String
                    ' Always asks from 001, whatever MemoryLocation holds. The reply is only
                    ' checked for "+E", and its content is not parsed here.
                    SendCommand = String.Format("@{0}!E001{1}", AccountNumber, vbCr)
                    PackageState = Socket.SendString(SendCommand)
                    Dim Response As String
                    If PackageState Then
                        PackageState = False
                        Response = DMPGetResponse()
                        If Response IsNot Nothing Then
                            If Mid(Response, 9, 2) = "+E" Then          'Response Action Code
                                PackageState = True

                                'Another Task updates the status, so we don't need to here
                            End If
                        End If
                    End If
                    Exit Select

                Case 414                'Diagnostic Mode
                    PackageState = True
                    Exit Select

            End Select

            ' Status 10 marks the package handled and 20 marks it failed. Either way it leaves
            ' status 1, so the select at the top will not pick it again.
            If PackageState Then
                UpdateServerPackageStatus(ID, 10)
            Else
                UpdateServerPackageStatus(ID, 20)
                ' The log entry is keyed by the row's Site_ID and names the panel from ICUL(0) and
                ' the numeric action code.
                WriteSystemLog(Site_ID.ToString, Valvivio.Enums.SystemTransactionType.Error, "Error Processing Package: " & Environment.NewLine & "Panel Name: " & ICUL(0).Name & Environment.NewLine & "Action: " & RequestedAction)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Writes one package's final status through the sp_UpdateServerPackageStatus stored procedure
    ''' on its own connection and its own command, leaving the class-level command and adapter
    ''' untouched.
    ''' </summary>
    Private Sub UpdateServerPackageStatus(Package_ID As Guid, Status As Integer)

        Using dbConnection = GetNewConnection()
            Using command = GetNewCommand("[sp_UpdateServerPackageStatus]", dbConnection)
                ' The text is a stored procedure name, not SQL, so CommandType must be set before
                ' the command runs.
                command.CommandType = CommandType.StoredProcedure
                command.Parameters.Add(CreateParameterWithValue("@ID", UniqueIdentifier, 16, Package_ID))
                command.Parameters.Add(CreateParameterWithValue("@Status", Int, 4, Status))
                dbConnection.Open()
                command.ExecuteNonQuery()
                dbConnection.Close()
            End Using
        End Using
    End Sub

End Class
