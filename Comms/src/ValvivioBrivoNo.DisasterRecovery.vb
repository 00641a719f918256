' Rebuilds the database record of one access control panel from the controller itself: a single
' method reads configuration blocks from the device one after another through PollEpromStatus and
' writes each decoded block into the matching tables. Panel_Type fixes the door, reader, input,
' output and floor counts that size the reads and loops, and chooses between a long door branch
' and a shorter floor branch. Options first runs schedule, holiday and credential recovery. The
' locals outputstring, outputhexstring, returnstr and _clock are shared by every step and set back
' between steps, and each step logs an attempt followed by a finish or a failure through
' WriteSystemLog; a read that fails does not stop the steps after it. Several door values are
' gathered into arrays and comma lists first and written together by one update per door, so those
' reads must come before that loop.
Imports System.Net.Sockets
Imports System.Threading
Imports System.Data.Common
Imports System.Data.SqlClient
Imports System.Security.Cryptography
Imports System.Net.Mail
Imports System.ServiceProcess

Partial Class ValvivioBrivoNo
    Inherits System.ServiceProcess.ServiceBase

    ''' <summary>
    ''' Panel_Type and Options arrive as strings; Panel_Type is compared with numbers and Options
    ''' with exact text. SerialNumber is handed to every controller read and to each helper
    ''' procedure, Panel_ID keys nearly every update, delete and subquery, and Site_ID is used for
    ''' the log entries and for the site default time zone lookup. The method returns nothing: its
    ''' results are the rows it updates, deletes and inserts and the log entries it writes.
    ''' </summary>
    Sub DisasterRecovery(SerialNumber As String, Panel_ID As Guid, Panel_Type As String, Options As String, Site_ID As Guid)

        'This function retrieves the system configuration from the ACU and saves it into the Database.

        Dim _Template As Integer                'ACU Template
        ' Each count stays zero unless the Panel_Type case below sets it. In the door branch
        ' _NoDoors sizes the door reads and bounds the per-door loops, _NoReader goes to the
        ' reader helpers, and _NoInputs and _NoAuxOutputs size the name reads and the schedule
        ' assignments. _NoFloors is used only by the floor branch.
        Dim _NoDoors As Integer                 'ACU No of Doors
        Dim _NoReader As Integer                'ACU No of Readers
        Dim _NoInputs As Integer                'ACU No of Inputs
        Dim _NoAuxOutputs As Integer            'ACU No of auxiliary outputs
        Dim _NoFloors As Integer
        '------------------------------------------------------------------

        Dim outputhex As Boolean = False        'Boolean to decide if output will be in hex or as string
        ' Every PollEpromStatus call receives outputhexstring and outputstring, and the code reads
        ' outputstring back after the call, so both hold whatever the latest read left there; the
        ' steps below clear them before moving on so that each Nothing check looks at the current
        ' step.
        Dim outputstring As String = Nothing    'String output of commands if outputhex is False
        Dim outputhexstring As String = Nothing 'Hex string output of commands if outputhex is True
        Dim returnstr As String = Nothing
        Dim holdstr As String = Nothing         'Used to temporary store values into
        Dim query As String = Nothing           'String used for update queries

        ' Started is logged before Panel_Type is checked, so an unrecognised type leaves a Started
        ' entry with no matching Finished entry, because the Case Else below returns at once.
        WriteSystemLog(Site_ID.ToString, SystemTransactionType.Started, "Disaster Recovery Process Starting")

        Dim No_of_Readers As Integer        'No of readers in database

        ' Determine ACU template to find out how many doors,readers and inputs
        Select Case Panel_Type
            ' Panel_Type is a string compared with numeric cases, so it is converted to a number
            ' for each test and must hold numeric text. The counts are fixed per type: the 1 Door
            ' type still gets two readers, and the two ECU types set only readers and floors,
            ' leaving doors, inputs and outputs at zero.
            Case 0      '8 Door
                _NoDoors = 8
                _NoReader = 8
                _NoInputs = 16
                _NoAuxOutputs = 16
            Case 1      '4 Door
                _NoDoors = 4
                _NoReader = 4
                _NoInputs = 16
                _NoAuxOutputs = 16
            Case 2      '2 Door
                _NoDoors = 2
                _NoReader = 2
                _NoInputs = 8
                _NoAuxOutputs = 4
            Case 3      '1 Door
                _NoDoors = 1
                _NoReader = 2
                _NoInputs = 2
                _NoAuxOutputs = 1
            Case 4      'ECU
                _NoReader = 2
                _NoFloors = SETPANEL_TZ
            Case 5      'ECU with 16 Floor
                _NoReader = 2
                _NoFloors = 16
            ' A match on either constant lands here. These types get eight doors and eight readers
            ' but no inputs or auxiliary outputs, and the input, output, IOCB, global, default
            ' output and DIP switch steps further down test for 10 and 12 and are skipped for
            ' them.
            Case Is = SETPANEL_ACUNAME, SETPANEL_DOORNAMES
                _NoDoors = 8
                _NoReader = 8
                _NoInputs = 0
                _NoAuxOutputs = 0
            ' Any other type returns here before the controller is contacted or the database
            ' touched.
            Case Else
                Exit Sub
        End Select

        ' Options must be exactly "2", "4" or "6"; any other text skips this block and recovery
        ' carries on with the panel name. "6" runs the calls of "2" followed by the call of "4",
        ' so schedules are recovered before holidays and both before credentials. DRSchedules is
        ' given PollEpromStatus as a delegate so it can perform its own reads.
        Select Case Options

            Case "2"
                ' Schedules and Holidays
                JallaTra.DisasterRecovery.DRSchedules(Site_ID, SerialNumber, AddressOf PollEpromStatus)
                DRHolidays(Site_ID, SerialNumber)

            Case "4"
                ' Credentials
                DRCredentials(Panel_ID, Site_ID, SerialNumber)

            Case "6"
                ' Holidays, schedules, and credentials
                JallaTra.DisasterRecovery.DRSchedules(Site_ID, SerialNumber, AddressOf PollEpromStatus)
                DRHolidays(Site_ID, SerialNumber)
                DRCredentials(Panel_ID, Site_ID, SerialNumber)

        End Select
        '------------------------------------------------------------------------------

        WriteSystemLog(Site_ID.ToString, SystemTransactionType.Attempt, "Disaster Recovery: Retrieve Access Control Unit Name")

        ' Retrieve the name of the ECU or ACU
        outputhex = PollEpromStatus(SerialNumber, outputhexstring, 192, 15, 0, 0, outputstring)

        ' Success here means the name read returned true. The Finished or Failed entry below
        ' depends only on this flag and not on whether the name update ran.
        If outputhex = True Then

            ' The first SETPANEL_SUPINPUTNAMES characters of the reply are kept and carriage
            ' returns and null characters are removed; trailing spaces go when the parameter is
            ' built with TrimEnd. A reply holding a name followed by null padding therefore ends
            ' up as just the name.
            returnstr = Mid(outputstring, 1, SETPANEL_SUPINPUTNAMES).Replace(vbCr, "")
            returnstr = returnstr.Replace(vbNullChar, "")

            If returnstr <> " " Or returnstr <> "" Then
                ' The name is sent as a parameter sized by DOORALARM_STATUS, and the Using blocks
                ' dispose the command and connection when they end, also when the update throws.
                Using connection As DbConnection = DAL.Common.GetNewConnection()
                    Using command As DbCommand = DAL.Common.GetNewCommand("UPDATE Panel " &
                                                                              "Set Name = @Name " &
                                                                              "WHERE ID = @Panel_ID ", connection)

                        command.Parameters.Add(DAL.Common.CreateParameterWithValue("@Panel_ID", DbDataType.UniqueIdentifier, 16, Panel_ID))

                        command.Parameters.Add(DAL.Common.CreateParameterWithValue("@Name", DbDataType.NVarChar, DOORALARM_STATUS, returnstr.TrimEnd))

                        connection.Open()
                        command.ExecuteNonQuery()
                        connection.Close()
                    End Using
                End Using

            End If
            ' This is the only place in the name step where Finished is logged; a read that
            ' returned false goes to the Failed entry and no Panel update is made.
            WriteSystemLog(Site_ID.ToString, SystemTransactionType.Finished, "Disaster Recovery: Retrieve Access Control Unit Name")
        Else
            WriteSystemLog(Site_ID.ToString, SystemTransactionType.Failed, "Disaster Recovery: Retrieve Access Control Unit Name")
        End If

        ' Types 0 to 3, 10 and 12 take the door branch. The other accepted types, 4 and 5, take
        ' the floor branch at the Else.
        If Panel_Type <= 3 OrElse Panel_Type = SETPANEL_ACUNAME OrElse Panel_Type = SETPANEL_DOORNAMES Then
            ' *************************************************************************************
            ' Retrieve Door Names
            ' *************************************************************************************

            outputstring = Nothing
            outputhexstring = Nothing
            returnstr = Nothing

            ' _clock is a one-based slot counter shared by the steps below. Depending on the step
            ' it is an array index plus one, the Number of the row being updated, or a character
            ' position in a comma list, and it is set back to 1 between steps so each step starts
            ' at its first slot.
            Dim _clock As Integer = 1

            WriteSystemLog(Site_ID.ToString, SystemTransactionType.Attempt, "Disaster Recovery: Retrieve Door Name")


            ' There are eight slots whatever the door count. A slot this read leaves empty is saved
            ' as an empty name by the door update.
            Dim DoorNames(7) As String      'Save the door name to DoorName array

            ' The read length is one fixed-width name per door. With four doors the reply holds
            ' four names of SETPANEL_READERNAMES characters each, and the loop below cuts it into
            ' four slices stored in DoorNames(0) to DoorNames(3); slots past the door count stay
            ' Nothing.
            outputhex = PollEpromStatus(SerialNumber, outputhexstring, 2560, (_NoDoors * SETPANEL_READERNAMES), 0, 0, outputstring)
            If outputhex = True Then
                If outputstring <> Nothing Then
                    For i = 1 To Len(outputstring) Step SETPANEL_READERNAMES

                        ' Each slice is cleaned the same way as the panel name, carriage returns
                        ' and null padding removed, before it is stored; trailing spaces remain
                        ' until the door update trims them.
                        returnstr = Mid(outputstring, i, SETPANEL_READERNAMES).Replace(vbCr, "")
                        returnstr = returnstr.Replace(vbNullChar, "")

                        If returnstr <> " " Or returnstr <> "" Then
                            ' Slot _clock - 1 receives the slice in read order. Because the read
                            ' asks for at most eight names, the index stays within DoorNames(7).
                            DoorNames(_clock - 1) = returnstr
                        End If
                        _clock += 1
                    Next
                    WriteSystemLog(Site_ID.ToString, SystemTransactionType.Finished, "Disaster Recovery: Retrieve Door Name")
                Else
                    WriteSystemLog(Site_ID.ToString, SystemTransactionType.Failed, "Disaster Recovery: Retrieve Door Name")
                End If
            Else
                WriteSystemLog(Site_ID.ToString, SystemTransactionType.Failed, "Disaster Recovery: Retrieve Door Name")
            End If
            outputstring = Nothing
            outputhexstring = Nothing
            returnstr = Nothing
            _clock = 1

            ' *************************************************************************************
            ' Retrieve Door Relay Unlock Timer 
            ' *************************************************************************************
            Dim DoorRelayUnlockTimer As String = Nothing  'Saves the door relay unlock timer

            WriteSystemLog(Site_ID.ToString, SystemTransactionType.Attempt, "Disaster Recovery: Retrieve Door Relay Unlock Timer")

            ' One byte per door is read. Each byte's code is zero padded to two digits and the
            ' entries are joined with commas, so bytes 5 and 30 give "05,30". The door update
            ' takes three-character windows from this list and drops the comma, so each entry has
            ' to stay two characters wide for door n to start at position 3n - 2.
            outputhex = PollEpromStatus(SerialNumber, outputhexstring, 785, _NoDoors, 0, 0, outputstring)

            If outputhex = True Then
                If outputstring <> Nothing Then
                    For i = 1 To Len(outputstring) Step 1
                        ' IIf leaves the comma off the last entry only, so the list for n doors is
                        ' 3n - 1 characters long.
                        DoorRelayUnlockTimer = DoorRelayUnlockTimer & ZPad(AscB(Mid(outputstring, i, 1)), 2) & IIf(i = Len(outputstring), "", ",")
                    Next
                    WriteSystemLog(Site_ID.ToString, SystemTransactionType.Finished, "Disaster Recovery: Retrieve Door Relay Unlock Timer")
                Else
                    WriteSystemLog(Site_ID.ToString, SystemTransactionType.Failed, "Disaster Recovery: Retrieve Door Relay Unlock Timer")
                End If
            Else
                WriteSystemLog(Site_ID.ToString, SystemTransactionType.Failed, "Disaster Recovery: Retrieve Door Relay Unlock Timer")
            End If

            outputstring = Nothing
            outputhexstring = Nothing
            _clock = 1
            ' *************************************************************************************
            ' Retrieve Door Held Open Timer 
            ' *************************************************************************************
            Dim DoorHeldOpenTimer(7) As Long      'Saves the Door Held Open Timer

            WriteSystemLog(Site_ID.ToString, SystemTransactionType.Attempt, "Disaster Recovery: Retrieve Door Held Open Timer")

            ' Sixteen bytes are read whatever the door count, two per door. Each byte becomes a
            ' three-digit entry followed by a comma, so every entry occupies four characters of
            ' returnstr and entry k starts at position 4k - 3.
            outputhex = PollEpromStatus(SerialNumber, outputhexstring, 1025, 16, 0, 0, outputstring)



            If outputhex = True Then
                If outputstring <> Nothing Then
                    For DoorHeldOpenCounter = 1 To Len(outputstring) Step 1
                        returnstr = returnstr & ZPad(AscB(Mid(outputstring, DoorHeldOpenCounter, 1)), 3) & IIf(DoorHeldOpenCounter = Len(outputstring), "", ",")
                    Next


                    ' Only the first _NoDoors timers are decoded; the loop reads pairs of entries
                    ' out of the sixteen-entry list built above.
                    For TempCounter = 1 To _NoDoors Step 1

                        ' The low part comes from entry TempCounter: for door 1 the window starts
                        ' at position 1, and for door k above 1 at 4k - 4, the comma before entry
                        ' k, which the Replace removes. The high part comes from the entry at
                        ' TempCounter * 4 + SETPANEL_AUTODIALCOMMAND. Each part becomes
                        ' hexadecimal digits and the high part is placed first, so a high entry
                        ' "001" and a low entry "044" give "1" & "2C", which is "12C".
                        Dim str = Hex(Mid(returnstr, TempCounter * 4 + SETPANEL_AUTODIALCOMMAND, 4).Replace(",", "")) + Hex(Mid(returnstr, If(TempCounter = 1, TempCounter, (TempCounter * 4 - 4)), 4).Replace(",", ""))


                        ' HexToDecimal turns the joined digits into the timer value, which
                        ' Convert.ToInt64 places in this door's Long slot; slots past _NoDoors
                        ' keep 0 and are never written, since the door update stops at _NoDoors.
                        DoorHeldOpenTimer(_clock - 1) = Convert.ToInt64(HexToDecimal(str))

                        _clock += 1
                    Next
                    WriteSystemLog(Site_ID.ToString, SystemTransactionType.Finished, "Disaster Recovery: Retrieve Door Held Open Timer")
                Else
                    WriteSystemLog(Site_ID.ToString, SystemTransactionType.Failed, "Disaster Recovery: Retrieve Door Held Open Timer")
                End If
            Else
                WriteSystemLog(Site_ID.ToString, SystemTransactionType.Failed, "Disaster Recovery: Retrieve Door Held Open Timer")
            End If

            outputstring = Nothing
            outputhexstring = Nothing
            returnstr = Nothing
            _clock = 1
            ' *************************************************************************************
            ' Retrieve Door Mode 
            ' *************************************************************************************
            Dim DoorMode(7) As String             'Saves the door mode
            WriteSystemLog(Site_ID.ToString, SystemTransactionType.Attempt, "Disaster Recovery: Retrieve Door Mode")
            outputhex = PollEpromStatus(SerialNumber, outputhexstring, 1041, _NoDoors, 0, 0, outputstring)
            If outputhex = True Then
                If outputstring <> Nothing Then
                    For DoorModeTempcounter = 1 To Len(outputstring) Step 1
                        ' The byte code is matched against numeric strings, which compare as
                        ' numbers, and mapped to the stored OperationMode: 0 to "0", 1 to "1", 128
                        ' to "2", 2 to "3", 3 to "4" and 4 to "5". Any other code leaves the slot
                        ' Nothing, and the door update then writes an empty string for
                        ' OperationMode.
                        Select Case AscB(Mid(outputstring, DoorModeTempcounter, 1))
                            Case "000"
                                DoorMode(DoorModeTempcounter - 1) = "0"
                            Case "001"
                                DoorMode(DoorModeTempcounter - 1) = "1"
                            Case "128"
                                DoorMode(DoorModeTempcounter - 1) = "2"
                            Case "002"
                                DoorMode(DoorModeTempcounter - 1) = "3"
                            Case "003"
                                DoorMode(DoorModeTempcounter - 1) = "4"
                            Case "004"
                                DoorMode(DoorModeTempcounter - 1) = "5"
                        End Select
                    Next
                    WriteSystemLog(Site_ID.ToString, SystemTransactionType.Finished, "Disaster Recovery: Retrieve Door Mode")
                Else
                    WriteSystemLog(Site_ID.ToString, SystemTransactionType.Failed, "Disaster Recovery: Retrieve Door Mode")
                End If
            Else
                WriteSystemLog(Site_ID.ToString, SystemTransactionType.Failed, "Disaster Recovery: Retrieve Door Mode")
            End If
            outputstring = Nothing
            outputhexstring = Nothing
            returnstr = Nothing
            _clock = 1
            ' *************************************************************************************
            ' Extended Entry Timer 
            ' *************************************************************************************
            Dim ExtendedEntryTimer As String = Nothing            'Saves the door extended entry timer
            WriteSystemLog(Site_ID.ToString, SystemTransactionType.Attempt, "Disaster Recovery: Retrieve Door Extended Entry Timer")
            ' Same layout as the relay unlock list: one two-digit entry per door, joined by commas
            ' and read in three-character windows by the door update, where it becomes
            ' AccessibilityRelayUnlockTime.
            outputhex = PollEpromStatus(SerialNumber, outputhexstring, 1760, _NoDoors, 0, 0, outputstring)
            If outputhex = True Then
                If outputstring <> Nothing Then
                    For ExtendedEntryTimerCounter = 1 To Len(outputstring) Step 1
                        ExtendedEntryTimer = ExtendedEntryTimer & ZPad(AscB(Mid(outputstring, ExtendedEntryTimerCounter, 1)), 2) & _
                                            IIf(ExtendedEntryTimerCounter = Len(outputstring), "", ",")
                    Next
                    WriteSystemLog(Site_ID.ToString, SystemTransactionType.Finished, "Disaster Recovery: Retrieve Door Extended Entry Timer")
                Else
                    WriteSystemLog(Site_ID.ToString, SystemTransactionType.Failed, "Disaster Recovery: Retrieve Door Extended Entry Timer")
                End If
            Else
                WriteSystemLog(Site_ID.ToString, SystemTransactionType.Failed, "Disaster Recovery: Retrieve Door Extended Entry Timer")
            End If

            outputstring = Nothing
            outputhexstring = Nothing
            _clock = 1
            ' *************************************************************************************
            ' Extended Door Held Open Timer 
            ' *************************************************************************************
            Dim ExtendedDoorHeldOpen As String = Nothing          'Saves the door extended held open 
            WriteSystemLog(Site_ID.ToString, SystemTransactionType.Attempt, "Disaster Recovery: Retrieve Door Extended Door Held Open")
            ' Built exactly like ExtendedEntryTimer, and written by the door update to
            ' AccessibilityDoorHeldOpenTime from the same _clock window.
            outputhex = PollEpromStatus(SerialNumber, outputhexstring, 1768, _NoDoors, 0, 0, outputstring)
            If outputhex = True Then
                If outputstring <> Nothing Then
                    For ExtendedDoorHeldOpenCounter = 1 To Len(outputstring) Step 1
                        ExtendedDoorHeldOpen = ExtendedDoorHeldOpen & ZPad(AscB(Mid(outputstring, ExtendedDoorHeldOpenCounter, 1)), 2) & _
                                        IIf(ExtendedDoorHeldOpenCounter = Len(outputstring), "", ",")
                    Next

                    WriteSystemLog(Site_ID.ToString, SystemTransactionType.Finished, "Disaster Recovery: Retrieve Door Extended Door Held Open")
                Else
                    WriteSystemLog(Site_ID.ToString, SystemTransactionType.Failed, "Disaster Recovery: Retrieve Door Extended Door Held Open")
                End If
            Else
                WriteSystemLog(Site_ID.ToString, SystemTransactionType.Failed, "Disaster Recovery: Retrieve Door Extended Door Held Open")
            End If
            outputstring = Nothing
            outputhexstring = Nothing
            _clock = 1

            ' *************************************************************************************
            ' Door Alarm Forces/Held Open 
            ' *************************************************************************************

            Dim DoorAlarmForce(7) As String       'Saves the door alarm forces
            Dim DoorAlarmHeldOpen(7) As String    'Saves the door alarm held open

            WriteSystemLog(Site_ID.ToString, SystemTransactionType.Attempt, "Disaster Recovery: Retrieve Door Alarm Forces/Held Open")

            ' Integer (2 Bytes) per Door
            ' Polling Equivalent (16 (8 * 2) registers)

            outputhex = PollEpromStatus(SerialNumber, outputhexstring, 1136, 16, 0, 0, outputstring)
            If outputhex = True Then
                If outputstring <> Nothing Then

                    ' All eight doors are read regardless of _NoDoors: bytes 1 to 8 give each
                    ' door's forced-entry output number and bytes 9 to 16 its held-open output
                    ' number. The codes are kept as strings so the door update can compare them
                    ' with "0".
                    For _DoorCount = 1 To 8

                        DoorAlarmForce(_DoorCount - 1) = AscB(Mid(outputstring, _DoorCount, 1))
                        DoorAlarmHeldOpen(_DoorCount - 1) = AscB(Mid(outputstring, _DoorCount + 8, 1))

                    Next

                    WriteSystemLog(Site_ID.ToString, SystemTransactionType.Finished, "Disaster Recovery: Retrieve Door Alarm Forces/Held Open")

                Else
                    WriteSystemLog(Site_ID.ToString, SystemTransactionType.Failed, "Disaster Recovery: Retrieve Door Alarm Forces/Held Open")
                End If

            Else
                WriteSystemLog(Site_ID.ToString, SystemTransactionType.Failed, "Disaster Recovery: Retrieve Door Alarm Forces/Held Open")
            End If

            outputstring = Nothing
            outputhexstring = Nothing
            returnstr = Nothing
            _clock = 1

            '-------------------------------------------------------------------------------------------------------------
            ' Update Door Name, 
            '-------------------------------------------------------------------------------------------------------------
            For TempCounter = 1 To _NoDoors Step 1
                ' One UPDATE per door combines everything gathered above. The name is passed as a
                ' parameter, while timers and mode are placed into the SQL text. The three comma
                ' lists are read at the same _clock window, so for door 2 the window starts at 4
                ' and "05,30,12" yields "30". DoorHeldOpenTimer and DoorMode use the door index
                ' directly.
                query = "UPDATE Door " &
                        "Set Name = @Name, " &
                        "RelayUnlockTime = '" & Mid(DoorRelayUnlockTimer, _clock, 3).Replace(",", "") & "', " &
                        "DoorHeldOpenTime = '" & DoorHeldOpenTimer(TempCounter - 1) & "', " &
                        "OperationMode = '" & DoorMode(TempCounter - 1) & "', " &
                        "AccessibilityDoorHeldOpenTime = '" & Mid(ExtendedDoorHeldOpen, _clock, 3).Replace(",", "") & "', " &
                        "AccessibilityRelayUnlockTime = '" & Mid(ExtendedEntryTimer, _clock, 3).Replace(",", "") & "', "
                ' An output number of "0" clears the link; any other number is resolved to the ID
                ' of this panel's auxiliary output with that Number, and when no such row exists
                ' the subquery gives NULL as well.
                If DoorAlarmForce(TempCounter - 1) = "0" Then
                    query = query & "ForcedEntryOutput_ID = NULL, "
                Else
                    query = query & "ForcedEntryOutput_ID = (SELECT ID FROM AuxiliaryOutput WITH (NOLOCK) WHERE Panel_ID = '" & Panel_ID.ToString & "' AND Number = '" & DoorAlarmForce(TempCounter - 1) & "'), "
                End If
                ' The held-open output follows the same rule as the forced-entry output, using the
                ' byte from the second half of the reply.
                If DoorAlarmHeldOpen(TempCounter - 1) = "0" Then
                    query = query & "DoorHeldOpenOutput_ID = NULL "
                Else
                    query = query & "DoorHeldOpenOutput_ID = (SELECT ID FROM AuxiliaryOutput WITH (NOLOCK) WHERE Panel_ID = '" & Panel_ID.ToString & "' AND Number = '" & DoorAlarmHeldOpen(TempCounter - 1) & "') "
                End If

                ' The WHERE clause picks the door by panel and TempCounter, so only doors 1 to
                ' _NoDoors are updated.
                query = query & "WHERE Panel_ID = '" & Panel_ID.ToString & "' AND Number = '" & TempCounter & "' "
                ' Each door gets its own connection, opened just for this statement and closed
                ' right after it.
                command = DAL.Common.GetNewCommand(query, DAL.Common.GetNewConnection)
                command.Parameters.Add(DAL.Common.CreateParameterWithValue("@Name", DbDataType.NVarChar, DOORALARM_STATUS, If(DoorNames(TempCounter - 1), "").TrimEnd))
                command.Connection.Open()
                command.ExecuteNonQuery()
                command.Connection.Close()

                ' Moves the window past the current two-digit entry and its comma to the next
                ' door's entry.
                _clock += 3
            Next
            _clock = 1
            ' *************************************************************************************
            ' Dual Custody and Assigned Time Zone
            ' *************************************************************************************
            WriteSystemLog(Site_ID.ToString, SystemTransactionType.Attempt, "Disaster Recovery: Retrieve Door Dual Custody")

            ' Eighty bytes are read. For door n the code uses byte n for the time-out, n + 8 for
            ' the on mode, n + 16 for the time zone number and n + 24 for the off mode, plus three
            ' pairs of group bytes located by the constants below and _DualCustodyTemplate.
            outputhex = PollEpromStatus(SerialNumber, outputhexstring, 11712, 80, 0, 0, outputstring)
            If outputhex = True Then
                If outputstring <> Nothing Then


                    ' Declared outside the door loop and raised by 2 at the start of each pass, so
                    ' it is 1 for door 1, 3 for door 2 and 15 for door 8; added to each group
                    ' constant it selects that door's byte in that group table.
                    Dim _DualCustodyTemplate As Integer = -1
                    Dim _DualCustodyLevel1 As String
                    Dim _DualCustodyLevel2 As String
                    Dim _DualCustodyTimeOut As String
                    Dim _DualCustodyTO As String
                    Dim _DualCustodyRO As String
                    Dim _DualCustody As String
                    Dim _2ndAssign As String
                    Dim _DualCustodyTZ As String
                    Dim _DoorUnLock As String
                    Dim _DualCustodyR As String


                    Dim _LoopCount As Integer

                    For _DoorCount = 1 To _NoDoors

                        ' The door's existing dual custody groups are removed before anything is
                        ' read for it, so the rows inserted below replace the old set, and a door
                        ' whose bytes yield no groups ends up with none.
                        Using connection As DbConnection = DAL.Common.GetNewConnection()
                            Using command As DbCommand = DAL.Common.GetNewCommand("DELETE FROM DualCustodyGroups " &
                            "WHERE Door_ID = (SELECT ID FROM Door WITH (NOLOCK) WHERE Panel_ID = @Panel_ID AND Number = @Number)  ", connection)

                                command.Parameters.Add(DAL.Common.CreateParameterWithValue("@Panel_ID", DbDataType.UniqueIdentifier, 16, Panel_ID))

                                command.Parameters.Add(DAL.Common.CreateParameterWithValue("@Number", DbDataType.Int, 4, _DoorCount))

                                connection.Open()
                                command.ExecuteNonQuery()
                                connection.Close()
                            End Using
                        End Using

                        ' Defaults for this door: these are the values the Door update writes when
                        ' the time zone byte is zero or the lookup finds nothing, and the group
                        ' variables start empty so nothing from the previous door carries over.
                        _DualCustodyTimeOut = "5"
                        _DualCustodyRO = "0"
                        _DualCustodyTO = "0"
                        _DualCustodyLevel1 = Nothing
                        _DualCustodyLevel2 = Nothing
                        _DualCustody = Nothing
                        _2ndAssign = Nothing
                        _DoorUnLock = Nothing
                        _DualCustodyR = Nothing

                        _DualCustodyTemplate += 2
                        _DualCustodyTZ = "846E966E-0000-0000-0000-0000846E966E"

                        ' The time zone byte sits at door + 16. Zero keeps the first fixed GUID,
                        ' 255 selects the second fixed GUID without any lookup, and any other
                        ' value is looked up as a site time zone number.
                        Dim _trimmedID As String = AscB(Mid(outputstring, _DoorCount + 16, 1))

                        If _trimmedID <> "0" Then

                            If _trimmedID = "255" Then
                                _DualCustodyTZ = "846E966E-2400-2400-2400-2400846E966E"
                            Else
                                ' Finds the non-deleted time zone that this panel's site
                                ' registered under the byte's number. When no row matches,
                                ' _DualCustodyTZ keeps the first fixed GUID, and the check below
                                ' then skips the rest of this door.
                                Using connection As DbConnection = DAL.Common.GetNewConnection()
                                    Using command As DbCommand = DAL.Common.GetNewCommand("SELECT [TimeZone].ID " &
                                                   "FROM [TimeZone] WITH (NOLOCK) " &
                                                   "INNER JOIN SiteTimeZones WITH (NOLOCK) ON SiteTimeZones.TimeZone_ID = [TimeZone].ID  " &
                                                   "INNER JOIN Panel WITH (NOLOCK) ON Panel.Site_ID = SiteTimeZones.Site_ID  " &
                                                   "WHERE Panel.ID = @Panel_ID " &
                                                   "AND [TimeZone].Deleted = 0 " &
                                                   "AND SiteTimeZones.TimeZoneNumber = '" & _trimmedID & "' ", connection)

                                        command.Parameters.Add(DAL.Common.CreateParameterWithValue("@Panel_ID", DbDataType.UniqueIdentifier, 16, Panel_ID))

                                        connection.Open()
                                        Using reader As DbDataReader = command.ExecuteReader
                                            If reader.HasRows Then
                                                reader.Read()
                                                _DualCustodyTZ = reader("ID").ToString

                                            End If
                                        End Using
                                        connection.Close()
                                    End Using
                                End Using
                            End If
                        End If

                        ' Only a door whose time zone ended up different from the first fixed GUID
                        ' has its time-out and modes read from the reply; otherwise the Door
                        ' update writes "5", "0" and "0".
                        If _DualCustodyTZ <> "846E966E-0000-0000-0000-0000846E966E" Then

                            _DualCustodyTimeOut = AscB(Mid(outputstring, _DoorCount, 1))
                            _DualCustodyRO = AscB(Mid(outputstring, _DoorCount + 8, 1))
                            _DualCustodyTO = AscB(Mid(outputstring, _DoorCount + 24, 1))


                            ' Groups are read and recorded only when at least one of the two mode
                            ' bytes is non-zero.
                            If _DualCustodyRO <> "0" Or _DualCustodyTO <> "0" Then

                                ' The two bytes of the first pair sit at this door's offset from
                                ' two different constants; for door 2 they are at
                                ' SETPANEL_ASSIGNOUTPUTREADERKEYPAD + 3 and
                                ' SETPANEL_SETREADERACCESSMODES + 3.
                                _DualCustodyLevel1 = AscB(Mid(outputstring, SETPANEL_ASSIGNOUTPUTREADERKEYPAD + _DualCustodyTemplate, 1))
                                _DualCustodyLevel2 = AscB(Mid(outputstring, SETPANEL_SETREADERACCESSMODES + _DualCustodyTemplate, 1))


                                ' Every group pair follows the same rule: both bytes must be
                                ' non-zero, equal bytes insert one row and different bytes insert
                                ' one row per group, while a pair with a zero byte inserts
                                ' nothing. Bytes 4 and 4 give one row for group 4; 4 and 7 give
                                ' rows for groups 4 and 7. Rows from this pair get Type 2, and
                                ' each group is found by Number among the groups of the panel's
                                ' site.
                                If _DualCustodyLevel1 <> "0" And _DualCustodyLevel2 <> "0" Then
                                    If _DualCustodyLevel1 = _DualCustodyLevel2 Then
                                        query = String.Format("INSERT INTO DualCustodyGroups" &
                                                              "(Door_ID, Group_ID, Type) " &
                                                              "VALUES ({0},{1},'{2}') ",
                                                              "(SELECT ID FROM Door WITH (NOLOCK) WHERE Panel_ID = '" & Panel_ID.ToString & "' AND Number = '" & _DoorCount & "')",
                                                              "(SELECT [Group].ID FROM [Group] WITH (NOLOCK) INNER JOIN SiteGroups WITH (NOLOCK) On SiteGroups.Group_ID = [Group].ID INNER JOIN Panel WITH (NOLOCK) ON Panel.Site_ID = SiteGroups.Site_ID WHERE Panel.ID = '" & Panel_ID.ToString & "' AND [Group].Number = '" & _DualCustodyLevel1 & "')",
                                                              "2")
                                        ' The insert text is run on a new connection that is
                                        ' opened and closed around this one statement, like every
                                        ' other concatenated statement in this method.
                                        command = DAL.Common.GetNewCommand(query, DAL.Common.GetNewConnection)
                                        command.Connection.Open()
                                        command.ExecuteNonQuery()
                                        command.Connection.Close()

                                    Else
                                        query = String.Format("INSERT INTO DualCustodyGroups" &
                                                              "(Door_ID, Group_ID, Type) " &
                                                              "VALUES ({0},{1},'{2}') ",
                                                              "(SELECT ID FROM Door WITH (NOLOCK) WHERE Panel_ID = '" & Panel_ID.ToString & "' AND Number = '" & _DoorCount & "')",
                                                              "(SELECT [Group].ID FROM [Group] WITH (NOLOCK) INNER JOIN SiteGroups WITH (NOLOCK) On SiteGroups.Group_ID = [Group].ID INNER JOIN Panel WITH (NOLOCK) ON Panel.Site_ID = SiteGroups.Site_ID WHERE Panel.ID = '" & Panel_ID.ToString & "' AND [Group].Number = '" & _DualCustodyLevel1 & "')",
                                                              "2")
                                        command = DAL.Common.GetNewCommand(query, DAL.Common.GetNewConnection)
                                        command.Connection.Open()
                                        command.ExecuteNonQuery()
                                        command.Connection.Close()

                                        query = String.Format("INSERT INTO DualCustodyGroups" &
                                                      "(Door_ID, Group_ID, Type) " &
                                                      "VALUES ({0},{1},'{2}') ",
                                                      "(SELECT ID FROM Door WITH (NOLOCK) WHERE Panel_ID = '" & Panel_ID.ToString & "' AND Number = '" & _DoorCount & "')",
                                                      "(SELECT [Group].ID FROM [Group] WITH (NOLOCK) INNER JOIN SiteGroups WITH (NOLOCK) On SiteGroups.Group_ID = [Group].ID INNER JOIN Panel WITH (NOLOCK) ON Panel.Site_ID = SiteGroups.Site_ID WHERE Panel.ID = '" & Panel_ID.ToString & "' AND [Group].Number = '" & _DualCustodyLevel2 & "')",
                                                      "2")
                                        command = DAL.Common.GetNewCommand(query, DAL.Common.GetNewConnection)
                                        command.Connection.Open()
                                        command.ExecuteNonQuery()
                                        command.Connection.Close()


                                    End If


                                End If

                                ' The second pair of group bytes follows the same rule and its
                                ' rows get Type 1.
                                _DualCustody = AscB(Mid(outputstring, SETPANEL_UPLOADALLCARDS + _DualCustodyTemplate, 1))
                                _2ndAssign = AscB(Mid(outputstring, SETPANEL_UPLOADCHANGEDCARDS + _DualCustodyTemplate, 1))


                                If _DualCustody <> "0" And _2ndAssign <> "0" Then
                                    If _DualCustody = _2ndAssign Then

                                        query = String.Format("INSERT INTO DualCustodyGroups" &
                                                              "(Door_ID, Group_ID, Type) " &
                                                              "VALUES ({0},{1},'{2}') ",
                                                              "(SELECT ID FROM Door WITH (NOLOCK) WHERE Panel_ID = '" & Panel_ID.ToString & "' AND Number = '" & _DoorCount & "')",
                                                              "(SELECT [Group].ID FROM [Group] WITH (NOLOCK) INNER JOIN SiteGroups WITH (NOLOCK) On SiteGroups.Group_ID = [Group].ID INNER JOIN Panel WITH (NOLOCK) ON Panel.Site_ID = SiteGroups.Site_ID WHERE Panel.ID = '" & Panel_ID.ToString & "' AND [Group].Number = '" & _DualCustody & "')",
                                                              "1")
                                        command = DAL.Common.GetNewCommand(query, DAL.Common.GetNewConnection)
                                        command.Connection.Open()
                                        command.ExecuteNonQuery()
                                        command.Connection.Close()
                                    Else
                                        query = String.Format("INSERT INTO DualCustodyGroups" &
                                                              "(Door_ID, Group_ID, Type) " &
                                                              "VALUES ({0},{1},'{2}') ",
                                                              "(SELECT ID FROM Door WITH (NOLOCK) WHERE Panel_ID = '" & Panel_ID.ToString & "' AND Number = '" & _DoorCount & "')",
                                                              "(SELECT [Group].ID FROM [Group] WITH (NOLOCK) INNER JOIN SiteGroups WITH (NOLOCK) On SiteGroups.Group_ID = [Group].ID INNER JOIN Panel WITH (NOLOCK) ON Panel.Site_ID = SiteGroups.Site_ID WHERE Panel.ID = '" & Panel_ID.ToString & "' AND [Group].Number = '" & _DualCustody & "')",
                                                              "1")
                                        command = DAL.Common.GetNewCommand(query, DAL.Common.GetNewConnection)
                                        command.Connection.Open()
                                        command.ExecuteNonQuery()
                                        command.Connection.Close()
                                        query = String.Format("INSERT INTO DualCustodyGroups" &
                                                              "(Door_ID, Group_ID, Type) " &
                                                              "VALUES ({0},{1},'{2}') ",
                                                              "(SELECT ID FROM Door WITH (NOLOCK) WHERE Panel_ID = '" & Panel_ID.ToString & "' AND Number = '" & _DoorCount & "')",
                                                              "(SELECT [Group].ID FROM [Group] WITH (NOLOCK) INNER JOIN SiteGroups WITH (NOLOCK) On SiteGroups.Group_ID = [Group].ID INNER JOIN Panel WITH (NOLOCK) ON Panel.Site_ID = SiteGroups.Site_ID WHERE Panel.ID = '" & Panel_ID.ToString & "' AND [Group].Number = '" & _2ndAssign & "')",
                                                              "1")
                                        command = DAL.Common.GetNewCommand(query, DAL.Common.GetNewConnection)
                                        command.Connection.Open()
                                        command.ExecuteNonQuery()
                                        command.Connection.Close()
                                    End If
                                End If

                                ' The third pair, taken at the READERDIAG_ENTRY and
                                ' DOOR_TIMEDUNLOCK offsets, follows the same rule and its rows get
                                ' Type 0.
                                _DoorUnLock = AscB(Mid(outputstring, READERDIAG_ENTRY + _DualCustodyTemplate, 1))
                                _DualCustodyR = AscB(Mid(outputstring, DOOR_TIMEDUNLOCK + _DualCustodyTemplate, 1))

                                If _DoorUnLock <> "0" And _DualCustodyR <> "0" Then
                                    If _DoorUnLock = _DualCustodyR Then

                                        query = String.Format("INSERT INTO DualCustodyGroups" &
                                                              "(Door_ID, Group_ID, Type) " &
                                                              "VALUES ({0},{1},'{2}') ",
                                                              "(SELECT ID FROM Door WITH (NOLOCK) WHERE Panel_ID = '" & Panel_ID.ToString & "' AND Number = '" & _DoorCount & "')",
                                                              "(SELECT [Group].ID FROM [Group] WITH (NOLOCK) INNER JOIN SiteGroups WITH (NOLOCK) On SiteGroups.Group_ID = [Group].ID INNER JOIN Panel WITH (NOLOCK) ON Panel.Site_ID = SiteGroups.Site_ID WHERE Panel.ID = '" & Panel_ID.ToString & "' AND [Group].Number = '" & _DoorUnLock & "')",
                                                              "0")

                                        command = DAL.Common.GetNewCommand(query, DAL.Common.GetNewConnection)
                                        command.Connection.Open()
                                        command.ExecuteNonQuery()
                                        command.Connection.Close()
                                    Else

                                        query = String.Format("INSERT INTO DualCustodyGroups" &
                                                              "(Door_ID, Group_ID, Type) " &
                                                              "VALUES ({0},{1},'{2}') ",
                                                              "(SELECT ID FROM Door WITH (NOLOCK) WHERE Panel_ID = '" & Panel_ID.ToString & "' AND Number = '" & _DoorCount & "')",
                                                              "(SELECT [Group].ID FROM [Group] WITH (NOLOCK) INNER JOIN SiteGroups WITH (NOLOCK) On SiteGroups.Group_ID = [Group].ID INNER JOIN Panel WITH (NOLOCK) ON Panel.Site_ID = SiteGroups.Site_ID WHERE Panel.ID = '" & Panel_ID.ToString & "' AND [Group].Number = '" & _DoorUnLock & "')",
                                                              "0")
                                        command = DAL.Common.GetNewCommand(query, DAL.Common.GetNewConnection)
                                        command.Connection.Open()
                                        command.ExecuteNonQuery()
                                        command.Connection.Close()

                                        query = String.Format("INSERT INTO DualCustodyGroups" &
                                                              "(Door_ID, Group_ID, Type) " &
                                                              "VALUES ({0},{1},'{2}') ",
                                                              "(SELECT ID FROM Door WITH (NOLOCK) WHERE Panel_ID = '" & Panel_ID.ToString & "' AND Number = '" & _DoorCount & "')",
                                                              "(SELECT [Group].ID FROM [Group] WITH (NOLOCK) INNER JOIN SiteGroups WITH (NOLOCK) On SiteGroups.Group_ID = [Group].ID INNER JOIN Panel WITH (NOLOCK) ON Panel.Site_ID = SiteGroups.Site_ID WHERE Panel.ID = '" & Panel_ID.ToString & "' AND [Group].Number = '" & _DualCustodyR & "')",
                                                              "0")
                                        command = DAL.Common.GetNewCommand(query, DAL.Common.GetNewConnection)
                                        command.Connection.Open()
                                        command.ExecuteNonQuery()
                                        command.Connection.Close()


                                    End If

                                End If
                            End If
                        End If

                        ' Every door from 1 to _NoDoors receives this update whether or not groups
                        ' were found, writing either the values read for it or the defaults set at
                        ' the top of the loop.
                        query = String.Format("UPDATE Door " &
                                              "SET DualCustodyTimeZone_ID = '{0}', " &
                                              "DualCustodyTimeOut = '{1}', " &
                                              "DualCustodyOnMode = '{2}', " &
                                              "DualCustodyOffMode = '{3}' " &
                                              "WHERE Number = '" & _DoorCount & "' " &
                                              "AND Panel_ID = '" & Panel_ID.ToString & "' ",
                                              _DualCustodyTZ,
                                              _DualCustodyTimeOut,
                                              _DualCustodyRO,
                                              _DualCustodyTO
                                              )
                        command = DAL.Common.GetNewCommand(query, DAL.Common.GetNewConnection)

                        command.Connection.Open()
                        command.ExecuteNonQuery()
                        command.Connection.Close()

                    Next

                    WriteSystemLog(Site_ID.ToString, SystemTransactionType.Finished, "Disaster Recovery: Retrieve Door Dual Custody")

                Else
                    WriteSystemLog(Site_ID.ToString, SystemTransactionType.Failed, "Disaster Recovery: Retrieve Door Dual Custody")
                End If
            Else
                WriteSystemLog(Site_ID.ToString, SystemTransactionType.Failed, "Disaster Recovery: Retrieve Door Dual Custody")
            End If

            ' *************************************************************************************
            ' Anti-Passback
            ' Integer (2 Bytes) 
            ' Anti-Passback Type Integer (2 Bytes) 
            ' Anti-Passback Group Integer (16 Bytes) (2 x 8)
            ' Polling Equivalent (3 and then 1)
            ' *************************************************************************************

            WriteSystemLog(Site_ID.ToString, SystemTransactionType.Attempt, "Disaster Recovery: Retrieve Anti-Pass Back")
            Dim AntiPassBackType As String = "0"  ' Anti-Passback
            Dim AntiPassBackTimedMinutes As String = Nothing  'Door Held open Alarm
            Dim AntiPassBackGroup As String = Nothing ' matrix for door selected
            ' Three separate reads fill the type, timed-minutes and group strings directly. Only
            ' the result of the last one is kept in outputhex, so the test below reflects the
            ' group read alone.
            outputhex = PollEpromStatus(SerialNumber, outputhexstring, 400, 2, 0, 0, AntiPassBackType)
            outputhex = PollEpromStatus(SerialNumber, outputhexstring, 366, 1, 0, 0, AntiPassBackTimedMinutes)
            outputhex = PollEpromStatus(SerialNumber, outputhexstring, 2315, 2, 0, 0, AntiPassBackGroup)

            If outputhex = True Then
                ' The block runs only when the timed-minutes read returned text and that text
                ' differs from the group text; otherwise Failed is logged and nothing is changed.
                If AntiPassBackTimedMinutes <> Nothing AndAlso AntiPassBackTimedMinutes <> AntiPassBackGroup Then

                    ' The type byte's code picks the stored mode: 0 gives mode 0, 32 gives 1, 128
                    ' gives 2 and 64 gives 3. Only mode 3 keeps a minutes value, taken from the
                    ' timed-minutes byte, and the others store 0 minutes. Both are assigned as
                    ' numbers into string variables and sent as NVarChar parameters.
                    Select Case AscB(AntiPassBackType)
                        Case "0"
                            AntiPassBackType = 0
                            AntiPassBackTimedMinutes = 0
                        Case "32"
                            AntiPassBackType = 1
                            AntiPassBackTimedMinutes = 0
                        Case "128"
                            AntiPassBackType = 2
                            AntiPassBackTimedMinutes = 0
                        Case "64"
                            AntiPassBackType = 3
                            AntiPassBackTimedMinutes = AscB(AntiPassBackTimedMinutes)
                    End Select

                    ' The join through ACU limits the update to the anti-passback record linked to
                    ' this panel's ACU.
                    query = "UPDATE AntiPassback " &
                    "SET AntiPassbackMode = @AntiPassbackMode, " &
                    "AntiPassbackTimedMinutes = @AntiPassbackTimedMinutes " &
                    "FROM Antipassback " &
                    "INNER JOIN ACU ON ACU.AntiPassback_ID = AntiPassback.ID " &
                    "WHERE ACU.Panel_ID = '" & Panel_ID.ToString & "' "

                    command = DAL.Common.GetNewCommand(query, DAL.Common.GetNewConnection())
                    command.Parameters.Add(DAL.Common.CreateParameterWithValue("@AntiPassbackMode", DbDataType.NVarChar, 10, AntiPassBackType))
                    command.Parameters.Add(DAL.Common.CreateParameterWithValue("@AntiPassbackTimedMinutes", DbDataType.NVarChar, 10, AntiPassBackTimedMinutes))
                    command.Connection.Open()
                    command.ExecuteNonQuery()
                    command.Connection.Close()

                    'This part will check if group is assigned if not ZERO
                    If AscB(Mid(AntiPassBackGroup, 1, 1)) <> "0" And AscB(Mid(AntiPassBackGroup, 2, 1)) <> "0" Then
                        ' The stored anti-passback groups are replaced only when both group bytes
                        ' are non-zero; when either is zero the rows already stored are left as
                        ' they are.
                        Using connection As DbConnection = DAL.Common.GetNewConnection()
                            Using command As DbCommand = DAL.Common.GetNewCommand("DELETE FROM AntiPassbackGroups " &
                                          "FROM AntiPassbackGroups " &
                                          "INNER JOIN AntiPassback ON AntiPassback.ID = AntiPassbackGroups.AntiPassback_ID  " &
                                          "INNER JOIN ACU ON ACU.AntiPassback_ID = AntiPassback.ID " &
                                          "WHERE ACU.Panel_ID = @Panel_ID ", connection)

                                command.Parameters.Add(DAL.Common.CreateParameterWithValue("@Panel_ID", DbDataType.UniqueIdentifier, 16, Panel_ID))

                                connection.Open()
                                command.ExecuteNonQuery()
                                connection.Close()
                            End Using
                        End Using

                        ' Two different group numbers insert two rows and equal numbers insert
                        ' one, so 3 and 3 give just group 3. Each row links the ACU's
                        ' anti-passback record to the site group with that Number.
                        If AscB(Mid(AntiPassBackGroup, 1, 1)) <> AscB(Mid(AntiPassBackGroup, 2, 1)) Then
                            query = "INSERT INTO AntiPassbackGroups (AntiPassback_ID, Group_ID) " &
                                    "VALUES ((SELECT AntiPassback_ID FROM ACU WITH (NOLOCK) WHERE Panel_ID = '" & Panel_ID.ToString & "'), " &
                                            "(SELECT [Group].ID FROM [Group] WITH (NOLOCK) INNER JOIN SiteGroups WITH (NOLOCK) ON SiteGroups.Group_ID = [Group].ID INNER JOIN Panel WITH (NOLOCK) ON Panel.Site_ID = SiteGroups.Site_ID WHERE Panel.ID = '" & Panel_ID.ToString & "' AND [Group].Number = '" & AscB(Mid(AntiPassBackGroup, 1, 1)) & "') ) "

                            command = DAL.Common.GetNewCommand(query, DAL.Common.GetNewConnection())
                            command.Connection.Open()
                            command.ExecuteNonQuery()
                            command.Connection.Close()

                            query = "INSERT INTO AntiPassbackGroups (AntiPassback_ID, Group_ID) " &
                                    "VALUES ((SELECT AntiPassback_ID FROM ACU WITH (NOLOCK) WHERE Panel_ID = '" & Panel_ID.ToString & "'), " &
                                            "(SELECT [Group].ID FROM [Group] WITH (NOLOCK) INNER JOIN SiteGroups WITH (NOLOCK) ON SiteGroups.Group_ID = [Group].ID INNER JOIN Panel WITH (NOLOCK) ON Panel.Site_ID = SiteGroups.Site_ID WHERE Panel.ID = '" & Panel_ID.ToString & "' AND [Group].Number = '" & AscB(Mid(AntiPassBackGroup, 2, 1)) & "') ) "

                            command = DAL.Common.GetNewCommand(query, DAL.Common.GetNewConnection())
                            command.Connection.Open()
                            command.ExecuteNonQuery()
                            command.Connection.Close()
                        Else

                            query = "INSERT INTO AntiPassbackGroups (AntiPassback_ID, Group_ID) " &
                                    "VALUES ((SELECT AntiPassback_ID FROM ACU WITH (NOLOCK) WHERE Panel_ID = '" & Panel_ID.ToString & "'), " &
                                            "(SELECT [Group].ID FROM [Group] WITH (NOLOCK) INNER JOIN SiteGroups WITH (NOLOCK) ON SiteGroups.Group_ID = [Group].ID INNER JOIN Panel WITH (NOLOCK) ON Panel.Site_ID = SiteGroups.Site_ID WHERE Panel.ID = '" & Panel_ID.ToString & "' AND [Group].Number = '" & AscB(Mid(AntiPassBackGroup, 1, 1)) & "') ) "

                            command = DAL.Common.GetNewCommand(query, DAL.Common.GetNewConnection())
                            command.Connection.Open()
                            command.ExecuteNonQuery()
                            command.Connection.Close()

                        End If

                    End If

                    WriteSystemLog(Site_ID.ToString, SystemTransactionType.Finished, "Disaster Recovery: Retrieve Anti-Pass Back")
                Else
                    WriteSystemLog(Site_ID.ToString, SystemTransactionType.Failed, "Disaster Recovery: Retrieve Anti-Pass Back")
                End If
            Else
                WriteSystemLog(Site_ID.ToString, SystemTransactionType.Failed, "Disaster Recovery: Retrieve Anti-Pass Back")
            End If

            '-------------------------------------------------------------------------------------------------------------
            ' Input Names 
            ' Integer (16 Bytes) 
            ' Polling Equivalent (16 (16 * 1) registers)
            '-------------------------------------------------------------------------------------------------------------
            If Panel_Type <> 10 AndAlso Panel_Type <> 12 Then
                WriteSystemLog(Site_ID.ToString, SystemTransactionType.Attempt, "Disaster Recovery: Retrieve Input Names")


                ' One fixed-width name per input is read, and _clock gives the Input Number in
                ' slot order, so the third slice updates input 3. Each slice is cleaned of
                ' carriage returns and null padding and trimmed, as for the panel name.
                outputhex = PollEpromStatus(SerialNumber, outputhexstring, 2680, _NoInputs * SETPANEL_READERNAMES, 0, 0, outputstring)
                If outputhex = True Then
                    If outputstring <> Nothing Then
                        For i = 1 To Len(outputstring) Step SETPANEL_READERNAMES
                            returnstr = Mid(outputstring, i, SETPANEL_READERNAMES).Replace(vbCr, "")
                            returnstr = returnstr.Replace(vbNullChar, "")


                            If returnstr <> " " Or returnstr <> "" Then
                                Using connection As DbConnection = DAL.Common.GetNewConnection()
                                    Using command As DbCommand = DAL.Common.GetNewCommand("UPDATE Input " &
                                                                            "Set Name = @Name " &
                                                                            "WHERE Panel_ID = @Panel_ID AND Number = @Number ", connection)

                                        command.Parameters.Add(DAL.Common.CreateParameterWithValue("@Panel_ID", DbDataType.UniqueIdentifier, 16, Panel_ID))

                                        command.Parameters.Add(DAL.Common.CreateParameterWithValue("@Name", DbDataType.NVarChar, DOORALARM_STATUS, returnstr.TrimEnd))

                                        command.Parameters.Add(DAL.Common.CreateParameterWithValue("@Number", DbDataType.Int, 4, _clock))

                                        connection.Open()
                                        command.ExecuteNonQuery()
                                        connection.Close()
                                    End Using
                                End Using

                            End If
                            ' The counter advances once per slice, keeping slice order and input
                            ' number in step.
                            _clock += 1
                        Next
                        WriteSystemLog(Site_ID.ToString, SystemTransactionType.Finished, "Disaster Recovery: Retrieve Input Names")
                    Else
                        WriteSystemLog(Site_ID.ToString, SystemTransactionType.Failed, "Disaster Recovery: Retrieve Input Names")
                    End If
                Else
                    WriteSystemLog(Site_ID.ToString, SystemTransactionType.Failed, "Disaster Recovery: Retrieve Input Names")
                End If
            End If

            outputstring = Nothing
            outputhexstring = Nothing
            returnstr = Nothing
            _clock = 1
            '-------------------------------------------------------------------------------------------------------------
            ' Aux Output Names 
            '-------------------------------------------------------------------------------------------------------------
            If Panel_Type <> 10 AndAlso Panel_Type <> 12 Then
                WriteSystemLog(Site_ID.ToString, SystemTransactionType.Attempt, "Disaster Recovery: Retrieve Auxiliary Output Names")
                Dim loop_cnt As Integer = 0
                ' At most eight names are read even when the type has sixteen auxiliary outputs,
                ' so outputs 9 to 16 keep the names already stored.
                If _NoAuxOutputs > 8 Then
                    loop_cnt = 8
                Else
                    loop_cnt = _NoAuxOutputs
                End If
                outputhex = PollEpromStatus(SerialNumber, outputhexstring, 2920, loop_cnt * SETPANEL_READERNAMES, 0, 0, outputstring)
                If outputhex = True Then
                    If outputstring <> Nothing Then
                        For i = 1 To Len(outputstring) Step SETPANEL_READERNAMES
                            returnstr = Mid(outputstring, i, SETPANEL_READERNAMES).Replace(vbCr, "")
                            returnstr = returnstr.Replace(vbNullChar, "")

                            If returnstr <> " " Or returnstr <> "" Then
                                Using connection As DbConnection = DAL.Common.GetNewConnection()
                                    Using command As DbCommand = DAL.Common.GetNewCommand("UPDATE AuxiliaryOutput " &
                                                                            "Set Name = @Name " &
                                                                            "WHERE Panel_ID = @Panel_ID AND Number = @Number ", connection)

                                        command.Parameters.Add(DAL.Common.CreateParameterWithValue("@Panel_ID", DbDataType.UniqueIdentifier, 16, Panel_ID))

                                        command.Parameters.Add(DAL.Common.CreateParameterWithValue("@Name", DbDataType.NVarChar, DOORALARM_STATUS, returnstr.TrimEnd))

                                        ' As for inputs, _clock supplies the output Number in slot
                                        ' order.
                                        command.Parameters.Add(DAL.Common.CreateParameterWithValue("@Number", DbDataType.Int, 4, _clock))

                                        connection.Open()
                                        command.ExecuteNonQuery()
                                        connection.Close()
                                    End Using
                                End Using

                            End If
                            _clock += 1
                        Next
                        WriteSystemLog(Site_ID.ToString, SystemTransactionType.Finished, "Disaster Recovery: Retrieve Auxiliary Output Names")
                    Else
                        WriteSystemLog(Site_ID.ToString, SystemTransactionType.Failed, "Disaster Recovery: Retrieve Auxiliary Output Names")
                    End If
                Else
                    WriteSystemLog(Site_ID.ToString, SystemTransactionType.Failed, "Disaster Recovery: Retrieve Auxiliary Output Names")
                End If
            End If

            outputstring = Nothing
            outputhexstring = Nothing
            returnstr = Nothing
            _clock = 1

            '-------------------------------------------------------------------------------------------------------------
            ' Auxiliary Output Assigned to Input 
            '-------------------------------------------------------------------------------------------------------------
            If Panel_Type <> 10 AndAlso Panel_Type <> 12 Then
                WriteSystemLog(Site_ID.ToString, SystemTransactionType.Attempt, "Disaster Recovery: Retrieve Auxiliary Output Assigned to Input ")
                ' Sixteen bytes are read, one per input. Each becomes a two-digit entry followed
                ' by a comma, and the loop below walks the list in three-character steps with
                ' _clock as the input number.
                outputhex = PollEpromStatus(SerialNumber, outputhexstring, 1152, 16, 0, 0, outputstring)
                If outputhex = True Then
                    If outputstring <> Nothing Then

                        For i = 1 To Len(outputstring) Step 1
                            returnstr = returnstr & ZPad(AscB(Mid(outputstring, i, 1)), 2) & IIf(i = Len(outputstring), "", ",")
                        Next

                        If returnstr <> " " Or returnstr <> "" Then
                            For tempcount = 1 To Len(returnstr) Step 3
                                holdstr = Mid(returnstr, tempcount, 3).Replace(",", "")
                                ' An entry of "00" clears the input's assigned output; any other
                                ' entry, such as "05", links the input to this panel's auxiliary
                                ' output with that number.
                                If holdstr <> "00" Then
                                    query = "UPDATE Input " &
                                                          "Set AssignedOutput_ID = (Select ID FROM AuxiliaryOutput WITH (NOLOCK) WHERE Panel_ID = '" & Panel_ID.ToString & "' AND Number = '" & holdstr & "' ) " &
                                                          "WHERE Panel_ID = '" & Panel_ID.ToString & "' AND Number = '" & _clock & "' "
                                Else
                                    query = "UPDATE Input " &
                                                          "Set AssignedOutput_ID = NULL " &
                                                          "WHERE Panel_ID = '" & Panel_ID.ToString & "' AND Number = '" & _clock & "' "
                                End If
                                command = DAL.Common.GetNewCommand(query, DAL.Common.GetNewConnection())
                                command.Connection.Open()
                                command.ExecuteNonQuery()
                                command.Connection.Close()
                                _clock += 1
                            Next
                        End If
                        WriteSystemLog(Site_ID.ToString, SystemTransactionType.Finished, "Disaster Recovery: Retrieve Auxiliary Output Assigned to Input ")
                    Else
                        WriteSystemLog(Site_ID.ToString, SystemTransactionType.Failed, "Disaster Recovery: Retrieve Auxiliary Output Assigned to Input ")
                    End If
                Else
                    WriteSystemLog(Site_ID.ToString, SystemTransactionType.Failed, "Disaster Recovery: Retrieve Auxiliary Output Assigned to Input ")
                End If
            End If
            outputstring = Nothing
            outputhexstring = Nothing
            returnstr = Nothing
            '-------------------------------------------------------------------------------------------------------------
            ' Reader RTE 
            ' Integer (1 Byte) 
            ' Polling Equivalent (1 (1 * 1) registers)
            '-------------------------------------------------------------------------------------------------------------

            WriteSystemLog(Site_ID.ToString, SystemTransactionType.Attempt, "Disaster Recovery: Retrieve Reader RTE ")
            ' If the read fails or returns nothing, every reader's RTE stays "0" from this default
            ' string.
            Dim _read_rte As String = New String("0"c, 8)
            outputhex = PollEpromStatus(SerialNumber, outputhexstring, 2545, 1, 0, 0, outputstring)
            If outputhex = True Then
                If outputstring <> Nothing Then
                    ' The single byte is turned into a bit string by calcdec2bin. The reader
                    ' update takes position 9 - n for reader n, so reader 1 uses position 8 and
                    ' reader 8 uses position 1.
                    _read_rte = calcdec2bin(AscB(outputstring))
                    WriteSystemLog(Site_ID.ToString, SystemTransactionType.Finished, "Disaster Recovery: Retrieve Reader RTE ")
                Else
                    WriteSystemLog(Site_ID.ToString, SystemTransactionType.Failed, "Disaster Recovery: Retrieve Reader RTE ")
                End If
            Else
                WriteSystemLog(Site_ID.ToString, SystemTransactionType.Failed, "Disaster Recovery: Retrieve Reader RTE ")
            End If

            outputstring = Nothing
            outputhexstring = Nothing
            returnstr = Nothing
            _clock = 1

            '-------------------------------------------------------------------------------------------------------------
            ' Reader Direction and AntiPassback and Door Assigned
            ' Integer (8 Bytes) 
            ' Polling Equivalent (8 (8 * 1) registers)

            '-------------------------------------------------------------------------------------------------------------
            WriteSystemLog(Site_ID.ToString, SystemTransactionType.Attempt, "Disaster Recovery: Retrieve Reader Direction, Anti-Pass Back, and Door Assignment")

            ' Eight bytes are read, one per reader. Each is written as a three-digit entry
            ' followed by a comma, which gives the four-character steps of the loop below.
            outputhex = PollEpromStatus(SerialNumber, outputhexstring, 929, 8, 0, 0, outputstring)
            If outputhex = True Then
                If outputstring <> Nothing Then
                    For i = 1 To Len(outputstring) Step 1
                        'Gets it all in a string
                        returnstr = returnstr & ZPad(AscB(Mid(outputstring, i, 1)), 3) & IIf(i = Len(outputstring), "", ",")
                    Next
                    For i = 1 To Len(returnstr) Step 4

                        Dim _ReaderDirection_And_AntiPassBack As Integer = CInt(Mid(returnstr, i, 4).Replace(",", ""))
                        Dim _AntiPassBack As Boolean = False
                        Dim _Direction As Boolean = False

                        ' Each value carries two flags and a door number. A value above 128 sets
                        ' the anti-passback flag and loses 128; what remains, if above
                        ' READERDIAG_ENTRY, sets the direction flag and loses READERDIAG_ENTRY;
                        ' the rest is the door number. For example 131 sets anti-passback and
                        ' leaves 3, which is the door as long as it does not exceed
                        ' READERDIAG_ENTRY. The tests are strict, so a value of exactly 128 is not
                        ' treated as flagged.
                        If _ReaderDirection_And_AntiPassBack - 128 > 0 Then
                            _AntiPassBack = True
                            _ReaderDirection_And_AntiPassBack = _ReaderDirection_And_AntiPassBack - 128
                        End If

                        If _ReaderDirection_And_AntiPassBack - READERDIAG_ENTRY > 0 Then
                            _Direction = True
                            _ReaderDirection_And_AntiPassBack = _ReaderDirection_And_AntiPassBack - READERDIAG_ENTRY
                        End If

                        ' RTE comes from the bit string, Direction is stored inverted, with a set
                        ' direction flag writing 0 and a clear one writing 1, and Antipassback is
                        ' written as 1 or 0 from its flag.
                        query = "UPDATE Reader " &
                                "Set RTE = '" & Mid(_read_rte, 9 - _clock, 1) & "', " &
                                "Direction = '" & If(_Direction, 0, 1) & "', " &
                                "Antipassback =  '" & If(_AntiPassBack, 1, 0) & "' " &
                                "WHERE Panel_ID = '" & Panel_ID.ToString & "' AND Number = '" & _clock & "' "
                        command = DAL.Common.GetNewCommand(query, DAL.Common.GetNewConnection)
                        command.Connection.Open()
                        command.ExecuteNonQuery()
                        command.Connection.Close()

                        'update door assignment for reader
                        query = "UPDATE DoorReaders " &
                                "Set Door_ID = (SELECT ID FROM Door WITH (NOLOCK) WHERE Panel_ID = '" & Panel_ID.ToString & "' AND Number = '" & _ReaderDirection_And_AntiPassBack & "' ) " &
                                "WHERE Reader_ID = (SELECT ID FROM Reader WITH (NOLOCK) WHERE Panel_ID = '" & Panel_ID.ToString & "' AND Number = '" & _clock & "') "
                        ' Moves this reader's DoorReaders row to the door whose Number is the
                        ' remainder above; when no door on this panel has that number, the
                        ' subquery gives NULL.
                        command = DAL.Common.GetNewCommand(query, DAL.Common.GetNewConnection)
                        command.Connection.Open()
                        command.ExecuteNonQuery()
                        command.Connection.Close()

                        ' _clock is the reader number for both updates, so the nth entry of the
                        ' reply belongs to reader n.
                        _clock += 1
                    Next
                    WriteSystemLog(Site_ID.ToString, SystemTransactionType.Finished, "Disaster Recovery: Retrieve Reader Direction, Anti-Pass Back, and Door Assignment")
                Else
                    WriteSystemLog(Site_ID.ToString, SystemTransactionType.Failed, "Disaster Recovery: Retrieve Reader Direction, Anti-Pass Back, and Door Assignment")
                End If
            Else
                WriteSystemLog(Site_ID.ToString, SystemTransactionType.Failed, "Disaster Recovery: Retrieve Reader Direction, Anti-Pass Back, and Door Assignment")
            End If

            '------------------------------------------------------------------------------

            WriteSystemLog(Site_ID.ToString, SystemTransactionType.Attempt, "Disaster Recovery: Retrieve First Person In Group Range")
            ' ----------------------------------------------------------------
            ' First Person In 
            ' ----------------------------------------------------------------
            outputhexstring = String.Empty
            outputstring = String.Empty
            ' This read passes 2 in the fifth argument where the other reads pass 0. Sixteen bytes
            ' come back: byte n holds the first group of door n's range and byte n + 8 the last.
            outputhex = PollEpromStatus(SerialNumber, outputhexstring, 1280, 16, 2, 0, outputstring)

            If outputhex = True Then
                If outputstring <> Nothing Then
                    For _DoorCount = 1 To _NoDoors

                        Dim _Door_ID As Guid = Guid.Empty

                        Using connection As DbConnection = DAL.Common.GetNewConnection()
                            ' The door's ID is looked up first; a door number with no row keeps
                            ' Guid.Empty and is skipped, so nothing is deleted or inserted for it.
                            Using command As DbCommand = DAL.Common.GetNewCommand("SELECT TOP 1 ID FROM Door WHERE Panel_ID = @Panel_ID AND Number = @Number", connection)
                                command.Parameters.Add(DAL.Common.CreateParameterWithValue("@Panel_ID", DbDataType.UniqueIdentifier, 16, Panel_ID))
                                command.Parameters.Add(DAL.Common.CreateParameterWithValue("@Number", DbDataType.Int, 4, _DoorCount))

                                connection.Open()
                                Using reader As DbDataReader = command.ExecuteReader
                                    If reader.HasRows Then
                                        reader.Read()
                                        _Door_ID = CType(reader("ID"), Guid)
                                    End If
                                End Using
                                connection.Close()
                            End Using
                        End Using

                        If Not Equals(_Door_ID, Guid.Empty) Then


                            Using connection As DbConnection = DAL.Common.GetNewConnection()
                                ' The old first-person-in groups are removed before any are added,
                                ' so a door whose range bytes are zero ends up with none.
                                Using command As DbCommand = DAL.Common.GetNewCommand("DELETE FROM FirstPersonInGroups WHERE Door_ID = @Door_ID  ", connection)
                                    command.Parameters.Add(DAL.Common.CreateParameterWithValue("@Door_ID", DbDataType.UniqueIdentifier, 16, _Door_ID))
                                    connection.Open()
                                    command.ExecuteNonQuery()
                                    connection.Close()
                                End Using
                            End Using

                            Dim _gr_start As Integer = AscB(Mid(outputstring, _DoorCount, 1))
                            Dim _gr_end As Integer = AscB(Mid(outputstring, _DoorCount + 8, 1))

                            ' Both ends must be non-zero. The insert takes every group of the
                            ' panel's site whose Number lies in the range, ends included, so a
                            ' start of 3 and an end of 5 add groups 3, 4 and 5, while a start
                            ' above the end matches nothing.
                            If _gr_start > 0 AndAlso _gr_end > 0 Then

                                Using connection As DbConnection = DAL.Common.GetNewConnection()
                                    Using command As DbCommand = DAL.Common.GetNewCommand("INSERT INTO FirstPersonInGroups (Door_ID, Group_ID) " &
                                                                                      "SELECT @Door_ID, [Group].ID " &
                                                                                      "FROM [Group] WITH (NOLOCK) " &
                                                                                      "INNER JOIN SiteGroups WITH (NOLOCK) On SiteGroups.Group_ID = [Group].ID " &
                                                                                      "INNER JOIN Panel WITH (NOLOCK) ON Panel.Site_ID = SiteGroups.Site_ID " &
                                                                                      "INNER JOIN Door WITH (NOLOCK) ON Door.Panel_ID = Panel.ID " &
                                                                                      "WHERE Door.ID = @Door_ID " &
                                                                                      "AND  [Group].Number BETWEEN @startGroup AND @endGroup", connection)

                                        command.Parameters.Add(DAL.Common.CreateParameterWithValue("@Door_ID", DbDataType.UniqueIdentifier, 16, _Door_ID))
                                        command.Parameters.Add(DAL.Common.CreateParameterWithValue("@startGroup", DbDataType.Int, 4, _gr_start))
                                        command.Parameters.Add(DAL.Common.CreateParameterWithValue("@endGroup", DbDataType.Int, 4, _gr_end))
                                        connection.Open()
                                        command.ExecuteNonQuery()
                                        connection.Close()
                                    End Using
                                End Using
                            End If

                        End If

                    Next
                    WriteSystemLog(Site_ID.ToString, SystemTransactionType.Finished, "Disaster Recovery: Retrieve First Person In Group Range")
                Else
                    WriteSystemLog(Site_ID.ToString, SystemTransactionType.Failed, "Disaster Recovery: Retrieve First Person In Group Range")
                End If
            Else
                WriteSystemLog(Site_ID.ToString, SystemTransactionType.Failed, "Disaster Recovery: Retrieve First Person In Group Range")
            End If
            outputstring = Nothing
            outputhexstring = Nothing
            returnstr = Nothing
            _clock = 1

            ' *************************************************************************************
            ' Retrieve IOCB Timer
            ' Polling Equivalent (128 (128 * 1) registers)
            ' *************************************************************************************
            If _NoDoors > 2 AndAlso Panel_Type <> 10 AndAlso Panel_Type <> 12 Then
                ' The IOCB steps run only for types with more than two doors and a type other than
                ' 10 or 12.
                WriteSystemLog(Site_ID.ToString, SystemTransactionType.Attempt, "Disaster Recovery: Retrieve IOCB Timer")
                outputhex = PollEpromStatus(SerialNumber, outputhexstring, 6912, 128, 0, 0, outputstring)
                If outputhex = True Then
                    If outputstring <> Nothing Then
                        ' One timer byte per IOCB entry: positions up to READERDIAG_ENTRY update
                        ' Type 0 rows numbered by position, and later positions update Type 1 rows
                        ' numbered from 1 again by subtracting READERDIAG_ENTRY. The value is
                        ' written as a three-digit string.
                        For Tempcounter = 1 To Len(outputstring) Step 1
                            'Gets it all in a string
                            query = "UPDATE IOCB " &
                                "Set Timer = '" & ZPad(AscB(Mid(outputstring, Tempcounter, 1)), 3) & _
                                "' WHERE Panel_ID =  '" & Panel_ID.ToString & "' " &
                                "AND Number = '" & If(Tempcounter <= READERDIAG_ENTRY, Tempcounter, Tempcounter - READERDIAG_ENTRY) & "' " &
                                "AND Type = '" & If(Tempcounter <= READERDIAG_ENTRY, 0, 1) & "' "
                            command = DAL.Common.GetNewCommand(query, DAL.Common.GetNewConnection)
                            command.Connection.Open()
                            command.ExecuteNonQuery()
                            command.Connection.Close()
                        Next
                        WriteSystemLog(Site_ID.ToString, SystemTransactionType.Finished, "Disaster Recovery: Retrieve IOCB Timer")
                    Else
                        WriteSystemLog(Site_ID.ToString, SystemTransactionType.Failed, "Disaster Recovery: Retrieve IOCB Timer")
                    End If
                Else
                    WriteSystemLog(Site_ID.ToString, SystemTransactionType.Failed, "Disaster Recovery: Retrieve IOCB Timer")
                End If
                outputstring = Nothing
                outputhexstring = Nothing
                returnstr = Nothing
                _clock = 1

                ' *************************************************************************************
                ' Retrieve IOCB Rule - Output And Secondary Input
                ' Polling Equivalent (128 (128 * 1) registers)
                ' *************************************************************************************
                WriteSystemLog(Site_ID.ToString, SystemTransactionType.Attempt, "Disaster Recovery: Retrieve IOCB Rule - Output And Secondary Input")

                ' The rule-output result is kept in its own flag because outputhex is reused by
                ' the next read, and the rule update below needs both reads to have succeeded.
                Dim IOCBResultOutput As Boolean = False
                'Read IOCBResult in EEPROM!
                IOCBResultOutput = PollEpromStatus(SerialNumber, outputhexstring, 9296, 128, 0, 0, outputstring)
                Dim iocb_1(DOOR_TIMEDUNLOCK - 1) As String
                Dim iocb_2(DOOR_TIMEDUNLOCK - 1) As String

                If IOCBResultOutput = True Then
                    ' The first READERDIAG_ENTRY bytes fill iocb_1 with output numbers and the
                    ' rest fill iocb_2 with secondary input numbers, indexed from i -
                    ' DOOR_TIMEDUNLOCK. Both arrays must be filled before the next read, because
                    ' the operator decoding there consults iocb_2.
                    For i = 1 To Len(outputstring) Step 1
                        If i <= READERDIAG_ENTRY Then
                            iocb_1(i - 1) = AscB(Mid(outputstring, i, 1))
                        Else
                            iocb_2(i - DOOR_TIMEDUNLOCK) = AscB(Mid(outputstring, i, 1))
                        End If
                    Next
                    WriteSystemLog(Site_ID.ToString, SystemTransactionType.Finished, "Disaster Recovery: Retrieve IOCB Rule - Output And Secondary Input")
                Else
                    WriteSystemLog(Site_ID.ToString, SystemTransactionType.Failed, "Disaster Recovery: Retrieve IOCB Rule - Output And Secondary Input")
                End If

                outputstring = Nothing
                outputhexstring = Nothing
                returnstr = Nothing
                _clock = 1

                ' *************************************************************************************
                ' Retrieve IOCB Rule - Mode And Operater
                ' Polling Equivalent (128 (128 * 1) registers)
                ' *************************************************************************************

                WriteSystemLog(Site_ID.ToString, SystemTransactionType.Attempt, "Disaster Recovery: Retrieve IOCB Rule - Mode And Operater")

                ' This read has to come after the previous one: its second half is decoded against
                ' iocb_2.
                outputhex = PollEpromStatus(SerialNumber, outputhexstring, 8448, 128, 0, 0, outputstring)
                Dim iocb_3(DOOR_TIMEDUNLOCK - 1) As String
                Dim iocb_4(DOOR_TIMEDUNLOCK - 1) As String

                If outputhex = True Then
                    If outputstring <> Nothing Then
                        For i = 1 To Len(outputstring) Step 1

                            If i <= READERDIAG_ENTRY Then

                                ' Mode bytes 129, 130 and 131 become modes 8, 9 and 10, and 8
                                ' becomes 11; every other byte is kept as its own three-digit
                                ' string, such as "003" for 3.
                                Select Case ZPad(AscB(Mid(outputstring, i, 1)), 3)
                                    Case "129"
                                        iocb_3(i - 1) = "8"
                                    Case "130"
                                        iocb_3(i - 1) = "9"
                                    Case "131"
                                        iocb_3(i - 1) = "10"
                                    Case "008"
                                        iocb_3(i - 1) = "11"
                                    Case Else
                                        iocb_3(i - 1) = ZPad(AscB(Mid(outputstring, i, 1)), 3)
                                End Select
                            Else
                                ' Operator bytes are stored plus one, so 2 becomes 3, and a zero
                                ' byte becomes 1 when the rule has a secondary input in iocb_2 and
                                ' 0 when it has none.
                                Select Case AscB(Mid(outputstring, i, 1))
                                    Case 0
                                        If iocb_2(i - DOOR_TIMEDUNLOCK) <> "0" Then
                                            iocb_4(i - DOOR_TIMEDUNLOCK) = AscB(Mid(outputstring, i, 1)) + 1
                                        Else
                                            iocb_4(i - DOOR_TIMEDUNLOCK) = 0
                                        End If

                                    Case Else
                                        iocb_4(i - DOOR_TIMEDUNLOCK) = AscB(Mid(outputstring, i, 1)) + 1
                                End Select
                            End If
                        Next

                        WriteSystemLog(Site_ID.ToString, SystemTransactionType.Finished, "Disaster Recovery: Retrieve IOCB Rule - Mode And Operater")
                    Else
                        WriteSystemLog(Site_ID.ToString, SystemTransactionType.Failed, "Disaster Recovery: Retrieve IOCB Rule - Mode And Operater")
                    End If
                Else
                    WriteSystemLog(Site_ID.ToString, SystemTransactionType.Failed, "Disaster Recovery: Retrieve IOCB Rule - Mode And Operater")
                End If

                outputstring = Nothing
                outputhexstring = Nothing
                returnstr = Nothing
                _clock = 1

                ' Rules are written only when both rule reads succeeded. Rule n combines the nth
                ' output, mode, operator and secondary input, and is found by its primary input,
                ' the Type 1 IOCB numbered n on this panel.
                If IOCBResultOutput = True And outputhex = True Then

                    For Tempcounter = 1 To READERDIAG_ENTRY Step 1
                        query = "UPDATE IOCBRule " &
                                "Set InputOperator = '" & iocb_4(Tempcounter - 1) & "', " &
                                "Mode = '" & iocb_3(Tempcounter - 1) & "', " &
                                "Output_ID = (SELECT ID FROM IOCB WITH (NOLOCK) WHERE Type = 0 AND Number = '" & iocb_1(Tempcounter - 1) & "' AND Panel_ID = '" & Panel_ID.ToString & "' ), "
                        ' A secondary input number of 0 stores NULL; any other number is resolved
                        ' to this panel's Type 1 IOCB with that number.
                        If iocb_2(Tempcounter - 1) <> 0 Then
                            query = query & _
                                                      "SecondaryInput_ID = (SELECT ID FROM IOCB WITH (NOLOCK) WHERE Type = 1 AND Number = '" & iocb_2(Tempcounter - 1) & "' AND Panel_ID = '" & Panel_ID.ToString & "' ) "
                        Else
                            query = query & "SecondaryInput_ID = NULL "
                        End If
                        query = query &
                                "WHERE PrimaryInput_ID = (SELECT ID FROM IOCB WITH (NOLOCK) WHERE Type = 1 AND Number = '" & Tempcounter & "' AND Panel_ID = '" & Panel_ID.ToString & "' ) " &
                                " AND Panel_ID = '" & Panel_ID.ToString & "' "

                        command = DAL.Common.GetNewCommand(query, DAL.Common.GetNewConnection)
                        command.Connection.Open()
                        command.ExecuteNonQuery()
                        command.Connection.Close()


                    Next
                End If

                outputstring = Nothing
                outputhexstring = Nothing
                returnstr = Nothing
                _clock = 1
            End If

            ' Saves Global Inputs... etc.

            If _NoDoors > 1 AndAlso Panel_Type <> 10 AndAlso Panel_Type <> 12 Then

                ' One byte holding the two global door flags is read; this step writes no log
                ' entries of its own.
                outputhex = PollEpromStatus(SerialNumber, outputhexstring, 2496, 1, 0, 0, outputstring)

                If outputhex = True Then
                    If outputstring <> Nothing Then

                        Dim _GlobalIODoorHeldOpen As Boolean = False
                        Dim _GlobalIODoorAlarmTripped As Boolean = False

                        ' Value 1 sets held open, 2 sets alarm tripped and 3 sets both; any other
                        ' value, 0 included, writes both flags as 0.
                        Select Case AscB(outputstring)

                            Case 1
                                _GlobalIODoorHeldOpen = True

                            Case 2
                                _GlobalIODoorAlarmTripped = True

                            Case 3
                                _GlobalIODoorHeldOpen = True
                                _GlobalIODoorAlarmTripped = True

                        End Select

                        query = "UPDATE ACU " &
                            "Set GlobalIODoorHeldOpen = '" & If(_GlobalIODoorHeldOpen, 1, 0) & "', " &
                            "GlobalIODoorAlarmTripped = '" & If(_GlobalIODoorAlarmTripped, 1, 0) & "' " &
                            "WHERE Panel_ID = '" & Panel_ID.ToString & "' "
                        command = DAL.Common.GetNewCommand(query, DAL.Common.GetNewConnection)
                        command.Connection.Open()
                        command.ExecuteNonQuery()
                        command.Connection.Close()

                    End If
                End If

                outputstring = Nothing
                outputhexstring = Nothing
                returnstr = Nothing
                _clock = 1

                WriteSystemLog(Site_ID.ToString, SystemTransactionType.Attempt, "Disaster Recovery: Retrieve Global I/O")
                'Collects the data
                outputhex = PollEpromStatus(SerialNumber, outputhexstring, 11008, 80, 0, 0, outputstring)

                ' When the read succeeds, all of this panel's IO rules are deleted before the
                ' reply is parsed, so the rows rebuilt below replace the whole set even when the
                ' reply yields none.
                If outputhex = True Then

                    Using connection As DbConnection = DAL.Common.GetNewConnection()
                        Using command As DbCommand = DAL.Common.GetNewCommand("DELETE FROM IORule " &
                                                                          "WHERE Panel_ID = @Panel_ID ", connection)

                            command.Parameters.Add(DAL.Common.CreateParameterWithValue("@Panel_ID", DbDataType.UniqueIdentifier, 16, Panel_ID))

                            connection.Open()
                            command.ExecuteNonQuery()
                            connection.Close()
                        End Using
                    End Using

                    Dim _inputiocb As String
                    Dim _outputiocb As String

                    ' The reply is a series of five-byte records: input source, output target,
                    ' then three bytes naming the panel that owns the output. Parsing stops at the
                    ' first record whose first or second byte is zero, so 80 bytes hold at most
                    ' sixteen rules.
                    For _loop = 1 To Len(outputstring) Step 5

                        If AscB(Mid(outputstring, _loop, 1)) = "0" Or AscB(Mid(outputstring, _loop + 1, 1)) = "0" Then
                            Exit For
                        End If

                        ' The input byte picks its source by range: above 24 it is the IOCB input
                        ' numbered byte - 24, above 8 the input numbered byte - 8, and otherwise
                        ' the door with that number. For example 27 gives IOCB input 3, 12 gives
                        ' input 4 and 5 gives door 5.
                        If AscB(Mid(outputstring, _loop, 1)) - 24 > 0 Then

                            _inputiocb = "(SELECT ID FROM IOCB WITH (NOLOCK) WHERE Panel_ID = '" & Panel_ID.ToString() & "' AND Number = '" & AscB(Mid(outputstring, _loop, 1)) - 24 & "' AND Type = '1') "

                        ElseIf AscB(Mid(outputstring, _loop, 1)) - 8 > 0 Then

                            _inputiocb = "(SELECT ID FROM Input WITH (NOLOCK) WHERE Panel_ID = '" & Panel_ID.ToString & "' AND Number = '" & AscB(Mid(outputstring, _loop, 1)) - 8 & "') "
                        Else

                            _inputiocb = "(SELECT ID FROM Door WITH (NOLOCK) WHERE Panel_ID = '" & Panel_ID.ToString & "' AND Number = '" & AscB(Mid(outputstring, _loop, 1)) & "') "

                        End If

                        ' The owning panel's serial suffix is the third byte taken as a character,
                        ' followed by the fourth and fifth bytes as two hex digits each; "A" with
                        ' codes 18 and 15 gives "A120F".
                        Dim _SerialID As String = Mid(outputstring, _loop + 2, 1) & ZPad(Hex(AscB(Mid(outputstring, _loop + 3, 1))), 2) & ZPad(Hex(AscB(Mid(outputstring, _loop + 4, 1))), 2)

                        Using connection As DbConnection = DAL.Common.GetNewConnection()
                            Using panelCommand As DbCommand = DAL.Common.GetNewCommand("SELECT ID " &
                                                       "FROM Panel WITH (NOLOCK) " &
                                                       "WHERE SerialNumber LIKE @SerialNumber " &
                                                       "AND (Type = 0 OR type = 1) AND Deleted = 0 ", connection)

                                ' The suffix is matched with a leading wildcard among non-deleted
                                ' panels of type 0 or 1. The first matching row is used, and a
                                ' record whose suffix matches no panel inserts nothing.
                                panelCommand.Parameters.Add(DAL.Common.CreateParameterWithValue("@SerialNumber", DbDataType.NVarChar, 50, "%" & _SerialID))

                                connection.Open()
                                Using reader As DbDataReader = panelCommand.ExecuteReader

                                    If reader.HasRows Then
                                        Dim _Panel_ID As String = Nothing
                                        reader.Read()
                                        _Panel_ID = reader("ID").ToString

                                        ' The output byte picks its target on the owning panel:
                                        ' above 8 it is the output IOCB numbered byte - 8,
                                        ' otherwise the auxiliary output numbered byte + 8. So 10
                                        ' gives IOCB output 2 and 3 gives auxiliary output 11.
                                        If AscB(Mid(outputstring, _loop + 1, 1)) - 8 > 0 Then

                                            _outputiocb = "(SELECT ID FROM IOCB WITH (NOLOCK) WHERE Panel_ID = '" & _Panel_ID & "' AND Number = '" & AscB(Mid(outputstring, _loop + 1, 1)) - 8 & "' AND Type = '0') "
                                        Else

                                            _outputiocb = "(SELECT ID FROM AuxiliaryOutput WITH (NOLOCK) WHERE Panel_ID = '" & _Panel_ID & "' AND Number = '" & AscB(Mid(outputstring, _loop + 1, 1)) + 8 & "' )  "

                                        End If

                                        ' Each rule gets a new GUID, this panel as Panel_ID, the
                                        ' matched panel as OutputPanel_ID, security level 0, the
                                        ' current UTC time formatted to the second and a fixed
                                        ' GUID as LastUpdateBy. The insert runs on its own
                                        ' connection while the panel reader is still open.
                                        query = String.Format("INSERT INTO IORule " &
                                                              "(ID, Panel_ID, Input_ID, OutputPanel_ID, Output_ID, SecurityLevel ,LastUpdate, LastUpdateBy ) " &
                                                              "VALUES " &
                                                              "('{0}', '{1}', {2}, '{3}', {4}, '{5}', '{6}', '{7}' ) ",
                                                              Guid.NewGuid.ToString,
                                                              Panel_ID,
                                                              _inputiocb,
                                                              _Panel_ID,
                                                              _outputiocb,
                                                              0,
                                                              Format(Date.UtcNow(), "yyyy-MM-dd HH:mm:ss"),
                                                              "afcba8ca-6327-4e6b-b7a5-dc04c7df884b")
                                        command = DAL.Common.GetNewCommand(query, DAL.Common.GetNewConnection)
                                        command.Connection.Open()
                                        command.ExecuteNonQuery()
                                        command.Connection.Close()

                                    End If

                                End Using

                                connection.Close()
                            End Using
                        End Using

                        _clock += 1

                        _inputiocb = Nothing
                        _outputiocb = Nothing
                        _SerialID = Nothing

                    Next

                    WriteSystemLog(Site_ID.ToString, SystemTransactionType.Finished, "Disaster Recovery: Retrieve Global I/O")
                Else
                    WriteSystemLog(Site_ID.ToString, SystemTransactionType.Failed, "Disaster Recovery: Retrieve Global I/O")
                End If

                outputstring = Nothing
                outputhexstring = Nothing
                returnstr = Nothing
                _clock = 1
            End If

            If Panel_Type <> 10 AndAlso Panel_Type <> 12 Then
                WriteSystemLog(Site_ID.ToString, SystemTransactionType.Attempt, "Disaster Recovery: Retrieve Access Control Unit Default Outputs")
                ' Four bytes are read: the power failure, keypad duress and invalid credential
                ' output numbers, then the power failure delay.
                outputhex = PollEpromStatus(SerialNumber, outputhexstring, 1168, 4, 0, 0, outputstring)
                If outputhex = True Then
                    If outputstring <> Nothing Then

                        query = "UPDATE ACU " &
                            "Set "
                        ' For each of the three output bytes, 0 stores NULL and any other value
                        ' links this panel's auxiliary output with that Number; the fourth byte is
                        ' written as PowerFailureDelay, all in one UPDATE of the ACU row.
                        If AscB(Mid(outputstring, 1, 1)) = 0 Then
                            query = query & _
                                                    "PowerFailureOutput_ID =NULL, "
                        Else
                            query = query & _
                                                    "PowerFailureOutput_ID = (SELECT ID FROM AuxiliaryOutput WITH (NOLOCK) WHERE Panel_ID = '" & Panel_ID.ToString & "' AND Number = '" & AscB(Mid(outputstring, 1, 1)) & "' ), "
                        End If

                        If AscB(Mid(outputstring, 2, 1)) = 0 Then
                            query = query & _
                                                    "KeypadDuressOutput_ID = NULL, "
                        Else
                            query = query & _
                                                   "KeypadDuressOutput_ID = (SELECT ID FROM AuxiliaryOutput WITH (NOLOCK) WHERE Panel_ID = '" & Panel_ID.ToString & "' AND Number = '" & AscB(Mid(outputstring, 2, 1)) & "' ), "
                        End If

                        If AscB(Mid(outputstring, 3, 1)) = 0 Then
                            query = query & _
                                                    "InvalidCredentialOutput_ID = NULL, "
                        Else
                            query = query & _
                                                    "InvalidCredentialOutput_ID = (SELECT ID FROM AuxiliaryOutput WITH (NOLOCK) WHERE Panel_ID = '" & Panel_ID.ToString & "' AND Number = '" & AscB(Mid(outputstring, 3, 1)) & "' ), "
                        End If
                        query = query & _
                                                "PowerFailureDelay = '" & AscB(Mid(outputstring, 4, 1)) & "' " & _
                                                "WHERE Panel_ID =  '" & Panel_ID.ToString & "' "

                        command = DAL.Common.GetNewCommand(query, DAL.Common.GetNewConnection)
                        command.Connection.Open()
                        command.ExecuteNonQuery()
                        command.Connection.Close()

                        WriteSystemLog(Site_ID.ToString, SystemTransactionType.Finished, "Disaster Recovery: Retrieve Access Control Unit Default Outputs")
                    Else
                        WriteSystemLog(Site_ID.ToString, SystemTransactionType.Failed, "Disaster Recovery: Retrieve Access Control Unit Default Outputs")
                    End If
                Else
                    WriteSystemLog(Site_ID.ToString, SystemTransactionType.Failed, "Disaster Recovery: Retrieve Access Control Unit Default Outputs")
                End If
            End If

            outputstring = Nothing
            outputhexstring = Nothing
            returnstr = Nothing
            _clock = 1

            ' *************************************************************************************
            ' Retrieve DIP Switch Settings
            ' Polling Equivalent (2 (2 * 1) registers)
            ' *************************************************************************************
            If _NoDoors > 1 AndAlso Panel_Type <> 10 AndAlso Panel_Type <> 12 Then

                WriteSystemLog(Site_ID.ToString, SystemTransactionType.Attempt, "Disaster Recovery: Retrieve DIP Switch Settings")

                'Poll for 2 status
                outputhex = PollEpromStatus(SerialNumber, outputhexstring, 246, 2, 0, 0, outputstring)

                If outputhex = True Then

                    If outputstring <> Nothing Then

                        'First Byte (2)

                        Dim _DIP_A_1 As String = calcdec2bin(AscB(Mid(outputstring, 1, 1)))

                        'Second Byte (5)
                        Dim _DIP_B As String = calcdec2bin(AscB(Mid(outputstring, 2, 1)))

                        Dim _Supervision_Mode As String = Nothing

                        ' Bits 7 and 8 of the first switch byte are inverted into the
                        ' two-character SupervisionMode, so bits "1" and "0" give "01"; bits 1 to
                        ' 6 are written unchanged to the six Panel columns in the update.
                        If Mid(_DIP_A_1, 7, 1) = "1" Then
                            _Supervision_Mode = "0"
                        Else
                            _Supervision_Mode = "1"
                        End If

                        If Mid(_DIP_A_1, 8, 1) = "1" Then
                            _Supervision_Mode &= "0"
                        Else
                            _Supervision_Mode &= "1"
                        End If

                        Dim _jumpers As String = New String(" "c, 6)

                        ' Positions 3 to 8 of the second switch byte become the six ReaderJumpers
                        ' characters, each inverted, so "00101100" gives "010011"; positions 1 and
                        ' 2 are not used.
                        For _jumper_cntr As Integer = 3 To 8 Step 1

                            If Mid(_DIP_B, _jumper_cntr, 1) = "0" Then
                                Mid(_jumpers, _jumper_cntr - 2, 1) = "1"
                            Else
                                Mid(_jumpers, _jumper_cntr - 2, 1) = "0"
                            End If
                        Next

                        query = "UPDATE Panel " &
                                "SET IOCBComms = '" & Mid(_DIP_A_1, 1, 1) & "', " &
                                "CardCountdown = '" & Mid(_DIP_A_1, 2, 1) & "', " &
                                "LockdownLED = '" & Mid(_DIP_A_1, 3, 1) & "', " &
                                "ReaderLED = '" & Mid(_DIP_A_1, 4, 1) & "', " &
                                "ExtendedEntryRelay = '" & Mid(_DIP_A_1, 5, 1) & "', " &
                                "CardLockoutSkip = '" & Mid(_DIP_A_1, 6, 1) & "', " &
                                "SupervisionMode = '" & _Supervision_Mode & "', " &
                                "ReaderJumpers = '" & _jumpers & "' " &
                                "WHERE ID =  '" & Panel_ID.ToString & "' "

                        command = DAL.Common.GetNewCommand(query, DAL.Common.GetNewConnection)
                        command.Connection.Open()
                        command.ExecuteNonQuery()
                        command.Connection.Close()

                        WriteSystemLog(Site_ID.ToString, SystemTransactionType.Finished, "Disaster Recovery: Retrieve DIP Switch Settings")

                    Else
                        WriteSystemLog(Site_ID.ToString, SystemTransactionType.Failed, "Disaster Recovery: Retrieve DIP Switch Settings")
                    End If
                Else
                    WriteSystemLog(Site_ID.ToString, SystemTransactionType.Failed, "Disaster Recovery: Retrieve DIP Switch Settings")
                End If
            End If


            'These Procedures should be run for all ACU template
            DRP3(Panel_ID, SerialNumber, _NoReader, Site_ID)
            ' DRP3 and DRFPI run for every type on the door branch, after all the door, reader and
            ' IOCB steps above.
            DRFPI(Panel_ID, Site_ID, SerialNumber)


            'These procedures are requires if you assign schedule time zone
            Dim DefaultTimeZone As Guid = New Guid("846E966E-0000-0000-0000-0000846E966E")

            ' The site's default time zone replaces the fixed GUID when the Site row is found, and
            ' is handed to every schedule assignment helper below.
            Using connection As DbConnection = DAL.Common.GetNewConnection()
                Using command As DbCommand = DAL.Common.GetNewCommand("SELECT DefaultTimeZone_ID FROM Site WITH (NOLOCK) WHERE ID = @Site_ID ", connection)

                    command.Parameters.Add(DAL.Common.CreateParameterWithValue("@Site_ID", DbDataType.UniqueIdentifier, 16, Site_ID))

                    connection.Open()
                    Using reader As DbDataReader = command.ExecuteReader
                        If reader.HasRows Then
                            reader.Read()
                            DefaultTimeZone = reader("DefaultTimeZone_ID")
                        End If
                    End Using

                End Using
            End Using

            ' Input and auxiliary output schedules are skipped for types 10 and 12 and IOCB
            ' schedules also need more than two doors, while door and reader schedules and door
            ' group access run for every door-branch type.
            If Panel_Type <> 10 AndAlso Panel_Type <> 12 Then
                DRScheduleAssignmentInputs(Panel_ID, Site_ID, SerialNumber, _NoInputs, DefaultTimeZone)
                DRScheduleAssignmentAuxOutputs(Panel_ID, Site_ID, SerialNumber, _NoAuxOutputs, DefaultTimeZone)
            End If

            DRScheduleAssignmentDoors(Panel_ID, Site_ID, SerialNumber, _NoDoors, DefaultTimeZone)
            DRScheduleAssignmentReaders(Panel_ID, Site_ID, SerialNumber, _NoReader, DefaultTimeZone)

            If _NoDoors > 2 AndAlso Panel_Type <> 10 AndAlso Panel_Type <> 12 Then
                DRScheduleAssignmentIOCBs(Panel_ID, Site_ID, SerialNumber, DefaultTimeZone)
            End If

            ' Door group access is sized by the reader count, not the door count.
            DRDoorGroupAccess(Panel_ID, Site_ID, SerialNumber, _NoReader, DefaultTimeZone)
        Else
            ' Function for reading the ECU Floor hold timers
            WriteSystemLog(Site_ID.ToString, SystemTransactionType.Attempt, "Disaster Recovery: Retrieve Floor Button Hold Timers")

            ' Floor branch: two bytes are read and written straight into the ECU row. The format
            ' placeholders are swapped, so the first byte goes to TelephoneSelectionTime and the
            ' second to FloorSelectionTime.
            If PollEpromStatus(SerialNumber, outputhexstring, 785, 2, 0, 0, outputstring) Then
                Dim command As DbCommand = DAL.Common.GetNewCommand(String.Format("UPDATE ECU SET FloorSelectionTime = {2}, TelephoneSelectionTime = {1} " &
                                                    "WHERE Panel_ID = '{0}' ",
                                                    Panel_ID,
                                                    AscB(Mid(outputstring, 1, 1)),
                                                    AscB(Mid(outputstring, 2, 1))), DAL.Common.GetNewConnection())

                command.Connection.Open()
                command.ExecuteNonQuery()
                command.Connection.Close()

                WriteSystemLog(Site_ID.ToString, SystemTransactionType.Finished, "Disaster Recovery: Retrieve Floor Button Hold Timers")
            Else
                WriteSystemLog(Site_ID.ToString, SystemTransactionType.Failed, "Disaster Recovery: Retrieve Floor Button Hold Timers")
            End If

            ' Same site default time zone lookup as in the door branch, kept at the fixed GUID
            ' when no Site row is found.
            Dim DefaultTimeZone As Guid = New Guid("846E966E-0000-0000-0000-0000846E966E")

            Using connection As DbConnection = DAL.Common.GetNewConnection()
                Using command As DbCommand = DAL.Common.GetNewCommand("SELECT DefaultTimeZone_ID FROM Site WITH (NOLOCK) WHERE ID = @Site_ID ", connection)
                    command.Parameters.Add(DAL.Common.CreateParameterWithValue("@Site_ID", DbDataType.UniqueIdentifier, 16, Site_ID))
                    connection.Open()
                    Using reader As DbDataReader = command.ExecuteReader
                        If reader.HasRows Then
                            reader.Read()
                            DefaultTimeZone = reader("DefaultTimeZone_ID")
                        End If
                    End Using
                End Using
            End Using

            'These Procedures should be run for all ECU Template
            DRScheduleAssignmentFloors(Panel_ID, Site_ID, SerialNumber, _NoFloors, DefaultTimeZone)
            ' Floor schedules and elevator group access are sized by _NoFloors, which Panel_Type
            ' set to SETPANEL_TZ or 16, and reader schedules by _NoReader.
            DRScheduleAssignmentReaders(Panel_ID, Site_ID, SerialNumber, _NoReader, DefaultTimeZone)

            DRElevatorGroupAccess(Panel_ID, Site_ID, SerialNumber, _NoFloors, DefaultTimeZone)

            WriteSystemLog(Site_ID.ToString, SystemTransactionType.Attempt, "Disaster Recovery: Retrieve DIP Switch Settings")


            'Poll for 2 status
            outputhex = PollEpromStatus(SerialNumber, outputhexstring, 246, 2, 0, 0, outputstring)

            ' The switch bytes are decoded and written exactly as in the door branch, but here
            ' with no door count or type guard.
            If outputhex = True Then

                If outputstring <> Nothing Then

                    'First Byte (2)
                    Dim _DIP_A_1 As String = calcdec2bin(AscB(Mid(outputstring, 1, 1)))

                    'Second Byte (5)
                    Dim _DIP_B As String = calcdec2bin(AscB(Mid(outputstring, 2, 1)))

                    Dim _Supervision_Mode As String = Nothing

                    If Mid(_DIP_A_1, 7, 1) = "1" Then
                        _Supervision_Mode = "0"
                    Else
                        _Supervision_Mode = "1"
                    End If

                    If Mid(_DIP_A_1, 8, 1) = "1" Then
                        _Supervision_Mode &= "0"
                    Else
                        _Supervision_Mode &= "1"
                    End If

                    Dim _jumpers As String = New String(" "c, 6)

                    For _jumper_cntr As Integer = 3 To 8 Step 1

                        If Mid(_DIP_B, _jumper_cntr, 1) = "0" Then
                            Mid(_jumpers, _jumper_cntr - 2, 1) = "1"
                        Else
                            Mid(_jumpers, _jumper_cntr - 2, 1) = "0"
                        End If
                    Next

                    query = "UPDATE Panel " &
                            "SET IOCBComms = '" & Mid(_DIP_A_1, 1, 1) & "', " &
                            "CardCountdown = '" & Mid(_DIP_A_1, 2, 1) & "', " &
                            "LockdownLED = '" & Mid(_DIP_A_1, 3, 1) & "', " &
                            "ReaderLED = '" & Mid(_DIP_A_1, 4, 1) & "', " &
                            "ExtendedEntryRelay = '" & Mid(_DIP_A_1, 5, 1) & "', " &
                            "CardLockoutSkip = '" & Mid(_DIP_A_1, 6, 1) & "', " &
                            "SupervisionMode = '" & _Supervision_Mode & "', " &
                            "ReaderJumpers = '" & _jumpers & "' " &
                            "WHERE ID =  '" & Panel_ID.ToString & "' "

                    command = DAL.Common.GetNewCommand(query, DAL.Common.GetNewConnection)
                    command.Connection.Open()
                    command.ExecuteNonQuery()
                    command.Connection.Close()

                    WriteSystemLog(Site_ID.ToString, SystemTransactionType.Finished, "Disaster Recovery: Retrieve DIP Switch Settings")

                Else
                    WriteSystemLog(Site_ID.ToString, SystemTransactionType.Failed, "Disaster Recovery: Retrieve DIP Switch Settings")
                End If
            Else
                WriteSystemLog(Site_ID.ToString, SystemTransactionType.Failed, "Disaster Recovery: Retrieve DIP Switch Settings")
            End If
        End If
        ' Finished is logged for both branches once every step has run, whether or not individual
        ' steps logged failures.
        WriteSystemLog(Site_ID.ToString, SystemTransactionType.Finished, "Disaster Recovery Process Finished")
    End Sub

End Class
