Imports System.Data.Common
Imports JallaTra.DAL

Partial Friend Class DisasterRecovery
    ''' <summary>
    ''' The panel is addressed by SerialNumber for every read and by Panel_ID for every write, while
    ''' Site_ID tags each log entry and selects the default time zone. Statements run one at a time,
    ''' each on a fresh connection with no shared transaction, so a failure part way through leaves
    ''' the earlier steps written and the later ones untouched.
    ''' </summary>
    Public Shared Sub DR(ByVal SerialNumber As String, ByVal Panel_ID As Guid, ByVal Panel_Type As Integer, ByVal Options As String, ByVal Site_ID As Guid)
        ' Hardware limits set by the Select below; they size the byte counts asked of the panel
        ' and the loops that write rows. Types 4 and 5 set only NumReaders and FloorCount, so
        ' MaxDoors, MaxInputs and MaxAuxOutputs stay 0 for them.
        Dim MaxDoors As Integer
        Dim MaxInputs As Integer
        Dim MaxAuxOutputs As Integer
        Dim NumReaders As Integer
        ' Result of the most recent poll; each step overwrites it, so a test of commsOK reflects
        ' only the call made just before it.
        Dim commsOK As Boolean = False
        ' Text left by the last poll, read as one character per byte: byte n of a block is
        ' AscB(Mid(timedata, n, 1)). It is cleared between steps.
        Dim timedata As String = Nothing
        Dim strStatus As String = Nothing
        ' Scratch text reused by several steps: a single 15-character name slot, or a
        ' comma-separated list of zero-padded byte values built by concatenation, which is why it
        ' has to be Nothing before each list is built.
        Dim dBank As String = Nothing
        ' Statement text; most steps place values such as output, group and door numbers straight
        ' into it rather than binding parameters.
        Dim sql As String = Nothing
        Dim tmp As String
        ' Dual custody on-mode and off-mode byte values of the current door, held as decimal text
        ' and set back to "0" for every door.
        Dim doordatapartone As String
        Dim doordataparttwo As String
        ' Set only for types 4 and 5 (40 or 16); the floor branch passes it to the floor schedule
        ' and elevator group helpers.
        Dim FloorCount As Integer

        ' Written before the type check, so an unsupported type leaves a Started entry with no
        ' matching Finished entry.
        WriteSystemLog(Site_ID.ToString, SystemTransactionType.Started, "Disaster Recovery Process Starting")

        ' Example: type 2 gives 2 doors, 2 readers, 8 inputs and 4 auxiliary outputs; type 3 has
        ' one door but two readers, which is why NumReaders is set apart from MaxDoors.
        Select Case Panel_Type
            Case 0
                MaxDoors = 8
                NumReaders = 8
                MaxInputs = 16
                MaxAuxOutputs = 16
            ' Type 1 has half the doors and readers of type 0 but the same 16 inputs and 16
            ' auxiliary outputs.
            Case 1
                MaxDoors = 4
                NumReaders = 4
                MaxInputs = 16
                MaxAuxOutputs = 16
            Case 2
                MaxDoors = 2
                NumReaders = 2
                MaxInputs = 8
                MaxAuxOutputs = 4
            Case 3
                MaxDoors = 1
                NumReaders = 2
                MaxInputs = 2
                MaxAuxOutputs = 1
            ' Types 4 and 5 carry floors instead of doors and take the floor branch further down.
            Case 4
                NumReaders = 2
                FloorCount = 40
            Case 5
                NumReaders = 2
                FloorCount = 16
            ' Type 10 has 8 doors and readers but no inputs or auxiliary outputs; the later input,
            ' output, IOCB, global I/O, default output and DIP switch steps all skip it.
            Case 10
                MaxDoors = 8
                NumReaders = 8
                MaxInputs = 0
                MaxAuxOutputs = 0
            Case 6, 7, 8, 9
                '2N,4N, WEB, and IP6N do not support DR
                Exit Sub
            ' Any other value returns at once as well, before Options is looked at.
            Case Else
                Exit Sub
        End Select

        ' Options is matched as text: "2" restores schedules and holidays, "4" credentials, and
        ' "6" all three with schedules and holidays first. Any other value, Nothing included, runs
        ' none of them and the panel read still continues.
        Select Case Options
            Case "2"
                Call DRSchedules(Site_ID, SerialNumber)
                Call DRHolidays(Site_ID, SerialNumber)
            Case "4"
                Call DRCredentials(Panel_ID, Site_ID, SerialNumber)
            Case "6"
                Call DRSchedules(Site_ID, SerialNumber)
                Call DRHolidays(Site_ID, SerialNumber)
                Call DRCredentials(Panel_ID, Site_ID, SerialNumber)
        End Select

        ' The unit name sits in a 15-byte block, but only the first 14 characters of it are kept
        ' below.
        WriteSystemLog(Site_ID.ToString, SystemTransactionType.Attempt, "Disaster Recovery: Retrieve Access Control Unit Name")
        ' Every step calls PollEpromStatus the same way: serial number, status text, start
        ' address, byte count, a further argument and the buffer it fills, with the Boolean result
        ' gating the decode.
        commsOK = PollEpromStatus(SerialNumber, strStatus, &HC0L, 15, 0, timedata)
        If commsOK Then
            ' Carriage returns and NUL padding are removed, so an unused name area turns into
            ' spaces or empty text; trailing spaces are trimmed when the value is bound.
            dBank = Mid(timedata, 1, 14).Replace(vbCr, "")
            dBank = dBank.Replace(vbNullChar, "")
            If dBank <> " " Or dBank <> "" Then
                ' The Using blocks dispose the connection and command even if ExecuteNonQuery
                ' throws.
                Using cn As DbConnection = DAL.Common.GetNewConnection()
                    Using cmd As DbCommand = GetNewCommand("UPDATE Panel Set Name = @Name WHERE ID = @Panel_ID ", cn)
                        cmd.Parameters.Add(CreateParameterWithValue("@Panel_ID", DbDataType.UniqueIdentifier, 16, Panel_ID))
                        ' TrimEnd drops the space padding, so "Lobby         " is stored as
                        ' "Lobby"; the 50-character parameter is well above the 14 characters
                        ' read.
                        cmd.Parameters.Add(CreateParameterWithValue("@Name", DbDataType.NVarChar, 50, dBank.TrimEnd()))

                        cn.Open()
                        cmd.ExecuteNonQuery()
                        cn.Close()
                    End Using
                End Using
            End If
            ' Finished or Failed depends only on the poll result, not on whether a Panel row was
            ' updated; a missing Panel row still logs Finished.
            WriteSystemLog(Site_ID.ToString, SystemTransactionType.Finished, "Disaster Recovery: Retrieve Access Control Unit Name")
        Else
            ' A failed read leaves the stored panel name as it was.
            WriteSystemLog(Site_ID.ToString, SystemTransactionType.Failed, "Disaster Recovery: Retrieve Access Control Unit Name")
        End If

        ' Types 0 to 3 and 10 take the door branch. Types 4 and 5 take the floor branch below.
        If Panel_Type <= 3 OrElse Panel_Type = 10 Then 'Only Read for Doors
            ' Every step clears the shared locals before its poll; the list-building loops append
            ' to dBank and DoorTimer-style strings and would otherwise carry text over from the
            ' previous step.
            timedata = Nothing
            strStatus = Nothing
            dBank = Nothing
            ' 1-based counter: in the name loop it is the door number, and in the save loop
            ' further down it becomes a character offset that advances by 3.
            Dim counter As Integer = 1

            'Door Names
            WriteSystemLog(Site_ID.ToString, SystemTransactionType.Attempt, "Disaster Recovery: Retrieve Door Name")
            ' Holds up to 8 names, indexes 0 to 7, the largest MaxDoors in the door branch;
            ' entries left Nothing are turned into empty text when saved.
            Dim DoorName(7) As String
            ' Each door name takes a 15-byte slot starting at &HA00, so 4 doors ask for 60 bytes
            ' and 8 doors for 120.
            commsOK = PollEpromStatus(SerialNumber, strStatus, &HA00L, MaxDoors * 15, 0, timedata)
            ' In Visual Basic string comparison Nothing equals empty text, so this test rejects
            ' both an unset and an empty result.
            If commsOK AndAlso timedata <> Nothing Then
                ' Step 15 lands on the start of each slot: with 4 doors i is 1, 16, 31 and 46 for
                ' doors 1 to 4. The array bounds hold as long as the returned text covers at most
                ' 8 slots.
                For i As Integer = 1 To Len(timedata) Step 15
                    ' A slot of NUL padding becomes empty text here, and TrimEnd on save removes
                    ' any trailing spaces.
                    dBank = Mid(timedata, i, 15).Replace(vbCr, "")
                    dBank = dBank.Replace(vbNullChar, "")
                    If dBank <> " " Or dBank <> "" Then
                        ' counter rises for every slot, so door n always lands in DoorName(n-1).
                        DoorName(counter - 1) = dBank
                    End If
                    counter += 1
                Next
                WriteSystemLog(Site_ID.ToString, SystemTransactionType.Finished, "Disaster Recovery: Retrieve Door Name")
            Else
                ' A failed read leaves every DoorName entry Nothing; the save loop still runs for
                ' each door and writes an empty name.
                WriteSystemLog(Site_ID.ToString, SystemTransactionType.Failed, "Disaster Recovery: Retrieve Door Name")
            End If
            timedata = Nothing
            strStatus = Nothing
            dBank = Nothing
            counter = 1

            'Door Timer
            WriteSystemLog(Site_ID.ToString, SystemTransactionType.Attempt, "Disaster Recovery: Retrieve Door Relay Unlock Timer")
            ' Built as comma-separated two-digit values, one per door; the door update below cuts
            ' it into 3-character windows, so this layout and that step must stay in step with
            ' each other.
            Dim DoorTimer As String = Nothing
            ' One byte per door at &H311; each unlock time is the byte value itself, written as
            ' decimal text.
            commsOK = PollEpromStatus(SerialNumber, strStatus, &H311L, MaxDoors, 0, timedata)
            If commsOK AndAlso timedata <> Nothing Then
                For i As Integer = 1 To Len(timedata)
                    ' Example, with ZPad giving two digits: bytes 5, 12 and 30 produce "05,12,30";
                    ' the IIf leaves out the comma after the last entry.
                    DoorTimer = DoorTimer & ZPad(AscB(Mid(timedata, i, 1)), 2) & IIf(i = Len(timedata), "", ",")
                Next
                WriteSystemLog(Site_ID.ToString, SystemTransactionType.Finished, "Disaster Recovery: Retrieve Door Relay Unlock Timer")
            Else
                WriteSystemLog(Site_ID.ToString, SystemTransactionType.Failed, "Disaster Recovery: Retrieve Door Relay Unlock Timer")
            End If
            ' dBank is not cleared here; it is still Nothing from the reset after the name loop,
            ' which the held-open list below relies on because it appends to dBank.
            timedata = Nothing
            strStatus = Nothing
            counter = 1

            'Door Held Timer
            WriteSystemLog(Site_ID.ToString, SystemTransactionType.Attempt, "Disaster Recovery: Retrieve Door Held Open Timer")
            ' One Long per door; each value joins two bytes of the 16-byte block read next.
            Dim DoorHeldTimer(7) As Long
            ' Always 16 bytes whatever MaxDoors is: bytes 1 to 8 are taken as the low part and
            ' bytes 9 to 16 as the high part for doors 1 to 8.
            commsOK = PollEpromStatus(SerialNumber, strStatus, &H401L, 16, 0, timedata)
            If commsOK AndAlso timedata <> Nothing Then
                For i As Integer = 1 To Len(timedata)
                    ' Each byte becomes a three-digit entry plus comma, so entry k starts at
                    ' character 4k-3: entry 1 at 1, entry 9 at 33.
                    dBank = dBank & ZPad(AscB(Mid(timedata, i, 1)), 3) & IIf(i = Len(timedata), "", ",")
                Next

                ' Only the first MaxDoors pairs are decoded; counter-1 equals i-1 here, so both
                ' walk the array together.
                For i As Integer = 1 To MaxDoors
                    ' For door i the high part comes from the 4-character window at 4i+28, which
                    ' for door 1 is the comma plus entry 9, and the low part from the window at
                    ' 4i-4 (1 for door 1), which holds entry i. Commas are stripped, Hex turns
                    ' each number to hex text and the high text goes first. Example: entry 9 = 1
                    ' and entry 1 = 44 give "1" & "2C" = "12C", which is 300 as a hex number.
                    DoorHeldTimer(counter - 1) = Convert.ToInt64(HexToDecimal(CStr(Hex(Mid(dBank, (i * 4) + 28, 4).Replace(",", ""))) & CStr(Hex(Mid(dBank, If(i = 1, i, ((i * 4) - 4)), 4).Replace(",", "")))))
                    counter += 1
                Next
                WriteSystemLog(Site_ID.ToString, SystemTransactionType.Finished, "Disaster Recovery: Retrieve Door Held Open Timer")
            Else
                WriteSystemLog(Site_ID.ToString, SystemTransactionType.Failed, "Disaster Recovery: Retrieve Door Held Open Timer")
            End If
            timedata = Nothing
            strStatus = Nothing
            dBank = Nothing
            counter = 1

            'Door Mode
            WriteSystemLog(Site_ID.ToString, SystemTransactionType.Attempt, "Disaster Recovery: Retrieve Door Mode")
            ' One code per door; an entry stays Nothing when the read fails or the byte is none of
            ' the six mapped values, and OperationMode is then written as empty text.
            Dim DoorMode(7) As String
            commsOK = PollEpromStatus(SerialNumber, strStatus, &H411L, MaxDoors, 0, timedata)
            If commsOK AndAlso timedata <> Nothing Then
                For i As Integer = 1 To Len(timedata)
                    ' Byte to stored mode: 0→0, 1→1, 128→2, 2→3, 3→4, 4→5; for example a door byte
                    ' of 128 is saved as OperationMode 2. The index follows i, so the text must
                    ' not exceed 8 bytes.
                    Select Case AscB(Mid(timedata, i, 1))
                        Case CByte("000")
                            DoorMode(i - 1) = "0"
                        Case CByte("001")
                            DoorMode(i - 1) = "1"
                        Case CByte("128")
                            DoorMode(i - 1) = "2"
                        Case CByte("002")
                            DoorMode(i - 1) = "3"
                        Case CByte("003")
                            DoorMode(i - 1) = "4"
                        Case CByte("004")
                            DoorMode(i - 1) = "5"
                    End Select
                Next
                WriteSystemLog(Site_ID.ToString, SystemTransactionType.Finished, "Disaster Recovery: Retrieve Door Mode")
            Else
                WriteSystemLog(Site_ID.ToString, SystemTransactionType.Failed, "Disaster Recovery: Retrieve Door Mode")
            End If
            timedata = Nothing
            strStatus = Nothing
            dBank = Nothing
            counter = 1

            'Door Accessibility Timer
            WriteSystemLog(Site_ID.ToString, SystemTransactionType.Attempt, "Disaster Recovery: Retrieve Door Extended Entry Timer")
            Dim DoorAccessibilityTimer As String = Nothing
            ' Extended-entry unlock time per door at &H6E0, one byte each, built in the same
            ' two-digit comma layout as DoorTimer and cut the same way in the save loop.
            commsOK = PollEpromStatus(SerialNumber, strStatus, &H6E0L, MaxDoors, 0, timedata)
            If commsOK AndAlso timedata <> Nothing Then
                For i As Integer = 1 To Len(timedata)
                    DoorAccessibilityTimer = DoorAccessibilityTimer & ZPad(AscB(Mid(timedata, i, 1)), 2) & IIf(i = Len(timedata), "", ",")
                Next
                WriteSystemLog(Site_ID.ToString, SystemTransactionType.Finished, "Disaster Recovery: Retrieve Door Extended Entry Timer")
            Else
                WriteSystemLog(Site_ID.ToString, SystemTransactionType.Failed, "Disaster Recovery: Retrieve Door Extended Entry Timer")
            End If
            timedata = Nothing
            strStatus = Nothing
            counter = 1

            'Door Accessibility Held Open Timer
            WriteSystemLog(Site_ID.ToString, SystemTransactionType.Attempt, "Disaster Recovery: Retrieve Door Extended Door Held Open")
            Dim DoorAccessibilityHeldOpenTimer As String = Nothing
            ' Extended held-open time per door at &H6E8, one byte each, in the same layout.
            commsOK = PollEpromStatus(SerialNumber, strStatus, &H6E8L, MaxDoors, 0, timedata)
            If commsOK AndAlso timedata <> Nothing Then
                For i As Integer = 1 To Len(timedata)
                    DoorAccessibilityHeldOpenTimer = DoorAccessibilityHeldOpenTimer & ZPad(AscB(Mid(timedata, i, 1)), 2) & IIf(i = Len(timedata), "", ",")
                Next
                WriteSystemLog(Site_ID.ToString, SystemTransactionType.Finished, "Disaster Recovery: Retrieve Door Extended Door Held Open")
            Else
                WriteSystemLog(Site_ID.ToString, SystemTransactionType.Failed, "Disaster Recovery: Retrieve Door Extended Door Held Open")
            End If
            timedata = Nothing
            strStatus = Nothing
            counter = 1

            'Force and Held Timers
            WriteSystemLog(Site_ID.ToString, SystemTransactionType.Attempt, "Disaster Recovery: Retrieve Door Alarm Forces/Held Open")
            Dim DoorAlarmForcesOutput As String() = New String(7) {}
            Dim DoorAlarmHeldOpenOutput As String() = New String(7) {}
            ' 16 bytes at &H470: bytes 1 to 8 are the forced-entry output number for doors 1 to 8
            ' and bytes 9 to 16 the held-open output number; 0 means no output.
            commsOK = PollEpromStatus(SerialNumber, strStatus, &H470L, 16, 0, timedata)
            If commsOK AndAlso timedata <> Nothing Then
                ' Always fills all 8 doors rather than MaxDoors, so the text must hold 16 bytes;
                ' values are stored as decimal text, e.g. byte 3 as "3".
                For i As Integer = 1 To 8
                    DoorAlarmForcesOutput(i - 1) = AscB(Mid(timedata, i, 1))
                    DoorAlarmHeldOpenOutput(i - 1) = AscB(Mid(timedata, i + 8, 1))
                Next
                WriteSystemLog(Site_ID.ToString, SystemTransactionType.Finished, "Disaster Recovery: Retrieve Door Alarm Forces/Held Open")
            Else
                WriteSystemLog(Site_ID.ToString, SystemTransactionType.Failed, "Disaster Recovery: Retrieve Door Alarm Forces/Held Open")
            End If
            timedata = Nothing
            strStatus = Nothing
            dBank = Nothing
            counter = 1

            'Insert gathered data into table.
            For i As Integer = 1 To MaxDoors
                ' counter moves 1, 4, 7 … so each door takes one 3-character window of the timer
                ' lists and Replace removes the comma. Example: DoorTimer "05,12,30", door 2 reads
                ' from 4 and "12," becomes "12". The name is bound as a parameter; the other
                ' values go straight into the text.
                sql = "UPDATE Door Set Name = @Name, RelayUnlockTime = '" & Mid(DoorTimer, counter, 3).Replace(",", "") & "', DoorHeldOpenTime = '" & DoorHeldTimer(i - 1) _
                   & "', OperationMode = '" & DoorMode(i - 1) & "', AccessibilityDoorHeldOpenTime = '" & Mid(DoorAccessibilityHeldOpenTimer, counter, 3).Replace(",", "") _
                   & "', AccessibilityRelayUnlockTime = '" & Mid(DoorAccessibilityTimer, counter, 3).Replace(",", "") & "', "
                ' Output number "0" clears the link; any other number is resolved to this panel's
                ' AuxiliaryOutput with that Number, and the subquery yields NULL when no such row
                ' exists.
                If DoorAlarmForcesOutput(i - 1) = "0" Then
                    sql = sql & "ForcedEntryOutput_ID = NULL, "
                Else
                    sql = sql & "ForcedEntryOutput_ID = (SELECT ID FROM AuxiliaryOutput WITH (NOLOCK) WHERE Panel_ID = '" & Panel_ID.ToString & "' AND Number = '" & DoorAlarmForcesOutput(i - 1) & "'), "
                End If

                If DoorAlarmHeldOpenOutput(i - 1) = "0" Then
                    sql = sql & "DoorHeldOpenOutput_ID = NULL "
                Else
                    sql = sql & "DoorHeldOpenOutput_ID = (SELECT ID FROM AuxiliaryOutput WITH (NOLOCK) WHERE Panel_ID = '" & Panel_ID.ToString & "' AND Number = '" & DoorAlarmHeldOpenOutput(i - 1) & "') "
                End If
                ' Doors are matched by panel and number i, so a door row missing from the table is
                ' simply not updated.
                sql = sql & "WHERE Panel_ID = '" & Panel_ID.ToString & "' AND Number = '" & i & "' "

                ' Each door update gets its own connection from GetNewConnection, opened and
                ' closed around the single statement.
                Using cmd As DbCommand = GetNewCommand(sql, GetNewConnection)
                    ' If(…, "") covers slots the name read never filled, so TrimEnd never runs on
                    ' Nothing.
                    cmd.Parameters.Add(CreateParameterWithValue("@Name", DbDataType.NVarChar, 50, If(DoorName(i - 1), "").TrimEnd()))

                    cmd.Connection.Open()
                    cmd.ExecuteNonQuery()
                    cmd.Connection.Close()
                End Using
                ' Matches the 3-character width of each timer entry; with 8 doors the last window
                ' starts at character 22.
                counter = counter + 3
            Next i

            counter = 1

            'Door Dual Custody
            WriteSystemLog(Site_ID.ToString, SystemTransactionType.Attempt, "Disaster Recovery: Retrieve Door Dual Custody")
            ' 80 bytes at &H2DC0 in 8-byte tables: 1–8 timeout, 9–16 on mode, 17–24 time zone
            ' number, 25–32 off mode, then three 16-byte group-pair tables at 33–48, 49–64 and
            ' 65–80, two bytes per door.
            commsOK = PollEpromStatus(SerialNumber, strStatus, &H2DC0L, 80, 0, timedata)
            If commsOK AndAlso timedata <> Nothing Then
                ' j becomes 2i-1 for door i (1, 3, 5 …), giving each door a two-byte pair in each
                ' group table: door 1 reads 33/34, 49/50 and 65/66, door 8 reads 47/48, 63/64 and
                ' 79/80.
                Dim j As Integer = -1
                Dim Timezone As String
                Dim CheckFirst_ID As String
                Dim CheckSecond_ID As String
                Dim first As String
                Dim second As String

                ' For each door the stored dual custody groups are deleted first, so rerunning
                ' recovery replaces rows rather than adding to them; a door whose time zone does
                ' not resolve keeps no groups afterwards.
                For i As Integer = 1 To MaxDoors
                    'This block of code deletes the door's dual custodies from the table.
                    Using cn As DbConnection = GetNewConnection()
                        ' The door is found by panel and number, so only this door's groups are
                        ' removed.
                        Using cmd As DbCommand = GetNewCommand("DELETE FROM DualCustodyGroups " &
                                                                "WHERE Door_ID = (SELECT ID FROM Door WITH (NOLOCK) " &
                                                                                 "WHERE Panel_ID = @Panel_ID AND Number = @Number) " &
                                                                " ", cn)
                            cmd.Parameters.Add(CreateParameterWithValue("@Panel_ID", DbDataType.UniqueIdentifier, 16, Panel_ID))
                            cmd.Parameters.Add(CreateParameterWithValue("@Number", DbDataType.Int, 4, i))

                            cn.Open()
                            cmd.ExecuteNonQuery()
                            cn.Close()
                        End Using
                    End Using

                    ' Defaults written when no time zone resolves: the door then gets the starting
                    ' time zone id, timeout "5" and both modes "0". They are reset on every pass
                    ' because the variables outlive the loop.
                    Timezone = "5"
                    doordatapartone = "0"
                    doordataparttwo = "0"
                    first = Nothing
                    second = Nothing
                    CheckFirst_ID = Nothing
                    CheckSecond_ID = Nothing
                    j += 2
                    ' Starts at the id that the test further down compares against; it stays there
                    ' when the time zone byte is 0 or the lookup finds no row.
                    Dim Timezone_ID As String = "846E966E-0000-0000-0000-0000846E966E"

                    ' Byte 16+i, the door's time zone number, kept as decimal text so it can be
                    ' compared with "0" and "255".
                    Dim dcTimeZoneInt As String = AscB(Mid(timedata, i + 16, 1))
                    If dcTimeZoneInt <> "0" Then
                        If dcTimeZoneInt = "255" Then
                            'DC TZ 255 = AC TZ 255 Aurora meaning "No timezone restriction", i.e Always Active
                            Timezone_ID = "846E966E-2400-2400-2400-2400846E966E"
                        Else
                            'Lookup the AC TZ that best represents the DC TZ number
                            Using cn As DbConnection = GetNewConnection()
                                ' Maps the panel-side number to a time zone of the panel's site
                                ' through SiteTimeZones.TimeZoneNumber, skipping deleted ones; if
                                ' several rows match, the first one read wins. Example: byte 3
                                ' looks for TimeZoneNumber '3'.
                                Using cmd As DbCommand = GetNewCommand("SELECT [TimeZone].ID " &
                                                                        "FROM [TimeZone] WITH (NOLOCK) " &
                                                                        "INNER JOIN SiteTimeZones WITH (NOLOCK) ON SiteTimeZones.TimeZone_ID = [TimeZone].ID  " &
                                                                        "INNER JOIN Panel WITH (NOLOCK) ON Panel.Site_ID = SiteTimeZones.Site_ID  " &
                                                                        "WHERE Panel.ID = @Panel_ID AND [TimeZone].Deleted = 0 AND SiteTimeZones.TimeZoneNumber = '" & dcTimeZoneInt & "' ",
                                                                       cn
                                                                       )
                                    cmd.Parameters.Add(CreateParameterWithValue("@Panel_ID", DbDataType.UniqueIdentifier, 16, Panel_ID))
                                    cn.Open()
                                    Using reader As DbDataReader = cmd.ExecuteReader()
                                        If reader.HasRows Then
                                            reader.Read()
                                            ' Kept as text because it is formatted into the door
                                            ' update at the end of the loop.
                                            Timezone_ID = reader("ID").ToString
                                        End If
                                    End Using
                                    cn.Close()
                                End Using
                            End Using
                        End If
                    End If

                    ' Timeout, modes and groups are read only when a time zone was found;
                    ' otherwise the defaults set above are written to the door.
                    If Timezone_ID <> "846E966E-0000-0000-0000-0000846E966E" Then
                        ' Byte i is stored as DualCustodyTimeOut; bytes i+8 and i+24 become the on
                        ' and off modes.
                        Timezone = AscB(Mid(timedata, i, 1))
                        doordatapartone = AscB(Mid(timedata, i + 8, 1))
                        doordataparttwo = AscB(Mid(timedata, i + 24, 1))

                        ' Groups are read when either mode byte is non-zero; with both 0 the door
                        ' keeps only its timeout and time zone.
                        If doordatapartone <> "0" Or doordataparttwo <> "0" Then
                            first = AscB(Mid(timedata, 32 + j, 1))
                            second = AscB(Mid(timedata, 33 + j, 1))
                            ' Both bytes of a pair must be non-zero; equal numbers give one row
                            ' and different numbers give two. Example: 4 and 4 insert group 4
                            ' once, while 4 and 7 insert groups 4 and 7. This first table is saved
                            ' with Type 2.
                            If first <> "0" And second <> "0" Then
                                If first = second Then
                                    ' The door is found by panel and number i, the group by
                                    ' Group.Number among groups linked to the panel's site; if no
                                    ' group matches, the Group_ID subquery yields NULL.
                                    sql = String.Format("INSERT INTO DualCustodyGroups(Door_ID, Group_ID, Type) " &
                                                        "VALUES ({0},{1},'{2}') ",
                                                        "(SELECT ID FROM Door WITH (NOLOCK) " & _
                                                        "WHERE Panel_ID = '" & Panel_ID.ToString & "' AND Number = '" & i & "')",
                                                        "(SELECT [Group].ID FROM [Group] WITH (NOLOCK) " & _
                                                        "INNER JOIN SiteGroups WITH (NOLOCK) On SiteGroups.Group_ID = [Group].ID " & _
                                                        "INNER JOIN Panel WITH (NOLOCK) ON Panel.Site_ID = SiteGroups.Site_ID " & _
                                                        "WHERE Panel.ID = '" & Panel_ID.ToString & "' AND [Group].Number = '" & first & "')", "2")
                                    Using cmd As DbCommand = GetNewCommand(sql, GetNewConnection)
                                        cmd.Connection.Open()
                                        cmd.ExecuteNonQuery()
                                        cmd.Connection.Close()
                                    End Using
                                Else
                                    ' Different numbers: the first group is inserted here and the
                                    ' second by the next statement, both with Type 2.
                                    sql = String.Format("INSERT INTO DualCustodyGroups(Door_ID, Group_ID, Type) " &
                                                        "VALUES ({0},{1},'{2}') ",
                                                        "(SELECT ID FROM Door WITH (NOLOCK) " &
                                                        "WHERE Panel_ID = '" & Panel_ID.ToString & "' AND Number = '" & i & "')",
                                                        "(SELECT [Group].ID FROM [Group] WITH (NOLOCK) " &
                                                        "INNER JOIN SiteGroups WITH (NOLOCK) On SiteGroups.Group_ID = [Group].ID " &
                                                        "INNER JOIN Panel WITH (NOLOCK) ON Panel.Site_ID = SiteGroups.Site_ID " &
                                                        "WHERE Panel.ID = '" & Panel_ID.ToString & "' AND [Group].Number = '" & first & "')", "2")
                                    Using cmd As DbCommand = GetNewCommand(sql, GetNewConnection)
                                        cmd.Connection.Open()
                                        cmd.ExecuteNonQuery()
                                        cmd.Connection.Close()
                                    End Using

                                    sql = String.Format("INSERT INTO DualCustodyGroups(Door_ID, Group_ID, Type) " &
                                                        "VALUES ({0},{1},'{2}') ",
                                                        "(SELECT ID FROM Door WITH (NOLOCK) " &
                                                        "WHERE Panel_ID = '" & Panel_ID.ToString & "' AND Number = '" & i & "')",
                                                        "(SELECT [Group].ID FROM [Group] WITH (NOLOCK) " &
                                                        "INNER JOIN SiteGroups WITH (NOLOCK) On SiteGroups.Group_ID = [Group].ID " &
                                                        "INNER JOIN Panel WITH (NOLOCK) ON Panel.Site_ID = SiteGroups.Site_ID " &
                                                        "WHERE Panel.ID = '" & Panel_ID.ToString & "' AND [Group].Number = '" & second & "')", "2")
                                    Using cmd As DbCommand = GetNewCommand(sql, GetNewConnection)
                                        cmd.Connection.Open()
                                        cmd.ExecuteNonQuery()
                                        cmd.Connection.Close()
                                    End Using
                                End If
                            End If

                            ' Second pair table, bytes 48+j and 49+j, stored with Type 1 under the
                            ' same one-or-two-row rule.
                            CheckFirst_ID = AscB(Mid(timedata, 48 + j, 1))
                            CheckSecond_ID = AscB(Mid(timedata, 49 + j, 1))
                            If CheckFirst_ID <> "0" And CheckSecond_ID <> "0" Then
                                If CheckFirst_ID = CheckSecond_ID Then
                                    sql = String.Format("INSERT INTO DualCustodyGroups(Door_ID, Group_ID, Type) " &
                                                        "VALUES ({0},{1},'{2}') ",
                                                        "(SELECT ID FROM Door WITH (NOLOCK) " &
                                                        "WHERE Panel_ID = '" & Panel_ID.ToString & "' AND Number = '" & i & "')",
                                                        "(SELECT [Group].ID FROM [Group] WITH (NOLOCK) " &
                                                        "INNER JOIN SiteGroups WITH (NOLOCK) On SiteGroups.Group_ID = [Group].ID " &
                                                        "INNER JOIN Panel WITH (NOLOCK) ON Panel.Site_ID = SiteGroups.Site_ID " &
                                                        "WHERE Panel.ID = '" & Panel_ID.ToString & "' AND [Group].Number = '" & CheckFirst_ID & "')", "1")
                                    Using cmd As DbCommand = GetNewCommand(sql, GetNewConnection)
                                        cmd.Connection.Open()
                                        cmd.ExecuteNonQuery()
                                        cmd.Connection.Close()
                                    End Using
                                Else
                                    sql = String.Format("INSERT INTO DualCustodyGroups(Door_ID, Group_ID, Type) " &
                                                        "VALUES ({0},{1},'{2}') ",
                                                        "(SELECT ID FROM Door WITH (NOLOCK) " &
                                                        "WHERE Panel_ID = '" & Panel_ID.ToString & "' AND Number = '" & i & "')",
                                                        "(SELECT [Group].ID FROM [Group] WITH (NOLOCK) " &
                                                        "INNER JOIN SiteGroups WITH (NOLOCK) On SiteGroups.Group_ID = [Group].ID " &
                                                        "INNER JOIN Panel WITH (NOLOCK) ON Panel.Site_ID = SiteGroups.Site_ID " &
                                                        "WHERE Panel.ID = '" & Panel_ID.ToString & "' AND [Group].Number = '" & CheckFirst_ID & "')", "1")
                                    Using cmd As DbCommand = GetNewCommand(sql, GetNewConnection)
                                        cmd.Connection.Open()
                                        cmd.ExecuteNonQuery()
                                        cmd.Connection.Close()
                                    End Using

                                    sql = String.Format("INSERT INTO DualCustodyGroups(Door_ID, Group_ID, Type) " &
                                                        "VALUES ({0},{1},'{2}') ",
                                                        "(SELECT ID FROM Door WITH (NOLOCK) " &
                                                        "WHERE Panel_ID = '" & Panel_ID.ToString & "' AND Number = '" & i & "')",
                                                        "(SELECT [Group].ID FROM [Group] WITH (NOLOCK) " &
                                                        "INNER JOIN SiteGroups WITH (NOLOCK) On SiteGroups.Group_ID = [Group].ID " &
                                                        "INNER JOIN Panel WITH (NOLOCK) ON Panel.Site_ID = SiteGroups.Site_ID " &
                                                        "WHERE Panel.ID = '" & Panel_ID.ToString & "' AND [Group].Number = '" & CheckSecond_ID & "')", "1")
                                    Using cmd As DbCommand = GetNewCommand(sql, GetNewConnection)
                                        cmd.Connection.Open()
                                        cmd.ExecuteNonQuery()
                                        cmd.Connection.Close()
                                    End Using
                                End If
                            End If

                            ' Third pair table, bytes 64+j and 65+j, stored with Type 0 under the
                            ' same rule.
                            CheckFirst_ID = AscB(Mid(timedata, 64 + j, 1))
                            CheckSecond_ID = AscB(Mid(timedata, 65 + j, 1))
                            If CheckFirst_ID <> "0" And CheckSecond_ID <> "0" Then
                                If CheckFirst_ID = CheckSecond_ID Then
                                    sql = String.Format("INSERT INTO DualCustodyGroups(Door_ID, Group_ID, Type) " &
                                                        "VALUES ({0},{1},'{2}') ",
                                                        "(SELECT ID FROM Door WITH (NOLOCK) " &
                                                        "WHERE Panel_ID = '" & Panel_ID.ToString & "' AND Number = '" & i & "')",
                                                        "(SELECT [Group].ID FROM [Group] WITH (NOLOCK) " &
                                                        "INNER JOIN SiteGroups WITH (NOLOCK) On SiteGroups.Group_ID = [Group].ID " &
                                                        "INNER JOIN Panel WITH (NOLOCK) ON Panel.Site_ID = SiteGroups.Site_ID " &
                                                        "WHERE Panel.ID = '" & Panel_ID.ToString & "' AND [Group].Number = '" & CheckFirst_ID & "')", "0")
                                    Using cmd As DbCommand = GetNewCommand(sql, GetNewConnection)
                                        cmd.Connection.Open()
                                        cmd.ExecuteNonQuery()
                                        cmd.Connection.Close()
                                    End Using
                                Else
                                    sql = String.Format("INSERT INTO DualCustodyGroups(Door_ID, Group_ID, Type) " &
                                                        "VALUES ({0},{1},'{2}') ",
                                                        "(SELECT ID FROM Door WITH (NOLOCK) " &
                                                        "WHERE Panel_ID = '" & Panel_ID.ToString & "' AND Number = '" & i & "')",
                                                        "(SELECT [Group].ID FROM [Group] WITH (NOLOCK) " &
                                                        "INNER JOIN SiteGroups WITH (NOLOCK) On SiteGroups.Group_ID = [Group].ID " &
                                                        "INNER JOIN Panel WITH (NOLOCK) ON Panel.Site_ID = SiteGroups.Site_ID " &
                                                        "WHERE Panel.ID = '" & Panel_ID.ToString & "' AND [Group].Number = '" & CheckFirst_ID & "')", "0")
                                    Using cmd As DbCommand = GetNewCommand(sql, GetNewConnection)
                                        cmd.Connection.Open()
                                        cmd.ExecuteNonQuery()
                                        cmd.Connection.Close()
                                    End Using

                                    sql = String.Format("INSERT INTO DualCustodyGroups(Door_ID, Group_ID, Type) " &
                                                        "VALUES ({0},{1},'{2}') ",
                                                        "(SELECT ID FROM Door WITH (NOLOCK) " &
                                                        "WHERE Panel_ID = '" & Panel_ID.ToString & "' AND Number = '" & i & "')",
                                                        "(SELECT [Group].ID FROM [Group] WITH (NOLOCK) " &
                                                        "INNER JOIN SiteGroups WITH (NOLOCK) On SiteGroups.Group_ID = [Group].ID " & _
                                                        "INNER JOIN Panel WITH (NOLOCK) ON Panel.Site_ID = SiteGroups.Site_ID " &
                                                        "WHERE Panel.ID = '" & Panel_ID.ToString & "' AND [Group].Number = '" & CheckSecond_ID & "')", "0")
                                    Using cmd As DbCommand = GetNewCommand(sql, GetNewConnection)
                                        cmd.Connection.Open()
                                        cmd.ExecuteNonQuery()
                                        cmd.Connection.Close()
                                    End Using
                                End If
                            End If
                        End If
                    End If

                    ' Runs for every door in range whether or not a time zone resolved, so once
                    ' the block was read each door's dual custody time zone, timeout and modes are
                    ' overwritten.
                    sql = String.Format("UPDATE Door " & _
                                        "SET DualCustodyTimeZone_ID = '{0}', DualCustodyTimeOut = '{1}', DualCustodyOnMode = '{2}', DualCustodyOffMode = '{3}' " & _
                                        "WHERE Number = '" & i & "' AND Panel_ID = '" & Panel_ID.ToString & "' ", _
                                        Timezone_ID, Timezone, doordatapartone, doordataparttwo)
                    Using cmd As DbCommand = GetNewCommand(sql, GetNewConnection)
                        cmd.Connection.Open()
                        cmd.ExecuteNonQuery()
                        cmd.Connection.Close()
                    End Using

                Next i

                WriteSystemLog(Site_ID.ToString, SystemTransactionType.Finished, "Disaster Recovery: Retrieve Door Dual Custody")
            Else
                ' If the block could not be read, nothing is deleted or written and the stored
                ' dual custody settings stay as they were.
                WriteSystemLog(Site_ID.ToString, SystemTransactionType.Failed, "Disaster Recovery: Retrieve Door Dual Custody")
            End If

            'Anti-Pass Back
            WriteSystemLog(Site_ID.ToString, SystemTransactionType.Attempt, "Disaster Recovery: Retrieve Anti-Pass Back")
            ' Reused: first it receives the raw polled mode text, then it is replaced by the
            ' stored mode number.
            Dim Mode As String = "0"
            Dim AntiPassbackTimer As String = Nothing
            Dim APB_Groups As String = Nothing
            ' Three reads in a row: 2 bytes of mode, 1 byte of timer minutes and 2 bytes holding
            ' two group numbers. commsOK is overwritten by each, so the test below sees the result
            ' of the groups read.
            commsOK = PollEpromStatus(SerialNumber, strStatus, &H190L, 2, 0, Mode) '&H190  Anti-Passback Mode
            commsOK = PollEpromStatus(SerialNumber, strStatus, &H16EL, 1, 0, AntiPassbackTimer) '&H16E   Anti-Passback Timer
            commsOK = PollEpromStatus(SerialNumber, strStatus, &H90BL, 2, 0, APB_Groups) '&H90B Anti-Passback Groups
            ' Also requires timer text that is present and differs from the groups text.
            If commsOK AndAlso AntiPassbackTimer <> Nothing AndAlso AntiPassbackTimer <> APB_Groups Then
                ' Only the first mode byte is used: 0→0, 32→1 and 128→2 with the timer forced to
                ' 0, and 64→3, the only mode that keeps the timer, as its byte value. Example:
                ' mode byte 64 and timer byte 15 store mode 3 with 15 minutes.
                Select Case AscB(Mode)
                    Case CByte("0")
                        Mode = 0
                        AntiPassbackTimer = 0
                    Case CByte("32")
                        Mode = 1
                        AntiPassbackTimer = 0
                    Case CByte("128")
                        Mode = 2
                        AntiPassbackTimer = 0
                    Case CByte("64")
                        Mode = 3
                        AntiPassbackTimer = AscB(AntiPassbackTimer)
                End Select

                ' Updates the AntiPassback row joined to this panel's ACU row, with the values
                ' placed directly in the text.
                sql = "UPDATE AntiPassback " &
                        "SET AntiPassbackMode = '" & Mode & "', AntiPassbackTimedMinutes = '" & AntiPassbackTimer & "' " &
                        "FROM Antipassback " &
                        "INNER JOIN ACU ON ACU.AntiPassback_ID = AntiPassback.ID " &
                        "WHERE ACU.Panel_ID = '" & Panel_ID.ToString & "' "
                Using cmd As DbCommand = GetNewCommand(sql, GetNewConnection)
                    cmd.Connection.Open()
                    cmd.ExecuteNonQuery()
                    cmd.Connection.Close()
                End Using

                ' Groups are replaced only when both group bytes are non-zero; otherwise the
                ' stored groups are left untouched.
                If AscB(Mid(APB_Groups, 1, 1)) <> "0" And AscB(Mid(APB_Groups, 2, 1)) <> "0" Then
                    'Lets delete any previously added groups so we don't double up
                    Using cn As DbConnection = GetNewConnection()
                        ' Removes every group of the AntiPassback row tied to this panel's ACU, so
                        ' the inserts below start from an empty set.
                        Using cmd As DbCommand = GetNewCommand("DELETE FROM AntiPassbackGroups " &
                                                                "FROM AntiPassbackGroups " &
                                                                "INNER JOIN AntiPassback ON AntiPassback.ID = AntiPassbackGroups.AntiPassback_ID  " &
                                                                "INNER JOIN ACU ON ACU.AntiPassback_ID = AntiPassback.ID " &
                                                                "WHERE ACU.Panel_ID = @Panel_ID ", cn)
                            cmd.Parameters.Add(CreateParameterWithValue("@Panel_ID", DbDataType.UniqueIdentifier, 16, Panel_ID))

                            cn.Open()
                            cmd.ExecuteNonQuery()
                            cn.Close()
                        End Using
                    End Using

                    ' Different numbers add two rows and equal numbers one. Example: bytes 3 and 5
                    ' add groups 3 and 5, while 3 and 3 add group 3 once.
                    If AscB(Mid(APB_Groups, 1, 1)) <> AscB(Mid(APB_Groups, 2, 1)) Then
                        ' AntiPassback_ID comes from this panel's ACU row and the group from the
                        ' panel's site groups by Number.
                        sql = "INSERT INTO AntiPassbackGroups (AntiPassback_ID, Group_ID) " &
                                    "VALUES ((SELECT AntiPassback_ID FROM ACU " &
                                    "WITH (NOLOCK) WHERE Panel_ID = '" & Panel_ID.ToString & "'), " &
                                    "(SELECT [Group].ID FROM [Group] WITH (NOLOCK) " &
                                    "INNER JOIN SiteGroups WITH (NOLOCK) ON SiteGroups.Group_ID = [Group].ID " &
                                    "INNER JOIN Panel WITH (NOLOCK) ON Panel.Site_ID = SiteGroups.Site_ID " &
                                    "WHERE Panel.ID = '" & Panel_ID.ToString & "' AND [Group].Number = '" & AscB(Mid(APB_Groups, 1, 1)) & "') ) "
                        Using cmd As DbCommand = GetNewCommand(sql, GetNewConnection)
                            cmd.Connection.Open()
                            cmd.ExecuteNonQuery()
                            cmd.Connection.Close()
                        End Using

                        sql = "INSERT INTO AntiPassbackGroups (AntiPassback_ID, Group_ID) " &
                                    "VALUES ((SELECT AntiPassback_ID FROM ACU " &
                                    "WITH (NOLOCK) WHERE Panel_ID = '" & Panel_ID.ToString & "'), " &
                                    "(SELECT [Group].ID FROM [Group] WITH (NOLOCK) " &
                                    "INNER JOIN SiteGroups WITH (NOLOCK) ON SiteGroups.Group_ID = [Group].ID " &
                                    "INNER JOIN Panel WITH (NOLOCK) ON Panel.Site_ID = SiteGroups.Site_ID " &
                                    "WHERE Panel.ID = '" & Panel_ID.ToString & "' AND [Group].Number = '" & AscB(Mid(APB_Groups, 2, 1)) & "') ) "
                        Using cmd As DbCommand = GetNewCommand(sql, GetNewConnection)
                            cmd.Connection.Open()
                            cmd.ExecuteNonQuery()
                            cmd.Connection.Close()
                        End Using
                    Else
                        sql = "INSERT INTO AntiPassbackGroups (AntiPassback_ID, Group_ID) " &
                                    "VALUES ((SELECT AntiPassback_ID FROM ACU " &
                                    "WITH (NOLOCK) WHERE Panel_ID = '" & Panel_ID.ToString & "'), " &
                                    "(SELECT [Group].ID FROM [Group] WITH (NOLOCK) " &
                                    "INNER JOIN SiteGroups WITH (NOLOCK) ON SiteGroups.Group_ID = [Group].ID " &
                                    "INNER JOIN Panel WITH (NOLOCK) ON Panel.Site_ID = SiteGroups.Site_ID " &
                                    "WHERE Panel.ID = '" & Panel_ID.ToString & "' AND [Group].Number = '" & AscB(Mid(APB_Groups, 1, 1)) & "') ) "
                        Using cmd As DbCommand = GetNewCommand(sql, GetNewConnection)
                            cmd.Connection.Open()
                            cmd.ExecuteNonQuery()
                            cmd.Connection.Close()
                        End Using
                    End If
                End If

                WriteSystemLog(Site_ID.ToString, SystemTransactionType.Finished, "Disaster Recovery: Retrieve Anti-Pass Back")
            Else
                ' A failed or rejected read writes nothing, so mode, timer and groups stay as
                ' stored.
                WriteSystemLog(Site_ID.ToString, SystemTransactionType.Failed, "Disaster Recovery: Retrieve Anti-Pass Back")
            End If

            ' Type 10 has no inputs or auxiliary outputs, so the name and assignment steps for
            ' them are skipped.
            Select Case Panel_Type
                Case 10, 12
                Case Else
                    WriteSystemLog(Site_ID.ToString, SystemTransactionType.Attempt, "Disaster Recovery: Retrieve Input Names")
                    ' Input names use the same 15-byte slots as door names, starting at &HA78; 16
                    ' inputs ask for 240 bytes and 8 inputs for 120. counter is still 1 from the
                    ' reset after the door save loop and serves as the input number.
                    commsOK = PollEpromStatus(SerialNumber, strStatus, &HA78L, MaxInputs * 15, 0, timedata)
                    If commsOK AndAlso timedata <> Nothing Then
                        ' Unlike door names, each slot is written as soon as it is cut, so input n
                        ' gets slot n; a slot holding only padding stores empty text.
                        For i As Integer = 1 To Len(timedata) Step 15
                            dBank = Mid(timedata, i, 15).Replace(vbCr, "")
                            dBank = dBank.Replace(vbNullChar, "")

                            If dBank <> " " Or dBank <> "" Then
                                Using cn As DbConnection = GetNewConnection()
                                    Using cmd As DbCommand = GetNewCommand("UPDATE Input Set Name = @Name WHERE Panel_ID = @Panel_ID AND Number = @Number ", cn)
                                        cmd.Parameters.Add(CreateParameterWithValue("@Panel_ID", DbDataType.UniqueIdentifier, 16, Panel_ID))
                                        cmd.Parameters.Add(CreateParameterWithValue("@Name", DbDataType.NVarChar, 50, dBank.TrimEnd()))
                                        cmd.Parameters.Add(CreateParameterWithValue("@Number", DbDataType.Int, 4, counter))

                                        cn.Open()
                                        cmd.ExecuteNonQuery()
                                        cn.Close()
                                    End Using
                                End Using
                            End If

                            counter += 1
                        Next
                        WriteSystemLog(Site_ID.ToString, SystemTransactionType.Finished, "Disaster Recovery: Retrieve Input Names")
                    Else
                        WriteSystemLog(Site_ID.ToString, SystemTransactionType.Failed, "Disaster Recovery: Retrieve Input Names")
                    End If
            End Select
            timedata = Nothing
            strStatus = Nothing
            dBank = Nothing
            counter = 1

            Select Case Panel_Type
                Case 10, 12
                Case Else
                    'Aux Output Names
                    WriteSystemLog(Site_ID.ToString, SystemTransactionType.Attempt, "Disaster Recovery: Retrieve Auxiliary Output Names")
                    ' At most 8 names are read even though types 0 and 1 have 16 outputs: types 0
                    ' and 1 ask for 8 slots (120 bytes), type 2 for 4 and type 3 for 1.
                    Dim dBank_ As Integer = 0
                    If MaxAuxOutputs > 8 Then
                        dBank_ = 8
                    Else
                        dBank_ = MaxAuxOutputs
                    End If
                    commsOK = PollEpromStatus(SerialNumber, strStatus, &HB78L, dBank_ * 15, 0, timedata)
                    If commsOK AndAlso timedata <> Nothing Then
                        ' Same slot walk as the input names; counter, reset to 1 above, is the
                        ' output number.
                        For i As Integer = 1 To Len(timedata) Step 15
                            dBank = Mid(timedata, i, 15).Replace(vbCr, "")
                            dBank = dBank.Replace(vbNullChar, "")

                            If dBank <> " " Or dBank <> "" Then
                                Using cn As DbConnection = GetNewConnection()
                                    Using cmd As DbCommand = GetNewCommand("UPDATE AuxiliaryOutput Set Name = @Name WHERE Panel_ID = @Panel_ID AND Number = @Number ", cn)
                                        cmd.Parameters.Add(CreateParameterWithValue("@Panel_ID", DbDataType.UniqueIdentifier, 16, Panel_ID))
                                        cmd.Parameters.Add(CreateParameterWithValue("@Name", DbDataType.NVarChar, 50, dBank.TrimEnd()))
                                        cmd.Parameters.Add(CreateParameterWithValue("@Number", DbDataType.Int, 4, counter))

                                        cn.Open()
                                        cmd.ExecuteNonQuery()
                                        cn.Close()
                                    End Using
                                End Using
                            End If
                            counter += 1
                        Next
                        WriteSystemLog(Site_ID.ToString, SystemTransactionType.Finished, "Disaster Recovery: Retrieve Auxiliary Output Names")
                    Else
                        WriteSystemLog(Site_ID.ToString, SystemTransactionType.Failed, "Disaster Recovery: Retrieve Auxiliary Output Names")
                    End If
            End Select

            timedata = Nothing
            strStatus = Nothing
            dBank = Nothing
            counter = 1

            Select Case Panel_Type
                Case 10, 12
                Case Else
                    'Aux Output Assigned To Input
                    WriteSystemLog(Site_ID.ToString, SystemTransactionType.Attempt, "Disaster Recovery: Retrieve Auxiliary Output Assigned to Input ")
                    ' 16 bytes at &H480, one per input 1 to 16, each holding the number of the
                    ' auxiliary output tied to that input; always read at full length whatever
                    ' MaxInputs is.
                    commsOK = PollEpromStatus(SerialNumber, strStatus, &H480L, 16, 0, timedata)
                    If commsOK AndAlso timedata <> Nothing Then
                        For i As Integer = 1 To Len(timedata)
                            ' Builds two-digit entries with commas, e.g. bytes 0 and 3 give
                            ' "00,03".
                            dBank = dBank & ZPad(AscB(Mid(timedata, i, 1)), 2) & IIf(i = Len(timedata), "", ",")
                        Next
                        If dBank <> " " Or dBank <> "" Then
                            ' Walks 3-character windows; entry "00" clears the input's output and
                            ' any other number links this panel's AuxiliaryOutput with that
                            ' Number. Example: "00,03" clears input 1 and links input 2 to output
                            ' 03.
                            For i As Integer = 1 To Len(dBank) Step 3
                                tmp = Mid(dBank, i, 3).Replace(",", "")
                                If tmp <> "00" Then
                                    sql = "UPDATE Input Set AssignedOutput_ID = (Select ID FROM AuxiliaryOutput WITH (NOLOCK) WHERE Panel_ID = '" & Panel_ID.ToString & "' AND Number = '" & tmp & "' ) " &
                                            "WHERE Panel_ID = '" & Panel_ID.ToString & "' AND Number = '" & counter & "' "
                                Else
                                    sql = "UPDATE Input Set AssignedOutput_ID = NULL " &
                                            "WHERE Panel_ID = '" & Panel_ID.ToString & "' AND Number = '" & counter & "' "
                                End If
                                Using cn As DbCommand = GetNewCommand(sql, GetNewConnection)
                                    cn.Connection.Open()
                                    cn.ExecuteNonQuery()
                                    cn.Connection.Close()
                                End Using
                                ' counter becomes the next input number, running 1 to 16 over the
                                ' 16 entries.
                                counter += 1
                            Next
                        End If
                        WriteSystemLog(Site_ID.ToString, SystemTransactionType.Finished, "Disaster Recovery: Retrieve Auxiliary Output Assigned to Input ")
                    Else
                        WriteSystemLog(Site_ID.ToString, SystemTransactionType.Failed, "Disaster Recovery: Retrieve Auxiliary Output Assigned to Input ")
                    End If
            End Select

            timedata = Nothing
            strStatus = Nothing
            dBank = Nothing

            'Reader RTE
            WriteSystemLog(Site_ID.ToString, SystemTransactionType.Attempt, "Disaster Recovery: Retrieve Reader RTE ")
            ' Default of eight "0" characters, so every reader is written with RTE '0' when the
            ' byte cannot be read.
            Dim rtedata As String = New String("0"c, 8)
            commsOK = PollEpromStatus(SerialNumber, strStatus, &H9F1L, 1, 0, timedata)
            If commsOK AndAlso timedata <> Nothing Then
                ' The single byte becomes binary text; the reader loop takes reader n from
                ' character 9-n, so reader 1 uses the last character and reader 8 the first.
                rtedata = calcdec2bin(AscB(timedata))
                WriteSystemLog(Site_ID.ToString, SystemTransactionType.Finished, "Disaster Recovery: Retrieve Reader RTE ")
            Else
                WriteSystemLog(Site_ID.ToString, SystemTransactionType.Failed, "Disaster Recovery: Retrieve Reader RTE ")
            End If

            timedata = Nothing
            strStatus = Nothing
            dBank = Nothing
            counter = 1

            'Reader Direction, APB, and Door Assignment
            WriteSystemLog(Site_ID.ToString, SystemTransactionType.Attempt, "Disaster Recovery: Retrieve Reader Direction, Anti-Pass Back, and Door Assignment")
            ' 8 bytes at &H3A1, one per reader: the low part is the door number, with 128 marking
            ' anti-passback and 64 the direction flag.
            commsOK = PollEpromStatus(SerialNumber, strStatus, &H3A1L, 8, 0, timedata)
            If commsOK AndAlso timedata <> Nothing Then
                For i As Integer = 1 To Len(timedata)
                    ' Three-digit entries with commas, so each reader has a 4-character window
                    ' read by the Step 4 loop.
                    dBank = dBank & ZPad(AscB(Mid(timedata, i, 1)), 3) & (IIf(i = Len(timedata), "", ","))
                Next i

                ' counter is the reader number, 1 to 8 whatever NumReaders is; reader rows that do
                ' not exist are not updated.
                For i As Integer = 1 To Len(dBank) Step 4
                    ' The comma is removed before CInt, so "194," parses as 194.
                    Dim DoorNumber As Integer = CInt(Mid(dBank, i, 4).Replace(",", ""))
                    Dim APB As Boolean = False
                    Dim DIR As Boolean = False

                    ' The flags are taken off by subtraction, largest first. Example: byte 194 is
                    ' 128+64+2, giving APB true, DIR true and door 2; byte 1 gives door 1 with
                    ' neither flag.
                    If DoorNumber - 128 > 0 Then
                        APB = True
                        DoorNumber = DoorNumber - 128
                    End If

                    If DoorNumber - 64 > 0 Then
                        DIR = True
                        DoorNumber = DoorNumber - 64
                    End If

                    ' Direction is written 0 when the 64 flag was set and 1 otherwise;
                    ' Antipassback is 1 when 128 was set. Example: byte 194 stores Direction 0 and
                    ' Antipassback 1 for that reader.
                    sql = "UPDATE Reader " & _
                          "Set RTE = '" & Mid(rtedata, 9 - counter, 1) & "', " & _
                          "Direction = '" & If(DIR, 0, 1) & "', " & _
                          "Antipassback =  '" & If(APB, 1, 0) & "' " & _
                          "WHERE Panel_ID = '" & Panel_ID.ToString & "' AND Number = '" & counter & "' "
                    Using cmd As DbCommand = GetNewCommand(sql, GetNewConnection)
                        cmd.Connection.Open()
                        cmd.ExecuteNonQuery()
                        cmd.Connection.Close()
                    End Using

                    ' Points the reader's DoorReaders row at the door whose number remains after
                    ' the flags are removed; a number with no matching door gives NULL.
                    sql = "UPDATE DoorReaders " &
                          "Set Door_ID = (SELECT ID " &
                          "FROM Door WITH (NOLOCK) " &
                          "WHERE Panel_ID = '" & Panel_ID.ToString & "' " &
                          "AND Number = '" & DoorNumber & "' ) " &
                          "WHERE Reader_ID = (SELECT ID " &
                          "FROM Reader WITH (NOLOCK) " &
                          "WHERE Panel_ID = '" & Panel_ID.ToString & "' " &
                          "AND Number = '" & counter & "') "
                    Using cmd As DbCommand = GetNewCommand(sql, GetNewConnection)
                        cmd.Connection.Open()
                        cmd.ExecuteNonQuery()
                        cmd.Connection.Close()
                    End Using
                    counter += 1
                Next
                WriteSystemLog(Site_ID.ToString, SystemTransactionType.Finished, "Disaster Recovery: Retrieve Reader Direction, Anti-Pass Back, and Door Assignment")
            Else
                WriteSystemLog(Site_ID.ToString, SystemTransactionType.Failed, "Disaster Recovery: Retrieve Reader Direction, Anti-Pass Back, and Door Assignment")
            End If

            'First Person In Group Range
            WriteSystemLog(Site_ID.ToString, SystemTransactionType.Attempt, "Disaster Recovery: Retrieve First Person In Group Range")
            ' Set to empty text rather than Nothing; for the test below the two compare equal.
            strStatus = String.Empty
            timedata = String.Empty
            commsOK = PollEpromStatus(SerialNumber, strStatus, &H500L, 16, 2, timedata) ' 0x500L First person in group range (8 doors x 2 = 16 bytes)
            If commsOK AndAlso timedata <> Nothing Then
                ' Door rows are looked up first because the delete and insert below work on
                ' Door_ID directly.
                For Door_Number As Integer = 1 To MaxDoors
                    Dim Door_ID As Guid = Guid.Empty

                    Using cn As DbConnection = GetNewConnection()
                        Using cmd As DbCommand = GetNewCommand("SELECT TOP 1 ID FROM Door WHERE Panel_ID = @Panel_ID AND Number = @Number", cn)
                            cmd.Parameters.Add(CreateParameterWithValue("@Panel_ID", DbDataType.UniqueIdentifier, 16, Panel_ID))
                            cmd.Parameters.Add(CreateParameterWithValue("@Number", DbDataType.Int, 4, Door_Number))

                            cn.Open()
                            Using reader As DbDataReader = cmd.ExecuteReader
                                If reader.HasRows Then
                                    reader.Read()
                                    ' The ID value is converted to Guid; Door_ID stays Guid.Empty
                                    ' when no row exists, which the next test uses to skip the
                                    ' door.
                                    Door_ID = reader("ID")
                                End If
                            End Using
                            cn.Close()
                        End Using
                    End Using

                    If Door_ID <> Guid.Empty Then
                        'This block of code deletes existing first person in groups
                        Using cn As DbConnection = GetNewConnection()
                            ' Old first-person groups are removed before the range is read, so a
                            ' door whose range bytes are 0 ends up with none.
                            Using cmd As DbCommand = GetNewCommand("DELETE FROM FirstPersonInGroups " & _
                                                                "WHERE Door_ID = @Door_ID  ", cn)
                                cmd.Parameters.Add(CreateParameterWithValue("@Door_ID", DbDataType.UniqueIdentifier, 16, Door_ID))

                                cn.Open()
                                cmd.ExecuteNonQuery()
                                cn.Close()
                            End Using
                        End Using

                        ' Start is byte n and end is byte n+8 for door n. Example: door 3 reads
                        ' bytes 3 and 11; values 5 and 9 link groups 5 through 9 of the panel's
                        ' site, BETWEEN being inclusive. If start exceeds end, no group matches.
                        Dim GroupRangeStart As Integer = AscB(Mid(timedata, Door_Number, 1))
                        Dim GroupRangeEnd As Integer = AscB(Mid(timedata, Door_Number + 8, 1))

                        If GroupRangeStart > 0 AndAlso GroupRangeEnd > 0 Then
                            Using cn As DbConnection = GetNewConnection()
                                ' Inserts one row for every site group whose Number falls in the
                                ' range, going from the door to its panel's site; numbers with no
                                ' group simply add nothing.
                                Using cmd As DbCommand = GetNewCommand("INSERT INTO FirstPersonInGroups (Door_ID, Group_ID) " &
                                                                       "SELECT @Door_ID, [Group].ID " &
                                                                       "FROM [Group] WITH (NOLOCK) " &
                                                                       "INNER JOIN SiteGroups WITH (NOLOCK) On SiteGroups.Group_ID = [Group].ID " &
                                                                       "INNER JOIN Panel WITH (NOLOCK) ON Panel.Site_ID = SiteGroups.Site_ID " &
                                                                       "INNER JOIN Door WITH (NOLOCK) ON Door.Panel_ID = Panel.ID " &
                                                                       "WHERE Door.ID = @Door_ID " &
                                                                       "AND  [Group].Number BETWEEN @startGroup AND @endGroup", cn)
                                    cmd.Parameters.Add(CreateParameterWithValue("@Door_ID", DbDataType.UniqueIdentifier, 16, Door_ID))
                                    cmd.Parameters.Add(CreateParameterWithValue("@startGroup", DbDataType.Int, 4, GroupRangeStart))
                                    cmd.Parameters.Add(CreateParameterWithValue("@endGroup", DbDataType.Int, 4, GroupRangeEnd))

                                    cn.Open()
                                    cmd.ExecuteNonQuery()
                                    cn.Close()
                                End Using
                            End Using
                        End If
                    End If
                Next
                WriteSystemLog(Site_ID.ToString, SystemTransactionType.Finished, "Disaster Recovery: Retrieve First Person In Group Range")
            Else
                WriteSystemLog(Site_ID.ToString, SystemTransactionType.Failed, "Disaster Recovery: Retrieve First Person In Group Range")
            End If

            timedata = Nothing
            strStatus = Nothing
            dBank = Nothing
            counter = 1

            ' Within the door branch types 0, 1 and 10 have more than two doors, and of them only
            ' 0 and 1 read IOCB data.
            If MaxDoors > 2 AndAlso Panel_Type <> 10 AndAlso Panel_Type <> 12 Then

                'IOCB Timer
                WriteSystemLog(Site_ID.ToString, SystemTransactionType.Attempt, "Disaster Recovery: Retrieve IOCB Timer")

                ' 128 bytes at &H1B00: bytes 1–64 are timers for IOCB Type 0 numbers 1–64 and
                ' bytes 65–128 for Type 1 numbers 1–64. Example: byte 70 updates Type 1 number 6.
                commsOK = PollEpromStatus(SerialNumber, strStatus, &H1B00L, 128, 0, timedata)
                If commsOK AndAlso timedata <> Nothing Then
                    For IOCB_Number As Integer = 1 To Len(timedata)
                        ' The timer goes in as ZPad's three-digit text; IOCB rows missing for this
                        ' panel are not updated.
                        sql = "UPDATE IOCB " & _
                              "Set Timer = '" & ZPad(AscB(Mid(timedata, IOCB_Number, 1)), 3) & "' " & _
                              "WHERE Panel_ID =  '" & Panel_ID.ToString & "' AND Number = '" & If(IOCB_Number <= 64, IOCB_Number, IOCB_Number - 64) & "' " & _
                              "AND Type = '" & If(IOCB_Number <= 64, 0, 1) & "' "
                        Using cn As DbCommand = GetNewCommand(sql, GetNewConnection)
                            cn.Connection.Open()
                            cn.ExecuteNonQuery()
                            cn.Connection.Close()
                        End Using
                    Next
                    WriteSystemLog(Site_ID.ToString, SystemTransactionType.Finished, "Disaster Recovery: Retrieve IOCB Timer")
                Else
                    WriteSystemLog(Site_ID.ToString, SystemTransactionType.Failed, "Disaster Recovery: Retrieve IOCB Timer")
                End If

                timedata = Nothing
                strStatus = Nothing
                dBank = Nothing
                counter = 1

                'OUT and Secondary Input
                WriteSystemLog(Site_ID.ToString, SystemTransactionType.Attempt, "Disaster Recovery: Retrieve IOCB Rule - Output And Secondary Input")
                ' Kept apart from commsOK because the mode read below overwrites commsOK, while
                ' the rule update at the end needs both results.
                Dim OutputsOK As Boolean = False
                OutputsOK = PollEpromStatus(SerialNumber, strStatus, &H2450L, 128, 0, timedata)
                ' Indexes 0 to 63 are used for IOCB numbers 1 to 64; the arrays are declared with
                ' bound 64.
                Dim OutAddr(64) As String
                Dim SecondaryInput(64) As String
                ' Unlike the other steps this does not test timedata for empty text; a short
                ' result just fills fewer entries.
                If OutputsOK Then
                    For i As Integer = 1 To Len(timedata)
                        If i <= 64 Then
                            'Reads the output number. 0x2450 (zero is a valid number and represents no output)
                            OutAddr(i - 1) = AscB(Mid(timedata, i, 1))
                        Else
                            'Reads the secondary input. 0x2490 (zero is a valid number and represents no input)
                            SecondaryInput(i - 65) = AscB(Mid(timedata, i, 1))
                        End If
                    Next
                    WriteSystemLog(Site_ID.ToString, SystemTransactionType.Finished, "Disaster Recovery: Retrieve IOCB Rule - Output And Secondary Input")
                Else
                    WriteSystemLog(Site_ID.ToString, SystemTransactionType.Failed, "Disaster Recovery: Retrieve IOCB Rule - Output And Secondary Input")
                End If

                timedata = Nothing
                strStatus = Nothing
                dBank = Nothing
                counter = 1

                'Mode And Operater
                WriteSystemLog(Site_ID.ToString, SystemTransactionType.Attempt, "Disaster Recovery: Retrieve IOCB Rule - Mode And Operater")
                ' 128 bytes at &H2100: bytes 1–64 are rule modes and bytes 65–128 input operators
                ' for primary inputs 1 to 64. It must run after the output read, since the
                ' operator decode looks at SecondaryInput.
                commsOK = PollEpromStatus(SerialNumber, strStatus, &H2100L, 128, 0, timedata)
                Dim Mode_(64) As String
                Dim InputOperator(64) As String
                If commsOK AndAlso timedata <> Nothing Then
                    For i As Integer = 1 To Len(timedata)
                        If i <= 64 Then
                            ' Raw modes 129, 130, 131 and 8 are stored as 8, 9, 10 and 11; any
                            ' other byte is kept as its three-digit text, e.g. 5 as "005".
                            Select Case ZPad(AscB(Mid(timedata, i, 1)), 3)
                                Case "129"
                                    Mode_(i - 1) = "8"
                                Case "130"
                                    Mode_(i - 1) = "9"
                                Case "131"
                                    Mode_(i - 1) = "10"
                                Case "008"
                                    Mode_(i - 1) = "11"
                                Case Else
                                    Mode_(i - 1) = ZPad(AscB(Mid(timedata, i, 1)), 3)
                            End Select
                        Else
                            ' The stored operator is the byte plus 1, except that byte 0 on a rule
                            ' with no secondary input stays 0. Example: byte 0 with secondary
                            ' input 12 gives 1, byte 0 with none gives 0, and byte 2 gives 3.
                            Select Case AscB(Mid(timedata, i, 1))
                                Case 0
                                    If SecondaryInput(i - 65) <> "0" Then
                                        InputOperator(i - 65) = AscB(Mid(timedata, i, 1)) + 1
                                    Else
                                        InputOperator(i - 65) = 0
                                    End If
                                Case Else
                                    InputOperator(i - 65) = AscB(Mid(timedata, i, 1)) + 1
                            End Select
                        End If
                    Next
                    WriteSystemLog(Site_ID.ToString, SystemTransactionType.Finished, "Disaster Recovery: Retrieve IOCB Rule - Mode And Operater")
                Else
                    WriteSystemLog(Site_ID.ToString, SystemTransactionType.Failed, "Disaster Recovery: Retrieve IOCB Rule - Mode And Operater")
                End If

                timedata = Nothing
                strStatus = Nothing
                dBank = Nothing
                counter = 1

                ' Rules are written only when both the output read and the mode read succeeded;
                ' the timer step does not gate this.
                If OutputsOK And commsOK Then
                    ' One update per primary input j (IOCB Type 1, number j): the output comes
                    ' from OutAddr as a Type 0 IOCB, the secondary input as a Type 1 IOCB, or NULL
                    ' when its number is 0.
                    For j As Integer = 1 To 64
                        sql = "UPDATE IOCBRule " &
                                "Set InputOperator = '" & InputOperator(j - 1) & "', " &
                                "Mode = '" & Mode_(j - 1) & "', " &
                                "Output_ID = (SELECT ID FROM IOCB WITH (NOLOCK) WHERE Type = 0 AND Number = '" & OutAddr(j - 1) & "' AND Panel_ID = '" & Panel_ID.ToString & "' ), "
                        ' SecondaryInput holds text; comparing it with 0 converts it to a number
                        ' first.
                        If SecondaryInput(j - 1) <> 0 Then
                            sql = sql & "SecondaryInput_ID = (SELECT ID FROM IOCB WITH (NOLOCK) WHERE Type = 1 AND Number = '" & SecondaryInput(j - 1) & "' AND Panel_ID = '" & Panel_ID.ToString & "' ) "
                        Else
                            sql = sql & "SecondaryInput_ID = NULL "
                        End If
                        ' Rules are found through their primary input, so only IOCBRule rows
                        ' already present for this panel are updated; none are created here.
                        sql = sql & "WHERE PrimaryInput_ID = (SELECT ID FROM IOCB WITH (NOLOCK) WHERE Type = 1 AND Number = '" & j & "' AND Panel_ID = '" & Panel_ID.ToString & "' )  AND Panel_ID = '" & Panel_ID.ToString & "' "

                        Using cn As DbCommand = GetNewCommand(sql, GetNewConnection)
                            cn.Connection.Open()
                            cn.ExecuteNonQuery()
                            cn.Connection.Close()
                        End Using
                    Next
                End If

                timedata = Nothing
                strStatus = Nothing
                dBank = Nothing
                counter = 1
            End If 'Close max doors

            ' Runs for types 0, 1 and 2; type 3 has one door and type 10 is excluded. This hold
            ' and alarm read writes no log entries.
            If MaxDoors > 1 AndAlso Panel_Type <> 10 AndAlso Panel_Type <> 12 Then
                'Global I/O Hold And Alarm
                commsOK = PollEpromStatus(SerialNumber, strStatus, &H9A0L, 1, 0, timedata)
                If commsOK AndAlso timedata <> Nothing Then
                    Dim AlarmAll As Boolean = False
                    Dim DoorHeldAll As Boolean = False
                    ' Single byte: 1 sets door-held-open for all, 2 sets alarm-tripped for all, 3
                    ' sets both, and any other value clears both.
                    Dim GlobalShuntByte As Byte = AscB(timedata)
                    Select Case GlobalShuntByte
                        Case 1
                            DoorHeldAll = True
                        Case 2
                            AlarmAll = True
                        Case 3
                            DoorHeldAll = True
                            AlarmAll = True
                    End Select

                    sql = "UPDATE ACU " & _
                          "Set GlobalIODoorHeldOpen = '" & If(DoorHeldAll, 1, 0) & "', " & _
                          "GlobalIODoorAlarmTripped = '" & If(AlarmAll, 1, 0) & "' " & _
                          "WHERE Panel_ID = '" & Panel_ID.ToString & "' "
                    Using cn As DbCommand = GetNewCommand(sql, GetNewConnection)
                        cn.Connection.Open()
                        cn.ExecuteNonQuery()
                        cn.Connection.Close()
                    End Using
                End If
                timedata = Nothing
                strStatus = Nothing
                dBank = Nothing
                counter = 1

                'Global I/O Rules
                WriteSystemLog(Site_ID.ToString, SystemTransactionType.Attempt, "Disaster Recovery: Retrieve Global I/O")
                ' 80 bytes at &H2B00 holding up to 16 five-byte rule records: input code, output
                ' code, then three bytes identifying the output panel's serial.
                commsOK = PollEpromStatus(SerialNumber, strStatus, &H2B00L, 80, 0, timedata)
                If commsOK Then
                    ' Every stored rule for the panel is deleted once the read succeeds, even if
                    ' no record follows; the loop then rebuilds them.
                    Using cn As DbConnection = GetNewConnection()
                        Using cmd As DbCommand = GetNewCommand("DELETE FROM IORule " &
                                                            "WHERE Panel_ID = @Panel_ID ", cn)
                            cmd.Parameters.Add(CreateParameterWithValue("@Panel_ID", DbDataType.UniqueIdentifier, 16, Panel_ID))

                            cn.Open()
                            cmd.ExecuteNonQuery()
                            cn.Close()
                        End Using
                    End Using

                    ' i is 1, 6, 11 … so each pass reads one record at positions i to i+4.
                    For i As Integer = 1 To Len(timedata) Step 5
                        ' A record whose input or output byte is 0 ends the list; later records
                        ' are not read.
                        If AscB(Mid(timedata, i, 1)) = "0" Or AscB(Mid(timedata, i + 1, 1)) = "0" Then
                            Exit For
                        End If

                        ' Input_ID and Output_ID hold subquery text rather than ids and are placed
                        ' into the insert as expressions.
                        Dim Input_ID, Output_ID, OutPanelSerialNum As String

                        ' Input code above 24 is IOCB Type 1 number code-24, above 8 is Input
                        ' number code-8, otherwise a Door number. Example: 30 → IOCB input 6, 12 →
                        ' input 4, 3 → door 3, and 24 falls to input 16.
                        If (AscB(Mid(timedata, i, 1)) - 24) > 0 Then
                            Input_ID = "(SELECT ID " &
                                       "FROM IOCB WITH (NOLOCK) " &
                                       "WHERE Panel_ID = '" & Panel_ID.ToString & "' " &
                                       "AND Number = '" & AscB(Mid(timedata, i, 1)) - 24 & "' " &
                                       "AND Type = '1') "
                        ElseIf (AscB(Mid(timedata, i, 1)) - 8) > 0 Then
                            Input_ID = "(SELECT ID " &
                                       "FROM Input WITH (NOLOCK) " &
                                       "WHERE Panel_ID = '" & Panel_ID.ToString & "' " &
                                       "AND Number = '" & AscB(Mid(timedata, i, 1)) - 8 & "') "
                        Else
                            Input_ID = "(SELECT ID " &
                                       "FROM Door WITH (NOLOCK) " &
                                       "WHERE Panel_ID = '" & Panel_ID.ToString & "' " &
                                       "AND Number = '" & AscB(Mid(timedata, i, 1)) & "') "
                        End If

                        ' Serial suffix: byte 3 kept as a character, bytes 4 and 5 as hex padded
                        ' by ZPad to two places. Example: 'A', 18 and 5 give "A1205".
                        OutPanelSerialNum = Mid(timedata, i + 2, 1) & ZPad(Hex(AscB(Mid(timedata, i + 3, 1))), 2) & ZPad(Hex(AscB(Mid(timedata, i + 4, 1))), 2)

                        Using cn As DbConnection = GetNewConnection()
                            ' Finds the output panel whose serial ends in that suffix among
                            ' non-deleted type 0 or 1 panels, using the first row read; with no
                            ' match the record is skipped and no rule is added.
                            Using cmd As DbCommand = GetNewCommand("SELECT ID " &
                                                                "FROM Panel WITH (NOLOCK) " &
                                                                "WHERE SerialNumber LIKE @SerialNumber AND (Type = 0 OR type = 1) AND Deleted = 0 ", cn)
                                cmd.Parameters.Add(CreateParameterWithValue("@SerialNumber", DbDataType.NVarChar, 50, "%" & OutPanelSerialNum))
                                cn.Open()
                                Using reader As DbDataReader = cmd.ExecuteReader
                                    If reader.HasRows Then
                                        Dim OutPanel_ID As String = Nothing
                                        reader.Read()
                                        OutPanel_ID = reader("ID").ToString

                                        ' Output code above 8 is IOCB Type 0 number code-8 on the
                                        ' output panel; otherwise it is AuxiliaryOutput number
                                        ' code+8. Example: 10 → IOCB output 2, 3 → auxiliary
                                        ' output 11.
                                        If AscB(Mid(timedata, i + 1, 1)) - 8 > 0 Then
                                            Output_ID = "(SELECT ID " &
                                                        "FROM IOCB WITH (NOLOCK) " &
                                                        "WHERE Panel_ID = '" & OutPanel_ID & "' " &
                                                        "AND Number = '" & AscB(Mid(timedata, i + 1, 1)) - 8 & "' AND Type = '0') "
                                        Else
                                            Output_ID = "(SELECT ID " &
                                                        "FROM AuxiliaryOutput WITH (NOLOCK) " &
                                                        "WHERE Panel_ID = '" & OutPanel_ID & "' " &
                                                        "AND Number = '" & AscB(Mid(timedata, i + 1, 1)) + 8 & "' )  "
                                        End If

                                        ' Each rule gets a new GUID, security level 0, the current
                                        ' UTC time as LastUpdate and a fixed LastUpdateBy id; the
                                        ' output panel may differ from the one being recovered.
                                        sql = String.Format("INSERT INTO IORule (ID, Panel_ID, Input_ID, OutputPanel_ID, Output_ID, SecurityLevel ,LastUpdate, LastUpdateBy ) " &
                                                            "VALUES ('{0}', '{1}', {2}, '{3}', {4}, '{5}', '{6}', '{7}' ) ", _
                                                            Guid.NewGuid.ToString, Panel_ID, Input_ID, OutPanel_ID, Output_ID, 0, _
                                                            Format(System.DateTime.UtcNow, "yyyy-MM-dd HH:mm:ss"), "afcba8ca-6327-4e6b-b7a5-dc04c7df884b")
                                        ' The insert uses its own connection because cn is still
                                        ' busy with the open data reader.
                                        Using cmd2 As DbCommand = GetNewCommand(sql, GetNewConnection)
                                            cmd2.Connection.Open()
                                            cmd2.ExecuteNonQuery()
                                            cmd2.Connection.Close()
                                        End Using
                                    End If
                                End Using
                                cn.Close()
                            End Using
                        End Using

                        counter += 1
                        Input_ID = Nothing
                        Output_ID = Nothing
                        OutPanelSerialNum = Nothing
                    Next i
                    WriteSystemLog(Site_ID.ToString, SystemTransactionType.Finished, "Disaster Recovery: Retrieve Global I/O")
                Else
                    WriteSystemLog(Site_ID.ToString, SystemTransactionType.Failed, "Disaster Recovery: Retrieve Global I/O")
                End If
                timedata = Nothing
                strStatus = Nothing
                dBank = Nothing
                counter = 1
            End If

            ' Type 10 has no auxiliary outputs, so its default outputs are not read.
            Select Case Panel_Type
                Case 10, 12
                Case Else
                    'Access Control Unit Default Outputs
                    WriteSystemLog(Site_ID.ToString, SystemTransactionType.Attempt, "Disaster Recovery: Retrieve Access Control Unit Default Outputs")
                    ' 4 bytes at &H490: power failure output, keypad duress output, invalid
                    ' credential output and power failure delay. An output byte of 0 writes NULL;
                    ' any other number is looked up among this panel's auxiliary outputs.
                    commsOK = PollEpromStatus(SerialNumber, strStatus, &H490L, 4, 0, timedata)
                    If commsOK AndAlso timedata <> Nothing Then
                        sql = "UPDATE ACU " &
                            "Set "
                        If AscB(Mid(timedata, 1, 1)) = 0 Then
                            sql = sql & "PowerFailureOutput_ID =NULL, "
                        Else
                            sql = sql & "PowerFailureOutput_ID = (SELECT ID " &
                                        "FROM AuxiliaryOutput WITH (NOLOCK) " &
                                        "WHERE Panel_ID = '" & Panel_ID.ToString & "' " &
                                        "AND Number = '" & AscB(Mid(timedata, 1, 1)) & "' ), "
                        End If
                        If AscB(Mid(timedata, 2, 1)) = 0 Then
                            sql = sql & "KeypadDuressOutput_ID = NULL, "
                        Else
                            sql = sql & "KeypadDuressOutput_ID = (SELECT ID " &
                                        "FROM AuxiliaryOutput WITH (NOLOCK) " &
                                        "WHERE Panel_ID = '" & Panel_ID.ToString & "' " &
                                        "AND Number = '" & AscB(Mid(timedata, 2, 1)) & "' ), "
                        End If
                        If AscB(Mid(timedata, 3, 1)) = 0 Then
                            sql = sql & "InvalidCredentialOutput_ID = NULL, "
                        Else
                            sql = sql & "InvalidCredentialOutput_ID = (SELECT ID " &
                                        "FROM AuxiliaryOutput WITH (NOLOCK) " &
                                        "WHERE Panel_ID = '" & Panel_ID.ToString & "' " &
                                        "AND Number = '" & AscB(Mid(timedata, 3, 1)) & "' ), "
                        End If
                        ' The delay is written as the byte value, e.g. byte 30 stores
                        ' PowerFailureDelay 30.
                        sql = sql & "PowerFailureDelay = '" & AscB(Mid(timedata, 4, 1)) & "' " &
                                    "WHERE Panel_ID =  '" & Panel_ID.ToString & "' "
                        Using cn As DbCommand = GetNewCommand(sql, GetNewConnection)
                            cn.Connection.Open()
                            cn.ExecuteNonQuery()
                            cn.Connection.Close()
                        End Using
                        WriteSystemLog(Site_ID.ToString, SystemTransactionType.Finished, "Disaster Recovery: Retrieve Access Control Unit Default Outputs")
                    Else
                        WriteSystemLog(Site_ID.ToString, SystemTransactionType.Failed, "Disaster Recovery: Retrieve Access Control Unit Default Outputs")
                    End If
            End Select

            timedata = Nothing
            strStatus = Nothing
            dBank = Nothing
            counter = 1

            ' Types 0, 1 and 2 only; the floor branch decodes the same two bytes in its own copy
            ' of this step.
            If MaxDoors > 1 AndAlso Panel_Type <> 10 AndAlso Panel_Type <> 12 Then
                WriteSystemLog(Site_ID.ToString, SystemTransactionType.Attempt, "Disaster Recovery: Retrieve DIP Switch Settings")
                commsOK = PollEpromStatus(SerialNumber, strStatus, &HF6L, 2, 0, timedata)
                If commsOK AndAlso timedata <> Nothing Then
                    ' Both bytes at &HF6 become binary text, and characters 1 to 8 of each are
                    ' indexed below.
                    Dim F6 As String = calcdec2bin(AscB(Mid(timedata, 1, 1)))
                    Dim F7 As String = calcdec2bin(AscB(Mid(timedata, 2, 1)))
                    Dim SupMode As String = Nothing

                    ' Characters 7 and 8 of F6 are inverted into a two-character supervision mode:
                    ' "10" there gives "01", "11" gives "00".
                    If Mid(F6, 7, 1) = "1" Then
                        SupMode = "0"
                    Else
                        SupMode = "1"
                    End If
                    If Mid(F6, 8, 1) = "1" Then
                        SupMode = SupMode & "0"
                    Else
                        SupMode = SupMode & "1"
                    End If
                    ' Six-character jumper text, each character the inverse of F7 characters 3 to
                    ' 8. Example: F7 "00101100" gives "010011".
                    Dim jp As String = New String(" "c, 6)
                    For i As Integer = 3 To 8
                        If Mid(F7, i, 1) = "0" Then
                            Mid(jp, i - 2, 1) = "1"
                        Else
                            Mid(jp, i - 2, 1) = "0"
                        End If
                    Next

                    'Performs the update while reading the settings.
                    sql = "UPDATE Panel " &
                            "SET IOCBComms = '" & Mid(F6, 1, 1) & "', " &
                            "CardCountdown = '" & Mid(F6, 2, 1) & "', " &
                            "LockdownLED = '" & Mid(F6, 3, 1) & "', " &
                            "ReaderLED = '" & Mid(F6, 4, 1) & "', " &
                            "ExtendedEntryRelay = '" & Mid(F6, 5, 1) & "', " &
                            "CardLockoutSkip = '" & Mid(F6, 6, 1) & "', " &
                            "SupervisionMode = '" & SupMode & "', " &
                            "ReaderJumpers = '" & jp & "' " &
                            "WHERE ID =  '" & Panel_ID.ToString & "' "
                    ' The statement stores F6 characters 1 to 6 as six Panel flags, then SupMode
                    ' and the jumper text.
                    Using cn As DbCommand = GetNewCommand(sql, GetNewConnection)
                        cn.Connection.Open()
                        cn.ExecuteNonQuery()
                        cn.Connection.Close()
                    End Using
                    WriteSystemLog(Site_ID.ToString, SystemTransactionType.Finished, "Disaster Recovery: Retrieve DIP Switch Settings")
                Else
                    WriteSystemLog(Site_ID.ToString, SystemTransactionType.Failed, "Disaster Recovery: Retrieve DIP Switch Settings")
                End If
            End If

            ' Called after the door, reader, input and IOCB settings above are written, with
            ' NumReaders as the reader count.
            Call DRP3(Panel_ID, SerialNumber, NumReaders, Site_ID)

            Call DRFPI(Panel_ID, Site_ID, SerialNumber)

            ' Starts at a fixed id and is replaced by the site's DefaultTimeZone_ID when the site
            ' row exists; the result goes to every schedule-assignment and group-access helper
            ' below.
            Dim DefaultTimeZone_ID As Guid = New Guid("846E966E-0000-0000-0000-0000846E966E")
            Using cn As DbConnection = GetNewConnection()
                Using cmd As DbCommand = GetNewCommand("SELECT DefaultTimeZone_ID " &
                                                        "FROM Site WITH (NOLOCK) " &
                                                        "WHERE ID = @Site_ID ", cn)
                    cmd.Parameters.Add(CreateParameterWithValue("@Site_ID", DbDataType.UniqueIdentifier, 16, Site_ID))
                    cn.Open()
                    Using reader As DbDataReader = cmd.ExecuteReader
                        If reader.HasRows Then
                            reader.Read()
                            DefaultTimeZone_ID = reader("DefaultTimeZone_ID")
                        End If
                    End Using
                End Using
            End Using

            ' Inputs and auxiliary outputs exist only outside type 10, so their schedule
            ' assignment is skipped there; doors and readers are assigned for every door-branch
            ' type.
            Select Case Panel_Type
                Case 10, 12
                Case Else
                    'Set Input Schedule Assignment
                    Call DRScheduleAssignmentInputs(Panel_ID, Site_ID, SerialNumber, MaxInputs, DefaultTimeZone_ID)

                    'Set AuxOut Schedule Assignment
                    Call DRScheduleAssignmentAuxOutputs(Panel_ID, Site_ID, SerialNumber, MaxAuxOutputs, DefaultTimeZone_ID)
            End Select

            'Set Door Schedule Assignment
            Call DRScheduleAssignmentDoors(Panel_ID, Site_ID, SerialNumber, MaxDoors, DefaultTimeZone_ID)

            'Set Reader Schedule Assignments
            Call DRScheduleAssignmentReaders(Panel_ID, Site_ID, SerialNumber, NumReaders, DefaultTimeZone_ID)

            'Set IOCB Schedule Assignments
            If MaxDoors > 2 AndAlso Panel_Type <> 10 AndAlso Panel_Type <> 12 Then
                ' Only for types 0 and 1, the same condition as the IOCB reads.
                Call DRScheduleAssignmentIOCBs(Panel_ID, Site_ID, SerialNumber, DefaultTimeZone_ID)
            End If

            'Door Group Access
            Call DRDoorGroupAccess(Panel_ID, Site_ID, SerialNumber, NumReaders, DefaultTimeZone_ID)
        Else
            'Floor Button Hold Timers
            WriteSystemLog(Site_ID.ToString, SystemTransactionType.Attempt, "Disaster Recovery: Retrieve Floor Button Hold Timers")
            ' Reads 2 bytes at &H311, the address the door branch reads as relay timers.
            If PollEpromStatus(SerialNumber, strStatus, &H311L, 2, 0, timedata) Then '&H311 Floor Button Hold Timers
                ' Format puts {2}, the second byte, into FloorSelectionTime and {1}, the first
                ' byte, into TelephoneSelectionTime. Example: bytes 5 and 10 store
                ' FloorSelectionTime 10 and TelephoneSelectionTime 5.
                Dim ftbcmd As DbCommand = GetNewCommand(String.Format("UPDATE ECU " &
                                                        "SET FloorSelectionTime = {2}, TelephoneSelectionTime = {1} " &
                                                        "WHERE Panel_ID = '{0}' ", Panel_ID, AscB(Mid(timedata, 1, 1)), AscB(Mid(timedata, 2, 1))), GetNewConnection())
                ftbcmd.Connection.Open()
                ftbcmd.ExecuteNonQuery()
                ftbcmd.Connection.Close()
                WriteSystemLog(Site_ID.ToString, SystemTransactionType.Finished, "Disaster Recovery: Retrieve Floor Button Hold Timers")
            Else
                WriteSystemLog(Site_ID.ToString, SystemTransactionType.Failed, "Disaster Recovery: Retrieve Floor Button Hold Timers")
            End If

            ' Same default time zone lookup as the door branch, feeding the floor, reader and
            ' elevator helpers.
            Dim DefaultTimeZone_ID As Guid = New Guid("846E966E-0000-0000-0000-0000846E966E")
            Using cn As DbConnection = GetNewConnection()
                Using cmd As DbCommand = GetNewCommand("SELECT DefaultTimeZone_ID " &
                                                        "FROM Site WITH (NOLOCK) " &
                                                        "WHERE ID = @Site_ID ", cn)
                    cmd.Parameters.Add(CreateParameterWithValue("@Site_ID", DbDataType.UniqueIdentifier, 16, Site_ID))
                    cn.Open()
                    Using reader As DbDataReader = cmd.ExecuteReader
                        If reader.HasRows Then
                            reader.Read()
                            DefaultTimeZone_ID = reader("DefaultTimeZone_ID")
                        End If
                    End Using
                End Using
            End Using

            'Set Floor Schedule Assignment
            Call DRScheduleAssignmentFloors(Panel_ID, Site_ID, SerialNumber, FloorCount, DefaultTimeZone_ID)

            'Set Reader Schedule Assignments
            Call DRScheduleAssignmentReaders(Panel_ID, Site_ID, SerialNumber, NumReaders, DefaultTimeZone_ID)

            'Elevator Group Access
            Call DRElevatorGroupAccess(Panel_ID, Site_ID, SerialNumber, FloorCount, DefaultTimeZone_ID)

            'DipSwitches
            WriteSystemLog(Site_ID.ToString, SystemTransactionType.Attempt, "Disaster Recovery: Retrieve DIP Switch Settings")
            ' Runs for both floor types with no door-count check and decodes the two bytes exactly
            ' as the door branch does.
            commsOK = PollEpromStatus(SerialNumber, strStatus, &HF6L, 2, 0, timedata)
            If commsOK AndAlso timedata <> Nothing Then
                Dim F6 As String = calcdec2bin(AscB(Mid(timedata, 1, 1)))
                Dim F7 As String = calcdec2bin(AscB(Mid(timedata, 2, 1)))
                Dim SupMode As String = Nothing

                If Mid(F6, 7, 1) = "1" Then
                    SupMode = "0"
                Else
                    SupMode = "1"
                End If
                If Mid(F6, 8, 1) = "1" Then
                    SupMode = SupMode & "0"
                Else
                    SupMode = SupMode & "1"
                End If
                Dim jp As String = New String(" "c, 6)
                For i As Integer = 3 To 8
                    If Mid(F7, i, 1) = "0" Then
                        Mid(jp, i - 2, 1) = "1"
                    Else
                        Mid(jp, i - 2, 1) = "0"
                    End If
                Next
                'Performs the update while reading the settings.
                sql = "UPDATE Panel " &
                        "SET IOCBComms = '" & Mid(F6, 1, 1) & "', " &
                        "CardCountdown = '" & Mid(F6, 2, 1) & "', " &
                        "LockdownLED = '" & Mid(F6, 3, 1) & "', " &
                        "ReaderLED = '" & Mid(F6, 4, 1) & "', " &
                        "ExtendedEntryRelay = '" & Mid(F6, 5, 1) & "', " &
                        "CardLockoutSkip = '" & Mid(F6, 6, 1) & "', " &
                        "SupervisionMode = '" & SupMode & "', " &
                        "ReaderJumpers = '" & jp & "' " &
                        "WHERE ID =  '" & Panel_ID.ToString & "' "
                Using cn As DbCommand = GetNewCommand(sql, GetNewConnection)
                    cn.Connection.Open()
                    cn.ExecuteNonQuery()
                    cn.Connection.Close()
                End Using
                WriteSystemLog(Site_ID.ToString, SystemTransactionType.Finished, "Disaster Recovery: Retrieve DIP Switch Settings")
            Else
                WriteSystemLog(Site_ID.ToString, SystemTransactionType.Failed, "Disaster Recovery: Retrieve DIP Switch Settings")
            End If
        End If

        ' Logged for both branches whether or not the individual steps succeeded; only the
        ' unsupported-type exits skip it.
        WriteSystemLog(Site_ID.ToString, SystemTransactionType.Finished, "Disaster Recovery Process Finished")

    End Sub

End Class
