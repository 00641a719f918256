' Converts a panel's door, reader, Present3, anti-passback and door-output rows into fixed-layout
' character records and queues each one through CreatePackage. Most record bytes are the character
' codes built here. Only ACUType values 0 to 3 and SETPANEL_ACUNAME produce packages; 4 and 5, and
' any value not listed, do nothing. The work runs top to bottom in one pass. Each section
' reassigns the command and adapter members, fills a fresh DataTable, writes into position-indexed
' strings keyed by door or reader Number, and queues its packages before the next section starts.
' Most buffers hold eight slots, so only Numbers 1 to 8 have a place in them.
Imports System
Imports System.Data
Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports System.Math
Imports System.Net.Sockets
Imports System.ServiceProcess
Imports System.Configuration
Imports System.Runtime.InteropServices


Partial Friend Class ValvivioBrivoNo
    Inherits System.ServiceProcess.ServiceBase

#Region " Aurora Command Execution "

    '---------------------------------------------------------------------------
    Sub SetUploadReaders(ByVal Site_ID As System.Guid, ByVal Panel_ID As System.Guid, ByVal ACUType As Integer)
        ' Any runtime error jumps to ErrHandler, which raises it again to the caller. Packages
        ' created before the failing step stay created, and the rest are skipped.
        On Error GoTo ErrHandler
        Dim MsgBase As String
        Dim sqlQ As String
        Dim rsTemp As System.Data.DataTable
        Dim StrRecord As String
        Dim X1 As Integer
        Dim RCntr As Integer
        Dim R2 As Integer
        Dim StrForcedCloseReader As String
        Dim DoInputPinWiegand As Boolean
        Dim t1, t2, t3, t4 As Integer

        ' Case 4 To 5 is tested first and is empty, so those types upload nothing even if
        ' SETPANEL_ACUNAME equals one of them.
        Select Case ACUType
            Case 4 To 5
            Case 0 To 3, SETPANEL_ACUNAME
                'Upload Config DoorTimers
                Dim StrDoorNames As String = Nothing : Dim StrRelayTimes As String = Nothing
                ' Holds one character per door slot, indexed by door Number and starting at code
                ' 0. Mid assignments overwrite single slots in place, so the length stays 8, and a
                ' Number of 0 or below makes Mid raise.
                Dim StrsecsWE As String = New String(ChrW(0), 8)
                Dim StrorsecsWE As String = New String(ChrW(0), 8)
                Dim StrDOM As String = Nothing : Dim StrDAT As String = Nothing
                Dim StrADT As String = Nothing


                ' Doors arrive ordered by Number. The appended strings (names, relay times, modes,
                ' accessibility times) therefore hold one entry per door in row order rather than
                ' by slot.
                command = DAL.Common.GetNewCommand("SELECT * FROM Door WHERE Panel_ID = @Panel_ID ORDER BY Number", DAL.Common.GetNewConnection())
                command.Parameters.Add(DAL.Common.CreateParameterWithValue("@Panel_ID", DbDataType.UniqueIdentifier, 16, Panel_ID))
                adapter.SelectCommand = command
                Dim rsGetDoors As New DataTable
                adapter.Fill(rsGetDoors)

                RCntr = 0
                For Each rowGetDoors As DataRow In rsGetDoors.Rows


                    ' Each door name ends with a carriage return before it is passed to Padblank
                    ' with the SETPANEL_READERNAMES size.
                    StrDoorNames &= Padblank(SETPANEL_READERNAMES, CStr(rowGetDoors!Name & Chr(13)))

                    If Not IsDBNull(rowGetDoors!RelayUnlockTime) Then
                        ' Format turns the value into text such as "007", and ChrW converts that
                        ' text back to a number, so the appended character has code 7. A null
                        ' relay time gives code 5.
                        StrRelayTimes &= ChrW(Format(rowGetDoors!RelayUnlockTime, "000"))
                    Else
                        StrRelayTimes &= ChrW("005")
                    End If


                    If Not IsDBNull(rowGetDoors!DoorHeldOpenTime) Then
                        ' The held-open time is split by hex digits. For example, Hex(300) is 12C,
                        ' and the last two and first two digits of the four-character form go
                        ' through HexToDecimal into StrsecsWE and StrorsecsWE at the door's slot.
                        ' A null time gives 25 and 0.
                        Dim strDoorHeldOpenTime As String = ZPad(Hex(rowGetDoors!DoorHeldOpenTime), 4)
                        Mid(StrsecsWE, rowGetDoors!Number) = ChrW(Convert.ToInt32(HexToDecimal(ZPad(Mid(strDoorHeldOpenTime, 3, 2), 3))))

                        Mid(StrorsecsWE, rowGetDoors!Number) = ChrW(Convert.ToInt32(HexToDecimal(ZPad(Mid(strDoorHeldOpenTime, 1, 2), 3))))
                    Else
                        Mid(StrsecsWE, rowGetDoors!Number) = ChrW("025")
                        Mid(StrorsecsWE, rowGetDoors!Number) = ChrW("000")
                    End If

                    If Not IsDBNull(rowGetDoors!OperationMode) Then
                        ' Mode codes map 0→0, 1→1, 2→128, 3→2, 4→3, 5→4, and null gives 0. Any
                        ' other value appends nothing, so the next door's code moves up one place
                        ' in StrDOM.
                        If rowGetDoors!OperationMode = 0 Then : StrDOM &= ChrW("000")
                        ElseIf rowGetDoors!OperationMode = 1 Then : StrDOM &= ChrW("001")
                        ElseIf rowGetDoors!OperationMode = 2 Then : StrDOM &= ChrW("128")
                        ElseIf rowGetDoors!OperationMode = 3 Then : StrDOM &= ChrW("002")
                        ElseIf rowGetDoors!OperationMode = 4 Then : StrDOM &= ChrW("003")
                        ElseIf rowGetDoors!OperationMode = 5 Then : StrDOM &= ChrW("004")
                        End If
                    Else
                        StrDOM &= ChrW("000")
                    End If

                    ' Accessibility relay and held-open times use the same text-to-code conversion
                    ' as the relay time, and default to 10 and 25 when null.
                    If Not IsDBNull(rowGetDoors!AccessibilityRelayUnlockTime) Then
                        StrDAT &= ChrW(Format(rowGetDoors!AccessibilityRelayUnlockTime, "000"))
                    Else
                        StrDAT &= ChrW("010")
                    End If
                    If Not IsDBNull(rowGetDoors!AccessibilityDoorHeldOpenTime) Then
                        StrADT &= ChrW(Format(rowGetDoors!AccessibilityDoorHeldOpenTime, "000"))
                    Else
                        StrADT &= ChrW("025")
                    End If

                    RCntr = RCntr + 1
                Next

                ' Six door packages are queued in this order. The second timer package carries
                ' StrsecsWE followed by StrorsecsWE, which is 16 characters for eight doors.
                CreatePackage(SETPANEL_DOORNAMES, CStr(2560), 0, Len(StrDoorNames), MsgBase, StrDoorNames, Panel_ID, Site_ID)
                CreatePackage(SETPANEL_DOORTIMER1, CStr(785), 0, 8, MsgBase, StrRelayTimes, Panel_ID, Site_ID)
                CreatePackage(SETPANEL_DOORTIMER2, CStr(1025), 0, 16, MsgBase, StrsecsWE & StrorsecsWE, Panel_ID, Site_ID)
                CreatePackage(SETPANEL_DOORTIMER3, CStr(1041), 0, 8, MsgBase, StrDOM, Panel_ID, Site_ID)
                CreatePackage(SETPANEL_DOORTIMER4, CStr(1760), 0, 8, MsgBase, StrDAT, Panel_ID, Site_ID)
                CreatePackage(SETPANEL_DOORTIMER5, CStr(1768), 0, 8, MsgBase, StrADT, Panel_ID, Site_ID)

                ' From here on, sqlQ serves as the eight-slot reader-info byte buffer rather than
                ' query text, until it is sent.
                StrRecord = Nothing : sqlQ = Nothing

                'Aux Access data:
                For X1 = 1 To 8
                    ' Every reader slot starts as its own slot number combined with
                    ' READERDIAG_ENTRY, so slots with no matching reader row still carry that
                    ' default.
                    sqlQ = sqlQ & ChrW(READERDIAG_ENTRY Or X1)
                Next

                'get reader info
                command = DAL.Common.GetNewCommand("SELECT Reader.*, Door.Number AS DNum " + _
                                        " FROM Reader INNER JOIN Panel ON Panel.ID = Reader.Panel_ID" + _
                                        " INNER JOIN DoorReaders ON DoorReaders.reader_ID = Reader.ID INNER JOIN Door ON Door.ID = DoorReaders.Door_ID" + _
                                        " WHERE Reader.Panel_ID = @Panel_ID ORDER BY Reader.Number ", DAL.Common.GetNewConnection())
                ' The inner joins drop readers with no DoorReaders link. A reader linked to
                ' several doors yields several rows, and the last of them wins its slot.
                command.Parameters.Add(DAL.Common.CreateParameterWithValue("@Panel_ID", DbDataType.UniqueIdentifier, 16, Panel_ID))
                adapter.SelectCommand = command
                rsTemp = New DataTable
                adapter.Fill(rsTemp)
                RCntr = 0
                ' RTE flags are kept as the text characters '0' and '1' and passed as a whole to
                ' calcbin2den before sending.
                Dim StrRTEReaders As String = New String("0", 8)
                For Each row As DataRow In rsTemp.Rows
                    ' The reader's byte is the linked door Number, plus bit 128 when Antipassback
                    ' is true and READERDIAG_ENTRY when Direction is "0". For example, door 2 with
                    ' antipassback on gives 130 before the direction flag.
                    R2 = row!DNum
                    If Not IsDBNull(row!Antipassback) Then
                        If row!Antipassback Then
                            R2 = R2 Or 128
                        End If
                    End If
                    If row!Direction = "0" Then
                        R2 = R2 Or READERDIAG_ENTRY
                    End If
                    ' The byte lands at the reader's Number, so only Numbers 1 to 8 have a slot in
                    ' the eight-character buffer.
                    Mid(sqlQ, CInt(row!Number), 1) = ChrW(R2)

                    '' Allocate RTE doors/readers.
                    If row!RTE = "1" Then
                        Select Case row!Number
                            Case 1
                                ' Reader n sets character 9 − n, so readers 1 and 3 flagged RTE
                                ' give "00000101".
                                Mid(StrRTEReaders, 8, 1) = "1" 'reverse order as mercury 5 does the same
                            Case 2
                                Mid(StrRTEReaders, 7, 1) = "1"
                            Case 3
                                Mid(StrRTEReaders, 6, 1) = "1"
                            Case 4
                                Mid(StrRTEReaders, 5, 1) = "1"
                            Case 5
                                Mid(StrRTEReaders, 4, 1) = "1"
                            Case 6
                                Mid(StrRTEReaders, 3, 1) = "1"
                            Case 7
                                Mid(StrRTEReaders, 2, 1) = "1"
                            Case 8
                                Mid(StrRTEReaders, 1, 1) = "1"
                        End Select
                    End If
                    ' RCntr counts joined rows, not distinct readers, and it decides how many
                    ' blank name entries follow.
                    RCntr = RCntr + 1
                Next

                'OK, we have the reader names build the record and save as a package
                Select Case ACUType
                    ' StrRecord holds only the blank entries appended here. The loop runs from
                    ' RCntr up to the type's limit: with two rows and limit 2 it adds one entry,
                    ' with no rows it adds three, and above the limit it adds none, leaving
                    ' StrRecord Nothing. ACUType values without a case here also leave it empty.
                    Case 3
                        For X1 = RCntr To 2
                            StrRecord &= Padblank(SETPANEL_READERNAMES, Chr(13))
                        Next
                    Case 2
                        For X1 = RCntr To 2
                            StrRecord &= Padblank(SETPANEL_READERNAMES, Chr(13))
                        Next
                    Case 1
                        For X1 = RCntr To 4
                            StrRecord &= Padblank(SETPANEL_READERNAMES, Chr(13))
                        Next
                    Case 0, 10
                        For X1 = RCntr To 8
                            StrRecord &= Padblank(SETPANEL_READERNAMES, Chr(13))
                        Next
                End Select

                '	Send as one package all the reader names.
                CreatePackage(SETPANEL_READERNAMES, CStr(7104), 0, Len(StrRecord), MsgBase, StrRecord, Panel_ID, Site_ID)

                'Send the Access data
                CreatePackage(SETPANEL_READERNAMES, CStr(2545), 0, Len(StrRecord), MsgBase, ChrW(calcbin2den(StrRTEReaders)), Panel_ID, Site_ID)

                'then finally create the Access and APB data as one package
                StrRecord = sqlQ
                ' The eight reader bytes assembled in sqlQ are queued as one record.
                CreatePackage(SETPANEL_READERINFO, CStr(929), 0, 8, MsgBase, StrRecord, Panel_ID, Site_ID)

                'Upload Mode Timezones
                sqlQ = "SELECT Reader.ID, Reader.Number, Present3.Mode FROM Reader" + _
                                      " INNER JOIN Panel ON Panel.ID = Reader.Panel_ID" + _
                                      " INNER JOIN Present3 ON Present3.ID = Reader.Present3_ID" + _
                                      " WHERE Reader.Panel_ID = @Panel_ID ORDER BY Reader.Number "
                ' Forced-close flags use the text characters '0' and '1' in reversed reader order,
                ' like the RTE string.
                StrForcedCloseReader = New String("0", 8)
                ' ChrW("0") is code 0, not the character '0'. So StrRTE and the two buffers below
                ' start as NUL characters, unlike StrForcedCloseReader.
                Dim StrRTE As String = New String(ChrW("0"), 8)
                Dim StrOutputData As String = New String(ChrW("0"), SETPANEL_ASSIGNOUTPUTREADERKEYPAD)
                ' Both buffers give each reader a four-character block starting at (Number − 1) ×
                ' 4 + 1.
                Dim StrADATZ As String = New String(ChrW("0"), SETPANEL_ASSIGNOUTPUTREADERKEYPAD)
                ' Becomes true once any reader with a Present3 row is found, and decides whether
                ' the built records or the zero-filled ones are sent.
                DoInputPinWiegand = False
                command = DAL.Common.GetNewCommand(sqlQ, DAL.Common.GetNewConnection())
                command.Parameters.Add(DAL.Common.CreateParameterWithValue("@Panel_ID", DbDataType.UniqueIdentifier, 16, Panel_ID))
                adapter.SelectCommand = command
                Dim rsPRes As New DataTable
                adapter.Fill(rsPRes)
                For Each rowPRes As DataRow In rsPRes.Rows

                    ' Mode 0 clears the reader's flag at position 9 − Number, and any other mode
                    ' sets it. The Number 1 branch writes position 8, which is the same place.
                    If rowPRes!Mode = 0 Then
                        'Present
                        If rowPRes!Number = 1 Then
                            Mid(StrForcedCloseReader, 8, 1) = "0"
                        Else
                            Mid(StrForcedCloseReader, (9 - rowPRes!Number), 1) = "0"
                        End If
                    Else
                        If rowPRes!Number = 1 Then
                            Mid(StrForcedCloseReader, 8, 1) = "1"
                        Else
                            Mid(StrForcedCloseReader, (9 - rowPRes!Number), 1) = "1"
                        End If
                    End If
                    DoInputPinWiegand = True


                    'Also need to work out TZ for output data. 
                    'Need to establish if the reader has an o/p to activate

                    If Not IsDBNull(rowPRes!Mode) Then
                        ' Mode maps to the reader's RTE code at position Number, not reversed:
                        ' 1→0, 2→2, 3→1, 4→3, 5→4. Mode 0 and other values leave code 0.
                        Select Case rowPRes!Mode
                            Case 1
                                Mid(StrRTE, rowPRes!Number, 1) = ChrW("0") 'Zero for reader o/p
                            Case 2
                                Mid(StrRTE, rowPRes!Number, 1) = ChrW("2")
                            Case 3
                                Mid(StrRTE, rowPRes!Number, 1) = ChrW("1")
                            Case 4
                                Mid(StrRTE, rowPRes!Number, 1) = ChrW("3")
                            Case 5
                                Mid(StrRTE, rowPRes!Number, 1) = ChrW("4")
                        End Select
                    End If
                    ' The group links of this reader's Present3 are read once per reader.
                    sqlQ = "SELECT Present3Groups.Type, [Group].Number FROM Present3" + _
                            " INNER JOIN Reader ON Present3.ID = Reader.Present3_ID" + _
                            " INNER JOIN Present3Groups On Present3.ID = Present3Groups.Present3_ID" + _
                            " INNER JOIN [Group] ON [Group].ID = Present3Groups.Group_ID" + _
                            " WHERE Reader.Panel_ID = @Panel_ID AND Reader.ID = @Reader_ID "
                    command = DAL.Common.GetNewCommand(sqlQ, DAL.Common.GetNewConnection())
                    command.Parameters.Add(DAL.Common.CreateParameterWithValue("@Panel_ID", DbDataType.UniqueIdentifier, 16, Panel_ID))
                    command.Parameters.Add(DAL.Common.CreateParameterWithValue("@Reader_ID", DbDataType.UniqueIdentifier, 16, rowPRes!ID))
                    adapter.SelectCommand = command
                    Dim rsG1 As New DataTable
                    ' The four group numbers are reset for each reader, and 0 means unset, so a
                    ' group numbered 0 is treated as absent.
                    t1 = 0 : t2 = 0 : t3 = 0 : t4 = 0
                    adapter.Fill(rsG1)
                    For Each rowG1 As DataRow In rsG1.Rows
                        Select Case rowG1!Type
                            Case 0 '0= Restricted 1 = Access controlled
                                ' Each type keeps two numbers: the first sets t1, a smaller one
                                ' pushes t1 into t2, and a larger one replaces t2. Groups 5, 3, 9
                                ' end as t1 = 3, t2 = 9, while groups 5, 9, 3 end as 3 and 5.
                                If t1 = 0 Then
                                    t1 = rowG1!Number
                                ElseIf t1 > rowG1!Number Then
                                    t2 = t1
                                    t1 = rowG1!Number
                                Else
                                    t2 = rowG1!Number
                                End If
                            Case 1
                                If t3 = 0 Then
                                    t3 = rowG1!Number
                                ElseIf t3 > rowG1!Number Then
                                    t4 = t3
                                    t3 = rowG1!Number
                                Else
                                    t4 = rowG1!Number
                                End If
                        End Select

                    Next
                    ' set up first set of groups
                    If t1 <> 0 And t2 <> 0 Then
                        ' A pair is written only when both its numbers are set, so a reader with
                        ' one group of a type leaves that pair at code 0. Reader 2 fills positions
                        ' 5–6 for type 0 and 7–8 for type 1.
                        Mid(StrOutputData, (rowPRes!Number * 4) - 4 + 1, 1) = ChrW(Format(t1, "000"))
                        Mid(StrOutputData, (rowPRes!Number * 4) - 4 + 2, 1) = ChrW(Format(t2, "000"))
                    End If
                    ' set up second set of groups.
                    If t3 <> 0 And t4 <> 0 Then
                        Mid(StrOutputData, (rowPRes!Number * 4) - 4 + 3, 1) = ChrW(Format(t3, "000"))
                        Mid(StrOutputData, (rowPRes!Number * 4) - 4 + 4, 1) = ChrW(Format(t4, "000"))
                    End If
                    ' The reader's time-zone numbers are taken in the order the query returns
                    ' them, since it has no ORDER BY.
                    sqlQ = "SELECT SiteTimeZones.TimeZoneNumber FROM SiteTimeZones" + _
                            " INNER JOIN Present3TimeZones ON Present3TimeZones.TimeZone_ID = SiteTimeZones.TimeZone_ID" + _
                            " INNER JOIN Reader ON Reader.Present3_ID = Present3TimeZones.Present3_ID" + _
                            " WHERE Reader.ID = @Reader_ID AND Reader.Panel_ID = @Panel_ID "
                    command = DAL.Common.GetNewCommand(sqlQ, DAL.Common.GetNewConnection())
                    command.Parameters.Add(DAL.Common.CreateParameterWithValue("@Panel_ID", DbDataType.UniqueIdentifier, 16, Panel_ID))
                    command.Parameters.Add(DAL.Common.CreateParameterWithValue("@Reader_ID", DbDataType.UniqueIdentifier, 16, rowPRes!ID))
                    adapter.SelectCommand = command
                    Dim rs3 As New DataTable
                    adapter.Fill(rs3)

                    ' x1 is the same variable as X1. It restarts at 1 for each reader and steps
                    ' through that reader's four slots, so a fifth time zone falls into the next
                    ' reader's first slot.
                    x1 = 1
                    For Each row3 As Object In rs3.Rows
                        Mid(StrADATZ, (rowPRes!Number * 4) - 4 + x1, 1) = ChrW(Format(row3!TimeZoneNumber, "000"))
                        x1 = x1 + 1
                    Next

                Next


                ' Without any Present3 rows, the forced-close record is still built from the
                ' all-'0' string, while the other three records use NUL-filled values.
                If DoInputPinWiegand Then
                    'Send the current reader assignments
                    StrRecord = ChrW(calcbin2den(StrForcedCloseReader))
                    CreatePackage(SETPANEL_READERINFO, CStr(1077), 0, 1, MsgBase, StrRecord, Panel_ID, Site_ID)

                    'Send the current reader assignments
                    StrRecord = StrRTE
                    CreatePackage(SETPANEL_READERINFO, CStr(1079), 0, 8, MsgBase, StrRecord, Panel_ID, Site_ID)

                    StrRecord = StrOutputData
                    CreatePackage(SETPANEL_READERINFO, CStr(848), 2, 32, MsgBase, StrRecord, Panel_ID, Site_ID)

                    StrRecord = StrADATZ
                    CreatePackage(SETPANEL_READERINFO, CStr(880), 2, 32, MsgBase, StrRecord, Panel_ID, Site_ID)

                Else
                    'Send the current reader assignments
                    StrRecord = ChrW(calcbin2den(StrForcedCloseReader))
                    CreatePackage(SETPANEL_READERINFO, CStr(1077), 0, 1, MsgBase, StrRecord, Panel_ID, Site_ID)

                    'Send the current reader assignments
                    StrRecord = ChrW("0")
                    CreatePackage(SETPANEL_READERINFO, CStr(1079), 0, 8, MsgBase, StrRecord, Panel_ID, Site_ID)

                    ' ChrW("000") is code 0, so this is SETPANEL_ASSIGNOUTPUTREADERKEYPAD NUL
                    ' characters.
                    StrRecord = New String(ChrW("000"), SETPANEL_ASSIGNOUTPUTREADERKEYPAD)
                    CreatePackage(SETPANEL_READERINFO, CStr(848), 2, 32, MsgBase, StrRecord, Panel_ID, Site_ID)

                    StrRecord = New String(ChrW("000"), SETPANEL_ASSIGNOUTPUTREADERKEYPAD)
                    CreatePackage(SETPANEL_READERINFO, CStr(880), 2, 32, MsgBase, StrRecord, Panel_ID, Site_ID)
                End If

                'Upload ACU anti-passback setting
                sqlQ = "SELECT AntiPassback.ID, AntiPassback.AntiPassbackMode, AntiPassback.AntiPassbackTimedMinutes " + _
                            "FROM AntiPassback INNER JOIN ACU ON ACU.AntiPassback_ID = AntiPassback.ID " + _
                            "WHERE ACU.Panel_ID  = @Panel_ID "
                ' Only the first anti-passback row linked to the panel's ACU is used. With none,
                ' all three records keep their zero defaults.
                command = DAL.Common.GetNewCommand(sqlQ, DAL.Common.GetNewConnection())
                command.Parameters.Add(DAL.Common.CreateParameterWithValue("@Panel_ID", DbDataType.UniqueIdentifier, 16, Panel_ID))
                adapter.SelectCommand = command
                Dim rs1 As New DataTable
                adapter.Fill(rs1)
                ' StrRecord, StrsecsWE and StrDOM are reused here for the mode byte, the
                ' timed-minutes byte and the two group bytes.
                StrRecord = ChrW("0")
                StrsecsWE = ChrW("0")
                StrDOM = ChrW("0") & ChrW("0")

                If rs1.Rows.Count > 0 Then
                    Dim rowApb As DataRow = rs1.Rows(0)
                    If Not rowApb Is Nothing Then
                        ' Mode maps to an option byte: 1→0, 2→32, 3→128, 4→64, and anything else
                        ' gives 0. Only mode 4 carries minutes, which default to 1 when null.
                        Select Case rowApb!AntiPassbackMode
                            Case 1
                                StrRecord = ChrW("0")
                                StrsecsWE = ChrW("0")
                            Case 2
                                StrRecord = ChrW("32") 'APB on in system options.
                                StrsecsWE = ChrW("0")
                            Case 3
                                StrRecord = ChrW("128")
                                StrsecsWE = ChrW("0")
                            Case 4
                                StrRecord = ChrW("64")
                                If Not IsDBNull(rowApb!AntiPassbackTimedMinutes) Then
                                    ' The minute count becomes the character code directly, so 15
                                    ' minutes is code 15.
                                    StrsecsWE = ChrW(rowApb!AntiPassbackTimedMinutes)
                                Else
                                    StrsecsWE = ChrW("1")
                                End If
                            Case Else
                                StrRecord = ChrW("0")
                                StrsecsWE = ChrW("0")
                        End Select

                        'set up group and timezone
                        sqlQ = "SELECT [Group].Number" +
                                " FROM [Group] INNER JOIN AntiPassbackGroups ON AntiPassbackGroups.Group_ID = [Group].ID" +
                                " WHERE AntiPassbackGroups.AntiPassback_ID = @AntiPassback_ID" +
                                " ORDER BY [Group].Number "
                        ' Groups arrive in ascending order, so t5 ends as the lowest nonzero
                        ' number and t6 as the last row's number. Groups 2, 4, 7 give 2 and 7, and
                        ' a single group leaves t6 at 0.
                        Dim t5 As Integer = 0 : Dim t6 As Integer = 0

                        command = DAL.Common.GetNewCommand(sqlQ, DAL.Common.GetNewConnection())
                        command.Parameters.Add(DAL.Common.CreateParameterWithValue("AntiPassback_ID", DbDataType.UniqueIdentifier, 16, rowApb!ID))
                        adapter.SelectCommand = command
                        Dim rs2 As New DataTable
                        adapter.Fill(rs2)
                        For Each row2 As DataRow In rs2.Rows
                            If t5 = 0 Then
                                t5 = row2!Number
                            ElseIf t5 > row2!Number Then
                                t6 = t5
                                t5 = row2!Number
                            Else
                                t6 = row2!Number
                            End If
                        Next row2

                        ' A zero t5 or t6 leaves its character at code 0.
                        If t5 <> 0 Then
                            Mid(StrDOM, 1, 1) = ChrW(t5)
                        End If
                        If t6 <> 0 Then
                            Mid(StrDOM, 2, 1) = ChrW(t6)
                        End If

                    End If
                End If

                ' The three anti-passback records are always queued, with their defaults when no
                ' row matched.
                CreatePackage(SETPANEL_READERINFO, CStr(400), 0, 1, MsgBase, StrRecord, Panel_ID, Site_ID)
                CreatePackage(SETPANEL_READERINFO, CStr(366), 0, 1, MsgBase, StrsecsWE, Panel_ID, Site_ID)
                CreatePackage(SETPANEL_READERINFO, CStr(2315), 0, 2, MsgBase, StrDOM, Panel_ID, Site_ID)


                'door outputs
                StrRecord = New String(ChrW(0), 16)
                ' The subqueries turn each door's held-open and forced-entry output IDs into
                ' auxiliary output Numbers, which are null when unset.
                sqlQ = "SELECT Door.Number, (SELECT Number FROM AuxiliaryOutput WHERE ID = Door.DoorHeldOpenOutput_ID) AS AuxHeld" +
                        ", (SELECT Number FROM AuxiliaryOutput WHERE ID = Door.ForcedEntryOutput_ID) AS AuxForced" +
                        " FROM Door WITH (NOLOCK) WHERE Door.Panel_ID = @Panel_ID "
                command = DAL.Common.GetNewCommand(sqlQ, DAL.Common.GetNewConnection())
                command.Parameters.Add(DAL.Common.CreateParameterWithValue("@Panel_ID", DbDataType.UniqueIdentifier, 16, Panel_ID))
                adapter.SelectCommand = command
                Dim rs5 As New DataTable
                adapter.Fill(rs5)
                For Each row5 As DataRow In rs5.Rows
                    If Not IsDBNull(row5!AuxForced) Then
                        ' Forced-entry outputs fill characters 1–8 and held-open outputs fill
                        ' 9–16, indexed by door Number. Door 3 with forced output 5 and held
                        ' output 6 puts code 5 at position 3 and code 6 at position 11.
                        Mid$(StrRecord, row5!Number, 1) = ChrW(row5!AuxForced)
                    End If
                    If Not IsDBNull(row5!AuxHeld) Then
                        Mid$(StrRecord, row5!Number + 8, 1) = ChrW(row5!AuxHeld)
                    End If
                Next
                CreatePackage(SETPANEL_AUXOUTPUTDOORALARMS, CStr(1136), 0, 16, MsgBase, StrRecord, Panel_ID, Site_ID)

        End Select
' Normal completion also falls into this label. Err.Number is 0 then, so the method just returns.
ErrHandler:
        If Err.Number <> 0 Then
            Err.Raise(Err.Number, Err.Source, Err.Description)
        End If
    End Sub

#End Region

End Class
