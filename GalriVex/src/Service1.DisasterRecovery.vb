' Rebuilds one panel's configuration in the database from the settings stored on the panel,
' reading one memory block at a time through PollEpromStatus and writing each decoded block to the
' Door, Reader, Input, AuxiliaryOutput, IOCB, ACU, Panel and related tables. The panel type sets
' the counts of doors, readers, inputs, auxiliary outputs and IOCBs, which size later reads and
' loops, and it chooses between the door branch and the elevator branch. Options first picks the
' optional schedule, holiday and credential downloads. Every block follows the same steps: clear
' the shared buffers, log an attempt, poll, decode, write, and log finished or failed, so a failed
' read skips only that block. Option Strict Off lets the String parameters and the character
' values be compared with numbers and numeric strings throughout.
Option Strict Off
Imports System.Data.Common
Imports GalriVex.DAL
Imports GalriVex.Utilities

Partial Friend Class Service1
    Inherits System.ServiceProcess.ServiceBase

    ''' <summary>
    ''' Runs the whole recovery for one panel in a fixed order. SerialNumber addresses the panel in
    ''' every poll, Panel_ID keys the rows that are updated, and Site_ID is used for logging and for
    ''' the site-scoped group and time zone lookups. Later blocks rely on rows written by earlier
    ''' ones: doors must exist before dual custody and first-person-in rows refer to them. The
    ''' helper routines at the end run after the inline blocks, and the elevator branch does its DIP
    ''' switch step last.
    ''' </summary>
    Public Sub DisasterRecovery(ByVal SerialNumber As String, ByVal Panel_ID As Guid, ByVal Panel_Type As String, ByVal Options As String, ByVal Site_ID As Guid)

        ' These counts come only from the Select below. The door count bounds the door loops and
        ' read lengths, and types 4 and 5 leave every count they do not set at zero.
        Dim NumOfDoors As Integer
        Dim NumOfReaders As Integer
        Dim NumOfInputs As Integer
        Dim NumOfAuxOutputs As Integer
        ' Only the types 4 and 5 cases set this. It is passed to the floor and elevator group
        ' helpers in the Else branch and stays zero for the other types.
        Dim NumOfIOCBs As Integer

        ' Holds the result of the latest poll. Each block checks it before decoding, and the
        ' anti-passback block checks only the last of its three polls.
        Dim EpromData As Boolean = False
        ' Receives the reply of each PollEpromStatus call. Most blocks reset it to Nothing first
        ' so a block never starts with the previous block's bytes.
        Dim ArrayData As String = Nothing
        Dim ArrayCommand As String = Nothing
        ' Scratch string. Several blocks build a comma-separated list in it with Data = Data +
        ' ..., so it must be Nothing when such a block starts.
        Dim Data As String = Nothing
        ' One-based running number. Name and assignment blocks use it as the target row Number,
        ' and the door SQL loop uses it as a character offset into the comma lists.
        Dim Index As Integer


        Dim SQL As String = Nothing
        ' For-loop variable shared by the IOCB rule update loop and the global I/O record loop.
        Dim counter As Integer


        ' A Started entry is written even for a type the Select rejects, and in that case no
        ' Finished entry follows.
        WriteSystemLog(Site_ID, SystemTransactionType.Started, "Disaster Recovery Process Starting")

        'Setting up the number in arrays
        Select Case Panel_Type
            ' Panel_Type is a String, and Option Strict Off converts it so it can match these
            ' numeric cases. Model 8, for example, sizes eight door and reader slots and sixteen
            ' inputs and outputs.
            Case 0 ' Aurora Model 8
                NumOfDoors = 8
                NumOfReaders = 8
                NumOfInputs = 16
                NumOfAuxOutputs = 16

            Case 1 ' Aurora Model 4
                NumOfDoors = 4
                NumOfReaders = 4
                NumOfInputs = 16
                NumOfAuxOutputs = 16

            Case 2  ' Aurora Model 2
                NumOfDoors = 2
                NumOfReaders = 2
                NumOfInputs = 8
                NumOfAuxOutputs = 4

            Case 3  ' Aurora Model 1
                NumOfDoors = 1
                NumOfReaders = 2
                NumOfInputs = 2
                NumOfAuxOutputs = 1

            ' Lift and elevator models leave NumOfDoors at 0, and they take the elevator branch
            ' because their type is above 3 and neither 10 nor 12.
            Case 4  ' Aurora Lift
                NumOfReaders = 2
                NumOfIOCBs = SETPANEL_TZ

            Case 5  ' Elevator HID
                NumOfReaders = 2
                NumOfIOCBs = 16

            ' These two named constants act as type values here. Such panels get eight doors and
            ' readers and no inputs or outputs, so their input and output name reads request zero
            ' bytes.
            Case SETPANEL_ACUNAME, SETPANEL_DOORNAMES
                NumOfDoors = 8
                NumOfReaders = 8
                NumOfInputs = 0
                NumOfAuxOutputs = 0

            ' Any type not listed ends the method before any download or poll is made.
            Case Else
                Exit Sub

        End Select

        ' Option "2" downloads schedules and holidays, "4" downloads credentials, and "6" does
        ' both. Any other value skips all three and goes straight to reading the panel.
        Select Case Options
            Case "2"
                'Download Schedules
                JallaTra.DisasterRecovery.DRSchedules(Site_ID, SerialNumber, AddressOf PollEpromStatus)

                'Download Holidays
                DRHolidays(Site_ID, SerialNumber)

            Case "4"

                'Download Credentials
                DRCredentials(Panel_ID, Site_ID, SerialNumber)

            Case "6"

                'Download Schedules
                JallaTra.DisasterRecovery.DRSchedules(Site_ID, SerialNumber, AddressOf PollEpromStatus)

                'Download Holidays
                DRHolidays(Site_ID, SerialNumber)

                'Download Credentials
                DRCredentials(Panel_ID, Site_ID, SerialNumber)

        End Select


        ' The ACU name is read for every accepted type, before the branch between door and
        ' elevator panels.
        WriteSystemLog(Site_ID, SystemTransactionType.Attempt, "Disaster Recovery: Retrieve Access Control Unit Name")

        'ACU Name
        EpromData = PollEpromStatus(SerialNumber, ArrayCommand, 192, 15, 0, 0, ArrayData)

        If EpromData = True Then
            ' Keeps the first SETPANEL_SUPINPUTNAMES characters, then strips carriage returns and
            ' NUL padding so only the name text is stored.
            Data = Mid(ArrayData, 1, SETPANEL_SUPINPUTNAMES).Replace(Chr(13), "") ' CR
            Data = Data.Replace(Chr(0), "") ' Null
            If Data <> " " Or Data <> "" Then

                ' The name is passed as a parameter, and TrimEnd removes trailing spaces that fill
                ' the fixed-width field.
                Using mainConnection As DbConnection = DAL.Common.GetNewConnection()
                    Using command As DbCommand = DAL.Common.GetNewCommand("UPDATE Panel Set Name = @Name WHERE ID = @Panel_ID ", mainConnection)

                        command.Parameters.Add(DAL.Common.CreateParameterWithValue("@Panel_ID", DbDataType.UniqueIdentifier, 16, Panel_ID))
                        command.Parameters.Add(DAL.Common.CreateParameterWithValue("@Name", DbDataType.NVarChar, DOORALARM_STATUS, Data.TrimEnd()))

                        mainConnection.Open()
                        command.ExecuteNonQuery()
                        mainConnection.Close()
                    End Using
                End Using
            End If

            ' Logs Finished whenever the poll succeeded, even if no name update was made.
            WriteSystemLog(Site_ID, SystemTransactionType.Finished, "Disaster Recovery: Retrieve Access Control Unit Name")
        Else
            WriteSystemLog(Site_ID, SystemTransactionType.Failed, "Disaster Recovery: Retrieve Access Control Unit Name")
        End If

        'Doors/Readers name
        If Panel_Type <= 3 OrElse Panel_Type = SETPANEL_ACUNAME OrElse Panel_Type = SETPANEL_DOORNAMES Then ' ACU and Door/Reader Name


            ' Clears the buffers and restarts Index at 1, so the door-name record count begins at
            ' door 1.
            ArrayData = Nothing
            ArrayCommand = Nothing
            Data = Nothing
            Index = 1

            'Door/Reader Name
            WriteSystemLog(Site_ID, SystemTransactionType.Attempt, "Disaster Recovery: Retrieve Door Name")

            ' Eight slots, matching the largest door count set above. A door whose name read
            ' failed leaves its slot Nothing, and the SQL loop turns that into an empty name.
            Dim ArrayDoorName(7) As String
            ' Requests one fixed-width name record of SETPANEL_READERNAMES bytes per door,
            ' starting at address 2560.
            EpromData = PollEpromStatus(SerialNumber, ArrayCommand, 2560, NumOfDoors * SETPANEL_READERNAMES, 0, 0, ArrayData)

            ' In Visual Basic a String compared with Nothing is treated as empty, so this test
            ' also rejects an empty reply.
            If EpromData = True AndAlso ArrayData <> Nothing Then
                ' Walks the reply one record at a time. Index counts records, so record N becomes
                ' the name of door N. For example, with records of width W, door 2's text starts
                ' at character W + 1.
                For J As Integer = 1 To Len(ArrayData) Step SETPANEL_READERNAMES
                    Data = Mid(ArrayData, J, SETPANEL_READERNAMES).Replace(Chr(13), "") ' CR
                    Data = Data.Replace(Chr(0), "") ' Null

                    If Data <> " " Or Data <> "" Then
                        ArrayDoorName(Index - 1) = Data
                    End If

                    Index = Index + 1
                Next

                WriteSystemLog(Site_ID, SystemTransactionType.Finished, "Disaster Recovery: Retrieve Door Name")
            Else
                WriteSystemLog(Site_ID, SystemTransactionType.Failed, "Disaster Recovery: Retrieve Door Name")
            End If


            ArrayData = Nothing
            ArrayCommand = Nothing
            Data = Nothing
            Index = 1

            'Door Relay Unlock Timer
            WriteSystemLog(Site_ID, SystemTransactionType.Attempt, "Disaster Recovery: Retrieve Door Relay Unlock Timer")

            ' Becomes a comma-separated list of relay unlock times, one field per door, with no
            ' comma after the last.
            Dim ArrayDoorRelayTimer As String = Nothing

            ' One byte per door at address 785.
            EpromData = PollEpromStatus(SerialNumber, ArrayCommand, 785, NumOfDoors, 0, 0, ArrayData)

            If EpromData = True AndAlso ArrayData <> Nothing Then

                ' IIf adds a comma after every value except the last. The SQL loop later takes
                ' three characters per door and drops the comma, so each padded value must be two
                ' characters long for the fields to line up.
                For J As Integer = 1 To Len(ArrayData)
                    ArrayDoorRelayTimer = ArrayDoorRelayTimer + ZPad(AscB(Mid(ArrayData, J, 1)), 2) + IIf(J = Len(ArrayData), "", ",")
                Next

                WriteSystemLog(Site_ID, SystemTransactionType.Finished, "Disaster Recovery: Retrieve Door Relay Unlock Timer")
            Else
                WriteSystemLog(Site_ID, SystemTransactionType.Failed, "Disaster Recovery: Retrieve Door Relay Unlock Timer")

            End If


            ' Data is not reset here. The relay timer block used only its own list, so Data is
            ' still Nothing from the reset before it, which the append loop below depends on.
            ArrayData = Nothing
            ArrayCommand = Nothing
            Index = 1

            'Door Held Open  Timer 
            WriteSystemLog(Site_ID, SystemTransactionType.Attempt, "Disaster Recovery: Retrieve Door Held Open Timer")

            ' One value per door for up to eight doors, filled only when the read succeeds.
            ' Otherwise every entry keeps its default of 0.
            Dim ArrayDoorHOTimer(7) As Long

            ' Always asks for 16 bytes, whatever the door count, because each door's value is
            ' built from two fields of this block.
            EpromData = PollEpromStatus(SerialNumber, ArrayCommand, 1025, 16, 0, 0, ArrayData)

            If EpromData = True AndAlso ArrayData <> Nothing Then
                ' Each byte is padded to three characters and followed by a comma, so Data holds
                ' 16 four-character fields such as "012,".
                For J As Integer = 1 To Len(ArrayData)
                    Data = Data + ZPad(AscB(Mid(ArrayData, J, 1)), 3) + IIf(J = Len(ArrayData), "", ",")
                Next

                ' For each door, takes the field at AcuCount * 4 + SETPANEL_AUTODIALCOMMAND and an
                ' earlier field (field 1 for door 1), strips the commas, joins their Hex forms and
                ' converts the result back to a number. The first field gives the high part of the
                ' stored value.
                For AcuCount As Integer = 1 To NumOfDoors
                    ArrayDoorHOTimer(Index - 1) = Convert.ToInt64(HexToDecimal(Hex(Mid(Data, AcuCount * 4 + SETPANEL_AUTODIALCOMMAND, 4).Replace(",", "")) + Hex(Mid(Data, If(AcuCount = 1, AcuCount, AcuCount * 4 - 4), 4).Replace(",", ""))))
                    Index = Index + 1
                Next


                WriteSystemLog(Site_ID, SystemTransactionType.Finished, "Disaster Recovery: Retrieve Door Held Open Timer")
            Else
                WriteSystemLog(Site_ID, SystemTransactionType.Failed, "Disaster Recovery: Retrieve Door Held Open Timer")

            End If


            ArrayData = Nothing
            ArrayCommand = Nothing
            Data = Nothing
            Index = 1

            'Operation Mode
            WriteSystemLog(Site_ID, SystemTransactionType.Attempt, "Disaster Recovery: Retrieve Door Mode")

            ' Holds the database operation mode code for each door as a string. A byte that
            ' matches no case leaves the slot Nothing.
            Dim ArrayDoorMode(7) As String

            EpromData = PollEpromStatus(SerialNumber, ArrayCommand, 1041, NumOfDoors, 0, 0, ArrayData)

            If EpromData = True AndAlso ArrayData <> Nothing Then

                ' Option Strict Off turns the string cases into numbers, so "000" matches byte 0.
                ' The panel's byte values are remapped to database codes: 0 to 0, 1 to 1, 128 to
                ' 2, 2 to 3, 3 to 4 and 4 to 5. For example, a door byte of 128 is stored as mode
                ' "2".
                For I As Integer = 1 To Len(ArrayData)
                    Select Case AscB(Mid(ArrayData, I, 1))
                        Case "000" ' Passive
                            ArrayDoorMode(I - 1) = "0"
                        Case "001" ' One Time Access
                            ArrayDoorMode(I - 1) = "1"
                        Case "128" ' Isolated Dual Custody
                            ArrayDoorMode(I - 1) = "2"
                        Case "002" ' Style A1
                            ArrayDoorMode(I - 1) = "3"
                        Case "003" ' Style A2
                            ArrayDoorMode(I - 1) = "4"
                        Case "004" ' Read Only
                            ArrayDoorMode(I - 1) = "5"
                    End Select
                Next

                WriteSystemLog(Site_ID, SystemTransactionType.Finished, "Disaster Recovery: Retrieve Door Mode")
            Else
                WriteSystemLog(Site_ID, SystemTransactionType.Failed, "Disaster Recovery: Retrieve Door Mode")

            End If


            ArrayData = Nothing
            ArrayCommand = Nothing
            Data = Nothing
            Index = 1

            'Extended Entry Timer
            WriteSystemLog(Site_ID, SystemTransactionType.Attempt, "Disaster Recovery: Retrieve Door Extended Entry Timer")

            ' Same comma-list format as the relay timer list, one extended entry time per door,
            ' read from address 1760.
            Dim ArrayDoorRelayExtendedTimer As String = Nothing

            EpromData = PollEpromStatus(SerialNumber, ArrayCommand, 1760, NumOfDoors, 0, 0, ArrayData)

            If EpromData = True AndAlso ArrayData <> Nothing Then

                For J As Integer = 1 To Len(ArrayData)
                    ArrayDoorRelayExtendedTimer = ArrayDoorRelayExtendedTimer + ZPad(AscB(Mid(ArrayData, J, 1)), 2) + IIf(J = Len(ArrayData), "", ",")
                Next

                WriteSystemLog(Site_ID, SystemTransactionType.Finished, "Disaster Recovery: Retrieve Door Extended Entry Timer")
            Else
                WriteSystemLog(Site_ID, SystemTransactionType.Failed, "Disaster Recovery: Retrieve Door Extended Entry Timer")

            End If


            ' Data is not cleared here or before the next read. Neither extended timer block
            ' touches Data, so it is still Nothing from the reset before the mode block.
            ArrayData = Nothing
            ArrayCommand = Nothing
            Index = 1

            'Extended Held Open Timer
            WriteSystemLog(Site_ID, SystemTransactionType.Attempt, "Disaster Recovery: Retrieve Door Extended Door Held Open")

            ' Extended held-open time per door, from address 1768, in the same
            ' two-character-plus-comma format as the other timer lists.
            Dim ArrayDoorHOExtendedTimer As String = Nothing

            EpromData = PollEpromStatus(SerialNumber, ArrayCommand, 1768, NumOfDoors, 0, 0, ArrayData)

            If EpromData = True AndAlso ArrayData <> Nothing Then

                For I As Integer = 1 To Len(ArrayData)
                    ArrayDoorHOExtendedTimer = ArrayDoorHOExtendedTimer + ZPad(AscB(Mid(ArrayData, I, 1)), 2) + IIf(I = Len(ArrayData), "", ",")
                Next

                WriteSystemLog(Site_ID, SystemTransactionType.Finished, "Disaster Recovery: Retrieve Door Extended Door Held Open")
            Else
                WriteSystemLog(Site_ID, SystemTransactionType.Failed, "Disaster Recovery: Retrieve Door Extended Door Held Open")

            End If


            ArrayData = Nothing
            ArrayCommand = Nothing
            Index = 1

            'Alarm Forces Held Open Timer
            WriteSystemLog(Site_ID, SystemTransactionType.Attempt, "Disaster Recovery: Retrieve Door Alarm Forces/Held Open")

            ' Forced-entry and held-open alarm output numbers for eight doors. A value of "0"
            ' later means no output.
            Dim ArrayForced(7) As String
            Dim ArrayHeldOpen(7) As String

            ' The 16-byte block holds all eight forced-entry output numbers first, then all eight
            ' held-open output numbers.
            EpromData = PollEpromStatus(SerialNumber, ArrayCommand, 1136, 16, 0, 0, ArrayData)

            If EpromData = True AndAlso ArrayData <> Nothing Then

                ' Always fills all eight slots from fixed offsets J and J + 8, whatever the door
                ' count. Only the first NumOfDoors slots are used later.
                For J As Integer = 1 To 8

                    ArrayForced(J - 1) = AscB(Mid(ArrayData, J, 1))
                    ArrayHeldOpen(J - 1) = AscB(Mid(ArrayData, J + 8, 1))

                Next

                WriteSystemLog(Site_ID, SystemTransactionType.Finished, "Disaster Recovery: Retrieve Door Alarm Forces/Held Open")
            Else
                WriteSystemLog(Site_ID, SystemTransactionType.Failed, "Disaster Recovery: Retrieve Door Alarm Forces/Held Open")

            End If

            ' Index restarts at 1 because the loop below uses it as the character offset of each
            ' door's field in the comma lists.
            ArrayData = Nothing
            ArrayCommand = Nothing
            Data = Nothing
            Index = 1

            'SQL Update
            For iCount As Integer = 1 To NumOfDoors

                ' Mid(list, Index, 3) with the comma removed takes a door's field. Door 1 reads
                ' characters 1 to 3 and door 2 characters 4 to 6, because Index moves by 3 each
                ' pass.
                SQL = "UPDATE Door " _
                    & "Set Name = @Name, " _
                    & "RelayUnlockTime = '" & Mid(ArrayDoorRelayTimer, Index, (3)).Replace(",", "") & "', " _
                    & "DoorHeldOpenTime = '" & ArrayDoorHOTimer(iCount - 1) & "', " _
                    & "OperationMode = '" & ArrayDoorMode(iCount - 1) & "', " _
                    & "AccessibilityDoorHeldOpenTime = '" & Mid(ArrayDoorHOExtendedTimer, Index, 3).Replace(",", "") & "', " _
                    & "AccessibilityRelayUnlockTime = '" & Mid(ArrayDoorRelayExtendedTimer, Index, 3).Replace(",", "") & "', "

                ' Output number "0" clears the link. Any other number is resolved to the
                ' AuxiliaryOutput row with that Number on this panel, and the subquery yields NULL
                ' if no such output exists.
                If ArrayForced(iCount - 1) = "0" Then
                    SQL = SQL & "ForcedEntryOutput_ID = NULL, "
                Else
                    SQL = SQL & "ForcedEntryOutput_ID = (SELECT ID FROM AuxiliaryOutput WITH (NOLOCK) WHERE Panel_ID = '" & Panel_ID.ToString() & "' AND Number = '" & ArrayForced(iCount - 1) & "'), "
                End If

                If ArrayHeldOpen(iCount - 1) = "0" Then
                    SQL = SQL & "DoorHeldOpenOutput_ID = NULL "
                Else
                    SQL = SQL & "DoorHeldOpenOutput_ID = (SELECT ID FROM AuxiliaryOutput WITH (NOLOCK) WHERE Panel_ID = '" & Panel_ID.ToString() & "' AND Number = '" & ArrayHeldOpen(iCount - 1) & "') "
                End If

                ' Door rows are matched by panel and door number, so doors that are not yet in the
                ' table are silently skipped.
                SQL = SQL & "WHERE Panel_ID = '" & Panel_ID.ToString() & "' AND Number = '" & iCount & "' "

                ' command is not declared in this method. Each use outside a Using block reuses
                ' the same variable with a new connection, and the code opens and closes that
                ' connection around the statement.
                command = DAL.Common.GetNewCommand(SQL, DAL.Common.GetNewConnection())
                ' If(x, "") replaces a Nothing name with an empty string before TrimEnd runs. That
                ' slot is Nothing when the door name read failed or returned fewer records.
                command.Parameters.Add(DAL.Common.CreateParameterWithValue("@Name", DbDataType.NVarChar, DOORALARM_STATUS, If(ArrayDoorName(iCount - 1), "").TrimEnd))
                command.Connection.Open()
                command.ExecuteNonQuery()
                command.Connection.Close()

                ' Moves to the next door's three-character field in each comma list.
                Index = Index + 3
            Next

            'Dual Custody
            Index = 1
            WriteSystemLog(Site_ID, SystemTransactionType.Attempt, "Disaster Recovery: Retrieve Door Dual Custody")

            ' Reads 80 bytes at address 11712. Per-door values sit at fixed offsets from the door
            ' number, and group numbers sit at offsets from ArrayPointer.
            EpromData = PollEpromStatus(SerialNumber, ArrayCommand, 11712, 80, 0, 0, ArrayData)

            If EpromData = True AndAlso ArrayData <> Nothing Then

                ' Starts at -1 so the first increment in the loop gives 1. The pointer then takes
                ' the values 1, 3, 5 and so on, one odd step per door.
                Dim ArrayPointer As Integer = -1

                For J As Integer = 1 To NumOfDoors

                    ' Removes the door's existing dual custody groups before any new rows are
                    ' inserted, so running recovery again does not duplicate them.
                    Using mainConnection As DbConnection = DAL.Common.GetNewConnection()
                        Using command As DbCommand = DAL.Common.GetNewCommand("DELETE FROM DualCustodyGroups " _
                                & "WHERE Door_ID = (SELECT ID FROM Door WITH (NOLOCK) WHERE Panel_ID = @Panel_ID AND Number = @Number)  ", mainConnection)

                            command.Parameters.Add(DAL.Common.CreateParameterWithValue("@Panel_ID", DbDataType.UniqueIdentifier, 16, Panel_ID))
                            command.Parameters.Add(DAL.Common.CreateParameterWithValue("@Number", DbDataType.Int, 4, J))

                            mainConnection.Open()
                            command.ExecuteNonQuery()
                            mainConnection.Close()
                        End Using
                    End Using

                    ' Defaults written to the door when no time zone applies: timeout 5 and both
                    ' modes 0.
                    Dim SQLStringTimeOut As String = "5"
                    Dim SQLStringOnMode As String = "0"
                    Dim SQLStringOffMode As String = "0"
                    Dim ArrayIndexKeypadReader As String = Nothing
                    Dim ArrayIndexVoltageMode As String = Nothing
                    Dim ArrayIndexAllCards As String = Nothing
                    Dim ArrayIndexChangedCards As String = Nothing
                    Dim ArrayIndexReaderInput As String = Nothing
                    Dim ArrayIndexDoorTimedUnlock As String = Nothing

                    ArrayPointer = ArrayPointer + 2

                    ' The fixed ID the code starts from. It is kept when the time zone byte is 0
                    ' or the lookup finds nothing, and the gate below compares against it.
                    Dim SQLTimeZoneID As String = "846E966E-0000-0000-0000-0000846E966E"
                    ' The door's time zone number is at byte J + 16. For example, door 3 reads
                    ' byte 19.
                    Dim TZNum As String = AscB(Mid(ArrayData, J + 16, 1))

                    If TZNum <> "0" Then
                        ' Byte value 255 maps directly to a second fixed ID with no database
                        ' lookup.
                        If TZNum = "255" Then
                            SQLTimeZoneID = "846E966E-2400-2400-2400-2400846E966E"
                        Else

                            ' Any other number is looked up among the non-deleted time zones
                            ' assigned to this panel's site under that site time zone number. The
                            ' first matching row is used.
                            Using mainConnection As DbConnection = DAL.Common.GetNewConnection()
                                Using command As DbCommand = DAL.Common.GetNewCommand("SELECT [TimeZone].ID FROM [TimeZone] WITH (NOLOCK) " _
                                 & "INNER JOIN SiteTimeZones WITH (NOLOCK) ON SiteTimeZones.TimeZone_ID = [TimeZone].ID " _
                                 & " INNER JOIN Panel WITH (NOLOCK) ON Panel.Site_ID = SiteTimeZones.Site_ID " _
                                 & " WHERE Panel.ID = @Panel_ID AND [TimeZone].Deleted = 0 AND SiteTimeZones.TimeZoneNumber = '" & TZNum & "' ", mainConnection)

                                    command.Parameters.Add(DAL.Common.CreateParameterWithValue("@Panel_ID", DbDataType.UniqueIdentifier, 16, Panel_ID))
                                    mainConnection.Open()
                                    Using reader As DbDataReader = command.ExecuteReader()
                                        If reader.HasRows = True Then
                                            reader.Read()
                                            SQLTimeZoneID = reader("ID").ToString()
                                        End If
                                    End Using
                                    mainConnection.Close()
                                End Using
                            End Using

                        End If

                    End If

                    ' The door's settings are decoded only when a time zone was resolved.
                    ' Otherwise the defaults above are written.
                    If SQLTimeZoneID <> "846E966E-0000-0000-0000-0000846E966E" Then

                        ' Per-door bytes: timeout at J, on mode at J + 8 and off mode at J + 24.
                        ' For door 2 that means bytes 2, 10 and 26.
                        SQLStringTimeOut = AscB(Mid(ArrayData, J, 1))
                        SQLStringOnMode = AscB(Mid(ArrayData, J + 8, 1))
                        SQLStringOffMode = AscB(Mid(ArrayData, J + 24, 1))

                        ' Group rows are inserted only when at least one mode is active.
                        If SQLStringOnMode <> "0" Or SQLStringOffMode <> "0" Then

                            ' Reads two group numbers at fixed offsets plus ArrayPointer, so each
                            ' door moves two characters further into the block.
                            ArrayIndexKeypadReader = AscB(Mid(ArrayData, SETPANEL_ASSIGNOUTPUTREADERKEYPAD + ArrayPointer, 1))
                            ArrayIndexVoltageMode = AscB(Mid(ArrayData, SETPANEL_SETREADERACCESSMODES + ArrayPointer, 1))

                            ' Both group numbers must be nonzero. The same number inserts a single
                            ' row, and two different numbers insert one row each. All rows from
                            ' this pair carry Type 2.
                            If ArrayIndexKeypadReader <> "0" And ArrayIndexVoltageMode <> "0" Then
                                If ArrayIndexKeypadReader = ArrayIndexVoltageMode Then

                                    ' The door and group are resolved by subqueries: the door by
                                    ' panel and number, and the group by number among the groups
                                    ' of this panel's site.
                                    SQL = String.Format("INSERT INTO DualCustodyGroups(Door_ID, Group_ID, Type) VALUES ({0},{1},'{2}') ", _
                                                        "(SELECT ID FROM Door WITH (NOLOCK) WHERE Panel_ID = '" & Panel_ID.ToString() & "' AND Number = '" & J & "')", _
                                                        "(SELECT [Group].ID FROM [Group] WITH (NOLOCK) " _
                                                        & "INNER JOIN SiteGroups WITH (NOLOCK) On SiteGroups.Group_ID = [Group].ID " _
                                                        & "INNER JOIN Panel WITH (NOLOCK) ON Panel.Site_ID = SiteGroups.Site_ID " _
                                                        & "WHERE Panel.ID = '" & Panel_ID.ToString() & "' AND [Group].Number = '" & ArrayIndexKeypadReader & "')", _
                                                        "2")

                                    command = DAL.Common.GetNewCommand(SQL, DAL.Common.GetNewConnection())
                                    command.Connection.Open()
                                    command.ExecuteNonQuery()
                                    command.Connection.Close()

                                Else

                                    SQL = String.Format("INSERT INTO DualCustodyGroups(Door_ID, Group_ID, Type) VALUES ({0},{1},'{2}') ", _
                                                        "(SELECT ID FROM Door WITH (NOLOCK) WHERE Panel_ID = '" & Panel_ID.ToString() & "' AND Number = '" & J & "')", _
                                                        "(SELECT [Group].ID FROM [Group] WITH (NOLOCK) " _
                                                        & "INNER JOIN SiteGroups WITH (NOLOCK) On SiteGroups.Group_ID = [Group].ID " _
                                                        & "INNER JOIN Panel WITH (NOLOCK) ON Panel.Site_ID = SiteGroups.Site_ID " _
                                                        & "WHERE Panel.ID = '" & Panel_ID.ToString() & "' AND [Group].Number = '" & ArrayIndexKeypadReader & "')", _
                                                        "2")

                                    command = DAL.Common.GetNewCommand(SQL, DAL.Common.GetNewConnection())
                                    command.Connection.Open()
                                    command.ExecuteNonQuery()
                                    command.Connection.Close()

                                    SQL = String.Format("INSERT INTO DualCustodyGroups(Door_ID, Group_ID, Type) VALUES ({0},{1},'{2}') ", _
                                                        "(SELECT ID FROM Door WITH (NOLOCK) WHERE Panel_ID = '" & Panel_ID.ToString() & "' AND Number = '" & J & "')", _
                                                        "(SELECT [Group].ID FROM [Group] WITH (NOLOCK) " _
                                                        & "INNER JOIN SiteGroups WITH (NOLOCK) On SiteGroups.Group_ID = [Group].ID " _
                                                        & "INNER JOIN Panel WITH (NOLOCK) ON Panel.Site_ID = SiteGroups.Site_ID " _
                                                        & "WHERE Panel.ID = '" & Panel_ID.ToString() & "' AND [Group].Number = '" & ArrayIndexVoltageMode & "')", _
                                                        "2")

                                    command = DAL.Common.GetNewCommand(SQL, DAL.Common.GetNewConnection())
                                    command.Connection.Open()
                                    command.ExecuteNonQuery()
                                    command.Connection.Close()

                                End If

                            End If

                            ' Second pair of group numbers, stored with Type 1 under the same
                            ' rules: skipped if either is zero, one row if they are equal, two if
                            ' they differ.
                            ArrayIndexAllCards = AscB(Mid(ArrayData, SETPANEL_UPLOADALLCARDS + ArrayPointer, 1))
                            ArrayIndexChangedCards = AscB(Mid(ArrayData, SETPANEL_UPLOADCHANGEDCARDS + ArrayPointer, 1))

                            If ArrayIndexAllCards <> "0" And ArrayIndexChangedCards <> "0" Then
                                If ArrayIndexAllCards = ArrayIndexChangedCards Then

                                    SQL = String.Format("INSERT INTO DualCustodyGroups(Door_ID, Group_ID, Type) VALUES ({0},{1},'{2}') ", _
                                                        "(SELECT ID FROM Door WITH (NOLOCK) WHERE Panel_ID = '" & Panel_ID.ToString() & "' AND Number = '" & J & "')", _
                                                        "(SELECT [Group].ID FROM [Group] WITH (NOLOCK) " _
                                                        & "INNER JOIN SiteGroups WITH (NOLOCK) On SiteGroups.Group_ID = [Group].ID " _
                                                        & "INNER JOIN Panel WITH (NOLOCK) ON Panel.Site_ID = SiteGroups.Site_ID " _
                                                        & "WHERE Panel.ID = '" & Panel_ID.ToString() & "' AND [Group].Number = '" & ArrayIndexAllCards & "')", _
                                                        "1")

                                    command = DAL.Common.GetNewCommand(SQL, DAL.Common.GetNewConnection())
                                    command.Connection.Open()
                                    command.ExecuteNonQuery()
                                    command.Connection.Close()

                                Else

                                    SQL = String.Format("INSERT INTO DualCustodyGroups(Door_ID, Group_ID, Type) VALUES ({0},{1},'{2}') ", _
                                                        "(SELECT ID FROM Door WITH (NOLOCK) WHERE Panel_ID = '" & Panel_ID.ToString() & "' AND Number = '" & J & "')", _
                                                        "(SELECT [Group].ID FROM [Group] WITH (NOLOCK) " _
                                                        & "INNER JOIN SiteGroups WITH (NOLOCK) On SiteGroups.Group_ID = [Group].ID " _
                                                        & "INNER JOIN Panel WITH (NOLOCK) ON Panel.Site_ID = SiteGroups.Site_ID " _
                                                        & "WHERE Panel.ID = '" & Panel_ID.ToString() & "' AND [Group].Number = '" & ArrayIndexAllCards & "')", _
                                                        "1")

                                    command = DAL.Common.GetNewCommand(SQL, DAL.Common.GetNewConnection())
                                    command.Connection.Open()
                                    command.ExecuteNonQuery()
                                    command.Connection.Close()

                                    SQL = String.Format("INSERT INTO DualCustodyGroups(Door_ID, Group_ID, Type) VALUES ({0},{1},'{2}') ", _
                                                        "(SELECT ID FROM Door WITH (NOLOCK) WHERE Panel_ID = '" & Panel_ID.ToString() & "' AND Number = '" & J & "')", _
                                                        "(SELECT [Group].ID FROM [Group] WITH (NOLOCK) " _
                                                        & "INNER JOIN SiteGroups WITH (NOLOCK) On SiteGroups.Group_ID = [Group].ID " _
                                                        & "INNER JOIN Panel WITH (NOLOCK) ON Panel.Site_ID = SiteGroups.Site_ID " _
                                                        & "WHERE Panel.ID = '" & Panel_ID.ToString() & "' AND [Group].Number = '" & ArrayIndexChangedCards & "')", _
                                                        "1")

                                    command = DAL.Common.GetNewCommand(SQL, DAL.Common.GetNewConnection())
                                    command.Connection.Open()
                                    command.ExecuteNonQuery()
                                    command.Connection.Close()

                                End If

                            End If

                            ' Third pair of group numbers, stored with Type 0 under the same rules
                            ' as the other two pairs.
                            ArrayIndexReaderInput = AscB(Mid(ArrayData, READERDIAG_ENTRY + ArrayPointer, 1))
                            ArrayIndexDoorTimedUnlock = AscB(Mid(ArrayData, DOOR_TIMEDUNLOCK + ArrayPointer, 1))

                            If ArrayIndexReaderInput <> "0" And ArrayIndexDoorTimedUnlock <> "0" Then
                                If ArrayIndexReaderInput = ArrayIndexDoorTimedUnlock Then

                                    SQL = String.Format("INSERT INTO DualCustodyGroups(Door_ID, Group_ID, Type) VALUES ({0},{1},'{2}') ", _
                                                        "(SELECT ID FROM Door WITH (NOLOCK) WHERE Panel_ID = '" & Panel_ID.ToString() & "' AND Number = '" & J & "')", _
                                                        "(SELECT [Group].ID FROM [Group] WITH (NOLOCK) " _
                                                        & "INNER JOIN SiteGroups WITH (NOLOCK) On SiteGroups.Group_ID = [Group].ID " _
                                                        & "INNER JOIN Panel WITH (NOLOCK) ON Panel.Site_ID = SiteGroups.Site_ID " _
                                                        & "WHERE Panel.ID = '" & Panel_ID.ToString() & "' AND [Group].Number = '" & ArrayIndexReaderInput & "')", _
                                                        "0")

                                    command = DAL.Common.GetNewCommand(SQL, DAL.Common.GetNewConnection())
                                    command.Connection.Open()
                                    command.ExecuteNonQuery()
                                    command.Connection.Close()

                                Else

                                    SQL = String.Format("INSERT INTO DualCustodyGroups(Door_ID, Group_ID, Type) VALUES ({0},{1},'{2}') ", _
                                                        "(SELECT ID FROM Door WITH (NOLOCK) WHERE Panel_ID = '" & Panel_ID.ToString() & "' AND Number = '" & J & "')", _
                                                        "(SELECT [Group].ID FROM [Group] WITH (NOLOCK) " _
                                                        & "INNER JOIN SiteGroups WITH (NOLOCK) On SiteGroups.Group_ID = [Group].ID " _
                                                        & "INNER JOIN Panel WITH (NOLOCK) ON Panel.Site_ID = SiteGroups.Site_ID " _
                                                        & "WHERE Panel.ID = '" & Panel_ID.ToString() & "' AND [Group].Number = '" & ArrayIndexReaderInput & "')", _
                                                        "0")

                                    command = DAL.Common.GetNewCommand(SQL, DAL.Common.GetNewConnection())
                                    command.Connection.Open()
                                    command.ExecuteNonQuery()
                                    command.Connection.Close()

                                    SQL = String.Format("INSERT INTO DualCustodyGroups(Door_ID, Group_ID, Type) VALUES ({0},{1},'{2}') ", _
                                                        "(SELECT ID FROM Door WITH (NOLOCK) WHERE Panel_ID = '" & Panel_ID.ToString() & "' AND Number = '" & J & "')", _
                                                        "(SELECT [Group].ID FROM [Group] WITH (NOLOCK) " _
                                                        & "INNER JOIN SiteGroups WITH (NOLOCK) On SiteGroups.Group_ID = [Group].ID " _
                                                        & "INNER JOIN Panel WITH (NOLOCK) ON Panel.Site_ID = SiteGroups.Site_ID " _
                                                        & "WHERE Panel.ID = '" & Panel_ID.ToString() & "' AND [Group].Number = '" & ArrayIndexDoorTimedUnlock & "')", _
                                                        "0")

                                    command = DAL.Common.GetNewCommand(SQL, DAL.Common.GetNewConnection())
                                    command.Connection.Open()
                                    command.ExecuteNonQuery()
                                    command.Connection.Close()

                                End If

                            End If

                        End If

                    End If

                    ' Runs for every door, including doors whose time zone stayed at the starting
                    ' ID. In that case the defaults 5, 0 and 0 are written together with that ID.
                    SQL = String.Format("UPDATE Door SET DualCustodyTimeZone_ID = '{0}', DualCustodyTimeOut = '{1}', DualCustodyOnMode = '{2}', DualCustodyOffMode = '{3}' WHERE Number = '" & J & "' AND Panel_ID = '" & Panel_ID.ToString() & "' ", _
                                        SQLTimeZoneID, SQLStringTimeOut, SQLStringOnMode, SQLStringOffMode)

                    command = DAL.Common.GetNewCommand(SQL, DAL.Common.GetNewConnection())
                    command.Connection.Open()
                    command.ExecuteNonQuery()
                    command.Connection.Close()

                Next

                WriteSystemLog(Site_ID, SystemTransactionType.Finished, "Disaster Recovery: Retrieve Door Dual Custody")

            Else
                WriteSystemLog(Site_ID, SystemTransactionType.Failed, "Disaster Recovery: Retrieve Door Dual Custody")

            End If

            'Anti-Passback

            WriteSystemLog(Site_ID, SystemTransactionType.Attempt, "Disaster Recovery: Retrieve Anti-Pass Back")

            ' The mode starts as the string "0" but is passed as the reply buffer of the first
            ' poll, so a successful read replaces it.
            Dim AntiPassbackMode As String = "0"
            Dim AntiPassbackKeyTimed As String = Nothing
            Dim AntiPassbackGroups As String = Nothing

            ' Three separate polls: mode from address 400, timed minutes from 366 and the two
            ' group numbers from 2315. Only the last poll's result is kept in EpromData.
            EpromData = PollEpromStatus(SerialNumber, ArrayCommand, 400, 2, 0, 0, AntiPassbackMode)
            EpromData = PollEpromStatus(SerialNumber, ArrayCommand, 366, 1, 0, 0, AntiPassbackKeyTimed)
            EpromData = PollEpromStatus(SerialNumber, ArrayCommand, 2315, 2, 0, 0, AntiPassbackGroups)

            ' Continues only if the timed-minutes reply is not empty and differs from the group
            ' reply.
            If EpromData = True AndAlso AntiPassbackKeyTimed <> Nothing AndAlso AntiPassbackKeyTimed <> AntiPassbackGroups Then

                Dim TempReader As Byte
                ' Only the first character of the mode reply is decoded.
                TempReader = AscB(AntiPassbackMode)

                ' Byte 0 maps to mode 0, 32 to 1, 128 to 2 and 64 to 3. Only mode 3 keeps a
                ' timed-minutes value. For example, mode byte 64 with a timed byte of 15 stores
                ' mode 3 with 15 minutes.
                Select Case TempReader
                    Case "0"

                        AntiPassbackMode = 0
                        AntiPassbackKeyTimed = 0


                    Case "32"

                        AntiPassbackMode = 1
                        AntiPassbackKeyTimed = 0

                    Case "128"

                        AntiPassbackMode = 2
                        AntiPassbackKeyTimed = 0

                    Case "64"

                        AntiPassbackMode = 3
                        AntiPassbackKeyTimed = AscB(AntiPassbackKeyTimed)
                End Select

                ' Updates the AntiPassback row that this panel's ACU row points to.
                SQL = "UPDATE AntiPassback " _
                    & "SET AntiPassbackMode = '" & AntiPassbackMode & "', " _
                    & "AntiPassbackTimedMinutes = '" & AntiPassbackKeyTimed & "' " _
                    & "FROM Antipassback " _
                    & "INNER JOIN ACU ON ACU.AntiPassback_ID = AntiPassback.ID " _
                    & "WHERE ACU.Panel_ID = '" & Panel_ID.ToString() & "' "

                command = DAL.Common.GetNewCommand(SQL, DAL.Common.GetNewConnection())
                command.Connection.Open()
                command.ExecuteNonQuery()
                command.Connection.Close()

                ' The group list is rebuilt only when both group bytes are nonzero. Otherwise the
                ' existing group rows are left as they are.
                If (AscB(Mid(AntiPassbackGroups, 1, 1)) <> "0") And (AscB(Mid(AntiPassbackGroups, 2, 1)) <> "0") Then

                    ' Clears the old group links of this panel's anti-passback record before
                    ' inserting the new ones.
                    Using mainConnection As DbConnection = DAL.Common.GetNewConnection()
                        Using command As DbCommand = DAL.Common.GetNewCommand("DELETE FROM AntiPassbackGroups " _
                        & "FROM AntiPassbackGroups " _
                        & "INNER JOIN AntiPassback ON AntiPassback.ID = AntiPassbackGroups.AntiPassback_ID  " _
                        & "INNER JOIN ACU ON ACU.AntiPassback_ID = AntiPassback.ID " _
                        & "WHERE ACU.Panel_ID = @Panel_ID ", mainConnection)

                            command.Parameters.Add(DAL.Common.CreateParameterWithValue("@Panel_ID", DbDataType.UniqueIdentifier, 16, Panel_ID))
                            mainConnection.Open()
                            command.ExecuteNonQuery()
                            mainConnection.Close()

                        End Using

                    End Using

                    ' Two different group numbers insert two rows, and equal numbers insert one.
                    ' Each group is resolved by number among the groups of this panel's site.
                    If (AscB(Mid(AntiPassbackGroups, 1, 1)) <> AscB(Mid(AntiPassbackGroups, 2, 1))) Then

                        SQL = "INSERT INTO AntiPassbackGroups (AntiPassback_ID, Group_ID) VALUES (" _
                             & "(SELECT AntiPassback_ID FROM ACU WITH (NOLOCK) " _
                             & "WHERE Panel_ID = '" & Panel_ID.ToString() & "'), " _
                             & "(SELECT [Group].ID FROM [Group] WITH (NOLOCK) " _
                             & "INNER JOIN SiteGroups WITH (NOLOCK) ON SiteGroups.Group_ID = [Group].ID " _
                             & "INNER JOIN Panel WITH (NOLOCK) ON Panel.Site_ID = SiteGroups.Site_ID " _
                             & "WHERE Panel.ID = '" & Panel_ID.ToString() & "' AND [Group].Number = '" & AscB(Mid(AntiPassbackGroups, 1, 1)) & "') " _
                             & ") "

                        command = DAL.Common.GetNewCommand(SQL, DAL.Common.GetNewConnection())
                        command.Connection.Open()
                        command.ExecuteNonQuery()
                        command.Connection.Close()

                        SQL = "INSERT INTO AntiPassbackGroups (AntiPassback_ID, Group_ID) VALUES (" _
                               & "(SELECT AntiPassback_ID FROM ACU WITH (NOLOCK) " _
                               & "WHERE Panel_ID = '" & Panel_ID.ToString() & "'), " _
                               & "(SELECT [Group].ID FROM [Group] WITH (NOLOCK) " _
                               & "INNER JOIN SiteGroups WITH (NOLOCK) ON SiteGroups.Group_ID = [Group].ID " _
                               & "INNER JOIN Panel WITH (NOLOCK) ON Panel.Site_ID = SiteGroups.Site_ID " _
                               & "WHERE Panel.ID = '" & Panel_ID.ToString() & "' AND [Group].Number = '" & AscB(Mid(AntiPassbackGroups, 2, 1)) & "') " _
                               & ") "

                        command = DAL.Common.GetNewCommand(SQL, DAL.Common.GetNewConnection())
                        command.Connection.Open()
                        command.ExecuteNonQuery()
                        command.Connection.Close()
                    Else
                        SQL = "INSERT INTO AntiPassbackGroups (AntiPassback_ID, Group_ID) VALUES (" _
                       & "(SELECT AntiPassback_ID FROM ACU WITH (NOLOCK) " _
                       & "WHERE Panel_ID = '" & Panel_ID.ToString() & "'), " _
                       & "(SELECT [Group].ID FROM [Group] WITH (NOLOCK) " _
                       & "INNER JOIN SiteGroups WITH (NOLOCK) ON SiteGroups.Group_ID = [Group].ID " _
                       & "INNER JOIN Panel WITH (NOLOCK) ON Panel.Site_ID = SiteGroups.Site_ID " _
                       & "WHERE Panel.ID = '" & Panel_ID.ToString() & "' AND [Group].Number = '" & AscB(Mid(AntiPassbackGroups, 1, 1)) & "') " _
                       & ") "

                        command = DAL.Common.GetNewCommand(SQL, DAL.Common.GetNewConnection())
                        command.Connection.Open()
                        command.ExecuteNonQuery()
                        command.Connection.Close()
                    End If
                End If

                WriteSystemLog(Site_ID, SystemTransactionType.Finished, "Disaster Recovery: Retrieve Anti-Pass Back")
            Else
                WriteSystemLog(Site_ID, SystemTransactionType.Failed, "Disaster Recovery: Retrieve Anti-Pass Back")
            End If

            ' Input names are skipped for types 10 and 12. The same test guards the aux output, IO
            ' link, IOCB, global I/O and default output blocks.
            If (Panel_Type <> 10 AndAlso Panel_Type <> 12) Then
                'Input Name
                WriteSystemLog(Site_ID, SystemTransactionType.Attempt, "Disaster Recovery: Retrieve Input Names")

                ' Requests one name record per input. For the constant types, NumOfInputs is zero,
                ' so the request length is zero.
                EpromData = PollEpromStatus(SerialNumber, ArrayCommand, 2680, NumOfInputs * SETPANEL_READERNAMES, 0, 0, ArrayData)

                If EpromData = True AndAlso ArrayData <> Nothing Then

                    ' Index is still 1 from the reset before dual custody, because neither dual
                    ' custody nor anti-passback changes it. Record N therefore updates Input N.
                    For J As Integer = 1 To Len(ArrayData) Step SETPANEL_READERNAMES
                        Data = Mid(ArrayData, J, SETPANEL_READERNAMES).Replace(Chr(13), "") ' CR
                        Data = Data.Replace(Chr(0), "") ' Null

                        If Data <> " " Or Data <> "" Then
                            Using mainConnection As DbConnection = DAL.Common.GetNewConnection()
                                Using command As DbCommand = DAL.Common.GetNewCommand("UPDATE Input " _
                                                                                      & "Set Name = @Name " _
                                                                                      & "WHERE Panel_ID = @Panel_ID " _
                                                                                      & "AND Number = @Number ", mainConnection)

                                    command.Parameters.Add(DAL.Common.CreateParameterWithValue("@Panel_ID", DbDataType.UniqueIdentifier, 16, Panel_ID))
                                    command.Parameters.Add(DAL.Common.CreateParameterWithValue("@Name", DbDataType.NVarChar, DOORALARM_STATUS, Data.TrimEnd()))
                                    command.Parameters.Add(DAL.Common.CreateParameterWithValue("@Number", DbDataType.Int, 4, Index))

                                    mainConnection.Open()
                                    command.ExecuteNonQuery()
                                    mainConnection.Close()
                                End Using
                            End Using

                        End If

                        ' Index advances for every record, even one that was not written, so
                        ' record positions stay matched to input numbers.
                        Index = Index + 1
                    Next

                    WriteSystemLog(Site_ID, SystemTransactionType.Finished, "Disaster Recovery: Retrieve Input Names")

                Else
                    WriteSystemLog(Site_ID, SystemTransactionType.Failed, "Disaster Recovery: Retrieve Input Names")
                End If

            End If


            ArrayData = Nothing
            ArrayCommand = Nothing
            Data = Nothing
            Index = 1

            If (Panel_Type <> 10 AndAlso Panel_Type <> 12) Then
                'Aux Name
                WriteSystemLog(Site_ID, SystemTransactionType.Attempt, "Disaster Recovery: Retrieve Auxiliary Output Names")

                ' At most eight output names are read. A 16-output model gets names only for
                ' outputs 1 to 8, and model 2 reads 4.
                Dim AuxOutputToRetrieve As Integer = 0
                If NumOfAuxOutputs > 8 Then
                    AuxOutputToRetrieve = 8
                Else
                    AuxOutputToRetrieve = NumOfAuxOutputs
                End If
                EpromData = PollEpromStatus(SerialNumber, ArrayCommand, 2920, AuxOutputToRetrieve * SETPANEL_READERNAMES, 0, 0, ArrayData)

                If EpromData = True AndAlso ArrayData <> Nothing Then

                    ' Same record walk as the input names, with Index running from 1 and matched
                    ' to the AuxiliaryOutput Number.
                    For J As Integer = 1 To Len(ArrayData) Step SETPANEL_READERNAMES
                        Data = Mid(ArrayData, J, SETPANEL_READERNAMES).Replace(Chr(13), "") ' CR
                        Data = Data.Replace(Chr(0), "") ' Null

                        If Data <> " " Or Data <> "" Then
                            Using mainConnection As DbConnection = DAL.Common.GetNewConnection()
                                Using command As DbCommand = DAL.Common.GetNewCommand("UPDATE AuxiliaryOutput " _
                                                                                      & "Set Name = @Name " _
                                                                                      & "WHERE Panel_ID = @Panel_ID " _
                                                                                      & "AND Number = @Number ", mainConnection)

                                    command.Parameters.Add(DAL.Common.CreateParameterWithValue("@Panel_ID", DbDataType.UniqueIdentifier, 16, Panel_ID))
                                    command.Parameters.Add(DAL.Common.CreateParameterWithValue("@Name", DbDataType.NVarChar, DOORALARM_STATUS, Data.TrimEnd()))
                                    command.Parameters.Add(DAL.Common.CreateParameterWithValue("@Number", DbDataType.Int, 4, Index))

                                    mainConnection.Open()
                                    command.ExecuteNonQuery()
                                    mainConnection.Close()
                                End Using
                            End Using

                        End If

                        Index = Index + 1
                    Next

                    WriteSystemLog(Site_ID, SystemTransactionType.Finished, "Disaster Recovery: Retrieve Auxiliary Output Names")

                Else
                    WriteSystemLog(Site_ID, SystemTransactionType.Failed, "Disaster Recovery: Retrieve Auxiliary Output Names")

                End If
            End If


            ArrayData = Nothing
            ArrayCommand = Nothing
            Data = Nothing
            Index = 1
            'Io Link
            If (Panel_Type <> 10 AndAlso Panel_Type <> 12) Then
                WriteSystemLog(Site_ID, SystemTransactionType.Attempt, "Disaster Recovery: Retrieve Auxiliary Output Assigned to Input ")

                ' Sixteen bytes at address 1152, one assigned output number per input.
                EpromData = PollEpromStatus(SerialNumber, ArrayCommand, 1152, 16, 0, 0, ArrayData)

                If EpromData = True AndAlso ArrayData <> Nothing Then

                    For J As Integer = 1 To Len(ArrayData)
                        ' Builds the same comma-separated list of two-character fields used for
                        ' the door timers, so the walk below steps by three characters.
                        Data = Data + ZPad(AscB(Mid(ArrayData, J, 1)), 2) + IIf(J = Len(ArrayData), "", ",")
                    Next

                    If Data <> " " Or Data <> "" Then
                        For J As Integer = 1 To Len(Data) Step 3
                            Dim TempData As String = Mid(Data, J, (3)).Replace(",", "")

                            ' A field of "00" clears the input's assigned output. Any other value
                            ' is resolved to this panel's AuxiliaryOutput with that number. For
                            ' example, field "03" on the second pass links Input 2 to output 3.
                            If TempData <> "00" Then
                                SQL = "UPDATE Input Set AssignedOutput_ID = " _
                                & "(Select ID FROM AuxiliaryOutput WITH (NOLOCK) WHERE Panel_ID = '" & Panel_ID.ToString() & "' AND Number = '" & TempData & "' ) " _
                                & "WHERE Panel_ID = '" & Panel_ID.ToString() & "' AND Number = '" & Index & "' "
                            Else
                                SQL = "UPDATE Input Set AssignedOutput_ID = NULL " _
                                & "WHERE Panel_ID = '" & Panel_ID.ToString() & "' AND Number = '" & Index & "' "

                            End If

                            command = DAL.Common.GetNewCommand(SQL, DAL.Common.GetNewConnection())
                            command.Connection.Open()
                            command.ExecuteNonQuery()
                            command.Connection.Close()

                            ' Index is the input number and moves once per field, up to 16.
                            Index = Index + 1

                        Next
                    End If

                    WriteSystemLog(Site_ID, SystemTransactionType.Finished, "Disaster Recovery: Retrieve Auxiliary Output Assigned to Input ")
                Else
                    WriteSystemLog(Site_ID, SystemTransactionType.Failed, "Disaster Recovery: Retrieve Auxiliary Output Assigned to Input ")
                End If
            End If

            ArrayData = Nothing
            ArrayCommand = Nothing
            Data = Nothing

            'Reader RTE (Status)
            WriteSystemLog(Site_ID, SystemTransactionType.Attempt, "Disaster Recovery: Retrieve Reader RTE ")

            ' Eight zero characters, so every reader gets an RTE value of "0" if the read below
            ' fails.
            Dim ReaderRTE As String = New String("0", 8)

            ' A single byte at address 2545 holds one RTE flag per reader. CalcDec2Bin turns it
            ' into a string of binary digits.
            EpromData = PollEpromStatus(SerialNumber, ArrayCommand, 2545, 1, 0, 0, ArrayData)

            If EpromData = True AndAlso ArrayData <> Nothing Then
                Dim TempDecToBin As Long = AscB(ArrayData)
                ReaderRTE = CalcDec2Bin(TempDecToBin)

                WriteSystemLog(Site_ID, SystemTransactionType.Finished, "Disaster Recovery: Retrieve Reader RTE ")

            Else
                WriteSystemLog(Site_ID, SystemTransactionType.Failed, "Disaster Recovery: Retrieve Reader RTE ")
            End If


            ArrayData = Nothing
            ArrayCommand = Nothing
            Data = Nothing
            Index = 1

            'Reader Direction/Antipassback (Settings)
            WriteSystemLog(Site_ID, SystemTransactionType.Attempt, "Disaster Recovery: Retrieve Reader Direction, Anti-Pass Back, and Door Assignment")

            ' Eight bytes at address 929, one settings byte per reader, each holding
            ' anti-passback, direction and door number.
            EpromData = PollEpromStatus(SerialNumber, ArrayCommand, 929, 8, 0, 0, ArrayData)

            If EpromData = True AndAlso ArrayData <> Nothing Then

                For J As Integer = 1 To Len(ArrayData)

                    ' Each byte becomes a three-character field plus a comma, four characters in
                    ' all, which is why the walk below steps by 4.
                    Data = Data + ZPad(AscB(Mid(ArrayData, J, 1)), 3) + IIf(J = Len(ArrayData), "", ",")
                Next


                For count As Integer = 1 To Len(Data) Step 4
                    ' Option Strict Off converts the field text, such as "130", to an Integer.
                    Dim DoorNum As Integer = Mid(Data, count, 4).Replace(",", "")
                    Dim TempEntry As Boolean = False

                    Dim TempReaderDir As Boolean = False

                    ' Values above 128 set the anti-passback flag and lose 128. Any value still
                    ' above READERDIAG_ENTRY sets the direction flag and loses that amount too.
                    ' The remainder is the door number. For example, byte 130 sets anti-passback
                    ' and leaves 2 before the second test.
                    If DoorNum - 128 > 0 Then
                        TempEntry = True
                        DoorNum = DoorNum - 128
                    End If

                    If DoorNum - READERDIAG_ENTRY > 0 Then
                        TempReaderDir = True
                        DoorNum = DoorNum - READERDIAG_ENTRY
                    End If

                    ' RTE uses character 9 - Index, so reader 1 reads the last character of
                    ' ReaderRTE and reader 8 the first. The direction flag stores 0, and its
                    ' absence stores 1.
                    SQL = "UPDATE Reader " _
                        & "Set RTE = '" & Mid(ReaderRTE, 9 - Index, 1) & "', " _
                        & "Direction = '" & CStr(If(TempReaderDir = True, 0, 1)) & "', " _
                        & "Antipassback =  '" & CStr(If(TempEntry = True, 1, 0)) & "' " _
                        & "WHERE Panel_ID = '" & Panel_ID.ToString() & "' AND Number = '" & Index & "' "

                    command = DAL.Common.GetNewCommand(SQL, DAL.Common.GetNewConnection())
                    command.Connection.Open()
                    command.ExecuteNonQuery()
                    command.Connection.Close()

                    ' Moves the reader's DoorReaders link to the door numbered by the remaining
                    ' value, on the same panel.
                    SQL = "UPDATE DoorReaders " _
                        & "Set Door_ID = " _
                        & "(SELECT ID FROM Door WITH (NOLOCK) WHERE Panel_ID = '" & Panel_ID.ToString() & "' AND Number = '" & DoorNum & "' ) " _
                        & "WHERE Reader_ID = " _
                        & "(SELECT ID FROM Reader WITH (NOLOCK) WHERE Panel_ID = '" & Panel_ID.ToString() & "' AND Number = '" & Index & "') "

                    command = DAL.Common.GetNewCommand(SQL, DAL.Common.GetNewConnection())
                    command.Connection.Open()
                    command.ExecuteNonQuery()
                    command.Connection.Close()

                    Index = Index + 1

                Next
                WriteSystemLog(Site_ID, SystemTransactionType.Finished, "Disaster Recovery: Retrieve Reader Direction, Anti-Pass Back, and Door Assignment")

            Else
                WriteSystemLog(Site_ID, SystemTransactionType.Failed, "Disaster Recovery: Retrieve Reader Direction, Anti-Pass Back, and Door Assignment")
            End If

            WriteSystemLog(Site_ID, SystemTransactionType.Attempt, "Disaster Recovery: Retrieve First Person In Group Range")

            ' The buffers are set to empty strings here instead of Nothing. The <> Nothing test
            ' below treats both the same way.
            ArrayCommand = String.Empty
            ArrayData = String.Empty

            ' Sixteen bytes at address 1280, with 2 in the fifth argument where the other polls
            ' pass 0. Byte N is door N's first group and byte N + 8 its last.
            EpromData = PollEpromStatus(SerialNumber, ArrayCommand, 1280, 16, 2, 0, ArrayData)

            If EpromData = True AndAlso ArrayData <> Nothing Then
                For doorNumber As Integer = 1 To NumOfDoors
                    Dim doorID As Guid = Guid.Empty

                    ' Get the ID
                    Using mainConnection As DbConnection = DAL.Common.GetNewConnection()
                        ' Looks up the door's ID first so the delete and insert can use it as a
                        ' parameter. A door number with no row leaves Guid.Empty and is skipped.
                        Using mainCommand As DbCommand = DAL.Common.GetNewCommand("SELECT TOP 1 ID FROM Door WHERE Panel_ID = @Panel_ID AND Number = @Number", mainConnection)
                            mainCommand.Parameters.Add(DAL.Common.CreateParameterWithValue("@Panel_ID", DbDataType.UniqueIdentifier, 16, Panel_ID))
                            mainCommand.Parameters.Add(DAL.Common.CreateParameterWithValue("@Number", DbDataType.Int, 4, doorNumber))
                            mainConnection.Open()

                            Using reader As DbDataReader = mainCommand.ExecuteReader()
                                If reader.HasRows = True Then
                                    reader.Read()
                                    doorID = CType(reader("ID"), Guid)
                                End If
                            End Using

                            mainConnection.Close()
                        End Using
                    End Using

                    If Not Guid.Equals(doorID, Guid.Empty) Then
                        ' Delete
                        Using mainConnection As DbConnection = DAL.Common.GetNewConnection()
                            Using mainCommand As DbCommand = DAL.Common.GetNewCommand("DELETE FROM FirstPersonInGroups WHERE Door_ID = @Door_ID  ", mainConnection)
                                mainCommand.Parameters.Add(DAL.Common.CreateParameterWithValue("@Door_ID", DbDataType.UniqueIdentifier, 16, doorID))
                                mainConnection.Open()
                                mainCommand.ExecuteNonQuery()
                                mainConnection.Close()
                            End Using
                        End Using

                        ' Both ends of the range must be nonzero. Otherwise the door keeps no
                        ' first-person-in groups, since the delete above has already run.
                        Dim start As Integer = AscB(Mid(ArrayData, doorNumber, 1))
                        Dim finish As Integer = AscB(Mid(ArrayData, doorNumber + 8, 1))

                        ' Insert
                        If start > 0 AndAlso finish > 0 Then
                            Using mainConnection As DbConnection = DAL.Common.GetNewConnection()
                                ' Inserts every group of the door's site whose number lies in the
                                ' range. BETWEEN includes both ends, so start 3 and finish 5 links
                                ' groups 3, 4 and 5, and a start above the finish links none.
                                Using mainCommand As DbCommand = DAL.Common.GetNewCommand("INSERT INTO FirstPersonInGroups (Door_ID, Group_ID) " _
                                                                & "SELECT @Door_ID, [Group].ID FROM [Group] WITH (NOLOCK) " _
                                                                & "INNER JOIN SiteGroups WITH (NOLOCK) On SiteGroups.Group_ID = [Group].ID " _
                                                                & "INNER JOIN Panel WITH (NOLOCK) ON Panel.Site_ID = SiteGroups.Site_ID " _
                                                                & "INNER JOIN Door WITH (NOLOCK) ON Door.Panel_ID = Panel.ID " _
                                                                & "WHERE Door.ID = @Door_ID AND  [Group].Number BETWEEN @startGroup AND @endGroup", mainConnection)

                                    mainCommand.Parameters.Add(DAL.Common.CreateParameterWithValue("@Door_ID", DbDataType.UniqueIdentifier, 16, doorID))
                                    mainCommand.Parameters.Add(DAL.Common.CreateParameterWithValue("@startGroup", DbDataType.Int, 4, start))
                                    mainCommand.Parameters.Add(DAL.Common.CreateParameterWithValue("@endGroup", DbDataType.Int, 4, finish))
                                    mainConnection.Open()
                                    mainCommand.ExecuteNonQuery()
                                    mainConnection.Close()
                                End Using
                            End Using
                        End If
                    End If
                Next

                WriteSystemLog(Site_ID, SystemTransactionType.Finished, "Disaster Recovery: Retrieve First Person In Group Range")
            Else
                WriteSystemLog(Site_ID, SystemTransactionType.Failed, "Disaster Recovery: Retrieve First Person In Group Range")
            End If

            '--------------------------------------------------------------------------------------
            'P3 IOCB
            '--------------------------------------------------------------------------------------


            ArrayData = Nothing
            ArrayCommand = Nothing
            Data = Nothing
            Index = 1
            ' The IOCB blocks run only for panels with more than two doors, which among the models
            ' above means Model 8, Model 4 and the two constant types.
            If NumOfDoors > 2 Then
                If (Panel_Type <> 10 AndAlso Panel_Type <> 12) Then
                    'IOCB Timer
                    WriteSystemLog(Site_ID, SystemTransactionType.Attempt, "Disaster Recovery: Retrieve IOCB Timer")

                    ' 128 timer bytes at address 6912. The first READERDIAG_ENTRY bytes belong to
                    ' Type 0 IOCBs and the rest to Type 1 IOCBs, numbered again from 1.
                    EpromData = PollEpromStatus(SerialNumber, ArrayCommand, 6912, 128, 0, 0, ArrayData)

                    If EpromData = True AndAlso ArrayData <> Nothing Then

                        For J As Integer = 1 To Len(ArrayData)
                            ' For example, byte J = READERDIAG_ENTRY + 1 updates Type 1 IOCB
                            ' number 1.
                            SQL = "UPDATE IOCB Set Timer = '" & (ZPad(AscB(Mid(ArrayData, J, 1)), 3)) & "' " _
                                & "WHERE " _
                                & "Panel_ID =  '" & Panel_ID.ToString() & "' AND " _
                                & "Number = '" & (If(J <= READERDIAG_ENTRY, J, J - READERDIAG_ENTRY)) & "' AND " _
                                & "Type = '" & (If(J <= READERDIAG_ENTRY, 0, 1)) & "' "

                            command = DAL.Common.GetNewCommand(SQL, DAL.Common.GetNewConnection())
                            command.Connection.Open()
                            command.ExecuteNonQuery()
                            command.Connection.Close()

                        Next

                        WriteSystemLog(Site_ID, SystemTransactionType.Finished, "Disaster Recovery: Retrieve IOCB Timer")
                    Else
                        WriteSystemLog(Site_ID, SystemTransactionType.Failed, "Disaster Recovery: Retrieve IOCB Timer")
                    End If


                    ArrayData = Nothing
                    ArrayCommand = Nothing
                    Data = Nothing
                    Index = 1

                    'IOCB Rule Sec Input
                    WriteSystemLog(Site_ID, SystemTransactionType.Attempt, "Disaster Recovery: Retrieve IOCB Rule - Output And Secondary Input")

                    Dim ArrayOkay As Boolean = False
                    ' This result is kept separately because the mode read below overwrites
                    ' EpromData, and the final update needs both reads to have succeeded.
                    ArrayOkay = PollEpromStatus(SerialNumber, ArrayCommand, 9296, 128, 0, 0, ArrayData)

                    ' Both arrays have DOOR_TIMEDUNLOCK slots. The output part of the reply fills
                    ' slots by J - 1, and the secondary input part fills them by J -
                    ' DOOR_TIMEDUNLOCK.
                    Dim ArrayIOCBRuleOutPut(DOOR_TIMEDUNLOCK - 1) As String
                    Dim ArrayIOCBRuleInputs(DOOR_TIMEDUNLOCK - 1) As String

                    If ArrayOkay = True Then

                        ' The first READERDIAG_ENTRY bytes are rule output numbers, and the later
                        ' bytes are secondary input numbers for the same rules.
                        For J As Integer = 1 To Len(ArrayData)
                            If J <= READERDIAG_ENTRY Then
                                ArrayIOCBRuleOutPut(J - 1) = AscB(Mid(ArrayData, J, 1))
                            Else
                                ArrayIOCBRuleInputs(J - DOOR_TIMEDUNLOCK) = AscB(Mid(ArrayData, J, 1))
                            End If

                        Next

                        WriteSystemLog(Site_ID, SystemTransactionType.Finished, "Disaster Recovery: Retrieve IOCB Rule - Output And Secondary Input")
                    Else
                        WriteSystemLog(Site_ID, SystemTransactionType.Failed, "Disaster Recovery: Retrieve IOCB Rule - Output And Secondary Input")
                    End If

                    ArrayData = Nothing
                    ArrayCommand = Nothing
                    Data = Nothing
                    Index = 1

                    'IOCB Rule mode
                    WriteSystemLog(Site_ID, SystemTransactionType.Attempt, "Disaster Recovery: Retrieve IOCB Rule - Mode And Operater")

                    ' Mode and input operator bytes at address 8448, split at READERDIAG_ENTRY in
                    ' the same way as the block above.
                    EpromData = PollEpromStatus(SerialNumber, ArrayCommand, 8448, 128, 0, 0, ArrayData)


                    Dim ArrayIOCBRuleMode(DOOR_TIMEDUNLOCK - 1) As String
                    Dim ArrayIOCBRuleInputOperator(DOOR_TIMEDUNLOCK - 1) As String

                    If EpromData = True AndAlso ArrayData <> Nothing Then

                        ' The mode read must come after the secondary input read because the
                        ' operator decoding below checks ArrayIOCBRuleInputs.
                        For J As Integer = 1 To Len(ArrayData)
                            If J <= READERDIAG_ENTRY Then
                                ' Bytes 129, 130 and 131 map to modes 8, 9 and 10, and byte 8 to
                                ' mode 11. Any other byte is stored as its three-character padded
                                ' form.
                                Select Case ZPad(AscB(Mid(ArrayData, J, 1)), 3)
                                    Case "129"
                                        ArrayIOCBRuleMode(J - 1) = "8"
                                    Case "130"
                                        ArrayIOCBRuleMode(J - 1) = "9"
                                    Case "131"
                                        ArrayIOCBRuleMode(J - 1) = "10"
                                    Case "008"
                                        ArrayIOCBRuleMode(J - 1) = "11"
                                    Case Else
                                        ArrayIOCBRuleMode(J - 1) = ZPad(AscB(Mid(ArrayData, J, 1)), 3)
                                End Select
                            Else
                                ' The stored operator is the byte plus 1. Byte 0 gives "1" only
                                ' when the rule has a secondary input, and "0" when it has none.
                                ' For example, byte 0 with secondary input "5" stores "1".
                                Select Case AscB(Mid(ArrayData, J, 1))
                                    Case 0
                                        If ArrayIOCBRuleInputs(J - DOOR_TIMEDUNLOCK) <> "0" Then
                                            ArrayIOCBRuleInputOperator(J - DOOR_TIMEDUNLOCK) = CStr(AscB(Mid(ArrayData, J, 1)) + 1)
                                        Else
                                            ArrayIOCBRuleInputOperator(J - DOOR_TIMEDUNLOCK) = "0"
                                        End If
                                    Case Else
                                        ArrayIOCBRuleInputOperator(J - DOOR_TIMEDUNLOCK) = CStr(AscB(Mid(ArrayData, J, 1)) + 1)
                                End Select
                            End If
                        Next

                        WriteSystemLog(Site_ID, SystemTransactionType.Finished, "Disaster Recovery: Retrieve IOCB Rule - Mode And Operater")

                    Else
                        WriteSystemLog(Site_ID, SystemTransactionType.Failed, "Disaster Recovery: Retrieve IOCB Rule - Mode And Operater")

                    End If

                    ArrayData = Nothing
                    ArrayCommand = Nothing
                    Data = Nothing
                    Index = 1

                    ' The rules are written only when both the output and input read and the mode
                    ' read succeeded.
                    If ArrayOkay = True And EpromData = True Then

                        For counter = 1 To READERDIAG_ENTRY

                            ' Each rule is found by its primary input, which is Type 1 IOCB number
                            ' counter. Its output is resolved to the Type 0 IOCB with the stored
                            ' number.
                            SQL = "UPDATE IOCBRule " _
                                & "Set InputOperator = '" & ArrayIOCBRuleInputOperator(counter - 1) & "', " _
                                & "Mode = '" & ArrayIOCBRuleMode(counter - 1) & "', " _
                                & "Output_ID = (SELECT ID FROM IOCB WITH (NOLOCK) WHERE Type = 0 AND Number = '" & ArrayIOCBRuleOutPut(counter - 1) & "' AND Panel_ID = '" & Panel_ID.ToString() & "' ), "

                            ' A secondary input of 0 clears the link. Otherwise it is resolved to
                            ' the Type 1 IOCB with that number on this panel.
                            If ArrayIOCBRuleInputs(counter - 1) <> 0 Then
                                SQL = SQL _
                                & "SecondaryInput_ID = (SELECT ID FROM IOCB WITH (NOLOCK) WHERE Type = 1 AND Number = '" & ArrayIOCBRuleInputs(counter - 1) & "' AND Panel_ID = '" & Panel_ID.ToString() & "' ) "
                            Else
                                SQL = SQL _
                                    & "SecondaryInput_ID = NULL "
                            End If

                            SQL = SQL _
                            & "WHERE PrimaryInput_ID = (SELECT ID FROM IOCB WITH (NOLOCK) WHERE Type = 1 AND Number = '" & counter & "' AND Panel_ID = '" & Panel_ID.ToString() & "' )  AND Panel_ID = '" & Panel_ID.ToString() & "' "

                            command = DAL.Common.GetNewCommand(SQL, DAL.Common.GetNewConnection())
                            command.Connection.Open()
                            command.ExecuteNonQuery()
                            command.Connection.Close()

                        Next

                    End If

                    ArrayData = Nothing
                    ArrayCommand = Nothing
                    Data = Nothing
                    Index = 1

                End If
            End If

            '--------------------------------------------------------------------------------------
            'P3 ALIS
            '--------------------------------------------------------------------------------------

            If NumOfDoors > 1 Then
                ' The global I/O status and rules require more than one door, so Model 1 and the
                ' lift and elevator types skip them.
                If (Panel_Type <> 10 AndAlso Panel_Type <> 12) Then
                    'Global I/O


                    'Held open and alarm trip status

                    EpromData = PollEpromStatus(SerialNumber, ArrayCommand, 2496, 1, 0, 0, ArrayData)

                    ' The status byte from address 2496 is read without log entries. Value 1 means
                    ' held open, 2 alarm tripped and 3 both.
                    If EpromData = True Then

                        If ArrayData <> Nothing Then
                            Dim HeldOpen As Boolean = False
                            Dim AlarmTripped As Boolean = False

                            Select Case AscB(ArrayData)
                                Case 1
                                    HeldOpen = True
                                Case 2
                                    AlarmTripped = True
                                Case 3
                                    HeldOpen = True
                                    AlarmTripped = True
                            End Select

                            ' Writes both flags as "1" or "0". Any byte other than 1, 2 or 3
                            ' writes both as "0".
                            SQL = "UPDATE ACU Set GlobalIODoorHeldOpen = '" & CStr(If(HeldOpen = True, 1, 0)) & "', GlobalIODoorAlarmTripped = '" & CStr(If(AlarmTripped = True, 1, 0)) & "' " _
                                   & "WHERE Panel_ID = '" & Panel_ID.ToString() & "' "

                            command = DAL.Common.GetNewCommand(SQL, DAL.Common.GetNewConnection())
                            command.Connection.Open()
                            command.ExecuteNonQuery()
                            command.Connection.Close()

                        End If
                    End If


                    ArrayData = Nothing
                    ArrayCommand = Nothing
                    Data = Nothing
                    Index = 1

                    WriteSystemLog(Site_ID, SystemTransactionType.Attempt, "Disaster Recovery: Retrieve Global I/O")

                    ' Eighty bytes at address 11008 hold up to sixteen five-byte I/O rules.
                    EpromData = PollEpromStatus(SerialNumber, ArrayCommand, 11008, 80, 0, 0, ArrayData)

                    If EpromData = True Then

                        ' Deletes every IORule of this panel as soon as the read succeeds, before
                        ' any record is decoded.
                        Using mainConnection As DbConnection = DAL.Common.GetNewConnection()
                            Using command As DbCommand = DAL.Common.GetNewCommand("DELETE FROM IORule WHERE Panel_ID = @Panel_ID ", mainConnection)
                                command.Parameters.Add(DAL.Common.CreateParameterWithValue("@Panel_ID", DbDataType.UniqueIdentifier, 16, Panel_ID))
                                mainConnection.Open()
                                command.ExecuteNonQuery()
                                mainConnection.Close()
                            End Using
                        End Using


                        ' Each record is an input code, an output code and three bytes that
                        ' identify the target panel. A zero input or output code marks the end of
                        ' the list.
                        For counter = 1 To Len(ArrayData) Step 5

                            Dim SQLOutputIO As String
                            Dim SQLInputIO As String
                            Dim SQLPanelID As String

                            If AscB(Mid(ArrayData, counter, 1)) = "0" Or AscB(Mid(ArrayData, counter + 1, 1)) = "0" Then
                                Exit For
                            End If

                            ' An input code above 24 selects a Type 1 IOCB, above 8 an Input, and
                            ' otherwise a Door. For example, byte 27 gives IOCB 3, byte 12 gives
                            ' Input 4 and byte 5 gives Door 5.
                            If AscB(Mid(ArrayData, counter, 1)) - 24 > 0 Then
                                SQLInputIO = "(SELECT ID FROM IOCB WITH (NOLOCK) WHERE Panel_ID = '" & Panel_ID.ToString() & "' AND Number = '" & CStr(AscB(Mid(ArrayData, counter, 1)) - 24) & "' AND Type = '1') "
                            ElseIf AscB(Mid(ArrayData, counter, 1)) - 8 > 0 Then
                                SQLInputIO = "(SELECT ID FROM Input WITH (NOLOCK) WHERE Panel_ID = '" & Panel_ID.ToString() & "' AND Number = '" & CStr(CInt(AscB(Mid(ArrayData, counter, 1)) - 8)) & "') "
                            Else
                                SQLInputIO = "(SELECT ID FROM Door WITH (NOLOCK) WHERE Panel_ID = '" & Panel_ID.ToString() & "' AND Number = '" & AscB(Mid(ArrayData, counter, 1)) & "') "
                            End If

                            ' Forms the end of the target panel's serial number: the third record
                            ' character as it is, then the Hex forms of the fourth and fifth
                            ' bytes. For example, bytes 26 and 5 add "1A" and "05", provided ZPad
                            ' pads with zeros.
                            SQLPanelID = Mid(ArrayData, counter + 2, 1) + ZPad(Hex(AscB(Mid(ArrayData, counter + 3, 1))), 2) + ZPad(Hex(AscB(Mid(ArrayData, counter + 4, 1))), 2)

                            Using mainConnection As DbConnection = DAL.Common.GetNewConnection()
                                ' Finds a non-deleted panel of type 0 or 1 whose serial number
                                ' ends with that suffix, and uses the first row. A record whose
                                ' panel is not found is skipped.
                                Using panelCommand As DbCommand = DAL.Common.GetNewCommand("SELECT ID FROM Panel WITH (NOLOCK) WHERE SerialNumber LIKE '%' + @SerialSuffix AND (Type = 0 OR type = 1) AND Deleted = 0 ", mainConnection)
                                    panelCommand.Parameters.Add(DAL.Common.CreateParameterWithValue("@SerialSuffix", DbDataType.NVarChar, 50, SQLPanelID))
                                    mainConnection.Open()
                                    Using reader As DbDataReader = panelCommand.ExecuteReader()
                                        If reader.HasRows = True Then
                                            Dim SQLPanelIDDest As String = Nothing
                                            reader.Read()
                                            SQLPanelIDDest = reader("ID").ToString()
                                            ' An output code above 8 selects Type 0 IOCB number
                                            ' code - 8 on the target panel. Otherwise it selects
                                            ' that panel's AuxiliaryOutput number code + 8. For
                                            ' example, code 10 gives IOCB 2 and code 3 gives
                                            ' output 11.
                                            If AscB(Mid(ArrayData, counter + 1, 1)) - 8 > 0 Then
                                                SQLOutputIO = "(SELECT ID FROM IOCB WITH (NOLOCK) WHERE Panel_ID = '" & SQLPanelIDDest & "' AND Number = '" & CStr(AscB(Mid(ArrayData, counter + 1, 1)) - 8) & "' AND Type = '0') "
                                            Else
                                                'AuxOP
                                                SQLOutputIO = "(SELECT ID FROM AuxiliaryOutput WITH (NOLOCK) WHERE Panel_ID = '" & SQLPanelIDDest & "' AND Number = '" & CStr(AscB(Mid(ArrayData, counter + 1, 1)) + 8) & "' )  "
                                            End If

                                            ' Each rule gets a new ID, security level 0, the
                                            ' current UTC time and a constant LastUpdateBy value.
                                            SQL = String.Format("INSERT INTO IORule (ID, Panel_ID, Input_ID, OutputPanel_ID, Output_ID, SecurityLevel ,LastUpdate, LastUpdateBy ) VALUES ('{0}', '{1}', {2}, '{3}', {4}, '{5}', '{6}', '{7}' ) ",
                                                                 Guid.NewGuid().ToString(), Panel_ID, SQLInputIO, SQLPanelIDDest, SQLOutputIO, 0, Format(DateTime.UtcNow, "yyyy-MM-dd HH:mm:ss"), "afcba8ca-6327-4e6b-b7a5-dc04c7df884b")

                                            ' A separate connection is needed here because
                                            ' mainConnection is still in use by the open panel
                                            ' reader.
                                            command = DAL.Common.GetNewCommand(SQL, DAL.Common.GetNewConnection())
                                            command.Connection.Open()
                                            command.ExecuteNonQuery()
                                            command.Connection.Close()
                                        End If
                                    End Using
                                    mainConnection.Close()
                                End Using
                            End Using

                            Index = Index + 1
                            SQLOutputIO = Nothing
                            SQLInputIO = Nothing
                            SQLPanelID = Nothing

                        Next

                        WriteSystemLog(Site_ID, SystemTransactionType.Finished, "Disaster Recovery: Retrieve Global I/O")
                    Else
                        WriteSystemLog(Site_ID, SystemTransactionType.Failed, "Disaster Recovery: Retrieve Global I/O")
                    End If

                    ArrayData = Nothing
                    ArrayCommand = Nothing
                    Data = Nothing
                    Index = 1
                End If
            End If

            '--------------------------------------------------------------------------------------
            'P3 only
            '--------------------------------------------------------------------------------------

            If (Panel_Type <> 10 AndAlso Panel_Type <> 12) Then
                'ACU Default Outputs
                WriteSystemLog(Site_ID, SystemTransactionType.Attempt, "Disaster Recovery: Retrieve Access Control Unit Default Outputs")

                ' Four bytes at address 1168: the power failure, keypad duress and invalid
                ' credential output numbers, then the power failure delay.
                EpromData = PollEpromStatus(SerialNumber, ArrayCommand, 1168, 4, 0, 0, ArrayData)

                If EpromData = True AndAlso ArrayData <> Nothing Then

                    SQL = "UPDATE ACU Set "

                    ' An output number of 0 clears the link. Any other number is resolved to this
                    ' panel's AuxiliaryOutput with that number.
                    If AscB(Mid(ArrayData, 1, 1)) = 0 Then
                        SQL = SQL & "PowerFailureOutput_ID =NULL, "
                    Else
                        SQL = SQL & "PowerFailureOutput_ID = (SELECT ID FROM AuxiliaryOutput WITH (NOLOCK) WHERE Panel_ID = '" & Panel_ID.ToString() & "' AND Number = '" & CInt(AscB(Mid(ArrayData, 1, 1))) & "' ), "
                    End If

                    If AscB(Mid(ArrayData, 2, 1)) = 0 Then
                        SQL = SQL & "KeypadDuressOutput_ID = NULL, "
                    Else
                        SQL = SQL & "KeypadDuressOutput_ID = (SELECT ID FROM AuxiliaryOutput WITH (NOLOCK) WHERE Panel_ID = '" & Panel_ID.ToString() & "' AND Number = '" & CInt(AscB(Mid(ArrayData, 2, 1))) & "' ), "
                    End If

                    If AscB(Mid(ArrayData, 3, 1)) = 0 Then
                        SQL = SQL & "InvalidCredentialOutput_ID = NULL, "
                    Else
                        SQL = SQL & "InvalidCredentialOutput_ID = (SELECT ID FROM AuxiliaryOutput WITH (NOLOCK) WHERE Panel_ID = '" & Panel_ID.ToString() & "' AND Number = '" & CInt(AscB(Mid(ArrayData, 3, 1))) & "' ), "
                    End If

                    ' The fourth byte is stored directly as the power failure delay and closes the
                    ' SET list.
                    SQL = SQL & "PowerFailureDelay = '" & AscB(Mid(ArrayData, 4, 1)) & "' " _
                    & "WHERE Panel_ID =  '" & Panel_ID.ToString() & "' "

                    command = DAL.Common.GetNewCommand(SQL, DAL.Common.GetNewConnection())
                    command.Connection.Open()
                    command.ExecuteNonQuery()
                    command.Connection.Close()


                    WriteSystemLog(Site_ID, SystemTransactionType.Finished, "Disaster Recovery: Retrieve Access Control Unit Default Outputs")
                Else
                    WriteSystemLog(Site_ID, SystemTransactionType.Failed, "Disaster Recovery: Retrieve Access Control Unit Default Outputs")
                End If
            End If

            ArrayData = Nothing
            ArrayCommand = Nothing
            Data = Nothing
            Index = 1

            If NumOfDoors > 1 Then
                If (Panel_Type <> 10 AndAlso Panel_Type <> 12) Then
                    'Dip Switch
                    'Aurora Custom
                    WriteSystemLog(Site_ID, SystemTransactionType.Attempt, "Disaster Recovery: Retrieve DIP Switch Settings")

                    ' Two DIP switch bytes at address 246, each expanded into a string of binary
                    ' digits so single positions can be read with Mid.
                    EpromData = PollEpromStatus(SerialNumber, ArrayCommand, 246, 2, 0, 0, ArrayData)

                    If EpromData = True AndAlso ArrayData <> Nothing Then
                        Dim TempDecToBin As Long
                        TempDecToBin = AscB(Mid(ArrayData, 1, 1))

                        Dim DipSwitchByte1 As String = CalcDec2Bin(TempDecToBin)
                        TempDecToBin = AscB(Mid(ArrayData, 2, 1))
                        Dim DipSwitchByte2 As String = CalcDec2Bin(TempDecToBin)

                        Dim SupMode As String = Nothing
                        Dim Jumpers As String = Nothing


                        ' Positions 7 and 8 of the first byte are inverted to build the
                        ' two-character supervision mode. For example, "1" then "0" gives "01".
                        If Mid(DipSwitchByte1, 7, 1) = "1" Then
                            SupMode = "0"
                        Else
                            SupMode = "1"
                        End If

                        If Mid(DipSwitchByte1, 8, 1) = "1" Then
                            SupMode = SupMode & "0"
                        Else
                            SupMode = SupMode & "1"
                        End If

                        ' Starts as six spaces so the Mid statement can overwrite each character
                        ' in place.
                        Jumpers = New String(CChar(" "), 6)


                        ' Positions 3 to 8 of the second byte are inverted into jumpers 1 to 6.
                        ' For example, "00101100" gives "010011".
                        For J As Integer = 3 To 8
                            If Mid(DipSwitchByte2, J, 1) = "0" Then
                                Mid(Jumpers, J - 2, 1) = "1"
                            Else
                                Mid(Jumpers, J - 2, 1) = "0"
                            End If
                        Next

                        ' Positions 1 to 6 of the first byte are stored as they are, one panel
                        ' flag each.
                        SQL = "UPDATE Panel " _
                              & "SET IOCBComms = '" & Mid(DipSwitchByte1, 1, 1) & "', " _
                              & "CardCountdown = '" & Mid(DipSwitchByte1, 2, 1) & "', " _
                              & "LockdownLED = '" & Mid(DipSwitchByte1, 3, 1) & "', " _
                              & "ReaderLED = '" & Mid(DipSwitchByte1, 4, 1) & "', " _
                              & "ExtendedEntryRelay = '" & Mid(DipSwitchByte1, 5, 1) & "', " _
                              & "CardLockoutSkip = '" & Mid(DipSwitchByte1, 6, 1) & "', " _
                              & "SupervisionMode = '" & SupMode & "', " _
                              & "ReaderJumpers = '" & Jumpers & "' " _
                              & "WHERE ID =  '" & Panel_ID.ToString() & "' "

                        command = DAL.Common.GetNewCommand(SQL, DAL.Common.GetNewConnection())
                        command.Connection.Open()
                        command.ExecuteNonQuery()
                        command.Connection.Close()

                        WriteSystemLog(Site_ID, SystemTransactionType.Finished, "Disaster Recovery: Retrieve DIP Switch Settings")

                    Else
                        WriteSystemLog(Site_ID, SystemTransactionType.Failed, "Disaster Recovery: Retrieve DIP Switch Settings")
                    End If
                End If
            End If

            ' Runs after the inline door, reader and I/O blocks, with the reader count from the
            ' type table.
            DRP3(Panel_ID, SerialNumber, NumOfReaders, Site_ID)

            DRFPI(Panel_ID, Site_ID, SerialNumber)

            ' Kept if the site has no row. Otherwise it is replaced by the site's default time
            ' zone, which the schedule assignment helpers receive.
            Dim DefaultTimeZone As Guid = New Guid("846E966E-0000-0000-0000-0000846E966E")

            Using mainConnection As DbConnection = DAL.Common.GetNewConnection()
                Using command As DbCommand = DAL.Common.GetNewCommand("SELECT DefaultTimeZone_ID FROM Site WITH (NOLOCK) WHERE ID = @Site_ID ", mainConnection)
                    command.Parameters.Add(DAL.Common.CreateParameterWithValue("@Site_ID", DbDataType.UniqueIdentifier, 16, Site_ID))
                    mainConnection.Open()
                    Using reader As DbDataReader = command.ExecuteReader()
                        If reader.HasRows = True Then
                            reader.Read()
                            DefaultTimeZone = CType(reader("DefaultTimeZone_ID"), Guid)
                        End If
                    End Using
                    mainConnection.Close()
                End Using
            End Using

            ' Input and aux output schedule assignments follow the same type 10 and 12 exclusion
            ' as the name blocks.
            If (Panel_Type <> 10 AndAlso Panel_Type <> 12) Then
                DRScheduleAssignmentInputs(Panel_ID, Site_ID, SerialNumber, NumOfInputs, DefaultTimeZone)
                DRScheduleAssignmentAuxOutputs(Panel_ID, Site_ID, SerialNumber, NumOfAuxOutputs, DefaultTimeZone)
            End If

            DRScheduleAssignmentDoors(Panel_ID, Site_ID, SerialNumber, NumOfDoors, DefaultTimeZone)

            DRScheduleAssignmentReaders(Panel_ID, Site_ID, SerialNumber, NumOfReaders, DefaultTimeZone)

            ' IOCB schedules use the same more-than-two-doors test as the IOCB blocks above.
            If NumOfDoors > 2 Then
                If (Panel_Type <> 10 AndAlso Panel_Type <> 12) Then
                    JallaTra.DisasterRecovery.DRScheduleAssignmentIOCBs(Panel_ID, Site_ID, SerialNumber, DefaultTimeZone, AddressOf PollEpromStatus)
                End If
            End If

            ' Door group access is the last step of the door branch. It uses the reader count and
            ' the site default time zone resolved above.
            JallaTra.DisasterRecovery.DRDoorGroupAccess(Panel_ID, Site_ID, SerialNumber, NumOfReaders, DefaultTimeZone, AddressOf PollEpromStatus)

        Else ' Elevator

            'Floor Button Hold Timers

            WriteSystemLog(Site_ID, SystemTransactionType.Attempt, "Disaster Recovery: Retrieve Floor Button Hold Timers")

            ' Two bytes at address 785, the same address the door branch reads for relay timers.
            If PollEpromStatus(SerialNumber, ArrayCommand, 785, 2, 0, 0, ArrayData) Then
                ' The placeholders cross over: the first byte fills {1}, TelephoneSelectionTime,
                ' and the second byte fills {2}, FloorSelectionTime.
                Dim UpdateCommand As DbCommand = DAL.Common.GetNewCommand(String.Format("UPDATE ECU SET FloorSelectionTime = {2}, TelephoneSelectionTime = {1} WHERE Panel_ID = '{0}' ", Panel_ID, AscB(Mid(ArrayData, 1, 1)), AscB(Mid(ArrayData, 2, 1))), DAL.Common.GetNewConnection())
                UpdateCommand.Connection.Open()
                UpdateCommand.ExecuteNonQuery()
                UpdateCommand.Connection.Close()

                WriteSystemLog(Site_ID, SystemTransactionType.Finished, "Disaster Recovery: Retrieve Floor Button Hold Timers")
            Else
                WriteSystemLog(Site_ID, SystemTransactionType.Failed, "Disaster Recovery: Retrieve Floor Button Hold Timers")
            End If

            ' Resolved in the same way as in the door branch: the site's default time zone, or
            ' this fixed ID when the site has no row.
            Dim DefaultTimeZone As Guid = New Guid("846E966E-0000-0000-0000-0000846E966E")

            Using mainConnection As DbConnection = DAL.Common.GetNewConnection()
                Using command As DbCommand = DAL.Common.GetNewCommand("SELECT DefaultTimeZone_ID FROM Site WITH (NOLOCK) WHERE ID = @Site_ID ", mainConnection)
                    command.Parameters.Add(DAL.Common.CreateParameterWithValue("@Site_ID", DbDataType.UniqueIdentifier, 16, Site_ID))
                    mainConnection.Open()
                    Using reader As DbDataReader = command.ExecuteReader()
                        If reader.HasRows = True Then
                            reader.Read()
                            DefaultTimeZone = CType(reader("DefaultTimeZone_ID"), Guid)
                        End If
                    End Using
                    mainConnection.Close()
                End Using
            End Using

            ' Floor schedules and elevator group access use NumOfIOCBs, set only by the types 4
            ' and 5 cases, as the floor count.
            JallaTra.DisasterRecovery.DRScheduleAssignmentFloors(Panel_ID, Site_ID, SerialNumber, NumOfIOCBs, DefaultTimeZone, AddressOf PollEpromStatus)

            DRScheduleAssignmentReaders(Panel_ID, Site_ID, SerialNumber, NumOfReaders, DefaultTimeZone)

            JallaTra.DisasterRecovery.DRElevatorGroupAccess(Panel_ID, Site_ID, SerialNumber, NumOfIOCBs, DefaultTimeZone, AddressOf PollEpromStatus)

            'Dip switch
            'Aurora Custom

            WriteSystemLog(Site_ID, SystemTransactionType.Attempt, "Disaster Recovery: Retrieve DIP Switch Settings")

            ' Repeats the door branch's DIP switch decoding on the same address. Any change to the
            ' bit mapping must be made in both places.
            EpromData = PollEpromStatus(SerialNumber, ArrayCommand, 246, 2, 0, 0, ArrayData)

            If EpromData = True AndAlso ArrayData <> Nothing Then
                Dim TempDecToBin As Long
                TempDecToBin = AscB(Mid(ArrayData, 1, 1))

                Dim DipSwitchByte1 As String = CalcDec2Bin(TempDecToBin)
                TempDecToBin = AscB(Mid(ArrayData, 2, 1))
                Dim DipSwitchByte2 As String = CalcDec2Bin(TempDecToBin)

                Dim SupMode As String = Nothing
                Dim Jumpers As String = Nothing


                ' The supervision mode comes from inverted positions 7 and 8, so "0" then "1"
                ' gives "10".
                If Mid(DipSwitchByte1, 7, 1) = "1" Then
                    SupMode = "0"
                Else
                    SupMode = "1"
                End If

                If Mid(DipSwitchByte1, 8, 1) = "1" Then
                    SupMode = SupMode & "0"
                Else
                    SupMode = SupMode & "1"
                End If

                Jumpers = New String(CChar(" "), 6)


                ' The jumper string is built from inverted positions 3 to 8 of the second byte, as
                ' in the door branch.
                For J As Integer = 3 To 8
                    If Mid(DipSwitchByte2, J, 1) = "0" Then
                        Mid(Jumpers, J - 2, 1) = "1"
                    Else
                        Mid(Jumpers, J - 2, 1) = "0"
                    End If
                Next

                SQL = "UPDATE Panel " _
                      & "SET IOCBComms = '" & Mid(DipSwitchByte1, 1, 1) & "', " _
                      & "CardCountdown = '" & Mid(DipSwitchByte1, 2, 1) & "', " _
                      & "LockdownLED = '" & Mid(DipSwitchByte1, 3, 1) & "', " _
                      & "ReaderLED = '" & Mid(DipSwitchByte1, 4, 1) & "', " _
                      & "ExtendedEntryRelay = '" & Mid(DipSwitchByte1, 5, 1) & "', " _
                      & "CardLockoutSkip = '" & Mid(DipSwitchByte1, 6, 1) & "', " _
                      & "SupervisionMode = '" & SupMode & "', " _
                      & "ReaderJumpers = '" & Jumpers & "' " _
                      & "WHERE ID =  '" & Panel_ID.ToString() & "' "

                command = DAL.Common.GetNewCommand(SQL, DAL.Common.GetNewConnection())
                command.Connection.Open()
                command.ExecuteNonQuery()
                command.Connection.Close()

                WriteSystemLog(Site_ID, SystemTransactionType.Finished, "Disaster Recovery: Retrieve DIP Switch Settings")

            Else
                WriteSystemLog(Site_ID, SystemTransactionType.Failed, "Disaster Recovery: Retrieve DIP Switch Settings")
            End If

        End If

        ' Logged after either branch finishes, whether or not any block inside it failed.
        WriteSystemLog(Site_ID, SystemTransactionType.Finished, "Disaster Recovery Process Finished")

    End Sub

End Class
