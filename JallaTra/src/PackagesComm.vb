' Builds, sends, receives and checks the framed byte packets used to talk to an ECU over either a
' network socket or a serial port, and records server packages in a database. A frame is a string
' of byte-valued characters: DLE STX, a site number, an opcode and parameters, DLE ETX, then a
' little-endian length and an additive checksum, with 16 bytes among the parameters and trailer
' doubled. The builder functions return such strings; SendPackage passes one to Senddata, which
' writes it byte by byte through Commprint, and then calls CheckAck. Incoming bytes are fetched by
' ReceivePkg into the shared RecPkg buffer, assembled into a frame by ReceiveDataPkg and checked
' and unwrapped by VerifyData, which needs the checksum ReceiveDataPkg produced. When
' reverseNetworking is set, sent bytes are encrypted and received ones decrypted in place.
Imports System.Threading
Imports System.Data.SqlClient
Imports System.IO.Ports
Imports JallaTra.Enums

''' <summary>
''' All members are Shared, and the transport, buffers and flags they use (usingnic,
''' reverseNetworking, Socket, valvivioSerialPort, RecPkg, the encrypt and decrypt vectors,
''' SendRecWaitTimer) are not fields of this class, so every caller works on the same state.
''' </summary>
Class PackagesComm

#Region "Creating Packets"
    ''' <summary>
    ''' Escapes the payload and totals its checksum, then lets MakeUpdatePackage wrap it in a header
    ''' and trailer; pkg is replaced by the finished frame. The scan sums each AscB value and, after
    ''' every 16, inserts a second 16 that is also added to the sum. Pkglen keeps the unescaped
    ''' count, so the header length field describes the raw payload. Example: a payload with AscB
    ''' values 5, 16, 7 becomes 5, 16, 16, 7 with checksum 44 and Pkglen 3.
    ''' </summary>
    Public Shared Sub CreateUploadPackage(SNum As String, ByRef pkg As String, MemLoc As Int64, MemBank As Integer)
        Dim Pkglen As Integer
        Dim temp As Integer
        Dim PkgChkSum As Int64
        Dim cnt As Integer
        Dim chrVal As Integer
        'makes an int out of a string
        Pkglen = Len(pkg)

        cnt = Pkglen
        'increase length with number of dle's
        'expand 16's
        PkgChkSum = 0
        temp = 0
        ' cnt grows with each inserted 16 so the loop still reaches the end of the lengthened
        ' string, and temp steps over the inserted copy so it is not escaped again.
        Do Until temp = cnt
            temp = temp + 1
            chrVal = AscB(Mid(pkg, temp, 1))

            PkgChkSum = PkgChkSum + chrVal
            If chrVal = 16 Then
                pkg = Left(pkg, temp) + Chr(16) + Mid(pkg, temp + 1)
                PkgChkSum = PkgChkSum + 16
                cnt = cnt + 1
                temp = temp + 1
            End If
        Loop

        ' The sum passed on already covers the payload; MakeUpdatePackage adds the header and
        ' trailer bytes to it.
        MakeUpdatePackage(SNum, pkg, PkgChkSum, Pkglen, MemLoc, MemBank)
    End Sub
    ''' <summary>
    ''' This is a package generator for uploading things from the ECU.
    ''' </summary>
    ''' <param name="SNum">The site number to be used</param>
    ''' <param name="Package">This is returned to whatever called it with the data package created.</param>
    ''' <param name="MemLoc">The memory location that we would like to tell the ECU to retrieve from.</param>
    ''' <param name="NumBytes">The number of bytes the ECU will send back to us.</param>
    ''' <param name="Bank">The bank in memory that this is located.</param>
    Public Shared Sub CreateDownloadPackage(SNum As String, ByRef Package As String, MemLoc As Int64, NumBytes As Integer, Bank As Integer)
        ' Builds a fixed 17-byte read request: DLE STX, a seven-character site number, opcode 73,
        ' address low and high, byte count low and high, bank, DLE ETX, followed by the length and
        ' checksum trailer. Only the five parameter bytes and the trailer are escaped.
        Dim MemLoc1 As Integer
        Dim MemLoc2 As Integer
        Dim tNumBytes As Integer
        Dim tNumBytes2 As Integer
        Dim temp As Integer
        Dim cnt As Integer

        Dim PkgCHK As Int64
        Dim PkgLen As Integer

        ' Splits values into little-endian byte pairs: MemLoc 4660 gives low byte 52 and high byte
        ' 18; anything above 65535 loses its upper bits.
        MemLoc1 = MemLoc Mod 256
        MemLoc2 = (MemLoc \ 256) Mod 256
        tNumBytes = NumBytes Mod 256
        tNumBytes2 = (NumBytes \ 256) Mod 256

        Package = Chr(16) + Chr(2) + SNum + Chr(73) + ChrW(MemLoc1) + ChrW(MemLoc2) + ChrW(tNumBytes) _
            + ChrW(tNumBytes2) + ChrW(Bank) + Chr(16) + Chr(3)
        ' The checksum is the plain sum of the unescaped frame bytes from the first DLE through
        ' ETX; the site number is added below.
        PkgCHK = 16 + 2 + 73 + MemLoc1 + MemLoc2 + tNumBytes + tNumBytes2 + Bank + 16 + 3
        ' 17 = 2 (DLE STX) + 7 (site) + 1 (opcode) + 5 parameters + 2 (DLE ETX).
        PkgLen = 17

        ' Reads exactly seven characters of SNum, so the site number is expected to be seven
        ' characters long.
        For temp = 1 To 7
            PkgCHK = PkgCHK + AscB(Mid(SNum, temp, 1))
        Next

        ' Positions 11 to 15 hold the five parameter bytes; cnt tracks the real position as each
        ' inserted 16 shifts the rest right, while temp only counts five iterations.
        cnt = 11
        For temp = 11 To 15
            If AscB(Mid(Package, cnt, 1)) = 16 Then
                Package = Left(Package, cnt) + Chr(16) + Mid(Package, cnt + 1)
                PkgLen = PkgLen + 1
                PkgCHK = PkgCHK + 16
                cnt = cnt + 1
            End If
            cnt = cnt + 1
        Next

        ' Unlike CreateUploadPackage, this length counts the inserted escape bytes, so it equals
        ' the on-wire length through DLE ETX.
        tNumBytes = PkgLen Mod 256
        tNumBytes2 = (PkgLen \ 256) Mod 256
        ' Length bytes enter the checksum at their value, and an escaped 16 adds a further 16 for
        ' the inserted copy.
        PkgCHK = PkgCHK + tNumBytes + tNumBytes2
        Package = Package + ChrW(tNumBytes)
        If tNumBytes = 16 Then
            Package = Package + Chr(16)
            PkgCHK = PkgCHK + 16
        End If
        Package = Package + ChrW(tNumBytes2)
        If tNumBytes2 = 16 Then
            Package = Package + Chr(16)
            PkgCHK = PkgCHK + 16
        End If

        ' MemLoc1 and MemLoc2 are reused for the checksum low and high bytes; a 16 here is doubled
        ' on the wire but not added to the checksum, because the sum is already final.
        MemLoc1 = PkgCHK Mod 256
        MemLoc2 = (PkgCHK \ 256) Mod 256
        Package = Package + ChrW(MemLoc1)
        If MemLoc1 = 16 Then Package = Package + Chr(16)
        Package = Package + ChrW(MemLoc2)
        If MemLoc2 = 16 Then Package = Package + Chr(16)
    End Sub


    ''' <summary>
    ''' Wraps an already-built payload in a group frame: it prepends DLE STX, the site number,
    ''' opcode 22, address low and high, payload length low and high and a byte 3, then appends DLE
    ''' ETX with length and checksum. ChkSum and PKgLen are ByRef accumulators: on entry they should
    ''' hold the payload's sum and length, and on return they hold the totals for the whole frame.
    ''' Payload bytes are not escaped here.
    ''' </summary>
    Public Shared Sub MakeGroupPackage(ByRef SNum As String, ByRef Package As String, ByRef PKgLen As Integer, ByRef ChkSum As Long, MemLoc As Int64)
        Dim temp As Integer
        Dim pos As Integer
        Dim MemLoc1 As Integer
        Dim MemLoc2 As Integer
        Dim ByteLen As Integer
        Dim ByteLen2 As Integer
        'makes an upload package
        MemLoc1 = MemLoc Mod 256
        MemLoc2 = (MemLoc \ 256) Mod 256
        ' The header length field takes the payload length before the header is counted in.
        ByteLen = PKgLen Mod 256
        ByteLen2 = (PKgLen \ 256) Mod 256

        Package = Chr(16) + Chr(&H2) + SNum + Chr(22) + ChrW(MemLoc1) + ChrW(MemLoc2) + ChrW(ByteLen) + ChrW(ByteLen2) + Chr(3) + Package
        ChkSum = ChkSum + 16 + 2 + 22 + MemLoc1 + MemLoc2 + ByteLen + ByteLen2 + 3
        For temp = 1 To 7
            ChkSum = ChkSum + AscB(Mid(SNum, temp, 1))
        Next
        ' 17 is the 15 header characters plus the DLE ETX appended below, before any escape bytes.
        PKgLen = PKgLen + 17
        pos = 11
        ' Positions 11 to 15 are address low and high, length low and high and the byte 3; each 16
        ' among them is doubled, adding one to the length and 16 to the sum.
        For temp = 11 To (11 + 4)
            If AscB(Mid(Package, pos, 1)) = 16 Then
                Package = Left(Package, pos) + Chr(16) + Mid(Package, pos + 1)
                PKgLen = PKgLen + 1
                ChkSum = ChkSum + 16
                pos = pos + 1
            End If
            pos = pos + 1
        Next temp

        'make end part of package (length and checksum)
        ByteLen = PKgLen Mod 256
        ByteLen2 = (PKgLen \ 256) Mod 256
        ' The closing DLE ETX and the two length bytes join the sum before the checksum bytes are
        ' split out.
        ChkSum = ChkSum + 16 + 3 + ByteLen + ByteLen2

        Dim AddPackage As String = Chr(16) + Chr(3) + ChrW(ByteLen)
        If ByteLen = 16 Then
            AddPackage = AddPackage + Chr(16)
            ChkSum = ChkSum + 16
        End If
        AddPackage = AddPackage + ChrW(ByteLen2)
        If ByteLen2 = 16 Then
            AddPackage = AddPackage + Chr(16)
            ChkSum = ChkSum + 16
        End If

        ' Checksum bytes are emitted low first; a doubled 16 is written but not summed.
        MemLoc1 = ChkSum Mod 256
        MemLoc2 = (ChkSum \ 256) Mod 256
        AddPackage = AddPackage & ChrW(MemLoc1)
        If MemLoc1 = 16 Then AddPackage = AddPackage & Chr(16)
        AddPackage = AddPackage & ChrW(MemLoc2)
        If MemLoc2 = 16 Then AddPackage = AddPackage & Chr(16)

        ' Header, payload and trailer are now joined; Package returns the complete frame.
        Package = Package & AddPackage

    End Sub
    ''' <summary>
    ''' Called only from CreateUploadPackage with an escaped payload, its checksum and the unescaped
    ''' payload length. It builds a 15-character header (DLE STX, site, opcode 22, address low and
    ''' high, length low and high, bank), escapes it, appends DLE ETX with the total length and
    ''' checksum, and returns the frame in Package. PkgChkSum is updated in place.
    ''' </summary>
    Private Shared Sub MakeUpdatePackage(SNum As String, ByRef Package As String, ByRef PkgChkSum As Int64, ByRef PKgLen As Integer, MemLoc As Int64, MemBank As Integer)
        Dim MemLoc1 As Integer
        Dim MemLoc2 As Integer
        Dim ByteLen As Integer
        Dim ByteLen2 As Integer
        Dim tempdata As Integer
        Dim cnt As Integer
        Dim reverse As Integer
        Dim reverse2 As Integer

        ByteLen = PKgLen Mod 256
        ByteLen2 = (PKgLen \ 256) Mod 256
        MemLoc1 = MemLoc Mod 256
        MemLoc2 = (MemLoc \ 256) Mod 256

        ' AddData starts from the escaped payload length and grows to the whole frame's on-wire
        ' length.
        Dim AddData As Integer = Len(Package)
        Dim BuildMe As String = Chr(16) + Chr(2) + SNum + Chr(22) + ChrW(MemLoc1) + ChrW(MemLoc2) + ChrW(ByteLen) + ChrW(ByteLen2) + ChrW(MemBank)
        PkgChkSum = PkgChkSum + 16 + 2 + 22 + MemLoc1 + MemLoc2 + ByteLen + ByteLen2 + MemBank
        ' Adds the 15 header characters (8 + 7).
        AddData = AddData + 8 + 7
        For cnt = 1 To 7
            PkgChkSum = PkgChkSum + AscB(Mid(SNum, cnt, 1))
        Next cnt

        'expand 16's
        cnt = 8
        ' Checks positions 8 to 15, eight iterations: the last two site characters, the opcode and
        ' the five parameter bytes. Each doubled 16 adds one to the length and 16 to the checksum.
        tempdata = 8
        Do Until tempdata = 16
            If AscB(Mid(BuildMe, cnt, 1)) = 16 Then
                BuildMe = Left(BuildMe, cnt) + Chr(16) + Mid(BuildMe, cnt + 1)
                AddData = AddData + 1
                PkgChkSum = PkgChkSum + 16
                cnt = cnt + 1
            End If
            cnt = cnt + 1
            tempdata = tempdata + 1
        Loop

        'length and checksum
        AddData = AddData + 2
        ByteLen = AddData Mod 256
        ByteLen2 = (AddData \ 256) Mod 256
        Dim AddPackage As String = Chr(16) + Chr(3) + ChrW(ByteLen)

        PkgChkSum = PkgChkSum + 16 + 3 + ByteLen + ByteLen2

        If ByteLen = 16 Then
            AddPackage = AddPackage + Chr(16)
            PkgChkSum = PkgChkSum + 16
        End If
        AddPackage = AddPackage + ChrW(ByteLen2)
        If ByteLen2 = 16 Then
            AddPackage = AddPackage + Chr(16)
            PkgChkSum = PkgChkSum + 16
        End If
        ' Checksum low and high bytes; a 16 is doubled on the wire without changing the sum.
        reverse = PkgChkSum Mod 256
        reverse2 = (PkgChkSum \ 256) Mod 256


        AddPackage = AddPackage & ChrW(reverse)
        If reverse = 16 Then AddPackage = AddPackage + Chr(16)
        AddPackage = AddPackage & ChrW(reverse2)
        If reverse2 = 16 Then AddPackage = AddPackage + Chr(16)

        ' Final order: header, escaped payload, then DLE ETX, length and checksum.
        Package = BuildMe & Package & AddPackage
    End Sub


    ''' <summary>
    ''' This is an old package creator that should not be used any longer.
    ''' </summary>
    ''' <param name="piOpCode">This is the op code that is being processed</param>
    ''' <param name="psSNum">This is the Site Number</param>
    ''' <param name="psPWord">this is the password.  This is only used for GO_ONLINE, GO_ONLINEKEPP, and CYVORIA_GO_ONLINE</param>
    Public Shared Function oldGsAssembleDataPackage(piOpCode As Short, psSNum As String, psPWord As String) As String
        ' Same frame scheme as GsAssembleDataPackage but with a four-character site number, so the
        ' base length is 9 = 2 + 4 + 1 + 2 and only the first four site characters are summed.
        Dim lsPackage As String
        Dim liCheckSum As Integer
        Dim lsSum As String
        Dim liLoop As Short
        Dim liBytes As Short
        Dim liByte As Short
        Dim liLength As Short
        Dim lsSiteNum As String

        lsSiteNum = psSNum
        liLength = 9
        ' 18 is DLE plus STX and 19 is DLE plus ETX; these framing bytes are part of the sum.
        liCheckSum = 18 + piOpCode + 16 + 3
        For liLoop = 1 To 4
            liCheckSum = liCheckSum + AscB(Mid$(lsSiteNum, liLoop, 1))
        Next
        ' Only these three opcodes carry a password field; for every other opcode the field is
        ' empty.
        If piOpCode = 115 Or piOpCode = 114 Or piOpCode = 122 Then
            psPWord = PadN(RTrim(psPWord) & Chr(13), 7)
            liBytes = 0
            'Start At Beginning OF Password Field
            For liLoop = 1 To Len(psPWord)
                liBytes = liBytes + 1
                liLength = liLength + 1
                liByte = AscB(Mid$(psPWord, liBytes, 1))
                liCheckSum = liCheckSum + liByte
                If liByte = 16 Then
                    psPWord = Left$(psPWord, liBytes) & Chr(16) & Mid$(psPWord, liBytes + 1)
                    liCheckSum = liCheckSum + 16
                    liBytes = liBytes + 1
                    liLength = liLength + 1
                End If
            Next liLoop
        Else
            psPWord = vbNullString
        End If
        ' Trailer: length low and high, then checksum low and high, each 16 doubled; doubled
        ' length bytes add 16 to the sum, doubled checksum bytes do not.
        liByte = liLength Mod 256
        liBytes = (liLength \ 256) Mod 256
        liCheckSum = liCheckSum + liByte + liBytes
        lsSum = ChrW(liByte)
        If liByte = 16 Then
            lsSum = lsSum & Chr(16)
            liCheckSum = liCheckSum + 16
        End If
        lsSum = lsSum & ChrW(liBytes)
        If liBytes = 16 Then
            lsSum = lsSum & Chr(16)
            liCheckSum = liCheckSum + 16
        End If

        liByte = liCheckSum Mod 256
        liBytes = (liCheckSum \ 256) Mod 256
        lsSum = lsSum & ChrW(liByte)
        If liByte = 16 Then
            lsSum = lsSum & Chr(16)
        End If
        lsSum = lsSum & ChrW(liBytes)
        If liBytes = 16 Then
            lsSum = lsSum & Chr(16)
        End If
        ' Frame: DLE STX, site, opcode, optional password, DLE ETX, trailer.
        lsPackage = Chr(16) & Chr(2) & lsSiteNum & ChrW(piOpCode) & psPWord & Chr(16) & Chr(3) & lsSum

        oldGsAssembleDataPackage = lsPackage
    End Function

#End Region

#Region "Packet Tools"
    ''' <summary>
    ''' Makes up to three attempts. Since Senddata returns True, success depends on CheckAck seeing
    ''' an acknowledgement; after each failed attempt CancelPackage is sent before the next. An
    ''' empty SendPkg sends nothing and returns False.
    ''' </summary>
    Public Shared Function SendPackage(ByRef SendPkg As String) As Boolean
        Dim cnt As Integer
        Dim Sent As Boolean = False
        If Len(SendPkg) > 0 Then
            cnt = 0
            Sent = False
            Do While Not Sent And cnt < 3
                Sent = Senddata(SendPkg)
                If Sent Then
                    Sent = CheckAck()
                End If
                If Not Sent Then
                    CancelPackage()
                End If
                cnt = cnt + 1
            Loop
        End If
        Return Sent
    End Function
    ''' <summary>
    ''' Sends the pair DLE, 0x18 three times, six bytes in all, through Senddata, so it is encrypted
    ''' like any other frame when reverseNetworking is set.
    ''' </summary>
    Public Shared Sub CancelPackage()
        'cancels the package in buffer
        Dim Temp As String
        Temp = Chr(16) & Chr(&H18)
        Temp = Temp & Temp & Temp
        Senddata(Temp)
    End Sub
    ''' <summary>
    ''' Uses opcode 81 when Alarms is set and 149 otherwise; with an empty password no password
    ''' field is added. The frame is sent once, with no acknowledgement check.
    ''' </summary>
    Public Shared Sub SendACK(SNum As String, Alarms As Boolean)
        Dim Package As String = GsAssembleDataPackage(CType(If(Alarms, 81, 149), Enums.OptCodes), SNum, String.Empty)
        'send allive signal
        Senddata(Package)

    End Sub
    ''' <summary>
    ''' Checks to see if the received package is an Ack.
    ''' </summary>
    ''' <returns></returns>
    Public Shared Function CheckAck() As Boolean
        ' Collects reply bytes into recData, then looks for DLE STX followed by 'A' or 'N' and
        ' decides from the byte after that marker.
        Dim pkch As Integer
        Dim chrData As String = ""
        Dim PkgData As String
        Dim tpkg As String = ""
        Dim Acks As String = Chr(16) + Chr(2) + "A"
        Dim Nacks As String = Chr(16) + Chr(2) + "N"
        PkgData = Nothing
        Dim recData As Byte()

        'reads serial port until its empty
        For i As Integer = 1 To 11
            'read till empty
            ReceivePkg()
            ' Each non-empty read is decrypted in place when reverseNetworking is set, then
            ' appended to recData; reading stops once 10 or more bytes are held, after at most 11
            ' reads.
            If RecPkg.Length > 0 Then
                If reverseNetworking Then 'this block decrypts blowfish if reverse networking is on
                    'First, let's add the received bytes to our buffer
                    VB_Decrypt(encHandle, ThreadDecryptVector(0), RecPkg(0), RecPkg(0), RecPkg.Length)
                End If
                Dim len As Integer
                len = If(recData Is Nothing, 0, recData.Length)
                Array.Resize(recData, len + RecPkg.Length)
                Array.Copy(RecPkg, 0, recData, len, RecPkg.Length)
            End If
            If recData IsNot Nothing AndAlso recData.Length >= 10 Then
                Exit For
            Else
                If Not usingnic Then
                    ' Only the serial path pauses between reads.
                    Thread.Sleep(SendRecWaitTimer)
                End If
            End If
        Next
        ' If no read returned any bytes, recData stays Nothing and the reply counts as failed.
        If recData IsNot Nothing Then
            While recData.Length > pkch
                If pkch >= recData.Length Then
                    Exit While
                End If
                ' Assigning a Byte to the String chrData stores its decimal text, which ChrW
                ' converts back, so each character code of tpkg equals the received byte.
                chrData = recData(pkch)
                pkch = pkch + 1
                tpkg += ChrW(chrData)
            End While
            pkch = InStr(tpkg, Acks) Or InStr(tpkg, Nacks)
            If pkch Then
                tpkg = Mid(tpkg, pkch)
            Else
                ' With no marker found, a reply longer than ten characters is cut to its last
                ' nine.
                If Len(tpkg) > 10 Then tpkg = Right(tpkg, 9)
            End If
        Else
            'no ack/nack in a reasonable time, assume device is not connected
            Return False
        End If


        'in case its a decrypt package
        If Len(tpkg) = 0 Then
            PkgData = vbNullString
            Return False
        Else
            ' The fourth character follows DLE STX and the marker letter: 89 means acknowledged,
            ' 78 or anything else means not. Example: bytes 16, 2, 'A', 89 return True.
            Select Case AscB(Mid(tpkg, 4, 1))
                Case 89
                    'Oh, ok.
                    Return True
                Case 78
                    'they don't say nice things
                    Return False
                Case Else
                    Return False
            End Select
        End If
    End Function

    ''' <summary>
    ''' Fills the shared RecPkg buffer from whichever transport is active. On the network, ReDim
    ''' with ReceiveBufferSize as upper bound makes room for that many plus one bytes, and the array
    ''' is then cut to the count actually received, so an empty read leaves a zero-length array.
    ''' </summary>
    Public Shared Sub ReceivePkg()
        'put the data into recpkg
        If usingnic Then
            ReDim RecPkg(Socket.ReceiveBufferSize)
            Dim len = Socket.Receive(RecPkg)
            Array.Resize(RecPkg, len)
        Else
            RecPkg = valvivioSerialPort.readBytes(0)
        End If
    End Sub

    ''' <summary>
    ''' Reads until one complete frame has been seen, returning True with the frame bytes in PkgData
    ''' and their running checksum in chksum. Both are reset at entry. Framing is tracked by the
    ''' pkch state machine, which persists across reads so a frame may span several of them.
    ''' </summary>
    Public Shared Function ReceiveDataPkg(ByRef PkgData As String, ByRef chksum As Integer) As Boolean
        'when calling this method, PkgData and chksum contain the old data and checksum respectively
        'if PkgData and chksum are both Nothing or 0 then PkgData is good to use when this method returns
        PkgData = Nothing
        Dim pkch As Short
        chksum = 0
        Dim vTmp As String
        Dim TotalLen As Integer = 0

        ' Up to 11 reads, but i is reset to 1 whenever bytes arrive, so the limit counts
        ' consecutive empty reads.
        For i As Integer = 1 To 11
            ReceivePkg()
            Dim pos As Integer

            If RecPkg.Length Then
                i = 1

                If reverseNetworking Then 'this block decrypts blowfish if reverse networking is on
                    'First, let's add the received bytes to our buffer
                    VB_Decrypt(encHandle, ThreadDecryptVector(0), RecPkg(0), RecPkg(0), RecPkg.Length)
                End If
            Else
                If Not usingnic Then
                    Thread.Sleep(SendRecWaitTimer)
                End If
            End If
            ' pos walks this read's bytes; bytes left after the frame ends within the same read
            ' are not kept.
            pos = 0
            Dim Byte_received As Integer
            While RecPkg.Length > pos
                Dim chrData As String = String.Empty
                If pos < RecPkg.Length Then
                    Byte_received = CInt(RecPkg(pos))
                    vTmp = Byte_received
                    pos = pos + 1
                Else
                    vTmp = Nothing
                End If
                TotalLen = TotalLen + 1
                ' Every byte, including escape copies and trailer bytes, is appended and added to
                ' chksum first; the states below correct the sum and TotalLen afterward.
                PkgData = PkgData & ChrW(vTmp) 'build the package 1 byte at a time
                chrData = chrData & ChrW(vTmp)
                chksum = chksum + vTmp

                'some sort of check..
                'if its data, add it
                Select Case pkch

                    ' State 0 waits for DLE; in state 1 the next byte resets PkgData to DLE STX
                    ' with sum 18 and TotalLen 2, and only an STX moves on to the body, any other
                    ' byte returning to state 0.
                    Case 0
                        If vTmp = &H10 Then pkch = 1
                    Case 1
                        pkch = If(vTmp = 2, 2, 0)
                        TotalLen = 2
                        chksum = 18
                        PkgData = Chr(16) & Chr(2)
                    ' States 2 and 3 scan the body: a DLE followed by another DLE is an escaped
                    ' data byte, while a DLE followed by any other byte is taken as DLE ETX and
                    ' moves to the trailer.
                    Case 2
                        If vTmp = 16 Then pkch = 3
                    Case 3
                        If vTmp = 16 Then
                            pkch = 2
                        Else
                            pkch = 4
                        End If
                    ' States 4 to 7 read the length low and high bytes, each with an optional
                    ' doubled 16; they stay in chksum, as the builders sum them, but TotalLen is
                    ' reduced so it counts only through ETX.
                    Case 4
                        pkch = If(vTmp = 16, 5, 6)
                        TotalLen = TotalLen - 1
                    Case 5
                        pkch = 6
                        TotalLen = TotalLen - 1

                    Case 6
                        pkch = If(vTmp = 16, 7, 8)
                        TotalLen = TotalLen - 1

                    Case 7
                        pkch = 8
                        TotalLen = TotalLen - 1

                    ' States 8 to 11 read the checksum low and high bytes and any doubled 16,
                    ' subtracting each from chksum because the builders never sum checksum bytes;
                    ' the frame ends after the high byte or its escape copy.
                    Case 8
                        pkch = If(vTmp = 16, 9, 10)
                        chksum = chksum - vTmp
                        TotalLen = TotalLen - 1

                    Case 9
                        pkch = 10
                        chksum = chksum - vTmp
                        TotalLen = TotalLen - 1
                    Case 10
                        chksum = chksum - vTmp
                        TotalLen = TotalLen - 1
                        If vTmp = 16 Then
                            pkch = 11
                        Else
                            ReceiveDataPkg = True
                            Exit While
                        End If
                    Case 11
                        chksum = chksum - vTmp
                        TotalLen = TotalLen - 0
                        ReceiveDataPkg = True
                        Exit While
                End Select
            End While

            If ReceiveDataPkg = True Then
                Exit For
            End If
        Next
        Return ReceiveDataPkg
    End Function
    ''' <summary>
    ''' Checks a frame from ReceiveDataPkg against its trailer and reduces PkgData to the payload,
    ''' setting DataErr on any mismatch. It strips the trailer from the end: checksum high, checksum
    ''' low, length high, length low, each 16 required to be preceded by its escape copy. The
    ''' remaining length must equal the length field and both checksum bytes must match PkgChkSum.
    ''' Then DLE pairs are collapsed, DLE STX and DLE ETX are removed, and when OpCode is nonzero
    ''' the reply is checked against it.
    ''' </summary>
    Public Shared Sub VerifyData(ByRef PkgData As String, ByRef PkgChkSum As Integer, ByRef OpCode As OptCodes, ByRef DataErr As Boolean)
        Dim Len1 As Integer
        Dim Checksum As Integer
        Dim Len2 As Integer
        Dim CheckSum1 As Integer
        Dim CheckSum2 As Integer
        Dim temp As Integer
        DataErr = True

        ' Empty input counts as an error only when a nonzero checksum was accumulated.
        If Len(PkgData) = 0 Then
            DataErr = PkgChkSum > 0
            Exit Sub
        End If
        temp = Len(PkgData)
        If temp = 0 Then Exit Sub
        Checksum = AscB(Mid(PkgData, temp, 1))
        PkgData = Left(PkgData, temp - 1)
        temp = temp - 1
        ' Running out of characters while stripping leaves DataErr True with whatever is left in
        ' PkgData.
        If temp = 0 Then Exit Sub 'more data needed
        ' A trailer byte of 16 arrives doubled, so the character before it must also be 16;
        ' otherwise the frame is rejected and cleared.
        If Checksum = 16 Then
            If AscB(Mid(PkgData, temp, 1)) = 16 Then
                PkgData = Left(PkgData, temp - 1)
                temp = temp - 1
            Else
                DataErr = True
                PkgData = vbNullString
                Exit Sub
            End If
        End If
        CheckSum1 = AscB(Mid(PkgData, temp, 1))
        PkgData = Left(PkgData, temp - 1)
        temp = temp - 1
        If temp = 0 Then Exit Sub
        If CheckSum1 = 16 Then
            If AscB(Mid(PkgData, temp, 1)) = 16 Then
                PkgData = Left(PkgData, temp - 1)
                temp = temp - 1
            Else
                DataErr = True
                PkgData = vbNullString
                Exit Sub
            End If
        End If
        Len1 = AscB(Mid(PkgData, temp, 1))
        PkgData = Left(PkgData, temp - 1)
        temp = temp - 1
        If temp = 0 Then Exit Sub
        If Len1 = 16 Then
            If AscB(Mid(PkgData, temp, 1)) = 16 Then
                PkgData = Left(PkgData, temp - 1)
                temp = temp - 1
            Else
                DataErr = True
                PkgData = vbNullString
                Exit Sub
            End If
        End If
        Len2 = AscB(Mid(PkgData, temp, 1))
        PkgData = Left(PkgData, temp - 1)
        temp = temp - 1
        If temp = 0 Then Exit Sub
        If Len2 = 16 Then
            If AscB(Mid(PkgData, temp, 1)) = 16 Then
                PkgData = Left(PkgData, temp - 1)
                temp = temp - 1
            Else
                DataErr = True
                PkgData = vbNullString
                Exit Sub
            End If
        End If

        ' Example: with PkgChkSum 1000 the checksum bytes must be 232 low and 3 high, and with
        ' length bytes 0 high and 21 low the stripped frame must be 21 characters long.
        DataErr = Not ((((Len1 * 256 + Len2) = temp) And (Checksum = (PkgChkSum \ 256) Mod 256)) And (CheckSum1 = PkgChkSum Mod 256))

        If DataErr = False Then
            'get rid of any double DLE's
            temp = Len(PkgData)
            Dim pkCh As Integer
            pkCh = 0
            ' Each 16 followed by 16 loses the second copy, and pkCh then moves past the kept one,
            ' so 16, 16, 16, 16 becomes 16, 16.
            While pkCh < temp
                pkCh = pkCh + 1
                If AscB(Mid(PkgData, pkCh, 1)) = 16 Then
                    If AscB(Mid(PkgData, pkCh + 1, 1)) = 16 Then
                        temp = temp - 1
                        PkgData = Left(PkgData, pkCh) & Mid(PkgData, pkCh + 2)
                    End If
                End If
            End While

            temp = Len(PkgData)

            ' Frames of four characters or fewer have nothing between DLE STX and DLE ETX.
            If temp <= 4 Then
                PkgData = vbNullString
                DataErr = True
                Exit Sub
            End If
            PkgData = Mid(PkgData, 3, temp - 4)

            temp = Len(PkgData)

            ' With OpCode zero the payload is returned as is. For UPLOAD_FROM_ACU only the reply
            ' Chr(6) & "N" is rejected and any other payload is kept whole; for other opcodes the
            ' first character must equal OpCode and is then removed. DataErr Or 2 converts to
            ' True.
            If OpCode Then
                If OpCode = OptCodes.UPLOAD_FROM_ACU Then
                    If PkgData = Chr(6) & "N" Then
                        DataErr = DataErr Or 2
                        PkgData = vbNullString
                    End If
                Else
                    If AscB(Left(PkgData, 1)) = OpCode Then
                        PkgData = Mid(PkgData, 2)
                        DataErr = False
                    Else
                        DataErr = DataErr Or 2
                        PkgData = vbNullString
                    End If
                End If
            End If

        Else
            DataErr = True
            PkgData = vbNullString
        End If
    End Sub

#End Region

#Region "Data Entry"
    ''' <summary>
    ''' Stores a package record through the InsertServerPackage procedure. Answer is overwritten on
    ''' every path: for actions 48 and 49 it becomes "WAIT" if it held text and "NULL" otherwise;
    ''' for actions 0 to 7, 53 and 65 it becomes "-P", and for all others "+P".
    ''' </summary>
    Public Shared Sub CreatePackage(requestedaction As Integer, ByRef memlocation As String, ByRef MemBank As Int64, ByRef memamount As Int64, ByRef Answer As String, ByRef rpackage As String, ByRef Panel_ID As Guid, Site_ID As Guid)
        'This doesn't actually send the package out. instead it is meant to be used for creating a package ready to be used and saved by the server
        Dim tmpquery As String

        If requestedaction = 48 Or requestedaction = 49 Then

            If Not String.IsNullOrWhiteSpace(Answer) Then
                Answer = "WAIT"
            Else
                Answer = "NULL"
            End If
        Else
            Select Case requestedaction
                Case 0 To 7, 53, 65
                    Answer = "-P"
                Case Else
                    Answer = "+P"
            End Select
        End If

        If rpackage = Nothing Then
            rpackage = Nothing
        Else
            rpackage = rpackage
        End If
        tmpquery = "EXEC [InsertServerPackage] @ID = @NewID, @Site_ID = @Site_ID, @Panel_ID = @Panel_ID, @Package = @Package, @RequestedAction = @Action, @MemoryLocation = @Location, @MemoryBank = @Bank, @Answer = @Answer, @MemoryAmount = @Amount;"

        ' For action 49 the insert runs only when fewer than two rows already exist for this panel
        ' and memory location.
        If requestedaction = 49 Then tmpquery = String.Format("IF (SELECT COUNT(*) FROM ServerPackage WHERE Panel_ID = @Panel_ID AND MemoryLocation = @Location ) < 2 BEGIN {0} END ", tmpquery, memlocation)
        Using cn = DAL.Common.GetNewConnection

            Using Cm = DAL.Common.GetNewCommand(tmpquery, cn)
                Cm.Parameters.Add(DAL.Common.CreateParameterWithValue("@NewID", DbDataType.UniqueIdentifier, 16, Guid.NewGuid))
                Cm.Parameters.Add(DAL.Common.CreateParameterWithValue("@Site_ID", DbDataType.UniqueIdentifier, 16, Site_ID))
                Cm.Parameters.Add(DAL.Common.CreateParameterWithValue("@Panel_ID", DbDataType.UniqueIdentifier, 16, Panel_ID))
                ' In VB an empty string compares equal to Nothing, so an empty rpackage is also
                ' stored as NULL; the same holds for Answer below.
                Cm.Parameters.Add(DAL.Common.CreateParameterWithValue("@Package", DbDataType.NVarChar, 4000, If(rpackage <> Nothing, rpackage, DBNull.Value)))
                Cm.Parameters.Add(DAL.Common.CreateParameterWithValue("@Action", DbDataType.Int, 4, requestedaction))
                Cm.Parameters.Add(DAL.Common.CreateParameterWithValue("@Location", DbDataType.NVarChar, 40, memlocation))
                Cm.Parameters.Add(DAL.Common.CreateParameterWithValue("@Bank", DbDataType.Int, 4, MemBank))
                Cm.Parameters.Add(DAL.Common.CreateParameterWithValue("@Amount", DbDataType.Int, 4, memamount))
                Cm.Parameters.Add(DAL.Common.CreateParameterWithValue("@Answer", DbDataType.NVarChar, 500, If(Answer <> Nothing, Answer, DBNull.Value)))
                ' The Using blocks dispose the command and connection even if ExecuteNonQuery
                ' throws.
                cn.Open()
                Cm.ExecuteNonQuery()
                cn.Close()
            End Using
        End Using
    End Sub

#End Region

#Region "PrivateDataTransportTools"
    ''' <summary>
    ''' Writes one byte to the active transport. In reverseNetworking mode pswhat is the decimal
    ''' text of an already encrypted byte from Senddata and CByte parses it; otherwise it is a
    ''' single character converted by AscB.
    ''' </summary>
    Private Shared Sub Commprint(pswhat As String)
        Dim protocolBytes As Byte()
        ReDim protocolBytes(0)
        If reverseNetworking Then
            protocolBytes(0) = CByte(pswhat)
        Else
            protocolBytes(0) = AscB(pswhat)
        End If

        If usingnic Then
            Socket.Send(protocolBytes)
        Else
            valvivioSerialPort.writeBytes(protocolBytes)
        End If
    End Sub

    ''' <summary>
    ''' Sends the string one byte per Commprint call and returns True on every path. With
    ''' reverseNetworking the bytes are copied into ThreadDecryptVector, passed to VB_Encrypt with
    ''' encHandle, and each resulting byte is handed on as its decimal text. Plain mode sends
    ''' characters unchanged and, on serial, then waits SendRecWaitTimer. ln is a Short, so the
    ''' string length must fit that type.
    ''' </summary>
    Public Shared Function Senddata(ByRef package As String) As Boolean
        Dim ln As Short
        Dim cnt As Short
        ln = Len(package)
        cnt = 0

        If reverseNetworking Then
            'encrypt data here
            ReDim ThreadDecryptVector(ln - 1)
            For i As Integer = ln - 1 To 0 Step -1
                ThreadDecryptVector(i) = AscB(Mid(package, i + 1, 1))
            Next
            VB_Encrypt(encHandle, ThreadEncryptVector(0), ThreadDecryptVector(0), ThreadDecryptVector(0), ln)
            For i As Integer = 0 To ln - 1
                Dim iii = ThreadDecryptVector(i)
                Commprint(CStr(iii))
            Next
        Else
            Do Until cnt >= ln
                cnt = cnt + 1
                Commprint(Mid(package, cnt, 1))

            Loop
            If Not usingnic Then Thread.Sleep(SendRecWaitTimer)
        End If
        Return True
    End Function
    ''' <summary>
    ''' Builds a short command frame: DLE STX, seven-character site number, opcode, an optional
    ''' password field, DLE ETX, then length low and high and checksum low and high. The checksum
    ''' sums every unescaped byte from the first DLE through ETX plus the length bytes; a doubled 16
    ''' in the password or length adds 16 more, but a doubled checksum byte does not.
    ''' </summary>
    Public Shared Function GsAssembleDataPackage(piOpCode As OptCodes, psSNum As String, psPWord As String) As String
        Dim lsPackage As String
        Dim liCheckSum As Integer
        Dim lsSum As String
        Dim liLoop As Short
        Dim liBytes As Short
        Dim liByte As Short
        Dim liLength As Short
        Dim lsSiteNum As String
        lsSiteNum = psSNum

        ' 12 = 2 (DLE STX) + 7 (site) + 1 (opcode) + 2 (DLE ETX); each password character, and
        ' each inserted escape, adds one.
        liLength = 12
        liCheckSum = 18 + piOpCode + 16 + 3

        For liLoop = 1 To 7
            liCheckSum = liCheckSum + AscB(Mid$(lsSiteNum, liLoop, 1))
        Next
        ' Only the three online opcodes carry a password; all others send an empty field.
        If piOpCode = OptCodes.GO_ONLINE OrElse piOpCode = OptCodes.GO_ONLINEKEPP OrElse piOpCode = OptCodes.CYVORIA_GO_ONLINE Then
            'Add a carraige return at end of password and fill out to 7 chars
            psPWord = PadN(RTrim(psPWord) & Chr(13), 7)
            liBytes = 0
            ' The For bound is fixed at the padded length when the loop starts, while liBytes
            ' advances past each inserted 16 so that copy is not escaped again. Example: a padded
            ' password with no 16 brings liLength to 19.
            For liLoop = 1 To Len(psPWord)
                'Start At Beginning OF Password Field
                liBytes = liBytes + 1
                liLength = liLength + 1
                liByte = AscB(Mid$(psPWord, liBytes, 1))
                liCheckSum = liCheckSum + liByte
                If liByte = 16 Then
                    'if = dle then expand
                    psPWord = Left$(psPWord, liBytes) & Chr(16) & Mid$(psPWord, liBytes + 1)
                    liCheckSum = liCheckSum + 16
                    liBytes = liBytes + 1
                    liLength = liLength + 1
                End If
            Next liLoop 'Create Checksum, password is 7 characters long, ending with a carriage return

        Else
            psPWord = vbNullString
        End If
        liByte = liLength Mod 256
        liBytes = (liLength \ 256) Mod 256
        liCheckSum = liCheckSum + liByte + liBytes
        lsSum = ChrW(liByte)
        If liByte = 16 Then
            lsSum = lsSum & Chr(16)
            liCheckSum = liCheckSum + 16
        End If
        lsSum = lsSum & ChrW(liBytes)
        If liBytes = 16 Then
            lsSum = lsSum & Chr(16)
            liCheckSum = liCheckSum + 16
        End If

        liByte = liCheckSum Mod 256
        liBytes = (liCheckSum \ 256) Mod 256
        lsSum = lsSum & ChrW(liByte)
        If liByte = 16 Then
            lsSum = lsSum & Chr(16)
        End If
        lsSum = lsSum & ChrW(liBytes)
        If liBytes = 16 Then
            lsSum = lsSum & Chr(16)
        End If
        ' Parts are joined last; lsSum already holds length and checksum with their escapes.
        lsPackage = Chr(16) & Chr(2) & lsSiteNum & ChrW(piOpCode) & psPWord & Chr(16) & Chr(3) & lsSum
        GsAssembleDataPackage = lsPackage
    End Function

    'This function toggles the lock down state of the ECU.
    Public Shared Function gsAssembleDataPackageToggleLD(piOpCode As OptCodes, psSiteNum As String, ByRef LockDownState As Boolean) As String

        ' Builds a frame with a single state byte after the opcode: 128 to lock and 127 to unlock.
        ' Neither value is 16, so the body needs no escaping.
        Dim lsPackage As String
        Dim liCheckSum As Int64
        Dim lsSum As String
        Dim liLoop As Integer
        Dim liBytes As Int64
        Dim liByte As Int64
        Dim licommand As Int64
        Dim lsSiteNum As String
        Dim OpCode As Long
        Dim parameters As String
        Dim lock As Long
        Dim unlock As Long
        lock = 128
        unlock = 127

        lsSiteNum = psSiteNum
        ' OpCode here holds the frame length, 13 = 2 + 7 + 1 + 1 + 2, which becomes the trailer's
        ' length bytes.
        OpCode = 13

        If LockDownState Then
            liCheckSum = 18 + piOpCode + lock + 16 + 3
        Else
            liCheckSum = 18 + piOpCode + unlock + 16 + 3
        End If

        For liLoop = 1 To 7
            liCheckSum = liCheckSum + AscB(Mid$(lsSiteNum, liLoop, 1))
        Next

        ' parameters stays Nothing, which concatenates as an empty string.
        parameters = Nothing

        licommand = OpCode Mod 256
        liByte = (OpCode \ 256) Mod 256
        liCheckSum = liCheckSum + licommand + liByte
        lsSum = ChrW(licommand)
        If licommand = 16 Then
            lsSum = lsSum & Chr(16)
            liCheckSum = liCheckSum + 16
        End If
        lsSum = lsSum & ChrW(liByte)
        If liByte = 16 Then
            lsSum = lsSum & Chr(16)
            liCheckSum = liCheckSum + 16
        End If

        licommand = liCheckSum Mod 256
        liByte = (liCheckSum \ 256) Mod 256
        lsSum = lsSum & ChrW(licommand)
        If licommand = 16 Then
            lsSum = lsSum & Chr(16)
        End If
        lsSum = lsSum & ChrW(liByte)
        If liByte = 16 Then
            lsSum = lsSum & Chr(16)
        End If
        If LockDownState Then
            lsPackage = Chr(16) & Chr(2) & lsSiteNum & ChrW(piOpCode) & ChrW(lock) & parameters & Chr(16) & Chr(3) & lsSum
        Else
            lsPackage = Chr(16) & Chr(2) & lsSiteNum & ChrW(piOpCode) & ChrW(unlock) & parameters & Chr(16) & Chr(3) & lsSum
        End If

        gsAssembleDataPackageToggleLD = lsPackage
    End Function

    ' Assembles the Sync Clock package for ECU
    Public Shared Function gsAssembleDataPackageSyncClock(piOpCode As OptCodes, psSiteNum As String, SyncDateTime As String) As String

        ' Builds a frame carrying exactly ten characters of SyncDateTime after the opcode, with
        ' each 16 among them doubled.
        Dim lsPackage As String
        Dim liCheckSum As Int64
        Dim lsSum As String
        Dim liLoop As Integer
        Dim liBytes As Int64
        Dim liByte As Int64
        Dim licommand As Int64
        Dim lsSiteNum As String
        Dim OpCode As Long
        Dim parameters As String
        Dim newDate As String

        lsSiteNum = psSiteNum
        ' Base frame length 22 = 2 + 7 + 1 + 10 + 2; each escaped date character adds one, so a
        ' date with one 16 gives 23.
        OpCode = 22

        liCheckSum = 18 + piOpCode + 16 + 3

        For liLoop = 1 To 7
            liCheckSum = liCheckSum + AscB(Mid$(lsSiteNum, liLoop, 1))
        Next
        newDate = ""

        For liLoop = 1 To 10
            ' The test uses Asc while the sum uses AscB; an escaped character contributes its own
            ' value plus 16 for the copy.
            If Asc(Mid(SyncDateTime, liLoop, 1)) = 16 Then
                OpCode = OpCode + 1
                newDate = newDate & Mid(SyncDateTime, liLoop, 1) & Chr(16)
                liCheckSum = liCheckSum + AscB(Mid$(SyncDateTime, liLoop, 1)) + 16
            Else
                newDate = newDate & Mid(SyncDateTime, liLoop, 1)
                liCheckSum = liCheckSum + AscB(Mid$(SyncDateTime, liLoop, 1))
            End If
        Next

        SyncDateTime = newDate

        parameters = Nothing

        licommand = OpCode Mod 256
        liByte = (OpCode \ 256) Mod 256
        liCheckSum = liCheckSum + licommand + liByte
        lsSum = ChrW(licommand)
        If licommand = 16 Then
            lsSum = lsSum & Chr(16)
            liCheckSum = liCheckSum + 16
        End If
        lsSum = lsSum & ChrW(liByte)
        If liByte = 16 Then
            lsSum = lsSum & Chr(16)
            liCheckSum = liCheckSum + 16
        End If

        licommand = liCheckSum Mod 256
        liByte = (liCheckSum \ 256) Mod 256
        lsSum = lsSum & ChrW(licommand)
        If licommand = 16 Then
            lsSum = lsSum & Chr(16)
        End If
        lsSum = lsSum & ChrW(liByte)
        If liByte = 16 Then
            lsSum = lsSum & Chr(16)
        End If
        lsPackage = Chr(16) & Chr(2) & lsSiteNum & ChrW(piOpCode) & SyncDateTime & parameters & Chr(16) & Chr(3) & lsSum
        gsAssembleDataPackageSyncClock = lsPackage
    End Function

    ''' <summary>
    ''' Builds a floor control frame: opcode, floor number, then a state byte of 0 when secured and
    ''' 128 when not. A floor number of 16 is written doubled, raising the length from 14 (2 + 7 + 1
    ''' + 1 + 1 + 2) to 15, and both copies are summed. Other floor numbers are written as given,
    ''' unescaped.
    ''' </summary>
    Public Shared Function gsAssembleDataPackageElvFloorControl(piOpCode As Integer, psECUSerialNum As String, FloorNumber As Int64, FloorSecured As Boolean) As String

        Dim lsPackage As String
        Dim liCheckSum As Int64
        Dim lsSum As String
        Dim liLoop As Integer
        Dim liBytes As Int64
        Dim liByte As Int64
        Dim licommand As Int64
        Dim lsSiteNum As String
        Dim OpCode As Long
        Dim parameters As String
        Dim extention As Int64
        Dim secured As Int64
        Dim Unsecured As Int64

        lsSiteNum = psECUSerialNum
        OpCode = 14


        If FloorNumber = &H10 Then

            extention = &H10
            OpCode = 15
            If FloorSecured Then

                liCheckSum = 18 + piOpCode + extention + extention + 0 + 16 + 3
            Else

                liCheckSum = 18 + piOpCode + extention + extention + 0 + 128 + 16 + 3
            End If
        Else

            If FloorSecured Then

                liCheckSum = 18 + piOpCode + FloorNumber + 0 + 16 + 3
            Else

                liCheckSum = 18 + piOpCode + FloorNumber + 128 + 16 + 3
            End If

        End If

        For liLoop = 1 To 7
            liCheckSum = liCheckSum + AscB(Mid$(lsSiteNum, liLoop, 1))
        Next

        parameters = Nothing

        ' OpCode is the frame length, emitted as the trailer's length bytes.
        licommand = OpCode Mod 256
        liByte = (OpCode \ 256) Mod 256
        liCheckSum = liCheckSum + licommand + liByte
        lsSum = ChrW(licommand)
        If licommand = 16 Then
            lsSum = lsSum & Chr(16)
            liCheckSum = liCheckSum + 16
        End If
        lsSum = lsSum & ChrW(liByte)
        If liByte = 16 Then
            lsSum = lsSum & Chr(16)
            liCheckSum = liCheckSum + 16
        End If

        licommand = liCheckSum Mod 256
        liByte = (liCheckSum \ 256) Mod 256
        lsSum = lsSum & ChrW(licommand)
        If licommand = 16 Then
            lsSum = lsSum & Chr(16)
        End If
        lsSum = lsSum & ChrW(liByte)
        If liByte = 16 Then
            lsSum = lsSum & Chr(16)
        End If

        ' The body bytes are chosen by the same two tests as the checksum above, so sum and frame
        ' stay in step.
        If FloorNumber = &H10 Then

            extention = &H10
            If FloorSecured Then

                lsPackage = Chr(16) & Chr(2) & lsSiteNum & ChrW(piOpCode) & ChrW(extention) & ChrW(extention) & Chr(0) & parameters & Chr(16) & Chr(3) & lsSum
            Else

                lsPackage = Chr(16) & Chr(2) & lsSiteNum & ChrW(piOpCode) & ChrW(extention) & ChrW(extention) & ChrW(128) & parameters & Chr(16) & Chr(3) & lsSum
            End If
        Else

            If FloorSecured Then

                lsPackage = Chr(16) & Chr(2) & lsSiteNum & ChrW(piOpCode) & ChrW(FloorNumber) & Chr(0) & parameters & Chr(16) & Chr(3) & lsSum
            Else

                lsPackage = Chr(16) & Chr(2) & lsSiteNum & ChrW(piOpCode) & ChrW(FloorNumber) & ChrW(128) & parameters & Chr(16) & Chr(3) & lsSum
            End If

        End If


        gsAssembleDataPackageElvFloorControl = lsPackage
    End Function

    ''' <summary>
    ''' Same layout as gsAssembleDataPackageElvFloorControl but the last body byte is 1 to enable
    ''' and 255 to disable the time zone given by TimeZoneNum; a TimeZoneNum of 16 is doubled and
    ''' the length becomes 15 instead of 14.
    ''' </summary>
    Public Shared Function gsAssembleDataPackageToggleTZ(piOpCode As Integer, psSiteNum As String, TimeZoneNum As Int64, TimeZoneState As Boolean) As String

        Dim lsPackage As String
        Dim liCheckSum As Int64
        Dim lsSum As String
        Dim liLoop As Integer
        Dim liBytes As Int64
        Dim liByte As Int64
        Dim licommand As Int64
        Dim lsSiteNum As String
        Dim OpCode As Long
        Dim parameters As String
        Dim extention As Int64
        Dim Enable As Int64
        Dim Disable As Int64

        Enable = 1
        Disable = 255

        lsSiteNum = psSiteNum
        OpCode = 14

        If TimeZoneNum = &H10 Then
            extention = &H10
            OpCode = 15
            If TimeZoneState Then


                liCheckSum = 18 + piOpCode + extention + extention + Enable + 16 + 3
            Else

                liCheckSum = 18 + piOpCode + extention + extention + Disable + 16 + 3
            End If
        Else
            If TimeZoneState Then


                liCheckSum = 18 + piOpCode + TimeZoneNum + Enable + 16 + 3
            Else

                liCheckSum = 18 + piOpCode + TimeZoneNum + Disable + 16 + 3
            End If

        End If
        For liLoop = 1 To 7
            liCheckSum = liCheckSum + AscB(Mid$(lsSiteNum, liLoop, 1))
        Next

        parameters = Nothing

        licommand = OpCode Mod 256
        liByte = (OpCode \ 256) Mod 256
        liCheckSum = liCheckSum + licommand + liByte
        lsSum = ChrW(licommand)
        If licommand = 16 Then
            lsSum = lsSum & Chr(16)
            liCheckSum = liCheckSum + 16
        End If
        lsSum = lsSum & ChrW(liByte)
        If liByte = 16 Then
            lsSum = lsSum & Chr(16)
            liCheckSum = liCheckSum + 16
        End If

        licommand = liCheckSum Mod 256
        liByte = (liCheckSum \ 256) Mod 256
        lsSum = lsSum & ChrW(licommand)
        If licommand = 16 Then
            lsSum = lsSum & Chr(16)
        End If
        lsSum = lsSum & ChrW(liByte)
        If liByte = 16 Then
            lsSum = lsSum & Chr(16)
        End If
        If TimeZoneNum = &H10 Then


            extention = &H10
            If TimeZoneState Then

                lsPackage = Chr(16) & Chr(2) & lsSiteNum & ChrW(piOpCode) & ChrW(extention) & ChrW(extention) & ChrW(Enable) & parameters & Chr(16) & Chr(3) & lsSum
            Else

                lsPackage = Chr(16) & Chr(2) & lsSiteNum & ChrW(piOpCode) & ChrW(extention) & ChrW(extention) & ChrW(Disable) & parameters & Chr(16) & Chr(3) & lsSum
            End If
        Else
            If TimeZoneState Then


                lsPackage = Chr(16) & Chr(2) & lsSiteNum & ChrW(piOpCode) & ChrW(TimeZoneNum) & ChrW(Enable) & parameters & Chr(16) & Chr(3) & lsSum
            Else

                lsPackage = Chr(16) & Chr(2) & lsSiteNum & ChrW(piOpCode) & ChrW(TimeZoneNum) & ChrW(Disable) & parameters & Chr(16) & Chr(3) & lsSum
            End If

        End If

        gsAssembleDataPackageToggleTZ = lsPackage
    End Function


    ''' <summary>
    ''' Builds a frame whose body is the single IOCBOutput byte after the opcode. A value of 16 is
    ''' doubled, so the length is 14 instead of 13 (2 + 7 + 1 + 1 + 2) and the checksum counts 16
    ''' twice.
    ''' </summary>
    Public Shared Function gsAssembleDataPackageIOCB(piOpCode As Integer, psSiteNum As String, IOCBOutput As Int64) As String

        Dim lsPackage As String
        Dim liCheckSum As Int64
        Dim lsSum As String
        Dim liLoop As Integer
        Dim liBytes As Int64
        Dim liByte As Int64
        Dim licommand As Int64
        Dim lsSiteNum As String
        Dim OpCode As Long
        Dim parameters As String
        Dim extention As Int64

        lsSiteNum = psSiteNum
        OpCode = 13

        If IOCBOutput = &H10 Then
            extention = &H10
            OpCode = 14
            liCheckSum = 18 + piOpCode + extention + extention + 16 + 3
        Else
            liCheckSum = 18 + piOpCode + IOCBOutput + 16 + 3
        End If

        For liLoop = 1 To 7
            liCheckSum = liCheckSum + AscB(Mid$(lsSiteNum, liLoop, 1))
        Next

        parameters = Nothing

        licommand = OpCode Mod 256
        liByte = (OpCode \ 256) Mod 256
        liCheckSum = liCheckSum + licommand + liByte
        lsSum = ChrW(licommand)
        If licommand = 16 Then
            lsSum = lsSum & Chr(16)
            liCheckSum = liCheckSum + 16
        End If
        lsSum = lsSum & ChrW(liByte)
        If liByte = 16 Then
            lsSum = lsSum & Chr(16)
            liCheckSum = liCheckSum + 16
        End If

        licommand = liCheckSum Mod 256
        liByte = (liCheckSum \ 256) Mod 256
        lsSum = lsSum & ChrW(licommand)
        If licommand = 16 Then
            lsSum = lsSum & Chr(16)
        End If
        lsSum = lsSum & ChrW(liByte)
        If liByte = 16 Then
            lsSum = lsSum & Chr(16)
        End If
        ' Uses the same test as the checksum branch, so the doubled byte appears in both.
        If IOCBOutput = &H10 Then
            extention = &H10
            lsPackage = Chr(16) & Chr(2) & lsSiteNum & ChrW(piOpCode) & ChrW(extention) & ChrW(extention) & parameters & Chr(16) & Chr(3) & lsSum
        Else
            lsPackage = Chr(16) & Chr(2) & lsSiteNum & ChrW(piOpCode) & ChrW(IOCBOutput) & parameters & Chr(16) & Chr(3) & lsSum
        End If
        gsAssembleDataPackageIOCB = lsPackage
    End Function

#End Region

End Class
