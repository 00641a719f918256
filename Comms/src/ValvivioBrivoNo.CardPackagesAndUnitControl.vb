' Builds and frames card-upload, card-delete and delete-all packages for the panel protocol, opens
' the network or serial link, and runs short command exchanges (go online, go offline, trigger
' card count, elevator floor control, lockdown toggle) plus the password and options upload. The
' Create*CardPackage methods fill a body string together with a record count, a running checksum
' and a byte count, and MakeCardPackage then wraps that body using those same values.
' UpldCardArray, In17ByteMode, Socket, valvivioSerialPort and usingnic are shared class state. The
' command methods use Senddata, CheckAck and CancelPackage, and retry sending up to three times.
Imports Comms.DAL

Partial Class ValvivioBrivoNo
    Inherits System.ServiceProcess.ServiceBase

    'Comms Globals

#Region "Pending File Upload Vars"


#End Region

#Region " Valvivio Comms Code "

#End Region


    ''' <summary>
    ''' Index -1 yields one filler record and leaves Index as it was. Otherwise Index is a cursor
    ''' into UpldCardArray: records are taken from it until the payload limit is reached, and Index
    ''' is moved on so the next call carries on from there. datalen is added to but never reset
    ''' here, so the caller must zero it before building a new package.
    ''' </summary>
    Public Sub CreateUpdateCardPackage(ByRef Index As Integer, ByRef CPkg As String, ByRef PKgLen As Integer, ByRef PkgChkSum As Long, ByRef datalen As Integer, ByVal EGroup As Integer, ByVal UpdateAllCards As Boolean)
        Dim tmpcount As Integer
        Dim counter As Integer
        Dim upperbound As Long = UBound(UpldCardArray)
        Dim upldstatus As String = Nothing

        Dim tmpuploaddatalength As Integer = ELV_FLOOR_SECURE 'Original KPDXL byte count for both RS232/422 and IP

        ' CPkg, PKgLen and PkgChkSum restart for each chunk; PKgLen counts records, not bytes.
        CPkg = Nothing
        PKgLen = 0
        PkgChkSum = 0

        Dim tmpinputdata As String

        Dim max_payload_size As Integer = 1260

        ' The filler record is zero bytes except at positions SETPANEL_AUXOUTPUTNAMES and 16,
        ' which hold byte 16; it is returned before Index is touched.
        If Index = -1 Then

            For tmpcount = 1 To tmpuploaddatalength
                If tmpcount = SETPANEL_AUXOUTPUTNAMES Or tmpcount = 16 Then
                    tmpinputdata = Chr(16)
                Else
                    tmpinputdata = Chr(0)
                End If

                CPkg = CPkg & tmpinputdata
                datalen = datalen + 1
                PkgChkSum = PkgChkSum + AscB(CChar(tmpinputdata))

                ' A byte value of 16 is written twice, and both copies go into datalen and the
                ' checksum. For example, record bytes 0,16,0 become 0,16,16,0, add 4 to datalen
                ' and add 32 to the sum.
                If AscB(CChar(tmpinputdata)) = 16 Then
                    CPkg = CPkg & tmpinputdata
                    datalen = datalen + 1
                    PkgChkSum = PkgChkSum + 16
                End If
            Next
            PKgLen = PKgLen + 1

            Exit Sub
        End If


        If Index <= upperbound Then

            For tmpcount = Index To upperbound

                ' upldstatus is Nothing, and VB string comparison treats Nothing as an empty
                ' string, so entries that are Nothing or empty are skipped without being counted.
                If UpldCardArray(tmpcount) <> upldstatus Then

                    For counter = 1 To tmpuploaddatalength

                        'Card IDs are formatted in exactly the same way as the offline packages
                        'created by the application.
                        tmpinputdata = ChrW(AscB(CChar(Mid(UpldCardArray(tmpcount), counter, 1))))

                        CPkg = CPkg & tmpinputdata
                        datalen = datalen + 1
                        PkgChkSum = PkgChkSum + AscB(CChar((tmpinputdata)))

                        If AscB(CChar(tmpinputdata)) = 16 Then
                            CPkg = CPkg & tmpinputdata
                            datalen = datalen + 1
                            PkgChkSum = PkgChkSum + 16
                        End If

                    Next
                    PKgLen = PKgLen + 1

                    ' The check runs after a record is appended, and it stops when one more
                    ' unescaped record would take datalen past 1260. For example, at datalen 1250
                    ' any record longer than 10 bytes stops the loop.
                    If datalen + ELV_FLOOR_SECURE > max_payload_size Then
                        Exit For
                    End If
                End If
            Next


            ' After Exit For, tmpcount is the last index used; after the loop completes it is
            ' upperbound + 1. The end-marker record is therefore added only when the last entry
            ' has been consumed.
            If UpdateAllCards = True And tmpcount >= upperbound Then
                For counter = 1 To tmpuploaddatalength

                    ' The end marker has spaces at the two positions that the filler record sets
                    ' to 16, 255 at positions 22–24 in 17-byte mode, and zeros everywhere else.
                    If counter = SETPANEL_AUXOUTPUTNAMES Or counter = 16 Then
                        tmpinputdata = Chr(32)
                    ElseIf In17ByteMode = True AndAlso (counter = 22 OrElse counter = 23 OrElse counter = 24) Then
                        tmpinputdata = ChrW(255)
                    Else
                        tmpinputdata = Chr(0)
                    End If

                    CPkg = CPkg & tmpinputdata
                    datalen = datalen + 1
                    PkgChkSum = PkgChkSum + AscB(CChar(tmpinputdata))

                    If AscB(CChar(tmpinputdata)) = 16 Then
                        CPkg = CPkg & tmpinputdata
                        datalen = datalen + 1
                        PkgChkSum = PkgChkSum + 16
                    End If

                Next
                PKgLen = PKgLen + 1

            End If

        End If

        ' This makes Index point at the first entry not yet sent. After a full pass it becomes
        ' upperbound + 2, which tells later calls that nothing is left.
        Index = tmpcount + 1:

    End Sub

    ''' <summary>
    ''' Walks UpldCardArray from Index in the same way as CreateUpdateCardPackage, but records are
    ''' DOOR_UNLOCK_ALL_PANELS characters long in 17-byte mode and 8 otherwise. No end marker is
    ''' added, and Index is left unchanged when it starts past the array end.
    ''' </summary>
    Public Sub CreateDelCardPackage(ByRef Index As Integer, ByRef CPkg As String, ByRef PKgLen As Integer, ByRef PkgChkSum As Long, ByRef datalen As Integer)

        Dim tmpcount As Integer
        Dim counter As Integer
        Dim upperbound As Long = UBound(UpldCardArray)
        Dim upldstatus As String = Nothing

        CPkg = Nothing
        PKgLen = 0
        PkgChkSum = 0
        Dim tmpuploaddatalength As Integer = If(In17ByteMode = True, DOOR_UNLOCK_ALL_PANELS, 8)

        If Index <= upperbound Then
            For tmpcount = Index To upperbound
                If UpldCardArray(tmpcount) <> upldstatus Then

                    For counter = 1 To tmpuploaddatalength
                        ' Each character becomes a byte through AscB, and a byte of 16 is doubled,
                        ' with both copies counted in datalen and PkgChkSum.
                        CPkg = CPkg & ChrW(AscB(CChar(Mid(UpldCardArray(tmpcount), counter, 1))))
                        datalen = datalen + 1
                        PkgChkSum = PkgChkSum + AscB(CChar(Mid(UpldCardArray(tmpcount), counter, 1)))

                        If AscB(CChar(Mid(UpldCardArray(tmpcount), counter, 1))) = 16 Then
                            CPkg = CPkg & ChrW(AscB(CChar(Mid(UpldCardArray(tmpcount), counter, 1))))
                            PkgChkSum = PkgChkSum + 16
                            datalen = datalen + 1
                        End If

                    Next counter
                    PKgLen = PKgLen + 1

                    ' The record that crosses the limit stays in the chunk; the test only prevents
                    ' further records from being added.
                    If datalen + 3 >= READERACCESS_STATUS Then Exit For
                End If
            Next

            Index = tmpcount + 1:
        End If

    End Sub

    ''' <summary>
    ''' Wraps the body in pkg as: 16,2 header, SNum, command byte, 255, record count, body, then
    ''' 16,3, the two length bytes and the two checksum bytes. It expects PkgChkSum and datalen to
    ''' already hold the body totals produced by one of the Create methods.
    ''' </summary>
    Public Sub MakeCardPackage(ByVal VoidCard As Integer, ByRef pkg As String, ByRef PKgLen As Integer, ByRef PkgChkSum As Long, ByRef datalen As Integer, ByRef SNum As String, ByVal UpdateAllCards As Boolean)

        Dim tmppkg As String
        If UpdateAllCards = True Then
            ' The command byte is "G" (71) for a full update; otherwise VoidCard chooses 37 when
            ' it is nonzero and 56 when it is zero. The same value is added to the checksum.
            tmppkg = Chr(16) & Chr(2) & SNum & "G" & ChrW(255) & ChrW(PKgLen)
            PkgChkSum = PkgChkSum + 16 + 2 + 71 + 255 + PKgLen
        Else
            tmppkg = Chr(16) & Chr(2) & SNum & ChrW(IIf(VoidCard, 37, 56)) & ChrW(255) & ChrW(PKgLen)
            PkgChkSum = PkgChkSum + 16 + 2 + IIf(VoidCard, 37, 56) + 255 + PKgLen
        End If

        datalen = datalen + 5
        ' A record count of 16 is doubled, just as body bytes are.
        If PKgLen = 16 Then
            datalen = datalen + 1
            tmppkg = tmppkg & Chr(16)
            PkgChkSum = PkgChkSum + 16
        End If
        Dim tmpcount As Integer

        ' SNum is counted as exactly 7 bytes, both in the sum and in datalen, and its bytes are
        ' not doubled.
        For tmpcount = 1 To 7
            PkgChkSum = PkgChkSum + AscB(CChar(Mid(SNum, tmpcount, 1)))
        Next
        datalen = datalen + 7

        ' These are the 16,3 trailer bytes. At this point datalen covers everything before the
        ' length field.
        PkgChkSum = PkgChkSum + 16 + 3
        datalen = datalen + 2

        ' The length is sent low byte first. For example, datalen 300 gives lByte 44 and hByte 1.
        ' Both bytes go into the checksum, and an escaped 16 adds one more 16 to the sum.
        Dim lByte As Integer = datalen Mod 256
        Dim hByte As Integer = (datalen \ 256) Mod 256

        PkgChkSum = PkgChkSum + lByte + hByte
        Dim stlByte As String = Chr(16) & Chr(3) & ChrW(lByte)
        If lByte = 16 Then
            stlByte = stlByte & Chr(16)
            PkgChkSum = PkgChkSum + 16
        End If
        stlByte = stlByte & ChrW(hByte)
        If hByte = 16 Then
            stlByte = stlByte & Chr(16)
            PkgChkSum = PkgChkSum + 16
        End If

        ' For example, a sum of 1000 gives 232 then 3. A checksum byte of 16 is doubled on the
        ' wire but is not added back into the sum.
        Dim lCksum As Integer = PkgChkSum Mod 256
        Dim hCksum As Integer = (PkgChkSum \ 256) Mod 256

        Dim stChkSum As String

        ' stChkSum starts as Nothing, and VB concatenation treats it as an empty string.
        stChkSum = stChkSum & ChrW(lCksum)
        If lCksum = 16 Then
            stChkSum = stChkSum & Chr(16)
        End If
        stChkSum = stChkSum & ChrW(hCksum)
        If hCksum = 16 Then
            stChkSum = stChkSum & Chr(16)
        End If
        pkg = tmppkg & pkg & stlByte & stChkSum

    End Sub

    ''' <summary>
    ''' Forwards the card id and status to CreatePackage with SETPANEL_UPLOADCHANGEDCARDS. Any error
    ''' jumps to the label at the end and is dropped without being logged.
    ''' </summary>
    Public Sub SetCardUploadStatus(ByRef thisstatus As String, ByRef thiscardid As String, ByRef Site_ID As Guid, ByRef Panel_ID As Guid)
        On Error GoTo CreateNewCardArray_Error
        Dim thisPassword As String = Nothing
        CreatePackage(SETPANEL_UPLOADCHANGEDCARDS, thiscardid, 0, 0, thisPassword, thisstatus, Panel_ID, Site_ID)

CreateNewCardArray_Error:
    End Sub

    ''' <summary>
    ''' Always builds a single record of ELV_FLOOR_SECURE bytes and leaves Index unchanged.
    ''' Positions SETPANEL_AUXOUTPUTNAMES and 16 hold a doubled byte 16 when Index is -1, and spaces
    ''' otherwise. As in the other builders, datalen is only added to.
    ''' </summary>
    Public Sub CreateDeleteAllCardPackage(ByRef Index As Integer, ByRef CPkg As String, ByRef PKgLen As Integer, ByRef PkgChkSum As Long, ByRef datalen As Integer)
        Dim tmpcount As Integer
        Dim tmpinputdata As String
        CPkg = Nothing
        PKgLen = 0
        PkgChkSum = 0

        For tmpcount = 1 To ELV_FLOOR_SECURE
            If tmpcount = SETPANEL_AUXOUTPUTNAMES Or tmpcount = &H10 Then
                If Index = -1 Then
                    tmpinputdata = Chr(16)
                Else
                    tmpinputdata = Chr(Asc(" "))
                End If
            Else
                tmpinputdata = Chr(0)
            End If

            CPkg = CPkg & tmpinputdata
            datalen = datalen + 1
            PkgChkSum = PkgChkSum + AscB(CChar(tmpinputdata))

            If AscB(CChar(tmpinputdata)) = 16 Then
                CPkg = CPkg & tmpinputdata
                datalen = datalen + 1
                PkgChkSum = PkgChkSum + 16
            End If

        Next tmpcount
        PKgLen = PKgLen + 1

    End Sub

    ''' <summary>
    ''' Reads a flag byte from the panel and returns True when the second character of the last 8
    ''' characters of its LongToBinary string is "1". It returns False when a poll fails or the
    ''' string is shorter than 8 characters.
    ''' </summary>
    Public Function CheckIfCardCountDownEnabled(ByVal SerialNumber As String, ByVal ACUType As Integer) As Boolean
        Dim hpwd As String = String.Empty
        Dim tmpflagbyte As String = String.Empty
        Dim b As String
        Dim cardcountdownstatus As String

        Select Case ACUType

            ' These ACU types are always read from address 32848, one byte long.
            Case 3, 10, 12, 13, 14
                If PollPanelTypeStatus(SerialNumber, hpwd, 32848, 1, 0, 0, tmpflagbyte) Then

                    b = LongToBinary(AscB(CChar(tmpflagbyte)), True, False)
                    If Len(b) > 7 Then
                        b = Right(b, 8)
                        If Mid(b, 2, 1) = "1" Then
                            Return True
                        End If
                    End If
                End If

            Case Else
                Dim upgradedpanel As Boolean = False
                ' Other types first read 6 bytes at 33008. When the third and fourth characters of
                ' their calcden2hex string parse with Val to 6 or more, the flag is read from
                ' address 246 instead.
                If PollPanelTypeStatus(SerialNumber, hpwd, 33008, 6, 0, 0, tmpflagbyte) Then
                    cardcountdownstatus = calcden2hex(AscB(CChar(Mid(tmpflagbyte, 1, 1)))) & calcden2hex(AscB(CChar(Mid(tmpflagbyte, 2, 1)))) & calcden2hex(AscB(CChar(Mid(tmpflagbyte, 3, 1)))) & calcden2hex(AscB(CChar(Mid(tmpflagbyte, 4, 1)))) & calcden2hex(AscB(CChar(Mid(tmpflagbyte, 5, 1)))) & calcden2hex(AscB(CChar(Mid(tmpflagbyte, 6, 1))))

                    If Val(Mid(cardcountdownstatus, 3, 2)) >= 6 Then
                        upgradedpanel = True
                    End If
                End If
                If upgradedpanel = True Then
                    If PollPanelTypeStatus(SerialNumber, hpwd, 246, 1, 0, 0, tmpflagbyte) Then
                        ' tmpflagbyte now holds the byte value as digit text, which is why
                        ' IsNumeric and CLng follow.
                        tmpflagbyte = AscB(CChar(tmpflagbyte))
                        If IsNumeric(tmpflagbyte) Then
                            b = LongToBinary(CLng(tmpflagbyte), False, False)
                            If Len(b) > 7 Then
                                b = Right(b, 8)
                                If Mid(b, 2, 1) = "1" Then
                                    Return True
                                End If
                            End If
                        End If
                    End If
                Else
                    If (PollPanelTypeStatus(SerialNumber, hpwd, 32848, 1, 0, 0, tmpflagbyte)) Then
                        b = LongToBinary(AscB(CChar(tmpflagbyte)), True, False)
                        cardcountdownstatus = ""
                        If Len(b) > 7 Then
                            b = Right(b, 8)
                            ' The reversed string's 7th character is b's 2nd character, so this
                            ' tests the same position as the other branches.
                            For i = 8 To 1 Step -1
                                cardcountdownstatus = cardcountdownstatus & Mid(b, i, 1)
                            Next
                            If Mid(cardcountdownstatus, 7, 1) = "1" Then
                                Return True
                            End If
                        End If

                    End If
                End If
        End Select

        Return False
    End Function

    ''' <summary>
    ''' Reuses the open socket when the address and port match, reconnecting only if it has dropped.
    ''' Otherwise it closes the socket, unlocks the component if needed, and connects again.
    ''' usingnic records that the network link is the current transport.
    ''' </summary>
    Public Sub OpenNICPort(ByRef thisipaddress As String, ByRef showtmpsiteid As Guid, ByRef thisPort As String)
        Dim thisSuccess As Boolean
        Dim thisSyncMode As Boolean = False
        Dim timeoutMilliseconds As Short = 10000

        usingnic = True

        If Socket.RemoteIpAddress = thisipaddress AndAlso Socket.RemotePort = thisPort Then
            If Not Socket.IsConnected Then
                thisSuccess = Socket.Connect(thisipaddress, thisPort, thisSyncMode, timeoutMilliseconds)
                Socket.MaxReadIdleMs = SendRecWaitTimer
                Socket.MaxSendIdleMs = 5000 'CRC-2323 - Change timeout value from 4 mins to 5 secs
            End If

        Else

            If Socket.IsConnected Then
                Socket.Close(timeoutMilliseconds)
            End If

            ' When unlocking fails, the method returns before the failure log below runs.
            If Socket.IsUnlocked() Then
                thisSuccess = True

            Else
                thisSuccess = Socket.UnlockComponent(kUnlock)

            End If

            If thisSuccess Then
                Socket.StringCharset = "uft-8"

                thisSuccess = Socket.Connect(thisipaddress, thisPort, thisSyncMode, timeoutMilliseconds)
                Socket.MaxReadIdleMs = SendRecWaitTimer
                Socket.MaxSendIdleMs = 5000 'CRC-2323 - Change timeout value from 4 mins to 5 secs
            Else
                Exit Sub
            End If

        End If

        ' Success is judged only by the socket state, not by thisSuccess.
        If Not Socket.IsConnected Then
            EventLog1.WriteEntry("Failed to open Network Port " & thisipaddress & ":" & thisPort, EventLogEntryType.Error)
        End If

    End Sub

    ''' <summary>
    ''' TBPS 0 selects 57600 baud and 1 selects 115200, both with no parity, 8 data bits and 1 stop
    ''' bit; any other value leaves tmpbaud as Nothing. An open port with identical settings is
    ''' kept. Otherwise the port is closed and reopened, and errors are collected by On Error Resume
    ''' Next and checked afterward.
    ''' </summary>
    Public Sub OpenComPort(ByRef CPort As Integer, ByRef TBPS As Integer, ByRef showtmpsiteid As Guid)
        Dim tmpbaud As String = Nothing
        usingnic = False
        With valvivioSerialPort
            Select Case TBPS
                Case 0 : tmpbaud = "57600,n,8,1"
                Case 1 : tmpbaud = "115200,n,8,1"
            End Select

            On Error Resume Next

            .NullDisgard = False
            .EOFChar = 255

            If .PortOpen Then
                If .Settings = tmpbaud AndAlso _
                    .CommPort = CPort AndAlso _
                    .PortExists Then

                    Exit Sub

                Else
                    .PortOpen = False

                End If

            End If

            .Settings = tmpbaud
            .CommPort = CPort
            .PortOpen = True

            ' Err.Number covers every statement since On Error Resume Next, including the property
            ' sets, so a failure anywhere in that block is logged once with the port and settings.
            If Err.Number = 0 Then

            Else
                If Not String.IsNullOrWhiteSpace(Err.Description) Then
                    EventLog1.WriteEntry(String.Format("Communications Error: {0}{1}{2}{3}", Str(CPort), tmpbaud, Environment.NewLine, Err.Description))
                End If
            End If

            On Error GoTo 0 'Cancel error trap
        End With
    End Sub

    ''' <summary>
    ''' Sends the go-online package (the CYVORIA variant when IsCYVORIA is set) up to three times. A
    ''' failed send or a CheckAck result of -3 gives 0 and returns at once.
    ''' </summary>
    Public Sub UnlockUnit(ByRef SNum As String, ByRef Password As String, ByRef Succ As Integer)

        Dim PkgStr As String

        PkgStr = GsAssembleDataPackage(If(IsCYVORIA, CYVORIA_GO_ONLINE, GO_ONLINE), SNum, Password)

        Succ = 0
        Dim counter As Integer = 0
        While counter < 3 And Succ = 0
            CancelPackage()

            ' s starts False because Succ is 0 here, and CInt of True is -1, so a successful send
            ' makes Succ -1.
            Dim s As Boolean = Succ <> 0
            Senddata(PkgStr, s)
            Succ = CInt(s)

            If Succ Then
                Succ = CheckAck()

                If Succ = -3 Then
                    Succ = 0
                    Exit Sub
                End If

                ' A TOGGLE_TZON acknowledgement is passed back unchanged. Any other value becomes
                ' -1 if it equals MemoryViewer, which ends the loop, or 0, which makes it retry.
                If Succ = TOGGLE_TZON Then
                    Succ = TOGGLE_TZON
                Else
                    Succ = CInt(Succ = MemoryViewer)
                End If
            Else
                Succ = 0

                Exit Sub
            End If
            counter = counter + 1
        End While
    End Sub

    ''' <summary>
    ''' Uses the same three-try handshake as UnlockUnit with GO_OFFLINE and an empty password, but
    ''' has no TOGGLE_TZON case.
    ''' </summary>
    Public Sub LockUnit(ByRef SNum As String, ByRef Succ As Integer)

        Dim i As Integer
        Dim PkgStr As String

        PkgStr = GsAssembleDataPackage(GO_OFFLINE, SNum, "")

        Succ = 0 : i = 0
        While (i < 3) And (Succ = 0)

            CancelPackage()

            Dim s As Boolean = Succ <> 0
            Senddata(PkgStr, s)
            Succ = CInt(s)

            If Succ = 0 Then Exit While

            Succ = CheckAck()

            If Succ = -3 Then Succ = 0 : Exit While

            Succ = CInt(Succ = MemoryViewer)

            i = i + 1

        End While

    End Sub

    ''' <summary>
    ''' Uploads the stored panel password, then (except for ACU types 3, 10 and 12) the option flag
    ''' bytes, then the site's anti-passback reset time, each through CreatePackage. Nothing is sent
    ''' when the panel has no password.
    ''' </summary>
    Public Sub SetUploadACUPassword(ByRef Site_ID As Guid, ByRef Panel_ID As Guid, ByVal ACUType As Integer)

        ' Any error ends the method and is passed to the caller, so the packages after the failing step are not sent.
        On Error GoTo SetUploadACUPassword_Error

        Dim newACUPassword As String = ""
        Dim upackage As String
        Dim pvalue As String

        'Get Credentials from DB

        Using conn As System.Data.Common.DbConnection = DAL.Common.GetNewConnection
            Using cmd As System.Data.Common.DbCommand = DAL.Common.GetNewCommand("SELECT Password FROM Panel WHERE ID = @Panel_ID", conn)
                cmd.Parameters.Add(DAL.Common.CreateParameterWithValue("@Panel_ID", DbDataType.UniqueIdentifier, 16, Panel_ID))
                conn.Open()
                Using rdr As System.Data.Common.DbDataReader = cmd.ExecuteReader
                    If rdr.HasRows Then
                        rdr.Read()
                        newACUPassword = CStr(rdr("Password"))
                    End If
                End Using
                conn.Close()
            End Using
        End Using

        If Not String.IsNullOrEmpty(newACUPassword) Then
            pvalue = ""
            upackage = Nothing

            ' The trimmed password has a carriage return appended, is padded by PadN to 7, and is
            ' followed by byte 3.
            upackage = PadN(RTrim(newACUPassword) & Chr(13), 7) & Chr(3)

            CreatePackage(SETPANEL_NEWPASSWORD, 1288, 0, 8, pvalue, upackage, Panel_ID, Site_ID)

            Select Case ACUType
                'CRC-2538 - Only need to skip sending for SmartPoint panels
                Case 3, 10, 12 'SmartPoint
                    Exit Sub
            End Select

            ' Valvivio Portocols - card count & options
            Dim KeyFlags As Byte = &H0    'Setting the byte value flags
            Dim Flags As String = "00111111"

            ' command and adapter are shared class fields, so they are overwritten here. Fill
            ' opens and closes the new connection itself.
            command = DAL.Common.GetNewCommand("SELECT * FROM Panel WHERE ID = @Panel_ID ", DAL.Common.GetNewConnection)
            command.Parameters.Add(DAL.Common.CreateParameterWithValue("@Panel_ID", DbDataType.UniqueIdentifier, 16, Panel_ID))
            adapter.SelectCommand = command
            Dim dt As New DataTable
            adapter.Fill(dt)

            If dt.Rows.Count > 0 Then

                Dim row As DataRow = dt.Rows(0)

                If Not row Is Nothing Then

                    ' KeyFlags starts at 0 and each bit is toggled once, so Xor acts as a set. For
                    ' example, IOCBComms and CardCountdown true with SupervisionMode 1 gives &H80
                    ' + &H40 + &H02 = &HC2.
                    If row("IOCBComms") = True Then KeyFlags = KeyFlags Xor &H80
                    If row("CardCountdown") = True Then KeyFlags = KeyFlags Xor &H40
                    If row("LockdownLED") = True Then KeyFlags = KeyFlags Xor &H20
                    If row("ReaderLED") = True Then KeyFlags = KeyFlags Xor &H10
                    If row("ExtendedEntryRelay") = True Then KeyFlags = KeyFlags Xor &H8
                    If row("CardLockoutSkip") = True Then KeyFlags = KeyFlags Xor &H4

                    'Panel Test Type
                    Select Case row("SupervisionMode")
                        Case 0
                            KeyFlags = KeyFlags Xor &H1
                            KeyFlags = KeyFlags Xor &H2
                        Case 1
                            KeyFlags = KeyFlags Xor &H2
                    End Select

                    ' Each jumper digit is inverted and "01" is put in front. For example,
                    ' "110000" becomes "001111" and then "01001111", which calcbin2den turns into
                    ' the second byte.
                    If Not IsDBNull(row("ReaderJumpers")) Then

                        Flags = ZPad(row("ReaderJumpers").ToString, 6)

                        For thisindex As Integer = 1 To 6

                            If Mid(Flags, thisindex, 1) = "0" Then
                                Mid(Flags, thisindex, 1) = "1"

                            ElseIf Mid(Flags, thisindex, 1) = "1" Then
                                Mid(Flags, thisindex, 1) = "0"

                            End If

                        Next
                        Flags = "01" & Flags
                    End If

                Else
                    KeyFlags = KeyFlags Xor &H1
                    KeyFlags = KeyFlags Xor &H2

                End If

                upackage = ChrW(KeyFlags) & ChrW(calcbin2den(Flags))

                CreatePackage(SETPANEL_NEWPASSWORD, 246, 0, 2, pvalue, upackage, Panel_ID, Site_ID)

            End If

            ' send action to anti-passback
            pvalue = Nothing
            upackage = Nothing

            'CRC-2538 - Use new resetantipassbacktime value
            Using conn As System.Data.Common.DbConnection = DAL.Common.GetNewConnection
                Using cmd As System.Data.Common.DbCommand = DAL.Common.GetNewCommand("SELECT ResetAntiPassbackTime FROM Site WHERE ID = @Site_ID", conn)
                    cmd.Parameters.Add(DAL.Common.CreateParameterWithValue("@Site_ID", DbDataType.UniqueIdentifier, 16, Site_ID))
                    conn.Open()
                    Using rdr As System.Data.Common.DbDataReader = cmd.ExecuteReader
                        If rdr.HasRows Then
                            rdr.Read()
                            'CRC-3712 - AADC-1999 - Addresses an exception which caused the SiteControl screen not to load. The
                            'issue lay in the loss of visibility of the '-2' setting in the 'ResetAntiPassbackTime' field. This is because
                            'after re-saving the '-2' setting by the user via the main SiteControl screen, the value becomes '-1' in the
                            'database and a ChrW version of the value must be used to send to the panels.
                            If rdr("ResetAntiPassbackTime") = -1 Then
                                pvalue = ChrW(255)
                            Else
                                pvalue = ChrW(CInt(rdr("ResetAntiPassbackTime")))
                            End If
                        End If
                    End Using
                    conn.Close()
                End Using
            End Using


            ' The timer value is passed in the sixth argument, the slot that carried the payload
            ' in the earlier calls. If the site row is missing, pvalue stays Nothing and is still
            ' sent.
            CreatePackage(SetAntiPassBackResetTimer, 151, 0, 1, upackage, pvalue, Panel_ID, Site_ID)

        End If
        Exit Sub

SetUploadACUPassword_Error:
        ' Re-raises with the original number, source and description so the caller sees the first
        ' failure.
        Err.Raise(Err.Number, Err.Source, Err.Description)
    End Sub

    ''' <summary>
    ''' Sends the trigger-card-count package up to three times, then reads the reply with
    ''' ReceiveDataPkg and checks it with VerifyData. A reply checksum of -3 skips verification.
    ''' </summary>
    Public Sub TriggerCardCount(ByRef tmpserialnumber As String, ByRef tmpacupass As String, ByRef succup As Integer)
        Dim counter As Integer
        Dim svrpackagemem As Long
        Dim svrcheckSum As Integer
        Dim svrpackage As String

        CancelPackage()

        svrpackage = GsAssembleDataPackage(TRIGGER_CARDCOUNT, tmpserialnumber, tmpacupass)

        succup = 0
        counter = 0
        While counter < 3 And succup = 0
            Dim s As Boolean = (succup <> 0)
            Senddata(svrpackage, s)
            succup = CInt(s)
            counter = counter + 1
        End While

        svrpackage = vbNullString

        If succup <> -3 Then
            ReceiveDataPkg(tmpserialnumber, svrpackagemem, svrcheckSum, False)

            If svrcheckSum = -3 Then
                svrpackage = vbNullString
                GoTo nocommserialnumber
            End If

            svrcheckSum = 0

            VerifyData(tmpserialnumber, svrpackagemem, 0, svrcheckSum)

        End If

nocommserialnumber:

        ' After the -3 jump, svrcheckSum is still -3, which is nonzero, so the pending package is
        ' cancelled. An empty serial number cancels it too.
        If (Len(tmpserialnumber) = 0) Or svrcheckSum Then
            CancelPackage()
        End If
    End Sub

    ''' <summary>
    ''' The passed tmpsvrpackage is replaced by a new command-154 package. After up to three sends,
    ''' the method waits until commloc() is nonzero or five seconds have passed, then returns
    ''' CheckAck's result.
    ''' </summary>
    Public Function ElevatorFloorControl(ByVal tmpsvrpackageserial As String, ByVal tmpsvrpackage As String, ByVal tmpsvrpackagememamount As Long, ByVal tmpSecureFloor As Boolean) As Integer

        Dim Succ As Integer

        tmpsvrpackage = gsAssembleDataPackageElvFloorControl(154, tmpsvrpackageserial, tmpsvrpackagememamount, tmpSecureFloor)
        Succ = 0

        Dim cnt As Integer = 0
        Dim dTimer As Single
        While cnt < 3 And Succ = 0
            Dim s As Boolean = Succ <> 0
            Senddata(tmpsvrpackage, s)
            Succ = CInt(s)
            cnt = cnt + 1
        End While


        ' Timer counts seconds since midnight, so the inner check catches the wrap. For example,
        ' starting at 86399 and reading 1 after midnight, dTimer (86399) is greater than 6, so it
        ' becomes -2, and the wait ends once Timer exceeds 3.
        dTimer = Timer()
        Do Until Timer > dTimer + 5 Or (commloc() <> 0)
            If dTimer > Timer + 5 Then

                dTimer = Timer - 3
            End If
        Loop
        If cnt Then
            ElevatorFloorControl = CheckAck()
        Else
            ElevatorFloorControl = 0
        End If
        ' control elevators for a floor

    End Function
    ''' <summary>
    ''' Sends the lockdown toggle for LDState with the same three-try loop and returns CheckAck's
    ''' result, without the wait used in ElevatorFloorControl.
    ''' </summary>
    Public Function ToggleLD(ByVal tmpsvrpackageserial As String, ByVal tmpsvrpackage As String, ByRef LDState As Boolean) As Integer

        Dim Succ As Integer

        tmpsvrpackage = gsAssembleDataPackageToggleLD(TOGGLE_LD, tmpsvrpackageserial, LDState)
        Succ = 0

        Dim cnt As Integer = 0
        While cnt < 3 And Succ = 0
            Dim s As Boolean = Succ <> 0
            Senddata(tmpsvrpackage, s)
            Succ = CInt(s)
            cnt = cnt + 1
        End While

        If cnt Then
            ToggleLD = CheckAck()
        Else
            ToggleLD = 0
        End If

    End Function

#Region "ValviVio Protocol"

#Region "Pending File Upload"

#End Region

#Region " Report Comms "


#End Region



#End Region
End Class
