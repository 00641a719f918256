' Rebuilds a panel's configuration rows from memory read back off the controller, one area per
' public method: reader Present3 modes with their time zones and groups, first-person-in
' assignments, and the time zones of inputs, auxiliary outputs, doors and readers, together with
' each one's mode or shunt flag. Each method logs an Attempt, reads one or more blocks with
' PollEpromStatus at fixed addresses, and decodes the bytes by position or by bit. It then writes
' with parameterized commands and logs Finished or Failed depending on the poll result. The
' methods keep no state between calls, so they can run in any order. Their updates match rows by
' Panel_ID and a 1-based Number, so they change only rows that already exist.
Imports Comms.ValvivioBrivoNo

Imports System.Data.Common
Imports Comms.AuroraFTP

Partial Class ValvivioBrivoNo
    Inherits System.ServiceProcess.ServiceBase

#Region "Disaster Recovery 3rd Release:  DRP3, DRFPI, DRScheduleAssignmentInputs, DRScheduleAssignmentAuxOutputs, DRScheduleAssignmentDoors, DRScheduleAssignmentReaders"
    'This feature is used for disaster recovery when the database is lost or destroyed.  It will repopulate the
    'database with the present3 data to all data which is recoverable.

    'This addressed the 6 items discussed in the project, DISASTER RECOVERY:  Catastrophic Database Loss (1 event in a
    'customers product life cycle.
    'DRUTIL = Disaster Recovery Utility Command
    Public Sub DRP3(ByVal Panel_ID As System.Guid, ByVal SerialNumber As String, ByVal Readers As Integer, ByVal Site_ID As System.Guid)

        ' Declared outside the reader loop, so a mode byte that matches none of the cases below
        ' leaves the previous reader's mode in place, or 0 for the first reader.
        Dim ExtendedMode As Integer
        ' Rebuilt for each reader with that reader's four time zone numbers, stored as decimal
        ' text.
        Dim HolidayGroup1 As List(Of String)
        Dim PresentThreeID As Guid
        Dim UserCode As Byte
        ' Filled with the Present3 IDs of every reader on the panel and used only to drive the
        ' deletes.
        Dim TimeZones As List(Of Guid)
        Dim Extended As String = Nothing
        Dim HolidayGroups As String = Nothing
        ' Replaced by calcdec2bin's output, one character per reader; the loop reads it from the
        ' right, so reader 1 is the last character and reader 8 the first.
        Dim BitString1 As String = New String("0", 8)       'Reader 8 to 1 Mode
        Dim BitString2 As String = New String(ChrW("0"), 8)     'Extended Mode
        ' The loop reads reader R's four bytes from these blocks at positions 4R-3 through 4R.
        Dim BitString3 As String = New String(ChrW("0"), SETPANEL_ASSIGNOUTPUTREADERKEYPAD)       'Timezone assignments
        Dim BitString4 As String = New String(ChrW("0"), SETPANEL_ASSIGNOUTPUTREADERKEYPAD)       'Group Assignments

        'Tags the Panel data as potentially invalid.
        WriteSystemLog(Site_ID.ToString, SystemTransactionType.Attempt, "Disaster Recovery: Retrieve Present3")

        ' Reads one byte at address 1077 whose bits say which readers run in Present3 mode;
        ' HolidayGroups is passed only because the poll takes it, and nothing in this method reads
        ' it afterwards.
        Dim Result As Boolean = PollEpromStatus(SerialNumber, HolidayGroups, 1077, 1, 0, 0, Extended) 'Reader Mode
        ' AscB takes the byte value; if calcdec2bin renders 5 as 00000101, readers 1 and 3 are the
        ' ones processed as Present3 below.
        Dim ReaderModeValue As Long = AscB(Extended)
        BitString1 = calcdec2bin(ReaderModeValue)
        ' Result is reassigned by each poll, so only the last poll, at address 880, decides
        ' whether the reader loop runs and which log entry is written.
        Result = PollEpromStatus(SerialNumber, HolidayGroups, 1079, 8, 0, 0, BitString2) 'Extended Mode (control)
        ' Address 848 fills BitString3, which the loop decodes as group numbers; address 880 fills
        ' BitString4, which the loop decodes as time zone numbers.
        Result = PollEpromStatus(SerialNumber, HolidayGroups, 848, SETPANEL_ASSIGNOUTPUTREADERKEYPAD, 2, 0, BitString3) 'Timezone Assignments
        Result = PollEpromStatus(SerialNumber, HolidayGroups, 880, SETPANEL_ASSIGNOUTPUTREADERKEYPAD, 2, 0, BitString4) 'Group Assignments

        'Delete Present3Groups, Present3TimeZones, and Present3IntrusionPartitions information
        TimeZones = New List(Of Guid)

        'Build Present3 schedule IDs
        Using Connection As DbConnection = DAL.Common.GetNewConnection
            ' Gathers the Present3 ID of every reader on the panel so their child rows can be
            ' cleared before they are rebuilt.
            Using Command As DbCommand = DAL.Common.GetNewCommand(
                "SELECT Present3_ID FROM Reader WITH (NOLOCK) WHERE Panel_ID = @Panel_ID ", Connection)
                Command.Parameters.Add(DAL.Common.CreateParameterWithValue("@Panel_ID", DbDataType.UniqueIdentifier, 16, Panel_ID))
                Connection.Open()
                Using reader As DbDataReader = Command.ExecuteReader()
                    If reader.HasRows() Then
                        While reader.Read()
                            TimeZones.Add(reader("Present3_ID"))
                        End While
                    End If
                End Using
                Connection.Close()
            End Using
        End Using

        'Initialise DBCommands to delete the ForPresent3Groups table
        Using conn As DbConnection = DAL.Common.GetNewConnection
            ' A single open connection serves all three deletes for every reader.
            conn.Open()

            ' The three child tables are cleared for each reader before the poll result is
            ' checked, so they are emptied even when the last poll fails.
            For Each Present3_ID As Guid In TimeZones
                Dim Delete1 As DbCommand = DAL.Common.GetNewCommand( _
                    "DELETE FROM Present3Groups WHERE Present3_ID = @P3_ID", conn)
                Delete1.Parameters.Add(DAL.Common.CreateParameterWithValue("@P3_ID", DbDataType.UniqueIdentifier, 16, Present3_ID))
                Delete1.ExecuteNonQuery()

                Dim Delete2 As DbCommand = DAL.Common.GetNewCommand( _
                    "DELETE FROM Present3TimeZones WHERE Present3_ID = @P3_ID", conn)
                Delete2.Parameters.Add(DAL.Common.CreateParameterWithValue("@P3_ID", DbDataType.UniqueIdentifier, 16, Present3_ID))
                Delete2.ExecuteNonQuery()

                Dim Delete3 As DbCommand = DAL.Common.GetNewCommand( _
                    "DELETE FROM Present3IntrusionPartitions WHERE Present3_ID = @P3_ID", conn)
                Delete3.Parameters.Add(DAL.Common.CreateParameterWithValue("@P3_ID", DbDataType.UniqueIdentifier, 16, Present3_ID))
                Delete3.ExecuteNonQuery()
            Next

            'No need to check if the reader Exists again, it isn't worth the next poll request.
            'It will legitimately return no rows and might even let down the user.
            'because it could be thought of as an error in the request.

            'Loop for insert command.
        End Using
        ' The per-reader rebuild and the Finished entry depend only on the last poll; otherwise
        ' only the Failed entry follows the deletes.
        If Result = True Then

            ' Reader numbers are 1-based; each reader gets its own Present3 lookup, mode update
            ' and child-row inserts.
            For R As Integer = 1 To Readers

                Using connection As DbConnection = DAL.Common.GetNewConnection
                    Using Command As DbCommand = DAL.Common.GetNewCommand(
                        "SELECT Present3_ID FROM Reader WITH (NOLOCK) WHERE Panel_ID = @Panel_ID AND Number = @Number ", connection)
                        Command.Parameters.Add(DAL.Common.CreateParameterWithValue("@Panel_ID", DbDataType.UniqueIdentifier, 16, Panel_ID))
                        Command.Parameters.Add(DAL.Common.CreateParameterWithValue("@Number", DbDataType.Int, 4, R))
                        connection.Open()
                        Using reader As DbDataReader = Command.ExecuteReader()
                            If reader.HasRows() Then
                                reader.Read()
                                ' Only the first matching row is read; if no reader has this
                                ' number, PresentThreeID keeps the previous reader's ID.
                                PresentThreeID = reader("Present3_ID")
                            End If
                        End Using
                        connection.Close()
                    End Using
                End Using

                'Reader Mode Eval Text Area
                If Mid(BitString1, If(R = 1, 8, 9 - R), 1) = "1" Then
                    ' Reached when reader R's bit is set, taken from character 9-R of BitString1;
                    ' the reader's mode byte is byte R of the eight-byte block read at 1079.
                    UserCode = AscB(Mid(BitString2, R, 1))
                    ' CByte of a digit string is the number itself, so these compare the raw byte
                    ' with 0 to 4, not with character codes; the mapping is 0→1, 1→3, 2→2, 3→4,
                    ' 4→5, so bytes 1 and 2 swap places.
                    If UserCode = CByte("0") Then
                        ExtendedMode = 1
                    ElseIf UserCode = CByte("1") Then
                        ExtendedMode = 3
                    ElseIf UserCode = CByte("2") Then
                        ExtendedMode = 2
                    ElseIf UserCode = CByte("3") Then
                        ExtendedMode = 4
                    ElseIf UserCode = CByte("4") Then
                        ExtendedMode = 5
                    End If

                    'Update the Datbase where it interfaces with Present3
                    Using Connection As DbConnection = DAL.Common.GetNewConnection
                        ' Writes the translated mode to this reader's Present3 row; the else
                        ' branch writes 0 when the reader's bit is clear.
                        Using Command As DbCommand = DAL.Common.GetNewCommand(
                            "Update Present3 Set Mode = @Mode WHERE ID = @P3_ID ", Connection)
                            Command.Parameters.Add(DAL.Common.CreateParameterWithValue("@P3_ID", DbDataType.UniqueIdentifier, 16, PresentThreeID))
                            Command.Parameters.Add(DAL.Common.CreateParameterWithValue("@Mode", DbDataType.Int, 4, ExtendedMode))
                            Connection.Open()
                            Command.ExecuteNonQuery()
                            Connection.Close()
                        End Using
                    End Using

                    'Reader Policy Eval
                    Dim Timezones2 As List(Of Guid) = New List(Of Guid)
                    ' Time zones are collected only for modes other than 1; in mode 1 Timezones2
                    ' stays empty, so no Present3TimeZones rows are written, while the group rows
                    ' below are still inserted.
                    If ExtendedMode <> 1 Then
                        HolidayGroup1 = New List(Of String)
                        For R3 As Integer = 1 To 4
                            ' Takes reader R's four bytes from BitString4, e.g. R = 2 reads
                            ' positions 5 to 8; each byte becomes its decimal text so it can be
                            ' compared with "0" and passed to CInt.
                            HolidayGroup1.Add(AscB(Mid(BitString4, R * 4 - 4 + R3, 1)))
                        Next

                        For Each ass As String In HolidayGroup1
                            ' A zero byte is an empty slot and is skipped.
                            If ass <> "0" Then
                                Using connection As DbConnection = DAL.Common.GetNewConnection
                                    ' Resolves the number to a non-deleted time zone of the
                                    ' panel's site through SiteTimeZones; when nothing matches,
                                    ' nothing is added, so the number is dropped without error.
                                    Using Command As DbCommand = DAL.Common.GetNewCommand(
                                        "SELECT [TimeZone].ID FROM [TimeZone] WITH (NOLOCK) " & _
               "INNER JOIN SiteTimeZones WITH (NOLOCK) ON SiteTimeZones.TimeZone_ID = [TimeZone].ID " & _
               " INNER JOIN Panel WITH (NOLOCK) ON Panel.Site_ID = SiteTimeZones.Site_ID " & _
               " WHERE Panel.ID = @Panel_ID" & _
               " AND [TimeZone].Deleted = 0 AND SiteTimeZones.TimeZoneNumber = @TZ_Num ", connection)
                                        Command.Parameters.Add(DAL.Common.CreateParameterWithValue("@Panel_ID", DbDataType.UniqueIdentifier, 16, Panel_ID))
                                        Command.Parameters.Add(DAL.Common.CreateParameterWithValue("@TZ_Num", DbDataType.Int, 4, CInt(ass)))
                                        connection.Open()
                                        Using reader As DbDataReader = Command.ExecuteReader()
                                            If reader.HasRows() Then
                                                reader.Read()
                                                ' Only the first matching time zone is kept for each
                                                ' number.
                                                Timezones2.Add(reader("ID"))
                                            End If
                                        End Using
                                        connection.Close()
                                    End Using
                                End Using
                            End If
                        Next
                    End If

                    'Delete and write the ForPresent3TimeZones and ForPresent3Groups tables
                    Using connection As DbConnection = DAL.Common.GetNewConnection
                        connection.Open()
                        ' One command serves every time zone: the Present3 ID stays fixed and only
                        ' @sch_ID changes between executions.
                        Using Insert As DbCommand = DAL.Common.GetNewCommand("INSERT INTO Present3TimeZones VALUES (@P3_ID, @sch_ID)", connection)
                            Insert.Parameters.Add(DAL.Common.CreateParameterWithValue("@P3_ID", DbDataType.UniqueIdentifier, 16, PresentThreeID))
                            Insert.Parameters.Add(DAL.Common.CreateParameter("@sch_ID", DbDataType.UniqueIdentifier, 16))
                            For Each tz_id As Guid In Timezones2
                                Insert.Parameters("@sch_ID").Value = tz_id
                                Insert.ExecuteNonQuery()
                            Next
                        End Using

                        'Group 1 and Group 2 concat to extract
                        Dim Group1 As Integer = AscB(Mid(BitString3, R * 4 - 4 + 1, 1))
                        ' Group1 and Group2 are the first two of reader R's four bytes in
                        ' BitString3; Group3 and Group4 are the last two.
                        Dim Group2 As Integer = AscB(Mid(BitString3, R * 4 - 4 + 2, 1))
                        ' A pair is written only when both numbers are nonzero and the first is
                        ' not larger than the second, and equal numbers give one row. For example,
                        ' 3 and 5 insert groups 3 and 5, 4 and 4 insert group 4, and 5 and 3
                        ' insert nothing.
                        If Not Group1 > Group2 AndAlso Not Group1 = 0 AndAlso Not Group2 = 0 Then
                            ' The group ID comes from a subquery that matches the group number
                            ' within the panel's site; the trailing literal 0 tags rows from the
                            ' first pair, and the second pair below uses 1.
                            Dim GroupInsert1 As DbCommand = DAL.Common.GetNewCommand(
                            "INSERT INTO Present3Groups VALUES " &
                                "(@P3_ID, " &
                                "(SELECT [Group].ID FROM [Group] WITH (NOLOCK) " &
                                "INNER JOIN SiteGroups WITH (NOLOCK) On SiteGroups.Group_ID = [Group].ID " &
                                "INNER JOIN Panel WITH (NOLOCK) ON Panel.Site_ID = SiteGroups.Site_ID WHERE Panel.ID = @Panel_ID" &
                                    " AND [Group].Number = @Group_Num) ,0)", connection)
                            GroupInsert1.Parameters.Add(DAL.Common.CreateParameterWithValue("@P3_ID", DbDataType.UniqueIdentifier, 16, PresentThreeID))
                            GroupInsert1.Parameters.Add(DAL.Common.CreateParameterWithValue("@Panel_ID", DbDataType.UniqueIdentifier, 16, Panel_ID))
                            GroupInsert1.Parameters.Add(DAL.Common.CreateParameterWithValue("@Group_Num", DbDataType.Int, 4, Group1))
                            GroupInsert1.ExecuteNonQuery()
                            If Not Group1 = Group2 Then
                                Dim GroupInsert2 As DbCommand = DAL.Common.GetNewCommand(
                                "INSERT INTO Present3Groups VALUES " &
                                    "(@P3_ID, " &
                                    "(SELECT [Group].ID FROM [Group] WITH (NOLOCK) " &
                                    "INNER JOIN SiteGroups WITH (NOLOCK) On SiteGroups.Group_ID = [Group].ID " &
                                    "INNER JOIN Panel WITH (NOLOCK) ON Panel.Site_ID = SiteGroups.Site_ID WHERE Panel.ID = @Panel_ID" &
                                        " AND [Group].Number = @Group_Num) ,0)", connection)
                                GroupInsert2.Parameters.Add(DAL.Common.CreateParameterWithValue("@P3_ID", DbDataType.UniqueIdentifier, 16, PresentThreeID))
                                GroupInsert2.Parameters.Add(DAL.Common.CreateParameterWithValue("@Panel_ID", DbDataType.UniqueIdentifier, 16, Panel_ID))
                                GroupInsert2.Parameters.Add(DAL.Common.CreateParameterWithValue("@Group_Num", DbDataType.Int, 4, Group2))
                                GroupInsert2.ExecuteNonQuery()
                            End If
                        End If

                        'Group Three and Group Four concat to extract
                        Dim Group3 As Integer = AscB(Mid(BitString3, R * 4 - 4 + 3, 1))
                        Dim Group4 As Integer = AscB(Mid(BitString3, R * 4 - 4 + 4, 1))
                        ' Same rules as the first pair, but the rows are tagged with 1 in the
                        ' third column.
                        If Not Group3 > Group4 AndAlso Not Group3 = 0 AndAlso Not Group4 = 0 Then
                            Dim GroupInsert3 As DbCommand = DAL.Common.GetNewCommand(
                                "INSERT INTO Present3Groups VALUES " &
                                    "(@P3_ID, " &
                                    "(SELECT [Group].ID FROM [Group] WITH (NOLOCK) " &
                                    "INNER JOIN SiteGroups WITH (NOLOCK) On SiteGroups.Group_ID = [Group].ID " &
                                    "INNER JOIN Panel WITH (NOLOCK) ON Panel.Site_ID = SiteGroups.Site_ID WHERE Panel.ID = @Panel_ID" &
                                        " AND [Group].Number = @Group_Num) ,1)", connection)
                            GroupInsert3.Parameters.Add(DAL.Common.CreateParameterWithValue("@P3_ID", DbDataType.UniqueIdentifier, 16, PresentThreeID))
                            GroupInsert3.Parameters.Add(DAL.Common.CreateParameterWithValue("@Panel_ID", DbDataType.UniqueIdentifier, 16, Panel_ID))
                            GroupInsert3.Parameters.Add(DAL.Common.CreateParameterWithValue("@Group_Num", DbDataType.Int, 4, Group3))
                            GroupInsert3.ExecuteNonQuery()
                            If Not Group3 = Group4 Then
                                Dim GroupInsert4 As DbCommand = DAL.Common.GetNewCommand(
                                    "INSERT INTO Present3Groups VALUES " &
                                        "(@P3_ID, " &
                                        "(SELECT [Group].ID FROM [Group] WITH (NOLOCK) " &
                                        "INNER JOIN SiteGroups WITH (NOLOCK) On SiteGroups.Group_ID = [Group].ID " &
                                        "INNER JOIN Panel WITH (NOLOCK) ON Panel.Site_ID = SiteGroups.Site_ID WHERE Panel.ID = @Panel_ID" &
                                            " AND [Group].Number = @Group_Num) ,1)", connection)
                                GroupInsert4.Parameters.Add(DAL.Common.CreateParameterWithValue("@P3_ID", DbDataType.UniqueIdentifier, 16, PresentThreeID))
                                GroupInsert4.Parameters.Add(DAL.Common.CreateParameterWithValue("@Panel_ID", DbDataType.UniqueIdentifier, 16, Panel_ID))
                                GroupInsert4.Parameters.Add(DAL.Common.CreateParameterWithValue("@Group_Num", DbDataType.Int, 4, Group4))
                                GroupInsert4.ExecuteNonQuery()
                            End If
                        End If
                        connection.Close()
                    End Using

                Else
                    'Set these to 0 because they aren't reaches (if so, then this won't happen).
                    'Force the set these to 0 (default values) indicating that they haven't configured any polices in the first place
                    'since it mode 0 in the panel prior to disaster.
                    Using Connection As DbConnection = DAL.Common.GetNewConnection
                        ' Readers whose bit is clear get mode 0; their child rows were already
                        ' deleted above, and none are inserted for them.
                        Using Command As DbCommand = DAL.Common.GetNewCommand(
                            "Update Present3 Set Mode = 0 WHERE ID = @P3_ID", Connection)
                            Command.Parameters.Add(DAL.Common.CreateParameterWithValue("@P3_ID", DbDataType.UniqueIdentifier, 16, PresentThreeID))
                            Connection.Open()
                            Command.ExecuteNonQuery()
                            Connection.Close()
                        End Using
                    End Using
                End If
            Next
            ' Logged once after all readers, whether or not each reader lookup found a row.
            WriteSystemLog(Site_ID.ToString, SystemTransactionType.Finished, "Disaster Recovery: Retrieve Present3")

        Else
            WriteSystemLog(Site_ID.ToString, SystemTransactionType.Failed, "Disaster Recovery: Retrieve Present3")
        End If
    End Sub

    ''' <summary>
    ''' Restores first-person-in assignments from a 255-byte controller block at address 1024, where
    ''' byte N belongs to time zone number N and its bits mark the readers that use it.
    ''' </summary>
    Public Sub DRFPI(ByVal Panel_ID As Guid, ByVal Site_ID As Guid, ByVal SerialNumber As String)

        'Tags the Panel data as potentially invalid.
        WriteSystemLog(Site_ID.ToString, SystemTransactionType.Attempt, "Disaster Recovery: Retrieve First Person In")

        'Stores values from CP during poll.
        Dim FPI_Bitstring As String = Nothing
        Dim Holiday_Groups As String = Nothing
        ' HolidayGroups is passed only to satisfy the poll; the 255 bytes land in FPI_Bitstring.
        Dim Result As Boolean = PollEpromStatus(SerialNumber, Holiday_Groups, 1024, 255, 2, 0, FPI_Bitstring)

        If Result = True Then
            ' Runs only after a successful read: it clears every FirstPersonIn row tied to a
            ' reader on this panel, so the inserts start from an empty set.
            Using Connection1 As DbConnection = DAL.Common.GetNewConnection
                Using Delete As DbCommand = DAL.Common.GetNewCommand(
                    "DELETE FROM FirstPersonIn FROM FirstPersonIn INNER JOIN Reader ON Reader.ID = FirstPersonIn.Reader_ID WHERE Reader.Panel_ID = @Panel_ID ", Connection1)
                    Delete.Parameters.Add(DAL.Common.CreateParameterWithValue("@Panel_ID", DbDataType.UniqueIdentifier, 16, Panel_ID))
                    Connection1.Open()
                    Delete.ExecuteNonQuery()
                    Connection1.Close()
                End Using
            End Using
            Using Insert As DbConnection = DAL.Common.GetNewConnection
                ' Both foreign keys are resolved by subquery: the reader by panel and reader
                ' number, and the time zone through SiteTimeZones by site and time zone number.
                Using Command As DbCommand = DAL.Common.GetNewCommand(
                    "INSERT INTO FirstPersonIn (Reader_ID, TimeZone_ID) VALUES ( " &
                    "(SELECT ID FROM Reader WITH (NOLOCK) WHERE Panel_ID = @Panel_ID AND Number = @Counter), " &
                    "(SELECT TimeZone_ID FROM SiteTimeZones WITH (NOLOCK) WHERE Site_ID = @Site_ID AND TimeZoneNumber = @TZ_Num))", Insert)
                    Command.Parameters.Add(DAL.Common.CreateParameterWithValue("@Panel_ID", DbDataType.UniqueIdentifier, 16, Panel_ID))
                    Command.Parameters.Add(DAL.Common.CreateParameterWithValue("@Site_ID", DbDataType.UniqueIdentifier, 16, Site_ID))
                    ' @TZ_Num and @Counter are created without values and are set in the loop
                    ' before each execution.
                    Command.Parameters.Add(DAL.Common.CreateParameter("@TZ_Num", DbDataType.Int, 4))
                    Command.Parameters.Add(DAL.Common.CreateParameter("@Counter", DbDataType.Int, 4))
                    Insert.Open()

                    For index_a As Integer = 1 To 255
                        ' Asc gives the byte value; a zero byte means no reader uses this time
                        ' zone, so the whole byte is skipped.
                        Dim NewBit As Integer = Asc(Mid(FPI_Bitstring, index_a, 1))
                        If NewBit <> 0 Then
                            Command.Parameters("@TZ_Num").Value = index_a
                            Dim res1 As Long = Asc(Mid(FPI_Bitstring, index_a, 1))
                            Dim bitstring As String = calcdec2bin(res1)
                            ' Counts down from 8 as the bit string is walked, so the first
                            ' character maps to reader 8. For byte 5 rendered as 00000101, readers
                            ' 3 and 1 each get a row for this time zone.
                            Dim counter As Integer = 8
                            For Each number As Char In bitstring
                                If number = "1" Then
                                    Command.Parameters("@Counter").Value = counter
                                    ' Each set bit inserts one row on the same reused command,
                                    ' since only the two number parameters differ.
                                    Command.ExecuteNonQuery()
                                End If
                                counter = counter - 1
                            Next ' number
                        End If
                    Next

                    Insert.Close()
                End Using
            End Using

            WriteSystemLog(Site_ID.ToString, SystemTransactionType.Finished, "Disaster Recovery: Retrieve First Person In")
        Else
            WriteSystemLog(Site_ID.ToString, SystemTransactionType.Failed, "Disaster Recovery: Retrieve First Person In")
        End If
    End Sub


    ''' <summary>
    ''' Restores each input's time zone and shunt-only mode from two controller blocks, each Inputs
    ''' bytes long, with one byte per input in number order.
    ''' </summary>
    Public Sub DRScheduleAssignmentInputs(ByVal Panel_ID As Guid, ByVal Site_ID As Guid, ByVal SerialNumber As String, ByVal Inputs As Integer, ByVal Default_TimeZone_ID As Guid)

        Dim Timezones As String = Nothing
        Dim Modes As String = Nothing
        Dim Holiday_Groups As String = Nothing

        'Tags the Panel data as potentially invalid.
        WriteSystemLog(Site_ID.ToString, SystemTransactionType.Attempt, "Disaster Recovery: Retrieve Input Schedule Assignment")

        'get timezones
        Dim Timezones_Result As Boolean = PollEpromStatus(SerialNumber, Holiday_Groups, 1056, Inputs, 0, 0, Timezones)
        ' Address 1056 supplies the time zone numbers and address 1184 the modes; both are read
        ' with the same length, so input i uses byte i of each.
        Dim Modes_Result As Boolean = PollEpromStatus(SerialNumber, Holiday_Groups, 1184, Inputs, 0, 0, Modes)

        ' VB applies the = before And, so this is true only when both polls succeeded.
        If Timezones_Result And Modes_Result = True Then
            Dim objCommand As DbCommand
            Dim objConnection As DbConnection
            Dim IsShuntOnly As Integer             ' this is set true for Timezone 2, and false for others
            objConnection = DAL.Common.GetNewConnection
            ' One connection stays open across all input updates and is closed after the loop.
            objConnection.Open()

            For i As Integer = 1 To Inputs
                ' A mode byte of 2 marks the input as shunt-only (1); a byte of 1 and every other
                ' value give 0.
                Select Case AscB(Mid(Modes, i, 1))
                    Case CByte("2") : IsShuntOnly = 1
                    Case CByte("1") : IsShuntOnly = 0
                    Case Else : IsShuntOnly = 0
                End Select
                ' The time zone is chosen while the SQL text is built: bytes 0 and 255 each write
                ' a fixed ID literal into the statement, and any other number is resolved by
                ' subquery. Because the COUNT wrapper always returns one row, a number the site
                ' does not define falls back to the default ID rather than NULL.
                objCommand = DAL.Common.GetNewCommand(
                    "UPDATE Input SET TimeZone_ID = " &
                    If(AscB(Mid(Timezones, i, 1)) = 0, "'846E966E-0000-0000-0000-0000846E966E'",
                       If(AscB(Mid(Timezones, i, 1)) = 255, "'846E966E-2400-2400-2400-2400846E966E'",
                    "(SELECT CASE WHEN COUNT(TimeZone_ID) > 0 " &
                    " THEN (SELECT TimeZone_ID FROM SiteTimeZones WITH (NOLOCK) WHERE Site_ID = @Site_ID AND TimeZoneNumber = @TZ_Num) " &
                    "ELSE  @Default_TimeZone_ID " &
                        "END " &
                    "FROM SiteTimeZones WITH (NOLOCK) " &
                    "WHERE Site_ID = @Site_ID AND TimeZoneNumber = @TZ_Num) ")) &
                        ", Mode = @Mode WHERE Panel_ID = @Panel_ID AND Number = @Number", objConnection)
                objCommand.Parameters.Add(DAL.Common.CreateParameterWithValue("@Panel_ID", DbDataType.UniqueIdentifier, 16, Panel_ID))
                objCommand.Parameters.Add(DAL.Common.CreateParameterWithValue("@Site_ID", DbDataType.UniqueIdentifier, 16, Site_ID))
                objCommand.Parameters.Add(DAL.Common.CreateParameterWithValue("@Number", DbDataType.Int, 4, i))
                ' @TZ_Num and @Default_TimeZone_ID are bound every time, though the statement
                ' refers to them only when the byte is neither 0 nor 255.
                objCommand.Parameters.Add(DAL.Common.CreateParameterWithValue("@TZ_Num", DbDataType.Int, 4, CInt(AscB(Mid(Timezones, i, 1)))))
                objCommand.Parameters.Add(DAL.Common.CreateParameterWithValue("@Mode", DbDataType.Int, 4, IsShuntOnly))
                objCommand.Parameters.Add(DAL.Common.CreateParameterWithValue("@Default_TimeZone_ID", DbDataType.UniqueIdentifier, 16, Default_TimeZone_ID))
                ' The update matches on panel and input number, so an input with no row changes
                ' nothing and raises no error.
                objCommand.ExecuteNonQuery()
            Next
            objConnection.Close()

            WriteSystemLog(Site_ID.ToString, SystemTransactionType.Finished, "Disaster Recovery: Retrieve Input Schedule Assignment")
        Else
            WriteSystemLog(Site_ID.ToString, SystemTransactionType.Failed, "Disaster Recovery: Retrieve Input Schedule Assignment")
        End If
    End Sub

    ''' <summary>
    ''' Restores auxiliary-output time zones from a 16-byte block at address 1361, byte i for output
    ''' i; unlike the input and door restores, no mode or flag is written.
    ''' </summary>
    Public Sub DRScheduleAssignmentAuxOutputs(ByVal Panel_ID As Guid, ByVal Site_ID As Guid, ByVal SerialNumber As String, ByVal AuxOutputs As Integer, ByVal Default_TimeZone_ID As Guid)

        Dim Timezones As String = Nothing
        Dim Holiday_Groups As String = Nothing

        'Tags the Panel data as potentially invalid.
        WriteSystemLog(Site_ID.ToString, SystemTransactionType.Attempt, "Disaster Recovery: Retrieve Auxiliary Output Schedule Assignment")

        'AuxList Polling, get timezones
        Dim Timezones_Result As Boolean = PollEpromStatus(SerialNumber, Holiday_Groups, 1361, 16, 0, 0, Timezones)

        If Timezones_Result = True Then

            Dim objCommand As DbCommand
            Dim objConnection As DbConnection
            objConnection = DAL.Common.GetNewConnection
            objConnection.Open()

            ' Output numbers are 1-based and follow the block's byte order.
            For i As Integer = 1 To AuxOutputs
                ' The literals and the subquery end with a space because the next fragment starts
                ' directly with WHERE; without it the value would run into the keyword. Bytes 0
                ' and 255 map to the same fixed IDs as in the input restore.
                objCommand = DAL.Common.GetNewCommand(
                    "UPDATE AuxiliaryOutput SET TimeZone_ID = " &
                    If(AscB(Mid(Timezones, i, 1)) = 0, "'846E966E-0000-0000-0000-0000846E966E' ",
                       If(AscB(Mid(Timezones, i, 1)) = 255, "'846E966E-2400-2400-2400-2400846E966E' ",
                        "(SELECT CASE WHEN COUNT(TimeZone_ID) > 0 " &
                        " THEN (SELECT TimeZone_ID FROM SiteTimeZones WITH (NOLOCK) WHERE Site_ID = @Site_ID AND TimeZoneNumber = @TZ_Num) " &
                        "ELSE  @Default_TimeZone_ID " &
                            "END " &
                        "FROM SiteTimeZones WITH (NOLOCK) " &
                        "WHERE Site_ID = @Site_ID AND TimeZoneNumber = @TZ_Num) ")) &
                    "WHERE Panel_ID = @Panel_ID AND Number = @Number", objConnection)
                objCommand.Parameters.Add(DAL.Common.CreateParameterWithValue("@Panel_ID", DbDataType.UniqueIdentifier, 16, Panel_ID))
                objCommand.Parameters.Add(DAL.Common.CreateParameterWithValue("@Site_ID", DbDataType.UniqueIdentifier, 16, Site_ID))
                objCommand.Parameters.Add(DAL.Common.CreateParameterWithValue("@Number", DbDataType.Int, 4, i))
                objCommand.Parameters.Add(DAL.Common.CreateParameterWithValue("@TZ_Num", DbDataType.Int, 4, CInt(AscB(Mid(Timezones, i, 1)))))
                objCommand.Parameters.Add(DAL.Common.CreateParameterWithValue("@Default_TimeZone_ID", DbDataType.UniqueIdentifier, 16, Default_TimeZone_ID))
                objCommand.ExecuteNonQuery()
            Next
            objConnection.Close()

            WriteSystemLog(Site_ID.ToString, SystemTransactionType.Finished, "Disaster Recovery: Retrieve Auxiliary Output Schedule Assignment")
        Else
            WriteSystemLog(Site_ID.ToString, SystemTransactionType.Failed, "Disaster Recovery: Retrieve Auxiliary Output Schedule Assignment")
        End If
    End Sub

    ''' <summary>
    ''' Restores door time zones and shunt-only flags from a 9-byte block at address 912: byte 1 is
    ''' a bit mask of shunt flags, and bytes 2 to 9 are the time zone numbers for doors 1 to 8.
    ''' </summary>
    Public Sub DRScheduleAssignmentDoors(ByVal Panel_ID As Guid, ByVal Site_ID As Guid, ByVal SerialNumber As String, ByVal Doors As Integer, ByVal Default_TimeZone_ID As Guid)

        Dim Timezones As String = Nothing
        Dim Holiday_Groups As String = Nothing

        ' Here the poll runs before the Attempt entry is logged, while the other methods log
        ' first.
        Dim Timezones_Result As Boolean = PollEpromStatus(SerialNumber, Holiday_Groups, 912, 9, 0, 0, Timezones)

        'Tags the Panel data as potentially invalid.
        WriteSystemLog(Site_ID.ToString, SystemTransactionType.Attempt, "Disaster Recovery: Retrieve Door Schedule Assignment")

        If Timezones_Result = True Then

            ' The first byte is used only as a mask; it becomes a bit string that the loop reads
            ' from the right.
            Dim ShuntOnly As Long = AscB(Mid(Timezones, 1, 1))
            Dim BitString As String = calcdec2bin(ShuntOnly)

            Dim objCommand As DbCommand
            Dim objConnection As DbConnection
            objConnection = DAL.Common.GetNewConnection
            objConnection.Open()
            ' Starts at the last character for door 1 and moves one left per door, so door N uses
            ' character 9-N; with a mask of 6 rendered as 00000110, door 1 gets 0 and doors 2 and
            ' 3 get 1.
            Dim MaskCount As Integer = 8
            For i As Integer = 1 To Doors
                ' The time zone byte for door i sits at position i + 1 because byte 1 holds the
                ' mask; bytes 0 and 255 again map to fixed IDs.
                objCommand = DAL.Common.GetNewCommand(
                    "UPDATE Door SET TimeZone_ID = " &
                    If(AscB(Mid(Timezones, i + 1, 1)) = 0, "'846E966E-0000-0000-0000-0000846E966E'",
                       If(AscB(Mid(Timezones, i + 1, 1)) = 255, "'846E966E-2400-2400-2400-2400846E966E'",
                        "(SELECT CASE WHEN COUNT(TimeZone_ID) > 0 " &
                        " THEN (SELECT TimeZone_ID FROM SiteTimeZones WITH (NOLOCK) WHERE Site_ID = @Site_ID AND TimeZoneNumber = @TZ_Num) " &
                        "ELSE  @Default_TimeZone_ID " &
                            "END " &
                        "FROM SiteTimeZones WITH (NOLOCK) " &
                        "WHERE Site_ID = @Site_ID AND TimeZoneNumber = @TZ_Num) ")) &
                    ", ShuntOnly = @ShuntOnly WHERE Panel_ID = @Panel_ID AND Number = @Number", objConnection)
                objCommand.Parameters.Add(DAL.Common.CreateParameterWithValue("@Panel_ID", DbDataType.UniqueIdentifier, 16, Panel_ID))
                objCommand.Parameters.Add(DAL.Common.CreateParameterWithValue("@Site_ID", DbDataType.UniqueIdentifier, 16, Site_ID))
                objCommand.Parameters.Add(DAL.Common.CreateParameterWithValue("@Number", DbDataType.Int, 4, i))
                objCommand.Parameters.Add(DAL.Common.CreateParameterWithValue("@TZ_Num", DbDataType.Int, 4, CInt(AscB(Mid(Timezones, i + 1, 1)))))
                ' CInt turns the single "0" or "1" character into the flag value.
                objCommand.Parameters.Add(DAL.Common.CreateParameterWithValue("@ShuntOnly", DbDataType.Int, 4, CInt(Mid(BitString, MaskCount, 1))))
                objCommand.Parameters.Add(DAL.Common.CreateParameterWithValue("@Default_TimeZone_ID", DbDataType.UniqueIdentifier, 16, Default_TimeZone_ID))
                objCommand.ExecuteNonQuery()

                MaskCount = MaskCount - 1
            Next
            objConnection.Close()

            WriteSystemLog(Site_ID.ToString, SystemTransactionType.Finished, "Disaster Recovery: Retrieve Door Schedule Assignment")
        Else
            WriteSystemLog(Site_ID.ToString, SystemTransactionType.Failed, "Disaster Recovery: Retrieve Door Schedule Assignment")
        End If
    End Sub

    ''' <summary>
    ''' Restores reader time zones and on/off modes: an 8-byte block at 4656 holds one time zone
    ''' number per reader, and a 16-byte block at 4608 holds the on-modes for readers 1 to 8
    ''' followed by their off-modes.
    ''' </summary>
    Public Sub DRScheduleAssignmentReaders(ByVal Panel_ID As Guid, ByVal Site_ID As Guid, ByVal SerialNumber As String, ByVal Readers As Integer, ByVal Default_TimeZone_ID As Guid)

        Dim Timezones As String = Nothing
        Dim Modes As String = Nothing
        Dim Holiday_Groups As String = Nothing

        'Tags the Panel data as potentially invalid.
        WriteSystemLog(Site_ID.ToString, SystemTransactionType.Attempt, "Disaster Recovery: Retrieve Reader Schedule Assignment")

        'on and off timezones are stored together as one thing, and it's kind of a mess.
        'available modes are 1 (present 1), 2 (present 3), 3 (supervised), 4 (5 state 1),
        Dim Timezones_Result As Boolean = PollEpromStatus(SerialNumber, Holiday_Groups, 4656, 8, 0, 0, Timezones)
        ' Both blocks must be read successfully before any reader row changes.
        Dim Modes_Result As Boolean = PollEpromStatus(SerialNumber, Holiday_Groups, 4608, 16, 0, 0, Modes)

        If Timezones_Result And Modes_Result = True Then


            Dim objCommand As DbCommand
            Dim objConnection As DbConnection
            objConnection = DAL.Common.GetNewConnection
            objConnection.Open()
            ' Reader numbers index both blocks from 1, and the time zone is resolved the same way
            ' as in the other schedule restores.
            For i As Integer = 1 To Readers
                objCommand = DAL.Common.GetNewCommand(
                    "UPDATE Reader SET TimeZone_ID = " &
                    If(AscB(Mid(Timezones, i, 1)) = 0, "'846E966E-0000-0000-0000-0000846E966E'",
                       If(AscB(Mid(Timezones, i, 1)) = 255, "'846E966E-2400-2400-2400-2400846E966E'",
                        "(SELECT CASE WHEN COUNT(TimeZone_ID) > 0 " &
                        " THEN (SELECT TimeZone_ID FROM SiteTimeZones WITH (NOLOCK) WHERE Site_ID = @Site_ID AND TimeZoneNumber = @TZ_Num) " &
                        "ELSE  @Default_TimeZone_ID " &
                            "END " &
                        "FROM SiteTimeZones WITH (NOLOCK) " &
                        "WHERE Site_ID = @Site_ID AND TimeZoneNumber = @TZ_Num) ")) &
                    ", TimeZoneOnMode = @OnMode, TimeZoneOffMode = @OffMode WHERE Panel_ID = @Panel_ID AND Number = @Number", objConnection)
                objCommand.Parameters.Add(DAL.Common.CreateParameterWithValue("@Panel_ID", DbDataType.UniqueIdentifier, 16, Panel_ID))
                objCommand.Parameters.Add(DAL.Common.CreateParameterWithValue("@Site_ID", DbDataType.UniqueIdentifier, 16, Site_ID))
                objCommand.Parameters.Add(DAL.Common.CreateParameterWithValue("@Number", DbDataType.Int, 4, i))
                objCommand.Parameters.Add(DAL.Common.CreateParameterWithValue("@TZ_Num", DbDataType.Int, 4, CInt(AscB(Mid(Timezones, i, 1)))))
                ' The stored mode is one less than the byte, so a byte of 2 is written as 1.
                objCommand.Parameters.Add(DAL.Common.CreateParameterWithValue("@OnMode", DbDataType.Int, 4, AscB(Mid(Modes, i, 1)) - 1))
                ' Off-modes follow the eight on-mode bytes, so reader 3 reads its on-mode from
                ' byte 3 and its off-mode from byte 11.
                objCommand.Parameters.Add(DAL.Common.CreateParameterWithValue("@OffMode", DbDataType.Int, 4, AscB(Mid(Modes, (i + 8), 1)) - 1))
                objCommand.Parameters.Add(DAL.Common.CreateParameterWithValue("@Default_TimeZone_ID", DbDataType.UniqueIdentifier, 16, Default_TimeZone_ID))
                objCommand.ExecuteNonQuery()

            Next
            objConnection.Close()

            WriteSystemLog(Site_ID.ToString, SystemTransactionType.Finished, "Disaster Recovery: Retrieve Reader Schedule Assignment")
        Else
            WriteSystemLog(Site_ID.ToString, SystemTransactionType.Failed, "Disaster Recovery: Retrieve Reader Schedule Assignment")
        End If
    End Sub

#End Region


End Class
