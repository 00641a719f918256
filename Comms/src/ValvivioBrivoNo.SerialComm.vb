' Builds, sends and checks byte-stuffed data frames for a controller panel reached either over a
' Chilkat Socket or over a serial port, with the flag usingnic choosing the path. The assemble and
' MakeGroupPackage routines each return a frame laid out as 0x10 0x02, a seven-character serial
' number, an opcode, a payload, 0x10 0x03, a length low/high pair and a checksum low/high pair. In
' that frame a 0x10 byte in a stuffed field is followed by a second 0x10, and the checksum counts
' stuffed length bytes but never the checksum's own stuffing. Commprint sends one byte at a time
' and CheckAck polls ReceivePkg and reads the filled RecPkg buffer. VerifyData takes a received
' frame apart again from the end, and CreatePackage stores an outgoing package through the
' InsertServerPackage procedure.
Imports Chilkat
Imports Comm64
Imports System.ServiceProcess
Imports System.Threading

Partial Class ValvivioBrivoNo
    Inherits System.ServiceProcess.ServiceBase

#Region "Opcodes"



#End Region

#Region "Serial Comm functions"

    ''' <summary>
    ''' Works backwards from the end of PkgData, peeling off checksum high, checksum low, length
    ''' high and length low. It then checks them against the remaining length and against the
    ''' caller-supplied PkgChkSum, unstuffs the body and strips the outer two-character pairs.
    ''' PkgData is rewritten in place, and DataErr comes back as 0 on success, 2 on an opcode or "N"
    ''' reply mismatch, or -1 otherwise.
    ''' </summary>
    Public Sub VerifyData(ByRef PkgData As String, ByRef PkgChkSum As Integer, ByRef OpCode As Integer, ByRef DataErr As Integer)
        Dim pkglen As Integer
        Dim PkgLenHigh As Integer
        Dim PkgLenLow As Integer
        Dim PkgChkSumHigh As Integer
        Dim PkgChkSumLow As Integer
        Dim ind As Integer


        ' Preset to failure so that every early Exit Sub below, including the nested pkglen > 0
        ' tests running out of data, reports -1; in that case PkgData keeps whatever trailer bytes
        ' were already cut off.
        DataErr = -1
        If Len(PkgData) = 0 Then
            ' An empty package counts as valid only when the caller expected a zero checksum.
            DataErr = If(PkgChkSum > 0, -1, 0)
            Exit Sub
        End If

        pkglen = Len(PkgData)
        If pkglen = 0 Then Exit Sub
        ' A trailer byte equal to 16 must arrive doubled, so its preceding character must also be
        ' 16 and is dropped with it; a lone 16 clears PkgData and fails.
        PkgChkSumHigh = AscB(Mid(PkgData, pkglen, 1))
        PkgData = Left(PkgData, pkglen - 1)
        pkglen = pkglen - 1
        If pkglen > 0 Then
            If PkgChkSumHigh = 16 Then
                If AscB(Mid(PkgData, pkglen, 1)) = 16 Then
                    PkgData = Left(PkgData, pkglen - 1)
                    pkglen = pkglen - 1
                Else
                    DataErr = -1
                    PkgData = vbNullString
                    Exit Sub
                End If
            End If
            PkgChkSumLow = AscB(Mid(PkgData, pkglen, 1))
            PkgData = Left(PkgData, pkglen - 1)
            pkglen = pkglen - 1
            If pkglen > 0 Then
                If PkgChkSumLow = 16 Then
                    If AscB(Mid(PkgData, pkglen, 1)) = 16 Then
                        PkgData = Left(PkgData, pkglen - 1)
                        pkglen = pkglen - 1
                    Else
                        DataErr = -1
                        PkgData = vbNullString
                        Exit Sub
                    End If
                End If
                ' Same peel-and-unstuff step for the two length bytes, which sit before the
                ' checksum bytes on the wire.
                PkgLenHigh = AscB(Mid(PkgData, pkglen, 1))
                PkgData = Left(PkgData, pkglen - 1)
                pkglen = pkglen - 1
                If pkglen > 0 Then
                    If PkgLenHigh = 16 Then
                        If AscB(Mid(PkgData, pkglen, 1)) = 16 Then
                            PkgData = Left(PkgData, pkglen - 1)
                            pkglen = pkglen - 1
                        Else
                            DataErr = -1
                            PkgData = vbNullString
                            Exit Sub
                        End If
                    End If
                    PkgLenLow = AscB(Mid(PkgData, pkglen, 1))
                    PkgData = Left(PkgData, pkglen - 1)
                    pkglen = pkglen - 1
                    If pkglen > 0 Then
                        If PkgLenLow = 16 Then
                            If AscB(Mid(PkgData, pkglen, 1)) = 16 Then
                                PkgData = Left(PkgData, pkglen - 1)
                                pkglen = pkglen - 1
                            Else
                                DataErr = -1
                                PkgData = vbNullString
                                Exit Sub
                            End If
                        End If
                        ' The declared length is compared with what is left, which is still the
                        ' stuffed body. For example, length bytes 0x0A and 0x00 need exactly 10
                        ' remaining characters, and PkgChkSum 291 must have arrived as low 35 and
                        ' high 1.
                        If CBool(CBool(PkgLenHigh * 256 + PkgLenLow = pkglen) And CBool(PkgChkSumHigh = (PkgChkSum \ 256 Mod 256)) And CBool(PkgChkSumLow = (PkgChkSum Mod 256))) Then
                            DataErr = 0
                            pkglen = Len(PkgData) ' verify checksum
                            ind = 0

                            ' Collapses each doubled 16 into one. The kept 16 is stepped past by
                            ' the next increment, so 16 16 16 16 becomes 16 16 and not a single
                            ' 16.
                            Do While ind < pkglen
                                ind = ind + 1
                                If AscB(Mid(PkgData, ind, 1)) = 16 AndAlso AscB(Mid(PkgData, ind + 1, 1)) = 16 Then
                                    pkglen = pkglen - 1
                                    PkgData = Left(PkgData, ind) & Mid(PkgData, ind + 2)
                                End If
                            Loop
                            pkglen = Len(PkgData)
                            ' Four characters are about to be cut from the ends, so anything of
                            ' four or fewer leaves no payload.
                            If pkglen <= 4 Then
                                PkgData = vbNullString
                                DataErr = -1
                                Exit Sub
                            End If
                            ' Drops the first two and last two characters, i.e. the leading 0x10
                            ' 0x02 pair and the trailing 0x10 0x03 pair of the frame layout.
                            PkgData = Mid(PkgData, 3, pkglen - 4)
                            pkglen = Len(PkgData)
                            ' OpCode 0 skips the opcode check entirely. Any other value except 73
                            ' must equal the first payload byte, which is then removed; a mismatch
                            ' gives DataErr 0 Or 2, that is 2.
                            If OpCode <> 0 Then
                                If OpCode <> 73 Then
                                    If AscB(Left(PkgData, 1)) = OpCode Then
                                        PkgData = Mid(PkgData, 2)
                                        DataErr = 0
                                    Else
                                        DataErr = DataErr Or 2
                                        PkgData = vbNullString
                                        Exit Sub
                                    End If
                                Else
                                    ' For opcode 73 the payload is left as is, and only a reply of
                                    ' exactly Chr(6) followed by "N" is treated as a refusal.
                                    If PkgData = Chr(6) & "N" Then
                                        DataErr = DataErr Or 2
                                        PkgData = vbNullString
                                        Exit Sub
                                    End If
                                End If
                            End If
                        Else
                            DataErr = -1
                            PkgData = vbNullString
                            Exit Sub
                        End If
                    End If
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Sends the pair 0x10 0x18 three times, six bytes in all, each through its own Commprint call
    ''' so it takes the same socket or serial route as other output.
    ''' </summary>
    Public Sub CancelPackage()
        Dim Text As String
        Dim PkgLen As Integer
        Dim i As Integer
        Text = Chr(&H10) & Chr(&H18)
        Text = Text + Text + Text
        PkgLen = Len(Text)
        For i = 1 To PkgLen
            Commprint(Mid(Text, i, 1))
        Next i
    End Sub

    ''' <summary>
    ''' Collects incoming bytes until enough have arrived or the poll count runs out. It then looks
    ''' for a 149,16,2 or 149,16,3 marker and returns the byte code that follows the marker, or -3
    ''' when nothing usable arrived.
    ''' </summary>
    Public Function CheckAck()
        Dim L As Long
        Dim strCntrl1 As String
        Dim strCntrl2 As String
        Dim Result As String
        Dim temp As String

        Dim response As String = Nothing
        Dim ByteResponse() As Byte = Nothing

        strCntrl1 = Chr(149) & Chr(16) & Chr(2)
        strCntrl2 = Chr(149) & Chr(16) & Chr(3)
        Dim i As Integer = 1

        Dim pollcounter As Integer = 0

        While True

            ' ReceivePkg is expected to refill RecPkg on each call; its bytes are appended, so
            ' data split over several reads is joined.
            ReceivePkg()

            If RecPkg.Length > 0 Then
                Dim originalLength = If(ByteResponse Is Nothing, 0, ByteResponse.Length)
                Array.Resize(ByteResponse, originalLength + RecPkg.Length)
                Array.Copy(RecPkg, 0, ByteResponse, originalLength, RecPkg.Length)
            End If

            ' Stops as soon as at least SETPANEL_ACUNAME bytes are held; otherwise it keeps
            ' polling until i passes SETPANEL_MASTERPIN, with i starting at 1.
            If Not ByteResponse Is Nothing AndAlso ByteResponse.Length >= SETPANEL_ACUNAME Then
                Exit While
            End If

            ' The pause between polls applies only to the serial path; the socket path polls back
            ' to back.
            If Not usingnic Then
                Thread.Sleep(SendRecWaitTimer)
            End If

            i = i + 1
            If i > SETPANEL_MASTERPIN Then
                Exit While
            End If

        End While


        If Not ByteResponse Is Nothing Then

            While ByteResponse.Length > pollcounter

                If pollcounter >= ByteResponse.Length Then

                    Exit While

                End If

                ' The byte becomes its decimal text, then an Integer, then a character, so each
                ' byte maps to the code point 0–255 of the same value.
                Dim currentChar As String = ByteResponse(pollcounter)
                pollcounter = pollcounter + 1

                response = response & ChrW(CType(currentChar, Integer))

            End While

            ' When only one marker occurs, the bitwise Or equals that marker's position and the
            ' response is cut to start there; zero means neither was found.
            pollcounter = InStr(response, strCntrl1) Or InStr(response, strCntrl2)
            If (pollcounter) Then
                response = Mid(response, pollcounter)
            Else
                ' Without a marker, a long response is cut to its last nine characters, and a
                ' shorter one is kept whole.
                If Len(response) > SETPANEL_ACUNAME Then
                    response = Right(response, 9)
                End If
            End If

        Else
            Return -3
        End If


        If Len(response) = 0 Then
            Result = ("")
            If Trim(Result) <> "" Then
                If (UCase(Trim(Result)) = "YES") Then
                End If
            End If
            Return -3
        End If
        ' Position 4 is the first character after the three-character marker when a marker was
        ' found.
        Return AscB(Mid(response, 4, 1))
    End Function

    ''' <summary>
    ''' Picks the ALARM_ACK or TRANS_ACK opcode for the panel serial SNum, builds the frame through
    ''' GsAssembleDataPackage and hands it to Senddata.
    ''' </summary>
    Public Sub SendACK(ByRef SNum As String, ByRef Alarms As Boolean)
        Dim Package As String
        Dim Datafound As Integer
        If Alarms Then
            Package = GsAssembleDataPackage(ALARM_ACK, SNum)
        Else
            Package = GsAssembleDataPackage(TRANS_ACK, SNum)
        End If
        Datafound = 0
        Senddata(Package, Datafound)
    End Sub
    ''' <summary>
    ''' Wraps a caller-built data block in header and tail. On entry Package holds the data, PKgLen
    ''' its length and ChkSum its byte sum. PKgLen and ChkSum are updated through ByRef and Package
    ''' is replaced by the full frame.
    ''' </summary>
    Public Sub MakeGroupPackage(ByRef SNum As String, ByRef Package As String, ByRef PKgLen As Integer, ByRef ChkSum As Long, ByVal MemLoc As Long)
        Dim Ind As Integer
        Dim lenind As Integer
        Dim LocLow As Integer
        Dim LocHigh As Integer
        Dim PkgLenLow As Integer
        Dim PkgLenHigh As Integer
        Dim Skiplenind As Integer
        Dim Header As String

        ' MemLoc and PKgLen are split little-endian; for example, MemLoc 300 gives low 44 and high
        ' 1.
        LocLow = MemLoc Mod 256
        LocHigh = (MemLoc \ 256) Mod 256
        PkgLenLow = PKgLen Mod 256
        PkgLenHigh = (PKgLen \ 256) Mod 256

        ' The header's length bytes come from the incoming data length, before the header bytes
        ' and any stuffing are added; only the tail carries the final length.
        Header = Chr(&H10) & Chr(&H2) & SNum & Chr(&H16) & ChrW(LocLow) & ChrW(LocHigh) & ChrW(PkgLenLow) & ChrW(PkgLenHigh) & ChrW(&H3)  ' 10hex + stx + panel id + 16hex +locationLowbyte
        ' 16, 2, 22 and 3 are the fixed header bytes 0x10, 0x02, 0x16 and 0x03; the loop below
        ' adds the seven serial characters, so SNum needs at least seven.
        ChkSum = ChkSum + 16 + 2 + 22 + LocLow + LocHigh + PkgLenLow + PkgLenHigh + 3 'Adding the ChkSum as calculated above.
        For Ind = 1 To 7 ' this For loop is to calculate the checksum of Serial Number.
            ChkSum = ChkSum + AscB(Mid(SNum, Ind, 1))
        Next Ind
        PKgLen = PKgLen + SETPANEL_ACUNAME + 7  ' Pkglen contains total length of the card data sent in the Input parameter; added stx+sernum+16hex+ loclow+locHi+pkglowbyte+pkghighbyte 
        Skiplenind = SETPANEL_MASTERPIN
        ' Scans header positions SETPANEL_MASTERPIN to SETPANEL_READERNAMES. Skiplenind moves one
        ' extra place after each inserted 0x10, so it tracks the shifted header, and each
        ' insertion counts toward both length and checksum.
        For lenind = SETPANEL_MASTERPIN To SETPANEL_READERNAMES   ' for loop is for inserting 10 before each 10 occurance
            If AscB(Mid(Header, Skiplenind, 1)) = 16 Then
                Header = Left(Header, Skiplenind) & Chr(&H10) & Mid(Header, Skiplenind + 1)
                PKgLen = PKgLen + 1
                ChkSum = ChkSum + 16
                Skiplenind = Skiplenind + 1
            End If
            Skiplenind = Skiplenind + 1
        Next lenind
        ' Recomputed after stuffing, so the tail length includes the inserted bytes.
        PkgLenLow = PKgLen Mod 256
        PkgLenHigh = (PKgLen \ 256) Mod 256
        ChkSum = ChkSum + 16 + 3 + PkgLenLow + PkgLenHigh ' adding 10 + 03 +data to the chksum value
        Dim sDLE As String = Chr(&H10)
        ' The 0x10 0x03 and the length bytes, plus a duplicate 0x10 after a length byte equal to
        ' 16, are all in the checksum already summed above.
        Dim tail_part As String = Chr(&H10) & Chr(&H3) & ChrW(PkgLenLow)
        If PkgLenLow = 16 Then
            tail_part = tail_part & sDLE
            ChkSum = ChkSum + 16
        End If

        tail_part = tail_part & ChrW(PkgLenHigh)
        If PkgLenHigh = 16 Then
            tail_part = tail_part & sDLE
            ChkSum = ChkSum + 16
        End If

        ' The checksum bytes are stuffed too, but the extra 0x10 cannot be summed into the
        ' checksum it follows.
        Dim ChkSumLow As Integer
        Dim ChkSumHigh As Integer
        ChkSumLow = ChkSum Mod 256
        ChkSumHigh = (ChkSum \ 256) Mod 256
        tail_part = tail_part & ChrW(ChkSumLow)
        If ChkSumLow = 16 Then
            tail_part = tail_part & sDLE
        End If
        tail_part = tail_part & ChrW(ChkSumHigh)
        If ChkSumHigh = 16 Then
            tail_part = tail_part & sDLE
        End If

        Package = Header + Package + tail_part
    End Sub
    ''' <summary>
    ''' Maps the request to an Answer code and inserts one row through InsertServerPackage for the
    ''' given site and panel. All failures are caught and written to the console, so the caller sees
    ''' no error.
    ''' </summary>
    Public Sub CreatePackage(requestedaction As Integer, ByRef memlocation As String, ByRef MemBank As Long, ByRef memamount As Long, ByRef Answer As String, ByRef rpackage As String, ByRef Panel_ID As Guid, ByVal Site_ID As Guid)
        Try
            Dim cquery As String

            ' For card uploads, Answer becomes "WAIT" if the caller passed any text and "NULL" if
            ' it passed an empty string.
            If (requestedaction = SETPANEL_UPLOADALLCARDS) Or (requestedaction = SETPANEL_UPLOADCHANGEDCARDS) Then
                If Answer <> "" Then

                    Answer = "WAIT"
                Else
                    Answer = "NULL"
                End If
            Else
                Select Case requestedaction
                    ' Actions 0 to 7, CLIENTTEST_PANELS and DOOR_TIMEDUNLOCK get "-P"; every other
                    ' non-upload action gets "+P".
                    Case 0 To 7, CLIENTTEST_PANELS, DOOR_TIMEDUNLOCK
                        Answer = "-P"
                    Case Else
                        Answer = "+P"
                End Select
            End If


            If rpackage = vbNullString Then
                rpackage = vbNullString
            Else
                rpackage = rpackage

            End If

            cquery = "EXEC [InsertServerPackage] @ID = @NewID, @Site_ID = @Site_ID, @Panel_ID = @Panel_ID, @Package = @Package, @RequestedAction = @Action, @MemoryLocation = @Location, @MemoryBank = @Bank, @Answer = @Answer, @MemoryAmount = @Amount;"

            ' For changed-card uploads the insert runs only while fewer than two ServerPackage
            ' rows already exist for this panel and memory location.
            If requestedaction = SETPANEL_UPLOADCHANGEDCARDS Then
                cquery = String.Format("IF (SELECT COUNT(*) FROM ServerPackage WHERE Panel_ID = @Panel_ID AND MemoryLocation = @Location ) < 2 BEGIN {0} END ", cquery, memlocation)
            End If

            Using cn As System.Data.Common.DbConnection = DAL.Common.GetNewConnection()
                Using cm As System.Data.Common.DbCommand = DAL.Common.GetNewCommand(cquery, cn)
                    ' Each call gets a fresh GUID as the row ID; an empty package or answer is
                    ' stored as database NULL instead of an empty string.
                    cm.Parameters.Add(DAL.Common.CreateParameterWithValue("@NewID", DbDataType.UniqueIdentifier, 16, Guid.NewGuid))
                    cm.Parameters.Add(DAL.Common.CreateParameterWithValue("@Site_ID", DbDataType.UniqueIdentifier, 16, Site_ID))
                    cm.Parameters.Add(DAL.Common.CreateParameterWithValue("@Panel_ID", DbDataType.UniqueIdentifier, 16, Panel_ID))
                    cm.Parameters.Add(DAL.Common.CreateParameterWithValue("@Package", DbDataType.NVarChar, 4000, If(rpackage <> vbNullString, rpackage, DBNull.Value)))
                    cm.Parameters.Add(DAL.Common.CreateParameterWithValue("@Action", DbDataType.Int, 4, requestedaction))
                    cm.Parameters.Add(DAL.Common.CreateParameterWithValue("@Location", DbDataType.NVarChar, SETPANEL_TZ, memlocation))
                    cm.Parameters.Add(DAL.Common.CreateParameterWithValue("@Bank", DbDataType.Int, 4, MemBank))
                    cm.Parameters.Add(DAL.Common.CreateParameterWithValue("@Amount", DbDataType.Int, 4, memamount))
                    cm.Parameters.Add(DAL.Common.CreateParameterWithValue("@Answer", DbDataType.NVarChar, 500, If(Answer <> vbNullString, Answer, DBNull.Value)))

                    cn.Open()
                    cm.ExecuteNonQuery()
                    cn.Close()
                End Using
            End Using


        Catch ex As Exception
            ' The exception is only printed; the connection is still released by the Using blocks.
            Console.WriteLine(ex.ToString)
        End Try

    End Sub


    ''' <summary>
    ''' Sends only the first character of pswhat, as one byte, through the socket when usingnic is
    ''' set or through the serial port otherwise.
    ''' </summary>
    Public Sub Commprint(ByVal pswhat As String)

        Dim bytedata() As Byte = New Byte(0) {}

        bytedata(0) = AscB(pswhat)

        If usingnic Then
            Socket.SendBytes(bytedata)
        Else
            ' Serial write errors are caught and dropped, and the write result is not passed back.
            Try 'write data

                If valvivioSerialPort.writeBytes(bytedata) <> 0 Then

                End If

            Catch ex As Exception

            End Try

        End If

    End Sub

    ''' <summary>
    ''' A request of zero or less returns an empty string without touching the socket; otherwise it
    ''' returns at most plToGet characters. It reads from Socket whatever usingnic says.
    ''' </summary>
    Public Function Comminput(ByVal plToGet As Integer) As String
        If plToGet <= 0 Then Return ""

        Return Socket.ReceiveStringMaxN(plToGet)


    End Function
    ''' <summary>
    ''' Reports Socket.ReceivedCount; it does not look at the serial port.
    ''' </summary>
    Public Function commloc() As Integer
        Return Socket.ReceivedCount
    End Function

    ''' <summary>
    ''' Builds a command frame for opcode piOpCode and serial psSNum. For the go-online opcodes it
    ''' adds a seven-character password field ending in a carriage return; every other opcode sends
    ''' no payload.
    ''' </summary>
    Public Function GsAssembleDataPackage(piOpCode As Short, psSNum As String, Optional psPWord As String = "") As String

        ' 10hex+stx+id code+opcode+optional password+10hex+etx+number of data bytes (low byte+high byte)+checksum (low byte+high byte)

        Dim psSNumtemp As String

        Dim liDataLen As Short
        Dim liCharLen As Short
        Dim liCtr As Short
        Dim liCheckSum As Integer

        Dim liDataLenLo As Short
        Dim liDataLenHi As Short

        Dim liChkSumLo As Short
        Dim liChkSumHi As Short

        Dim retVal As String


        psSNumtemp = psSNum
        ' Base data length before any password bytes; the loop below adds one per password
        ' character and one per inserted 0x10.
        liDataLen = SETPANEL_DOORNAMES
        ' The opcode and the trailing 0x10 0x03 are summed here, the serial characters next.
        ' Neither the serial nor the opcode byte is stuffed.
        liCheckSum = SETPANEL_AUXOUTPUTNAMES + piOpCode + &H10 + &H3
        liCharLen = 1
        While liCharLen <= 7         ' check sum calculation; 
            liCheckSum = liCheckSum + AscB(Mid(psSNumtemp, liCharLen, 1))
            liCharLen = liCharLen + 1
        End While


        If ((piOpCode = GO_ONLINE) OrElse (piOpCode = GO_ONLINEKEPP) OrElse (piOpCode = CYVORIA_GO_ONLINE)) Then

            ' The trimmed password gets a carriage return and is passed through PadN with 7 before
            ' its bytes are counted.
            psPWord = PadN(RTrim(psPWord) + Chr(13), 7)
            liCharLen = 0
            ' The loop bound is fixed at the start, so inserted 0x10 copies add no iterations.
            ' liCharLen jumps past each copy, so the next pass reads the next original character.
            For liCtr = 1 To CType(Len(psPWord), Short)
                liCharLen = liCharLen + 1
                liDataLen = liDataLen + 1
                liCheckSum = liCheckSum + AscB(Mid(psPWord, liCharLen, 1))
                If (AscB(Mid(psPWord, liCharLen, 1)) = &H10) Then
                    'insert another &H10 
                    psPWord = Left(psPWord, liCharLen) + ChrW(&H10) + Mid(psPWord, liCharLen + 1)
                    liCheckSum = liCheckSum + &H10
                    liCharLen = liCharLen + 1
                    liDataLen = liDataLen + 1
                End If
            Next liCtr

        Else
            ' Password bytes are dropped for every other opcode, so they never reach the frame or
            ' the checksum.
            psPWord = vbNullString
        End If

            'break up checksum and data length:
        liDataLenLo = liDataLen Mod 256
        ' Length split little-endian, and both bytes go into the checksum; for example, a length
        ' of 272 gives low 16 and high 1, and that low 16 is then doubled.
        liDataLenHi = (liDataLen \ 256) Mod 256
        liCheckSum = liCheckSum + liDataLenHi + liDataLenLo
        retVal = ChrW(liDataLenLo)
        If (liDataLenLo = &H10) Then
            retVal = retVal + Chr(&H10)
            liCheckSum = liCheckSum + &H10
        End If

        retVal = retVal + ChrW(liDataLenHi)
        If (liDataLenHi = &H10) Then
            retVal = retVal + Chr(&H10)
            liCheckSum = liCheckSum + &H10
        End If


            'break up checksum
        liChkSumLo = liCheckSum Mod 256

        ' Checksum split the same way; for example, 300 gives low 44 and high 1, and a byte equal
        ' to 16 gets a following 0x10 that is not summed.
        liChkSumHi = (liCheckSum \ 256) Mod 256

        retVal = retVal + ChrW(liChkSumLo)
        If (liChkSumLo = &H10) Then
            retVal = retVal + Chr(&H10)
        End If

        retVal = retVal + ChrW(liChkSumHi)
        If (liChkSumHi = &H10) Then
            retVal = retVal + Chr(&H10) ' add another &H10 to the checksum
        End If


            'assemble parts:

        Return Chr(&H10) & Chr(2) & psSNumtemp & ChrW(piOpCode) & psPWord & Chr(&H10) & Chr(3) + retVal
    End Function

    ''' <summary>
    ''' Builds a frame with one layout byte after the opcode: 0x80 when LockDownState is true, 0x7F
    ''' when false. Neither value is 0x10, so the payload needs no stuffing.
    ''' </summary>
    Public Function gsAssembleDataPackageToggleLD(piOpCode As Integer, psSiteNum As String, ByRef LockDownState As Boolean) As String
        Dim Package As String
        Dim psSiteNumtemp As String

        Dim liCtr As Integer
        Dim retVal As String
        Dim liDataLen As Integer
        Dim liCheckSum As Long
        Dim TempCheckSum As Integer
        Dim lizeroop As String

        Dim liDataLenLo As Integer
        Dim liDataLenHi As Integer

        Dim liChkSumLo As Integer
        Dim liChkSumHi As Integer
        Dim piLayout As Long
        Dim piLayout0 As Long = &H7F
        Dim piLayout1 As Long = &H80

        psSiteNumtemp = psSiteNum
        ' The fixed data length is SETPANEL_AUXINPUTNAMES whatever the layout byte; only the
        ' checksum differs between the two states.
        liDataLen = SETPANEL_AUXINPUTNAMES
        If LockDownState Then
            liCheckSum = SETPANEL_AUXOUTPUTNAMES + piOpCode + piLayout1 + &H10 + &H3        'next 10 should be part of the dataset as hex 10=dec 16

        Else
            liCheckSum = SETPANEL_AUXOUTPUTNAMES + piOpCode + piLayout0 + &H10 + &H3        'next 10 should be part of the dataset as hex 10=dec 16
        End If


        For liCtr = 1 To 7
            liCheckSum = liCheckSum + AscB(Mid(psSiteNumtemp, liCtr, 1))
        Next liCtr


        ' lizeroop stays an empty string, so it adds nothing between payload and trailer.
        lizeroop = vbNullString

        liDataLenLo = liDataLen Mod 256
        liDataLenHi = (liDataLen \ 256) Mod 256

        liCheckSum = liCheckSum + liDataLenLo + liDataLenHi

        retVal = ChrW(liDataLenLo)

        If liDataLenLo = &H10 Then
            retVal = retVal & Chr(&H10)
            liCheckSum = liCheckSum + &H10
        End If

        retVal = retVal & ChrW(liDataLenHi)

        If liDataLenHi = &H10 Then
            retVal = retVal & Chr(&H10)
            liCheckSum = liCheckSum + &H10
        End If

        ' As in the other builders, the length bytes' stuffing is summed but the checksum's own
        ' stuffing is not.
        liChkSumLo = (liCheckSum) Mod 256
        retVal = retVal & ChrW(liChkSumLo)

        If liChkSumLo = &H10 Then
            retVal = retVal & Chr(&H10)  ' add third &H10 to the checksum

        End If

        liChkSumHi = (liCheckSum \ 256) Mod 256
        retVal = retVal & ChrW(liChkSumHi)

        If liChkSumHi = &H10 Then
            retVal = retVal & Chr(&H10)
            ' add third &H10 to the checksum

        End If
        If LockDownState Then
            Package = Chr(&H10) + Chr(2) & psSiteNumtemp & ChrW(piOpCode) & ChrW(piLayout1) & lizeroop + Chr(&H10) & Chr(3) & retVal
        Else
            Package = Chr(&H10) + Chr(2) & psSiteNumtemp & ChrW(piOpCode) & ChrW(piLayout0) & lizeroop + Chr(&H10) & Chr(3) & retVal
        End If

        Return Package


    End Function


    ''' <summary>
    ''' Builds a clock-sync frame whose payload is the first SETPANEL_ACUNAME characters of
    ''' SyncDateTime, each 0x10 among them doubled.
    ''' </summary>
    Public Function gsAssembleDataPackageSyncClock(piOpCode As Integer, psSiteNum As String, SyncDateTime As String) As String
        Dim psSiteNumtemp As String

        Dim liCtr As Integer
        Dim lizeroop As String
        Dim retVal As String
        Dim liDataLen As Integer
        Dim liCheckSum As Long
        Dim TempCheckSum As Integer
        Dim liDayOfWeek As Integer
        Dim liHour As Integer
        Dim liMinute As Integer
        Dim liSecond As Integer
        Dim liMonth As Integer
        Dim liDay As Integer
        Dim liYear As Integer

        Dim liDataLenLo As Integer
        Dim liDataLenHi As Integer

        Dim liChkSumLo As Integer
        Dim liChkSumHi As Integer

        Dim StrSpace As String
        psSiteNumtemp = psSiteNum
        ' Base data length of 22, raised by one for each 0x10 found in the time text.
        liDataLen = 22
        liCheckSum = SETPANEL_AUXOUTPUTNAMES + piOpCode + &H10 + &H3        'next 10 should be part of the dataset as hex 10=dec 16

        For liCtr = 1 To 7
            liCheckSum = liCheckSum + AscB(Mid(psSiteNumtemp, liCtr, 1))
        Next liCtr
        StrSpace = ""

        ' Reads exactly SETPANEL_ACUNAME characters, so SyncDateTime must be at least that long. A
        ' doubled 0x10 adds 16 twice to the checksum, once for the byte and once for its copy.
        For liCtr = 1 To SETPANEL_ACUNAME
            If (Asc(Mid(SyncDateTime, liCtr, 1)) = &H10) Then
                liDataLen = liDataLen + 1
                StrSpace = StrSpace & Mid(SyncDateTime, liCtr, 1) & Chr(&H10)
                liCheckSum = liCheckSum + AscB(Mid(SyncDateTime, liCtr, 1)) + &H10
            Else
                StrSpace = StrSpace & Mid(SyncDateTime, liCtr, 1)
                liCheckSum = liCheckSum + AscB(Mid(SyncDateTime, liCtr, 1))
            End If
        Next liCtr

        ' The stuffed copy replaces the parameter, so any characters past the first
        ' SETPANEL_ACUNAME are left out of the frame.
        SyncDateTime = StrSpace     ' Assign sdate with added return as replacing 10 with 1010
        lizeroop = vbNullString

        liDataLenLo = liDataLen Mod 256
        liDataLenHi = (liDataLen \ 256) Mod 256

        liCheckSum = liCheckSum + liDataLenLo + liDataLenHi

        retVal = ChrW(liDataLenLo)

        If liDataLenLo = &H10 Then
            retVal = retVal & Chr(&H10)
            liCheckSum = liCheckSum + &H10
        End If

        retVal = retVal & ChrW(liDataLenHi)

        If liDataLenHi = &H10 Then
            retVal = retVal & Chr(&H10)
            liCheckSum = liCheckSum + &H10
        End If

        liChkSumLo = (liCheckSum) Mod 256
        retVal = retVal & ChrW(liChkSumLo)

        If liChkSumLo = &H10 Then
            retVal = retVal & Chr(&H10)  ' add third &H10 to the checksum

        End If

        liChkSumHi = (liCheckSum \ 256) Mod 256
        retVal = retVal & ChrW(liChkSumHi)

        If liChkSumHi = &H10 Then
            retVal = retVal & Chr(&H10)
            ' add third &H10 to the checksum

        End If



        ' Frame order matches GsAssembleDataPackage, with the stuffed time text in the password
        ' position.
        Return Chr(&H10) & Chr(2) + psSiteNumtemp & ChrW(piOpCode) & SyncDateTime & lizeroop & Chr(&H10) & Chr(3) + retVal


    End Function

    ''' <summary>
    ''' Builds an elevator frame carrying a floor byte and a state byte: 0x00 when FloorSecured is
    ''' true and 0x80 when false.
    ''' </summary>
    Public Function gsAssembleDataPackageElvFloorControl(piOpCode As Integer, psECUSerialNum As String, FloorNumber As Long, FloorSecured As Boolean) As String
        Dim Package As String
        Dim psSiteNumtemp As String
        Dim liCtr As Integer
        Dim retVal As String
        Dim liDataLen As Integer
        Dim liCheckSum As Long
        Dim lizeroop As String
        Dim liDataLenLo As Integer
        Dim liDataLenHi As Integer
        Dim liChkSumLo As Integer
        Dim liChkSumHi As Integer
        Dim piLayout As Long


        psSiteNumtemp = psECUSerialNum
        ' Normal data length; a floor byte of 0x10 is sent twice and uses SETPANEL_READERNAMES
        ' instead.
        liDataLen = SETPANEL_SUPINPUTNAMES
        If FloorNumber = &H10 Then
            piLayout = &H10
            liDataLen = SETPANEL_READERNAMES
            If FloorSecured Then
                ' Both copies of the doubled 0x10 floor byte are summed, the same rule used for
                ' stuffed length bytes.
                liCheckSum = SETPANEL_AUXOUTPUTNAMES + piOpCode + piLayout + piLayout + &H00 + &H10 + &H3    'next 10 should be part of the dataset as hex 10=dec 16
            Else
                liCheckSum = SETPANEL_AUXOUTPUTNAMES + piOpCode + piLayout + piLayout + &H80 + &H10 + &H3    'next 10 should be part of the dataset as hex 10=dec 16
            End If
        Else
            If FloorSecured Then
                liCheckSum = SETPANEL_AUXOUTPUTNAMES + piOpCode + FloorNumber + &H00 + &H10 + &H3      'next 10 should be part of the dataset as hex 10=dec 16

            Else
                liCheckSum = SETPANEL_AUXOUTPUTNAMES + piOpCode + FloorNumber + &H80 + &H10 + &H3    'next 10 should be part of the dataset as hex 10=dec 16

            End If
        End If
        ' The first seven characters of psECUSerialNum go into the checksum unstuffed, as in the
        ' other builders.
        For liCtr = 1 To 7
            liCheckSum = liCheckSum + AscB(Mid(psSiteNumtemp, liCtr, 1))
        Next liCtr
        lizeroop = vbNullString
        liDataLenLo = liDataLen Mod 256
        liDataLenHi = (liDataLen \ 256) Mod 256
        liCheckSum = liCheckSum + liDataLenLo + liDataLenHi

        retVal = ChrW(liDataLenLo)

        If liDataLenLo = &H10 Then
            retVal = retVal & Chr(&H10)
            liCheckSum = liCheckSum + &H10
        End If

        retVal = retVal & ChrW(liDataLenHi)

        If liDataLenHi = &H10 Then
            retVal = retVal & Chr(&H10)
            liCheckSum = liCheckSum + &H10
        End If
        liChkSumLo = (liCheckSum) Mod 256
        retVal = retVal & ChrW(liChkSumLo)

        If liChkSumLo = &H10 Then
            retVal = retVal & Chr(&H10)  ' add third &H10 to the checksum


        End If

        liChkSumHi = (liCheckSum \ 256) Mod 256
        retVal = retVal & ChrW(liChkSumHi)

        If liChkSumHi = &H10 Then
            retVal = retVal & Chr(&H10)
            ' add third &H10 to the checksum

        End If
        ' The frame must repeat the same branch as the checksum, so each case writes exactly the
        ' bytes that were summed.
        If FloorNumber = &H10 Then
            piLayout = &H10
            If FloorSecured Then
                Package = Chr(&H10) & Chr(2) & psSiteNumtemp & ChrW(piOpCode) & ChrW(piLayout) & ChrW(piLayout) & Chr(0) & lizeroop & Chr(&H10) & Chr(3) & retVal
            Else
                Package = Chr(&H10) & Chr(2) & psSiteNumtemp & ChrW(piOpCode) & ChrW(piLayout) & ChrW(piLayout) & ChrW(128) & lizeroop & Chr(&H10) & Chr(3) & retVal
            End If
        Else
            If FloorSecured Then
                Package = Chr(&H10) & Chr(2) & psSiteNumtemp & ChrW(piOpCode) & ChrW(FloorNumber) & Chr(0) & lizeroop & Chr(&H10) & Chr(3) & retVal
            Else
                Package = Chr(&H10) & Chr(2) & psSiteNumtemp & ChrW(piOpCode) & ChrW(FloorNumber) & ChrW(128) & lizeroop & Chr(&H10) & Chr(3) & retVal
            End If
        End If
        Return Package


    End Function
#End Region

End Class
