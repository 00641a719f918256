' Builds the packets that upload a panel's door and reader settings. It reads the panel's door,
' reader, Present3, group, time zone, antipassback and auxiliary output rows from the database,
' encodes them, and hands each result to CreatePackage with Panel_ID and Site_ID. Every query
' reuses the Service1 members command and adapter, reassigned just before each Fill. Most payloads
' are strings in which each character's code is one setting value. Its position comes from the
' door or reader Number, so a Number outside 1 to 8 makes a Mid assignment on the eight-character
' strings raise an error. Packets are created in the order the sections run.
Imports System.Data.SqlClient
Imports System.Configuration
Imports System.Configuration.Install
Imports System.Collections.Concurrent
Imports GalriVex.DAL
Imports GalriVex.DAL.Common


Partial Friend Class Service1
    Inherits System.ServiceProcess.ServiceBase

#Region "Creating Upload Packets"

    ''' <summary>
    ''' ACUType decides whether any packet is built and how many blank entries pad the reader names
    ''' payload. strMessage is passed unchanged to every CreatePackage call.
    ''' </summary>
    Public Sub SetUploadReaders(ByVal Site_ID As Guid, Panel_ID As Guid, ACUType As Integer)

        Dim strMessage As String
        ' Any runtime error jumps to ERROR_HANDLER, which raises it again to the caller. Packets
        ' created before the error remain; later ones are not made.
        On Error GoTo ERROR_HANDLER

        Dim intUploadType As Integer
        Dim intReaderCount As Integer
        Dim intCount As Integer

        strMessage = Nothing

        ' ACUTYPE 4 IS MERCURY( 2*COMM), NO CONNECTION TO ACR's (SO READER's SETTING/UPLOAD NOT REQUIRED)
        Select Case ACUType
            Case 4, 5
                Exit Sub
            ' An empty Case body continues past End Select, so only 0 to 3 and SETPANEL_ACUNAME go
            ' on to build packets.
            Case 0 To 3, SETPANEL_ACUNAME
            ' Every other ACUType leaves without creating any packet.
            Case Else
                Exit Sub
        End Select

        ' strDTR is reused as the payload buffer: first door names, then reader name padding, then
        ' single packets further down.
        Dim strDTR As String = Nothing

        Dim strRelayUnlock1 As String = Nothing
        ' New String(ChrW(0), 8) fills with character code 0. Each door overwrites only its own
        ' position, chosen by door Number.
        Dim strHeldOpen1 As String = New String(ChrW(0), 8)
        ' Holds the first two hex digits of each door's held-open time, while strHeldOpen1 holds
        ' the last two. Both are sent together as one 16-character payload.
        Dim strHeldOpen2 As String = New String(ChrW(0), 8)

        Dim strOPType As String = Nothing

        Dim strAccessRelayTime As String = Nothing
        Dim strAccessHeldTime As String = Nothing

        Dim strCheckDoorNumber As String

        ' Doors come back in Number order, so each appended string lists door 1 first. Only the
        ' held-open strings are placed by Number instead of by order.
        command = GetNewCommand("SELECT * FROM Door WHERE Panel_ID = @Panel_ID ORDER BY Number", GetNewConnection())
        command.Parameters.Add(CreateParameterWithValue("@Panel_ID", DbDataType.UniqueIdentifier, 16, Panel_ID))
        adapter.SelectCommand = command
        Dim tblDoor As New DataTable
        adapter.Fill(tblDoor)

        intReaderCount = 0

        For Each Door As DataRow In tblDoor.Rows

            ' DOOR DESCRIPTION & DTR TIME
            strDTR = strDTR & Padblank(SETPANEL_READERNAMES, Door("Name") & vbCr)

            ' ChrW on the Format result turns the digit string back into a number, so a stored 12
            ' becomes the character with code 12. A null gives code 5.
            If Not IsDBNull(Door("RelayUnlockTime")) Then
                'Relay Unlock Time (100mS)
                strRelayUnlock1 = strRelayUnlock1 & ChrW(Format(Door("RelayUnlockTime"), "000"))
            Else
                strRelayUnlock1 = strRelayUnlock1 & ChrW("005")
            End If

            If Not IsDBNull(Door("DoorHeldOpenTime")) Then
                ' Hex gives the time in hexadecimal, padded to four digits. For 300, Hex gives
                ' 12C, so hold is 012C. Its last two digits (2C) feed strHeldOpen1 and its first
                ' two (01) feed strHeldOpen2, each converted back to a number and stored as one
                ' character.
                Dim hold As String = ZPad(Hex(Door("DoorHeldOpenTime")), 4)
                Mid(strHeldOpen1, Door("Number")) = ChrW(Convert.ToInt32(HexToDecimal(ZPad(Mid(hold, 3, 2), 3))))
                Mid(strHeldOpen2, Door("Number")) = ChrW(Convert.ToInt32(HexToDecimal(ZPad(Mid(hold, 1, 2), 3))))
            Else
                ' With no stored time, the door gets 25 in the low part and 0 in the high part.
                Mid(strHeldOpen1, Door("Number")) = ChrW("025")
                Mid(strHeldOpen2, Door("Number")) = ChrW("000")
            End If

            ' Modes 1 to 5 become codes 1, 128, 2, 3 and 4; mode 0 and null both become 0.
            If Not IsDBNull(Door("OperationMode")) Then
                If Door("OperationMode") = 0 Then
                    strOPType = strOPType & ChrW("000")
                ElseIf Door("OperationMode") = 1 Then
                    strOPType = strOPType & ChrW("001") 'MERCURY SET INDEP TO 0 ON ACU
                ElseIf Door("OperationMode") = 2 Then
                    strOPType = strOPType & ChrW("128")
                ElseIf Door("OperationMode") = 3 Then
                    strOPType = strOPType & ChrW("002")
                ElseIf Door("OperationMode") = 4 Then
                    strOPType = strOPType & ChrW("003")
                ElseIf Door("OperationMode") = 5 Then
                    strOPType = strOPType & ChrW("004")
                End If
            Else
                strOPType = strOPType & ChrW("000")
            End If

            ' A null accessibility relay time defaults to code 10, and a null accessibility
            ' held-open time (below) defaults to 25.
            If Not IsDBNull(Door("AccessibilityRelayUnlockTime")) Then
                strAccessRelayTime = strAccessRelayTime & ChrW(Format(Door("AccessibilityRelayUnlockTime"), "000"))
            Else
                strAccessRelayTime = strAccessRelayTime & ChrW("010")
            End If

            If Not IsDBNull(Door("AccessibilityDoorHeldOpenTime")) Then
                strAccessHeldTime = strAccessHeldTime & ChrW(Format(Door("AccessibilityDoorHeldOpenTime"), "000"))
            Else
                strAccessHeldTime = strAccessHeldTime & ChrW("025")
            End If

            ' This door count is never read; the counter is reset before the reader loop.
            intReaderCount += 1

        Next

        ' Packets are created only after every door is gathered. The names length is the real
        ' length of strDTR, while the timer payloads are given fixed lengths of 8, or 16 for the
        ' combined held-open pair.
        CreatePackage(SETPANEL_DOORNAMES, 2560, 0, Len(strDTR), strMessage, strDTR, Panel_ID, Site_ID)
        CreatePackage(SETPANEL_DOORTIMER1, 785, 0, 8, strMessage, strRelayUnlock1, Panel_ID, Site_ID)
        CreatePackage(SETPANEL_DOORTIMER2, 1025, 0, 16, strMessage, strHeldOpen1 & strHeldOpen2, Panel_ID, Site_ID)
        CreatePackage(SETPANEL_DOORTIMER3, 1041, 0, 8, strMessage, strOPType, Panel_ID, Site_ID)
        CreatePackage(SETPANEL_DOORTIMER4, 1760, 0, 8, strMessage, strAccessRelayTime, Panel_ID, Site_ID)
        CreatePackage(SETPANEL_DOORTIMER5, 1768, 0, 8, strMessage, strAccessHeldTime, Panel_ID, Site_ID)

        ''''''''''''''''''''''''''''''''

        strDTR = Nothing
        ' Each of the 8 reader info slots starts as READERDIAG_ENTRY combined with its own slot
        ' number. This default stays for any reader number that no row below replaces.
        strCheckDoorNumber = Nothing
        For intCount = 1 To 8
            strCheckDoorNumber = strCheckDoorNumber & ChrW(READERDIAG_ENTRY Or intCount)
        Next

        ' Readers reach doors through DoorReaders, so a reader with no door is absent and a reader
        ' linked to several doors appears once per door. Each such row writes the same slot, and
        ' the last one wins.
        command = GetNewCommand("SELECT Reader.*, Door.Number AS DNum " & _
                     " FROM Reader" & _
                     " INNER JOIN Panel" & _
                     " ON Panel.ID = Reader.Panel_ID" & _
                     " INNER JOIN DoorReaders" & _
                     " ON DoorReaders.reader_ID = Reader.ID" & _
                     " INNER JOIN Door" & _
                     " ON Door.ID = DoorReaders.Door_ID" & _
                     " WHERE Reader.Panel_ID = @Panel_ID" & _
                     " ORDER BY Reader.Number ", GetNewConnection())
        command.Parameters.Add(CreateParameterWithValue("@Panel_ID", DbDataType.UniqueIdentifier, 16, Panel_ID))
        adapter.SelectCommand = command
        Dim tblReader As New DataTable
        adapter.Fill(tblReader)

        intReaderCount = 0
        ' TempString is an eight-digit bit string of "0" and "1" characters, one per reader, later
        ' handed to calcbin2den.
        Dim TempString As String = New String("0", 8)

        For Each Reader As DataRow In tblReader.Rows

            ' The reader's byte is its door number plus flags: 128 for antipassback, and
            ' READERDIAG_ENTRY when Direction is 0. For example, a reader on door 2 with
            ' antipassback and Direction 1 gets 2 Or 128 = 130.
            intUploadType = Reader("DNum")
            If Not IsDBNull(Reader("Antipassback")) Then
                If Reader("Antipassback") Then intUploadType = intUploadType Or 128
            End If
            If Reader("Direction") = "0" Then intUploadType = intUploadType Or READERDIAG_ENTRY

            Mid(strCheckDoorNumber, Reader("Number"), 1) = ChrW(intUploadType)

            'RTE
            If Reader("RTE") = "1" Then

                ' Reader n sets character 9 - n, so reader 1 is the rightmost digit. With readers
                ' 1 and 3 marked RTE the string is 00000101.
                Select Case Reader("Number")
                    Case 1
                        Mid(TempString, 8, 1) = "1"
                    Case 2
                        Mid(TempString, 7, 1) = "1"
                    Case 3
                        Mid(TempString, 6, 1) = "1"
                    Case 4
                        Mid(TempString, 5, 1) = "1"
                    Case 5
                        Mid(TempString, 4, 1) = "1"
                    Case 6
                        Mid(TempString, 3, 1) = "1"
                    Case 7
                        Mid(TempString, 2, 1) = "1"
                    Case 8
                        Mid(TempString, 1, 1) = "1"
                End Select
            End If


            intReaderCount += 1

        Next

        ' Reader names themselves are never appended here, since strDTR was cleared above. These
        ' loops only add blank padded entries, and their count depends on ACUType and
        ' intReaderCount.
        Select Case ACUType

            Case 3

                ' The loop runs from intReaderCount up to 2. With no readers it adds 3 blank
                ' entries, with 2 readers it adds 1, and with 3 or more it adds none.
                For intCount = intReaderCount To 2
                    strDTR = strDTR & Padblank(SETPANEL_READERNAMES, vbCr)
                Next

            Case 2

                For intCount = intReaderCount To 2
                    strDTR = strDTR & Padblank(SETPANEL_READERNAMES, vbCr)
                Next

            Case 1

                ' For ACUType 1 with 2 readers, the loop runs 2 To 4 and adds 3 blank entries.
                For intCount = intReaderCount To 4
                    strDTR = strDTR & Padblank(SETPANEL_READERNAMES, vbCr)
                Next

            ' An ACUType not listed here adds nothing, leaving strDTR as Nothing, so Len gives 0
            ' for the reader names packet.
            Case 0, 10
                For intCount = intReaderCount To 8
                    strDTR = strDTR & Padblank(SETPANEL_READERNAMES, vbCr)
                Next

        End Select

        ' 7104 read in
        CreatePackage(SETPANEL_READERNAMES, 7104, 0, Len(strDTR), strMessage, strDTR, Panel_ID, Site_ID)
        ' The RTE bit string is sent as one character made from calcbin2den's result.
        CreatePackage(SETPANEL_READERNAMES, 2545, 0, 1, strMessage, ChrW(calcbin2den(TempString)), Panel_ID, Site_ID)
        ' The reader info payload is the eight slots built from strCheckDoorNumber, including any
        ' defaults left in place.
        strDTR = strCheckDoorNumber
        CreatePackage(SETPANEL_READERINFO, 929, 0, 8, strMessage, strDTR, Panel_ID, Site_ID)

        ''''''''''''''''''''''''''''''''''''''''''''''''

        Dim Sql As String = _
         "SELECT Reader.ID, Reader.Number, Present3.Mode" & _
         " FROM Reader" & _
         " INNER JOIN Panel" & _
         " ON Panel.ID = Reader.Panel_ID" & _
         " INNER JOIN Present3" & _
         " ON Present3.ID = Reader.Present3_ID" & _
         " WHERE Reader.Panel_ID = @Panel_ID" & _
         " ORDER BY Reader.Number "

        ' This string holds the digit characters "0" and "1", read later as bits by calcbin2den.
        Dim strDoor2_5DoorsPresent1 As String = New String("0", 8)
        ' ChrW("0") converts the string to the number 0, so these strings are filled with code 0
        ' characters, not the digit zero.
        Dim strDoor2_5DoorsPresent2 As String = New String(ChrW("0"), 8)
        Dim strAssignOutputReaderKeypad As String = New String(ChrW("0"), SETPANEL_ASSIGNOUTPUTREADERKEYPAD)
        Dim strAssignOutputReaderLocks As String = New String(ChrW("0"), SETPANEL_ASSIGNOUTPUTREADERKEYPAD)

        Dim blnDoor2_5Message As Boolean = False

        command = GetNewCommand(Sql, GetNewConnection())
        command.Parameters.Add(CreateParameterWithValue("@Panel_ID", DbDataType.UniqueIdentifier, 16, Panel_ID))
        adapter.SelectCommand = command
        Dim tblPresent3 As New DataTable
        adapter.Fill(tblPresent3)

        For Each Present3 As DataRow In tblPresent3.Rows

            ' A null or zero Mode clears the reader's bit and any other Mode sets it. Reader n
            ' uses character 9 - n, and the Number = 1 branch gives the same position, 8.
            If IsDBNull(Present3("Mode")) OrElse Present3("Mode") = 0 Then

                If Present3("Number") = 1 Then
                    Mid(strDoor2_5DoorsPresent1, 8, 1) = "0"
                Else
                    Mid(strDoor2_5DoorsPresent1, 9 - Present3("Number"), 1) = "0"
                End If

            Else

                If Present3("Number") = 1 Then
                    Mid(strDoor2_5DoorsPresent1, 8, 1) = "1"
                Else
                    Mid(strDoor2_5DoorsPresent1, 9 - Present3("Number"), 1) = "1"
                End If

            End If

            ' This flag is set for every returned row, so the Else branch further down runs only
            ' when the query returns no reader.
            blnDoor2_5Message = True

            If Not IsDBNull(Present3("Mode")) Then

                ' Modes 1 to 5 store codes 0, 2, 1, 3 and 4 at the reader's position. Any other
                ' Mode leaves the slot at code 0.
                Select Case Present3("Mode")
                    Case 1
                        Mid(strDoor2_5DoorsPresent2, Present3("Number"), 1) = ChrW("0")
                    Case 2
                        Mid(strDoor2_5DoorsPresent2, Present3("Number"), 1) = ChrW("2")
                    Case 3
                        Mid(strDoor2_5DoorsPresent2, Present3("Number"), 1) = ChrW("1")
                    Case 4
                        Mid(strDoor2_5DoorsPresent2, Present3("Number"), 1) = ChrW("3")
                    Case 5
                        Mid(strDoor2_5DoorsPresent2, Present3("Number"), 1) = ChrW("4")
                    Case Else
                        'Skip
                End Select

            End If

            ' Declared inside the loop with initialisers, these four start at 0 on every reader's
            ' pass.
            Dim intMin1 As Integer = 0
            Dim intMin2 As Integer = 0
            Dim intMax1 As Integer = 0
            Dim intMax2 As Integer = 0

            ' This query filters by panel and reader, so each pass reads only that reader's group
            ' rows.
            command = GetNewCommand("SELECT Present3Groups.Type, [Group].Number" & _
                    " FROM Present3" & _
                    " INNER JOIN Reader" & _
                    " ON Present3.ID = Reader.Present3_ID" & _
                    " INNER JOIN Present3Groups On Present3.ID = Present3Groups.Present3_ID" & _
                    " INNER JOIN [Group] ON [Group].ID = Present3Groups.Group_ID" & _
                    " WHERE Reader.Panel_ID = @Panel_ID AND Reader.ID = @Reader_ID ", GetNewConnection())
            command.Parameters.Add(CreateParameterWithValue("@Panel_ID", DbDataType.UniqueIdentifier, 16, Panel_ID))
            command.Parameters.Add(CreateParameterWithValue("@Reader_ID", DbDataType.UniqueIdentifier, 16, Present3("ID")))
            adapter.SelectCommand = command
            Dim tblPresent3Groups As New DataTable
            adapter.Fill(tblPresent3Groups)

            ' Group numbers are split by Type into two low/high pairs. The first number sets the
            ' low value; a smaller later number pushes the old low into the high value; any other
            ' later number becomes the high value. For groups 4 then 2, the result is low 2 and
            ' high 4.
            For Each Group As DataRow In tblPresent3Groups.Rows
                Select Case Group("Type")
                    Case 0
                        If intMin1 = 0 Then
                            intMin1 = Group("Number")
                        ElseIf intMin1 > Group("Number") Then
                            intMax1 = intMin1
                            intMin1 = Group("Number")
                        Else
                            intMax1 = Group("Number")
                        End If
                    Case 1
                        If intMin2 = 0 Then
                            intMin2 = Group("Number")
                        ElseIf intMin2 > Group("Number") Then
                            intMax2 = intMin2
                            intMin2 = Group("Number")
                        Else
                            intMax2 = Group("Number")
                        End If
                End Select
            Next

            ' A pair is written only when both its values are non-zero, which needs at least two
            ' groups of that Type. Reader 3 uses characters 9 to 12: the first two hold the type 0
            ' pair and the last two the type 1 pair.
            If intMin1 <> 0 And intMax1 <> 0 Then
                Mid(strAssignOutputReaderKeypad, ((Present3("Number") * 4) - 4) + 1, 1) = ChrW(Format(intMin1, "000"))
                Mid(strAssignOutputReaderKeypad, ((Present3("Number") * 4) - 4) + 2, 1) = ChrW(Format(intMax1, "000"))
            End If

            If intMin2 <> 0 And intMax2 <> 0 Then
                Mid(strAssignOutputReaderKeypad, ((Present3("Number") * 4) - 4) + 3, 1) = ChrW(Format(intMin2, "000"))
                Mid(strAssignOutputReaderKeypad, ((Present3("Number") * 4) - 4) + 4, 1) = ChrW(Format(intMax2, "000"))
            End If

            '''''''''''''''''''''''''''''''''''''''''''''''''

            command = GetNewCommand("SELECT SiteTimeZones.TimeZoneNumber" & _
                    " FROM SiteTimeZones" & _
                    " INNER JOIN Present3TimeZones" & _
                    " ON Present3TimeZones.TimeZone_ID = SiteTimeZones.TimeZone_ID" & _
                    " INNER JOIN Reader" & _
                    " ON Reader.Present3_ID = Present3TimeZones.Present3_ID" & _
                    " WHERE Reader.ID = @Reader_ID AND Reader.Panel_ID = @Panel_ID ", GetNewConnection())

            command.Parameters.Add(CreateParameterWithValue("@Panel_ID", DbDataType.UniqueIdentifier, 16, Panel_ID))
            command.Parameters.Add(CreateParameterWithValue("@Reader_ID", DbDataType.UniqueIdentifier, 16, Present3("ID")))

            adapter.SelectCommand = command
            Dim tblTimeZones As New DataTable
            adapter.Fill(tblTimeZones)

            ' Time zone numbers fill the reader's four-character block in query order. The first
            ' goes to the block's first character, the second to the next, and so on.
            Dim intPresent3TimeZonesLoopCount As Integer = 1
            For Each Presents In tblTimeZones.Rows

                Mid(strAssignOutputReaderLocks, ((Present3("Number") * 4) - 4) + (intPresent3TimeZonesLoopCount), 1) = ChrW(Format(Presents("TimeZoneNumber"), "000"))
                intPresent3TimeZonesLoopCount += 1

            Next
            ''''''''''''''''''''''''''''''''''''''''''''''''''''''
        Next

        ' With no Present3 rows, the bit string is still all "0" and the other three payloads are
        ' sent as code 0 fill. The 1079 payload in that case is a single character although its
        ' length is given as 8.
        If blnDoor2_5Message Then
            strDTR = ChrW(calcbin2den(strDoor2_5DoorsPresent1))
            CreatePackage(SETPANEL_READERINFO, 1077, 0, 1, strMessage, strDTR, Panel_ID, Site_ID)
            strDTR = strDoor2_5DoorsPresent2
            CreatePackage(SETPANEL_READERINFO, 1079, 0, 8, strMessage, strDTR, Panel_ID, Site_ID)
            strDTR = strAssignOutputReaderKeypad
            CreatePackage(SETPANEL_READERINFO, 848, 2, 32, strMessage, strDTR, Panel_ID, Site_ID)
            strDTR = strAssignOutputReaderLocks
            CreatePackage(SETPANEL_READERINFO, 880, 2, 32, strMessage, strDTR, Panel_ID, Site_ID)
        Else
            strDTR = ChrW(calcbin2den(strDoor2_5DoorsPresent1))
            CreatePackage(SETPANEL_READERINFO, 1077, 0, 1, strMessage, strDTR, Panel_ID, Site_ID)
            strDTR = ChrW("0")
            CreatePackage(SETPANEL_READERINFO, 1079, 0, 8, strMessage, strDTR, Panel_ID, Site_ID)
            strDTR = New String(ChrW("000"), SETPANEL_ASSIGNOUTPUTREADERKEYPAD)
            CreatePackage(SETPANEL_READERINFO, 848, 2, 32, strMessage, strDTR, Panel_ID, Site_ID)
            strDTR = New String(ChrW("000"), SETPANEL_ASSIGNOUTPUTREADERKEYPAD)
            CreatePackage(SETPANEL_READERINFO, 880, 2, 32, strMessage, strDTR, Panel_ID, Site_ID)
        End If

        ' ANTIPASSBACK

        command = GetNewCommand("SELECT AntiPassback.ID, AntiPassback.AntiPassbackMode, AntiPassback.AntiPassbackTimedMinutes" & _
                      " FROM AntiPassback" & _
                      " INNER JOIN ACU" & _
                      " ON ACU.AntiPassback_ID = AntiPassback.ID" & _
                      " WHERE ACU.Panel_ID  = @Panel_ID ", GetNewConnection())
        command.Parameters.Add(CreateParameterWithValue("@Panel_ID", DbDataType.UniqueIdentifier, 16, Panel_ID))
        adapter.SelectCommand = command
        Dim tblAntiPassback As New DataTable
        adapter.Fill(tblAntiPassback)

        Dim strAPBMessage As String = ChrW("0")
        Dim strAPBTimed As String = ChrW("0")
        Dim strAPBAlarms As String = ChrW("0") & ChrW("0")

        ' Only the first antipassback row linked to the panel's ACU is used. With no row, the
        ' three packets below still go out with code 0 defaults.
        If tblAntiPassback.Rows.Count > 0 Then

            Dim Antipassback As DataRow = tblAntiPassback.Rows(0)

            If Antipassback IsNot Nothing Then
                Select Case Antipassback("AntiPassbackMode")
                    Case 1
                        strAPBMessage = ChrW("0")
                        strAPBTimed = ChrW("0")
                    Case 2
                        strAPBMessage = ChrW("32")
                        strAPBTimed = ChrW("0")
                    Case 3
                        strAPBMessage = ChrW("128")
                        strAPBTimed = ChrW("0")
                    Case 4
                        strAPBMessage = ChrW("64")
                        ' Timed mode uses the stored minutes directly as the character code,
                        ' defaulting to 1 when null.
                        If Not IsDBNull(Antipassback("AntiPassbackTimedMinutes")) Then
                            strAPBTimed = ChrW(Antipassback("AntiPassbackTimedMinutes"))
                        Else
                            strAPBTimed = ChrW("1")
                        End If
                    Case Else
                        strAPBMessage = ChrW("0")
                        strAPBTimed = ChrW("0")
                End Select

                Dim intMin As Integer = 0
                ' Nothing for an Integer is 0, so intMax starts at 0 like intMin.
                Dim intMax As Integer = Nothing

                ' Groups come back in ascending Number order, so intMin is the first number and
                ' intMax the last. With only one group, intMax stays 0 and the second alarm
                ' character keeps code 0.
                command = GetNewCommand("SELECT [Group].Number" & _
                        " FROM [Group]" & _
                        " INNER JOIN AntiPassbackGroups" & _
                        " ON AntiPassbackGroups.Group_ID = [Group].ID" & _
                        " WHERE AntiPassbackGroups.AntiPassback_ID = @AntiPassback_ID" & _
                        " ORDER BY [Group].Number ", GetNewConnection())
                command.Parameters.Add(CreateParameterWithValue("AntiPassback_ID", DbDataType.UniqueIdentifier, 16, Antipassback("ID")))
                adapter.SelectCommand = command
                Dim tblAntiPassbackGroups As New DataTable
                adapter.Fill(tblAntiPassbackGroups)

                For Each Anti As DataRow In tblAntiPassbackGroups.Rows
                    If intMin = 0 Then
                        intMin = Anti("Number")
                    ElseIf intMin > Anti("Number") Then
                        intMax = intMin
                        intMin = Anti("Number")
                    Else
                        intMax = Anti("Number")
                    End If
                Next

                If Not intMin = 0 Then Mid(strAPBAlarms, 1, 1) = ChrW(intMin)
                If Not intMax = 0 Then Mid(strAPBAlarms, 2, 1) = ChrW(intMax)

            End If

        End If

        ' Antipassback packets are created even when no antipassback row was found.
        CreatePackage(SETPANEL_READERINFO, 400, 0, 1, strMessage, strAPBMessage, Panel_ID, Site_ID)
        CreatePackage(SETPANEL_READERINFO, 366, 0, 1, strMessage, strAPBTimed, Panel_ID, Site_ID)
        CreatePackage(SETPANEL_READERINFO, 2315, 0, 2, strMessage, strAPBAlarms, Panel_ID, Site_ID)

        ' AUXILLIARY OUTPUTS of 8 MODULES

        Dim strOutputs As String = New String(Nothing, 16)

        ' Each door's held-open and forced-entry output numbers come from subqueries. A door with
        ' no linked output gets null for that column and leaves its character untouched.
        command = GetNewCommand("SELECT Door.Number, (SELECT Number FROM AuxiliaryOutput WHERE ID = Door.DoorHeldOpenOutput_ID) AS AuxHeld, (SELECT Number FROM AuxiliaryOutput WHERE ID = Door.ForcedEntryOutput_ID) AS AuxForced" & _
        " FROM Door WITH (NOLOCK)" & _
        " WHERE Door.Panel_ID = @Panel_ID ", GetNewConnection())
        command.Parameters.Add(CreateParameterWithValue("@Panel_ID", DbDataType.UniqueIdentifier, 16, Panel_ID))
        adapter.SelectCommand = command
        Dim tblDoorAux As New DataTable
        adapter.Fill(tblDoorAux)

        For Each Door As DataRow In tblDoorAux.Rows

            ' Characters 1 to 8 hold each door's forced-entry output number and characters 9 to 16
            ' its held-open output number. For example, door 3 with held output 5 sets character
            ' 11 to code 5.
            If Not IsDBNull(Door("AuxForced")) Then Mid(strOutputs, Door("Number"), 1) = ChrW(Door("AuxForced"))
            If Not IsDBNull(Door("AuxHeld")) Then Mid(strOutputs, Door("Number") + 8, 1) = ChrW(Door("AuxHeld"))

        Next

        CreatePackage(SETPANEL_AUXOUTPUTDOORALARMS, 1136, 0, 16, strMessage, strOutputs, Panel_ID, Site_ID)

        ' Leaving here keeps the success path out of ERROR_HANDLER.
        Exit Sub

ERROR_HANDLER:
        ' Err.Raise passes the original number, source and description up to the caller of
        ' SetUploadReaders.
        If Err.Number <> 0 Then
            Err.Raise(Err.Number, Err.Source, Err.Description)
        End If
        Exit Sub
    End Sub

#End Region

End Class
