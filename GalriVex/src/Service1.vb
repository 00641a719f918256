' Builds, sends and checks framed packets for a serial-numbered panel over a socket. Outgoing
' frames are DLE STX, a 7-character serial, an opcode, an optional payload, then DLE ETX, a 16-bit
' length and a 16-bit checksum, low byte first; any 0x10 in payload, length or checksum is
' doubled. The assemblers produce those strings and SendPackage sends one, reads the reply through
' CheckAck and sends CancelPackage after each failed attempt. VerifyData works backwards from the
' end of a received frame: it checks the trailer, removes the doubled bytes and strips the opcode.
' CheckAck reads the per-thread RecPkg buffer after each ReceivePkg call.
Imports System.Net.Sockets
Imports System.Data.SqlClient
Imports System.Math
Imports System.Net.Mail
Imports Chilkat

Partial Friend Class Service1
    Inherits System.ServiceProcess.ServiceBase

    ''' <summary>
    ''' Per-thread receive buffer, so concurrent service threads each keep their own last received
    ''' chunk.
    ''' </summary>
    <ThreadStatic()> Shared RecPkg() As Byte

    ' Checks data received for a valid checksum and length
    Sub VerifyData(ByRef PkgData As String, ByRef PkgChkSum As Integer, ByRef OpCode As Integer, ByRef DataErr As Integer)
        Dim CalcChkSum As Integer
        Dim CheckLen As Integer

        Dim CalcChkSumLo As Integer
        Dim CalcChkSumHi As Integer
        Dim LoLen As Integer
        Dim HiLen As Integer

        DataErr = -1

        ' Return error if package data contains no data
        If Len(PkgData) = 0 Then
            ' With empty data the result is -1 when PkgChkSum is positive, since VB True converts
            ' to -1, and 0 otherwise.
            DataErr = CInt(PkgChkSum > 0)
            Exit Sub
        End If

        CheckLen = Len(PkgData)

        If CheckLen = 0 Then Exit Sub

        ' Extract temp checksum and length
        LoLen = AscB(Mid(PkgData, CheckLen, 1))
        PkgData = Left(PkgData, CheckLen - 1)
        CheckLen = CheckLen - 1

        If CheckLen <= 0 Then Exit Sub

        ' A trailing 0x10 must be half of a doubled pair, so the byte before it must also be 0x10
        ' and is dropped. A lone 0x10 rejects the frame.
        If LoLen = &H10 Then
            If (AscB(Mid(PkgData, CheckLen, 1)) = &H10) Then
                PkgData = Left(PkgData, CheckLen - 1)
                CheckLen = CheckLen - 1
            Else
                DataErr = -1
                PkgData = vbNullString
                Exit Sub
            End If
        End If

        ' Extract temp checksum and length
        HiLen = AscB(Mid(PkgData, CheckLen, 1))

        PkgData = Left(PkgData, CheckLen - 1)

        CheckLen = CheckLen - 1
        If CheckLen <= 0 Then Exit Sub

        If HiLen = &H10 Then
            If (AscB(Mid(PkgData, CheckLen, 1)) = &H10) Then
                PkgData = Left(PkgData, CheckLen - 1)
                CheckLen = CheckLen - 1
            Else
                DataErr = -1
                PkgData = vbNullString
                Exit Sub
            End If
        End If

        ' Extract temp checksum and length
        CalcChkSumHi = AscB(Mid(PkgData, CheckLen, 1))

        PkgData = Left(PkgData, CheckLen - 1)

        CheckLen = CheckLen - 1
        If CheckLen <= 0 Then Exit Sub

        If CalcChkSumHi = &H10 Then
            If (AscB(Mid(PkgData, CheckLen, 1)) = &H10) Then
                PkgData = Left(PkgData, CheckLen - 1)
                CheckLen = CheckLen - 1
            Else
                DataErr = -1
                PkgData = vbNullString
                Exit Sub
            End If
        End If

        ' Extract temp checksum and length
        CalcChkSumLo = AscB(Mid(PkgData, CheckLen, 1))

        PkgData = Left(PkgData, CheckLen - 1)

        CheckLen = CheckLen - 1
        If CheckLen <= 0 Then Exit Sub

        If CalcChkSumLo = &H10 Then
            If (AscB(Mid(PkgData, CheckLen, 1)) = &H10) Then
                PkgData = Left(PkgData, CheckLen - 1)
                CheckLen = CheckLen - 1
            Else
                DataErr = -1
                PkgData = vbNullString
                Exit Sub
            End If
        End If

        ' Compare temp checksums with package
        If ((-(CalcChkSumHi * 256 + CalcChkSumLo = CheckLen)) And (-(LoLen = PkgChkSum \ 256 Mod 256)) And (-(HiLen = PkgChkSum Mod 256))) Then

            DataErr = 0

            ' De-stuff package
            CheckLen = Len(PkgData)
            CalcChkSum = 0
            ' Where 0x10 is followed by another 0x10, the second one is removed. The index still
            ' advances past the kept one, so a run of four 0x10 bytes collapses to two.
            Do While CalcChkSum < CheckLen
                CalcChkSum = CalcChkSum + 1
                If AscB(Mid(PkgData, CalcChkSum, 1)) = &H10 Then
                    If AscB(Mid(PkgData, CalcChkSum + 1, 1)) = &H10 Then
                        CheckLen = CheckLen - 1
                        PkgData = Left(PkgData, CalcChkSum) & Mid(PkgData, CalcChkSum + 2)
                    End If
                End If
            Loop

            ' Extract temp checksum and length
            CheckLen = Len(PkgData)
            If CheckLen <= 4 Then
                PkgData = vbNullString
                DataErr = -1
                Exit Sub
            End If
            ' Drops the first two and the last two characters, the DLE STX and DLE ETX positions.
            PkgData = Mid(PkgData, 3, CheckLen - 4)

            CheckLen = Len(PkgData)

            ' OpCode 0 skips the opcode check. Opcode 0x49 only rejects the exact two-byte reply
            ' 0x06 "N". Any other opcode must match the first byte, which is then removed.
            If OpCode = 0 Then
            Else
                If OpCode = &H49 Then
                    If PkgData = (Chr(&H6) & "N") Then
                        DataErr = DataErr Or 2
                        PkgData = vbNullString
                        Exit Sub
                    End If
                Else
                    If AscB(Left(PkgData, 1)) = OpCode Then
                        PkgData = Mid(PkgData, 2)
                        DataErr = 0
                        Exit Sub
                    Else
                        DataErr = DataErr Or 2
                        PkgData = vbNullString
                        Exit Sub
                    End If
                End If
            End If
        Else
            DataErr = -1
            PkgData = vbNullString
        End If

    End Sub

    Public Sub CancelPackage()
        Dim WholeNack As String
        ' DLE followed by 0x18 (ASCII CAN), repeated three times, giving six bytes sent in one
        ' call.
        WholeNack = (Chr(&H10) & Chr(&H18))
        WholeNack = WholeNack & WholeNack & WholeNack
        SendText(WholeNack)

    End Sub

    Public Const SETPANEL_MASTERPIN As Integer = 11
    Public Const SETPANEL_AUXOUTPUTNAMES As Integer = 18
    Public Const MemoryViewer As Integer = 89

    ''' <summary>
    ''' Receives up to 11 times, appending each decrypted chunk, and stops once at least 10 bytes
    ''' have been collected. Returns -3 when nothing arrived. Otherwise it returns the byte at
    ''' position 4 of the kept text, which SendPackage compares with MemoryViewer.
    ''' </summary>
    Public Function CheckAck()
        Dim p%, pk$
        Dim GotAck2 As String = ""
        Dim GotAck As String = ""
        Dim PkgData As String = vbNullString
        Dim NewPKgData As String
        Dim DataBuf() As Byte = Nothing

        For Retry% = 1 To 11
            ReceivePkg()
            If RecPkg.Length > 0 Then
                ' Decryption runs in place: the same RecPkg element is passed as both source and
                ' target before the bytes are appended.
                VB_Decrypt(encHandle, ThreadDecryptVector(0), RecPkg(0), RecPkg(0), RecPkg.Length)
                Dim l As Integer = If(DataBuf Is Nothing, 0, DataBuf.Length)
                Array.Resize(DataBuf, l + RecPkg.Length)
                Array.Copy(RecPkg, 0, DataBuf, l, RecPkg.Length)
            End If

            If Not DataBuf Is Nothing AndAlso DataBuf.Length >= 10 Then
                Exit For
            End If
        Next

        If Not DataBuf Is Nothing Then

            ' Turns each received byte into one character, so later Mid and AscB positions match
            ' byte offsets.
            Do While DataBuf.Length > p
                If p >= DataBuf.Length Then Exit Do
                pk = DataBuf(p)
                p = p + 1
                PkgData = PkgData & ChrW(pk)
            Loop
            p = InStr(PkgData, GotAck2) Or InStr(PkgData, GotAck)
            If (p <> 0) Then
                PkgData = Mid(PkgData, p)
            Else
                ' Without a match, only the last 9 characters of a longer reply are kept.
                If Len(PkgData) > 10 Then
                    PkgData = Right(PkgData, 9)
                End If
            End If
        Else
            CheckAck = -3
            Exit Function
        End If

        If Len(PkgData) = 0 Then
            NewPKgData = ""
            If Trim(NewPKgData) <> "" Then
                If UCase(Trim(NewPKgData)) = "YES" Then
                End If
            End If
            CheckAck = -3
            Exit Function
        Else
            CheckAck = AscB(Mid(PkgData, 4, 1))
        End If
    End Function
    Public Sub SendACK(ByRef SNum As String, ByRef Alarms As Boolean)
        Dim PkgData As String
        Dim DontWaitForAck As Boolean
        Dim PkgSent As Integer

        ' The opcode is ALARM_ACK when acknowledging alarms and TRANS_ACK otherwise. The password
        ' argument is empty, so no payload is added.
        PkgData = GsAssembleDataPackage(CShort(If(Alarms, ALARM_ACK, TRANS_ACK)), SNum, "")
        PkgSent = 0
        ' PkgSent is 0 here, so Senddata is told to wait for an acknowledgement.
        DontWaitForAck = (PkgSent <> 0)
        Senddata(PkgData, DontWaitForAck)
        PkgSent = CInt(DontWaitForAck)

    End Sub
    ''' <summary>
    ''' Makes up to three attempts. UpSucc ends -1 when a reply byte equals MemoryViewer (89), or 0
    ''' when every attempt fails or SendPkg is empty, in which case nothing is sent.
    ''' </summary>
    Public Sub SendPackage(ByVal ui As Integer, ByRef UpSucc As Integer, ByRef SendPkg As String)
        Dim p%
        UpSucc = 0

        If Len(SendPkg) > 0 Then
            p = 0
            UpSucc = 0
            Do While ((UpSucc = 0) And (p < 3))

                Senddata(SendPkg, UpSucc)

                ' A -3 from Senddata counts as a failed attempt and is reset to 0 so the loop
                ' retries.
                If UpSucc = -3 Then
                    UpSucc = 0
                Else
                    UpSucc = CheckAck()

                    ' CInt of the comparison gives -1 on a match and 0 otherwise, and that value
                    ' ends the loop.
                    UpSucc = CInt(UpSucc = MemoryViewer)

                End If

                p = p + 1
                ' Not 0 is -1 (True), so every failed attempt is followed by the cancel sequence
                ' before the next try.
                If (Not UpSucc) Then CancelPackage()
            Loop
            If (Not UpSucc) = 0 Then UpSucc = -1
        End If
    End Sub

    ''' <summary>
    ''' Wraps Package, a payload the caller has already stuffed, in a header and footer. PKgLen and
    ''' ChkSum come in as the payload's length and byte sum and are updated in place. The header
    ''' carries MemLoc and the incoming payload length as four little-endian bytes after a 0x16
    ''' marker.
    ''' </summary>
    Public Sub MakeGroupPackage(ByRef SNum As String, ByRef Package As String, ByRef PKgLen As Integer, ByRef ChkSum As Long, ByVal MemLoc As Long)
        Dim Temp As String
        Dim i As Integer, a As Integer
        Dim DL As Integer
        Dim DH As Integer
        Dim CSH As Integer
        Dim CSL As Integer
        DL = MemLoc Mod 256
        DH = MemLoc \ 256 Mod 256
        CSL = PKgLen Mod 256
        CSH = PKgLen \ 256 Mod 256
        Temp = Chr(&H10) & Chr(&H2) & SNum & Chr(&H16) & ChrW(DL) & _
        ChrW(DH) & ChrW(CSL) & ChrW(CSH) & Chr(&H3)

        ' 0x10, 0x02, 0x16 and 0x03 are the fixed header bytes, so the sum covers every header
        ' character.
        ChkSum = ChkSum + &H10 + &H2 + &H16 + DL + DH + CSL + CSH + &H3

        For i = 1 To 7
            ChkSum = ChkSum + AscB(Mid(SNum, i, 1))
        Next

        ' The 17 added characters are the 15-character header plus the footer's DLE ETX. For
        ' example, a 100-byte payload becomes 117.
        PKgLen = PKgLen + 10 + 7
        i = 11
        ' Checks the header's characters from position 11, the address and length bytes, and
        ' doubles any 0x10. Both i and PKgLen advance past the inserted byte so later positions
        ' stay aligned.
        For a = 11 To 15
            If (AscB(Mid(Temp, i, 1)) = &H10) Then
                Temp = Left(Temp, i) + Chr(&H10) & Mid(Temp, i + 1)
                PKgLen = PKgLen + 1
                ChkSum = ChkSum + &H10
                i = i + 1
            End If
            i = i + 1
        Next

        ' The footer length is the total after header stuffing, so it can differ from the length
        ' bytes in the header.
        CSL = PKgLen Mod 256
        CSH = PKgLen \ 256 Mod 256

        ChkSum = ChkSum + &H10 + &H3 + CSL + CSH

        Dim Foot As String
        Foot = Chr(&H10) + Chr(&H3) + ChrW(CSL)

        If (CSL = &H10) Then Foot = Foot + Chr(&H10) : ChkSum = ChkSum + &H10
        Foot = Foot + ChrW(CSH)
        If (CSH = &H10) Then Foot = Foot + Chr(&H10) : ChkSum = ChkSum + &H10

        Dim ChkSumH As Integer
        Dim ChkSumL As Integer

        ' Checksum bytes are stuffed in the output but not added to the sum, matching the order
        ' VerifyData checks.
        ChkSumL = ChkSum Mod 256
        ChkSumH = ChkSum \ 256 Mod 256

        Foot = Foot & ChrW(ChkSumL)
        If (ChkSumL = &H10) Then Foot = Foot & Chr(&H10)
        Foot = Foot & ChrW(ChkSumH)
        If (ChkSumH = &H10) Then Foot = Foot & Chr(&H10)

        Package = Temp & Package & Foot

    End Sub

    Public Sub Commprint(ByVal pswhat As String)
        Dim Test(0) As Byte
        ' Sends one byte, and only when usingnic is True. Otherwise nothing is written.
        Test(0) = pswhat
        If usingnic = True Then
            Socket.SendBytes(Test)
        End If
    End Sub

    Public Function Comminput(ByVal plToGet As Integer) As String

        ' A non-positive count returns an empty string without touching the socket.
        If (plToGet <= 0) Then
            Comminput = ""

        Else
            ' Returns at most plToGet characters from the Chilkat socket.
            Comminput = Socket.ReceiveStringMaxN(plToGet)
        End If
    End Function

    Function commloc() As Integer
        commloc = Socket.ReceivedCount
    End Function

    ''' <summary>
    ''' The checksum is the sum of every frame character before the checksum itself, stuffing bytes
    ''' included. Neither the serial nor the opcode is stuffed.
    ''' </summary>
    Public Function GsAssembleDataPackage(ByVal piOpCode As Short, ByVal psSNum As String, ByVal psPWord As String) As String
        Dim iPWLen As Short, i As Short, j As Short, a As Short
        Dim iHiLen As Short, iLoLen As Short, iChkSum As Integer, p%
        ' 12 counts DLE STX, the 7 serial characters, the opcode and DLE ETX.
        iPWLen = 12
        Dim SNum As String = psSNum
        Dim Temp As String
        ' SETPANEL_AUXOUTPUTNAMES is 18, the sum of DLE (16) and STX (2). The 16 + 3 adds DLE ETX.
        iChkSum = SETPANEL_AUXOUTPUTNAMES + piOpCode + 16 + 3

        For a = 1 To 7
            iChkSum = iChkSum + AscB(Mid(SNum, a, 1))
        Next

        ' Only the go-online opcodes carry a payload: the trimmed password plus a carriage return,
        ' passed through PadN with 7. Every other opcode sends no payload.
        If (piOpCode = GO_ONLINE) Or (piOpCode = GO_ONLINEKEPP) Or (piOpCode = CYVORIA_GO_ONLINE) Then
            psPWord = PadN(RTrim(psPWord) & Chr(&HD), 7)

            j = 0
            p = Len(psPWord)
            ' j tracks the position in the growing string. After a 0x10 is doubled, j skips the
            ' inserted copy, which is still counted in both the length and the checksum.
            For i = 1 To p
                j = j + 1
                iPWLen = iPWLen + 1
                iLoLen = AscB(Mid(psPWord, j, 1))
                iChkSum = iChkSum + iLoLen
                If (iLoLen = &H10) Then
                    psPWord = Left(psPWord, j) & Chr(&H10) & Mid(psPWord, j + 1)
                    iChkSum = iChkSum + &H10
                    j = j + 1
                    iPWLen = iPWLen + 1
                End If
            Next
        Else
            psPWord = vbNullString
        End If

        ' For example, a 7-byte password with no 0x10 gives a length of 19, so the bytes are 19
        ' and 0.
        iLoLen = iPWLen Mod 256
        iHiLen = iPWLen \ 256 Mod 256

        iChkSum = iChkSum + iLoLen + iHiLen

        Temp = ChrW(iLoLen)
        ' A doubled length byte adds its extra 0x10 to the checksum, since it comes before the
        ' checksum.
        If iLoLen = &H10 Then Temp = Temp + Chr(&H10) : iChkSum = iChkSum + &H10
        Temp = Temp + ChrW(iHiLen)
        If iHiLen = &H10 Then Temp = Temp + Chr(&H10) : iChkSum = iChkSum + &H10

        ' The split uses integer division then Mod: a sum of 1000 gives the bytes 232 and 3.
        iLoLen = iChkSum Mod 256
        iHiLen = iChkSum \ 256 Mod 256

        Temp = Temp + ChrW(iLoLen)
        If iLoLen = &H10 Then Temp = Temp + Chr(&H10)
        Temp = Temp + ChrW(iHiLen)
        If iHiLen = &H10 Then Temp = Temp + Chr(&H10)

        GsAssembleDataPackage = Chr(&H10) & Chr(&H2) & SNum & ChrW(piOpCode) &
            psPWord & Chr(&H10) & Chr(&H3) & Temp
    End Function

    ''' <summary>
    ''' Sends a single state byte after the opcode: 0x80 when LockDownState is True, 0x7F otherwise.
    ''' That byte is counted in the checksum. The length comes from SETPANEL_AUXINPUTNAMES rather
    ''' than being counted.
    ''' </summary>
    Public Function gsAssembleDataPackageToggleLD(ByVal piOpCode As Integer, ByVal psSiteNum As String, ByRef LockDownState As Boolean) As String
        Dim a As Integer
        Dim iHiLen As Integer, iLoLen As Integer
        Dim LockDownOn As Long = &H80, LockDownOff As Long = &H7F
        Dim SiteNum As String = psSiteNum : Dim Unlocktemp As String
        Dim Temp As String, iPWLen As Integer
        Dim iUnlockLen As Long

        iPWLen = SETPANEL_AUXINPUTNAMES

        If (LockDownState) = True Then
            ' The sum starts from DLE STX (18), the opcode, the state byte and DLE ETX (16 + 3),
            ' then adds the 7 site characters.
            iUnlockLen = SETPANEL_AUXOUTPUTNAMES + piOpCode + LockDownOn + 16 + 3
        Else
            iUnlockLen = SETPANEL_AUXOUTPUTNAMES + piOpCode + LockDownOff + 16 + 3
        End If

        For a = 1 To 7
            iUnlockLen = iUnlockLen + AscB(Mid(SiteNum, a, 1))
        Next

        Unlocktemp = vbNullString

        iLoLen = iPWLen Mod 256
        iHiLen = iPWLen \ 256 Mod 256

        iUnlockLen = iUnlockLen + iLoLen + iHiLen

        Temp = ChrW(iLoLen)
        If iLoLen = &H10 Then Temp = Temp + Chr(&H10) : iUnlockLen = iUnlockLen + &H10

        Temp = Temp + ChrW(iHiLen)
        If iHiLen = &H10 Then Temp = Temp + Chr(&H10) : iUnlockLen = iUnlockLen + &H10

        iLoLen = iUnlockLen Mod 256
        iHiLen = iUnlockLen \ 256 Mod 256

        Temp = Temp + ChrW(iLoLen)
        If iLoLen = &H10 Then Temp = Temp + Chr(&H10)
        Temp = Temp + ChrW(iHiLen)
        If iHiLen = &H10 Then Temp = Temp + Chr(&H10)

        If (LockDownState) = True Then
            gsAssembleDataPackageToggleLD = Chr(&H10) & Chr(&H2) & SiteNum & ChrW(piOpCode) &
            ChrW(LockDownOn) & Unlocktemp & Chr(&H10) & Chr(&H3) & Temp
        Else
            gsAssembleDataPackageToggleLD = Chr(&H10) & Chr(&H2) & SiteNum & ChrW(piOpCode) &
            ChrW(LockDownOff) & Unlocktemp & Chr(&H10) & Chr(&H3) & Temp
        End If

    End Function

    ''' <summary>
    ''' The payload is the first SETPANEL_ACUNAME characters of SyncDateTime. Each 0x10 among them
    ''' is doubled and counted in both the length and the checksum, on top of the base length of 22.
    ''' </summary>
    Public Function gsAssembleDataPackageSyncClock(ByVal piOpCode As Integer, ByVal psSiteNum As String, ByVal SyncDateTime As String) As String
        Dim a As Integer, b As Integer
        Dim iHiLen As Integer, iLoLen As Integer, iChkSum As Long
        Dim SiteNum As String = psSiteNum
        Dim Temp As String, iPWLen As Integer

        iPWLen = 22

        iChkSum = SETPANEL_AUXOUTPUTNAMES + piOpCode + 16 + 3

        For a = 1 To 7
            iChkSum = iChkSum + AscB(Mid(SiteNum, a, 1))
        Next

        Dim ClockNum As String
        ClockNum = ""
        For b = 1 To SETPANEL_ACUNAME
            If Asc(Mid(SyncDateTime, b, 1)) = &H10 Then
                iPWLen = iPWLen + 1
                ClockNum = ClockNum & Mid(SyncDateTime, b, 1) & Chr(&H10)
                iChkSum = iChkSum + AscB(Mid(SyncDateTime, b, 1)) + &H10
            Else
                ClockNum = ClockNum & Mid(SyncDateTime, b, 1)
                iChkSum = iChkSum + AscB(Mid(SyncDateTime, b, 1))
            End If
        Next

        ' The payload used in the frame is the stuffed copy, not the caller's text.
        SyncDateTime = ClockNum

        Temp = vbNullString

        iLoLen = iPWLen Mod 256
        iHiLen = iPWLen \ 256 Mod 256

        iChkSum = iChkSum + iLoLen + iHiLen

        Dim ChkSumL As String
        ChkSumL = ChrW(iLoLen)
        If iLoLen = &H10 Then ChkSumL = ChkSumL + Chr(&H10) : iChkSum = iChkSum + &H10
        ChkSumL = ChkSumL + ChrW(iHiLen)
        If iHiLen = &H10 Then ChkSumL = ChkSumL + Chr(&H10) : iChkSum = iChkSum + &H10

        iLoLen = iChkSum Mod 256
        iHiLen = iChkSum \ 256 Mod 256

        ChkSumL = ChkSumL + ChrW(iLoLen)
        If iLoLen = &H10 Then ChkSumL = ChkSumL + Chr(&H10)
        ChkSumL = ChkSumL + ChrW(iHiLen)
        If iHiLen = &H10 Then ChkSumL = ChkSumL + Chr(&H10)

        gsAssembleDataPackageSyncClock = Chr(&H10) & Chr(&H2) & SiteNum & ChrW(piOpCode) &
        SyncDateTime & Temp & Chr(&H10) & Chr(&H3) & ChkSumL

    End Function

    ''' <summary>
    ''' Sends the floor number followed by 0x00 when FloorSecured is True or 0x80 when it is False.
    ''' A floor number of 0x10 is written twice and its length comes from SETPANEL_READERNAMES
    ''' instead of SETPANEL_SUPINPUTNAMES.
    ''' </summary>
    Public Function gsAssembleDataPackageElvFloorControl(ByVal piOpCode As Integer, ByVal psECUSerialNum As String, ByVal FloorNumber As Long, ByVal FloorSecured As Boolean) As String
        Dim a As Integer
        Dim iHiLen As Integer, iLoLen As Integer
        Dim SerNum As String = psECUSerialNum : Dim FloorControl As String
        Dim iPWLen As Integer, FloorSecuredFlag As Long
        Dim iFloorLen As Long
        iPWLen = SETPANEL_SUPINPUTNAMES

        If FloorNumber = &H10 Then
            FloorSecuredFlag = &H10
            iPWLen = SETPANEL_READERNAMES
            If (FloorSecured) = True Then
                ' Both copies of the doubled 0x10 are added to the checksum, because every
                ' transmitted byte before the checksum counts.
                iFloorLen = SETPANEL_AUXOUTPUTNAMES + piOpCode + FloorSecuredFlag + FloorSecuredFlag + &H0 + &H10 + 3
            Else
                iFloorLen = SETPANEL_AUXOUTPUTNAMES + piOpCode + FloorSecuredFlag + FloorSecuredFlag + &H80 + &H10 + 3
            End If
        Else
            If (FloorSecured = True) Then
                iFloorLen = SETPANEL_AUXOUTPUTNAMES + piOpCode + FloorNumber + &H0 + &H10 + 3
            Else
                iFloorLen = SETPANEL_AUXOUTPUTNAMES + piOpCode + FloorNumber + &H80 + &H10 + 3
            End If
        End If

        For a = 1 To 7
            iFloorLen = iFloorLen + AscB(Mid(SerNum, a, 1))
        Next

        FloorControl = vbNullString

        iLoLen = iPWLen Mod 256
        iHiLen = iPWLen \ 256 Mod 256

        iFloorLen = iFloorLen + iLoLen + iHiLen
        Dim ChkSumL As String
        ChkSumL = ChrW(iLoLen)
        If iLoLen = &H10 Then ChkSumL = ChkSumL + Chr(&H10) : iFloorLen = iFloorLen + &H10
        ChkSumL = ChkSumL + ChrW(iHiLen)
        If iHiLen = &H10 Then ChkSumL = ChkSumL + Chr(&H10) : iFloorLen = iFloorLen + &H10

        iLoLen = iFloorLen Mod 256
        iHiLen = iFloorLen \ 256 Mod 256

        ChkSumL = ChkSumL + ChrW(iLoLen)
        If iLoLen = &H10 Then ChkSumL = ChkSumL + Chr(&H10)
        ChkSumL = ChkSumL + ChrW(iHiLen)
        If iHiLen = &H10 Then ChkSumL = ChkSumL + Chr(&H10)

        ' The byte layout here must match the order of the terms added to iFloorLen above, or the
        ' checksum will not agree with the frame.
        If FloorNumber = &H10 Then
            FloorSecuredFlag = &H10
            If (FloorSecured) = True Then
                gsAssembleDataPackageElvFloorControl = Chr(&H10) & Chr(&H2) & SerNum &
                ChrW(piOpCode) & ChrW(FloorSecuredFlag) & ChrW(FloorSecuredFlag) & Chr(&H0) & FloorControl & Chr(&H10) & Chr(&H3) & ChkSumL
            Else
                gsAssembleDataPackageElvFloorControl = Chr(&H10) & Chr(&H2) & SerNum &
                ChrW(piOpCode) & ChrW(FloorSecuredFlag) & ChrW(FloorSecuredFlag) & ChrW(&H80) & FloorControl & Chr(&H10) & Chr(&H3) & ChkSumL
            End If
        Else
            If (FloorSecured = True) Then
                gsAssembleDataPackageElvFloorControl = Chr(&H10) & Chr(&H2) & SerNum &
                ChrW(piOpCode) & ChrW(FloorNumber) & Chr(&H0) & FloorControl & Chr(&H10) & Chr(&H3) & ChkSumL
            Else
                gsAssembleDataPackageElvFloorControl = Chr(&H10) & Chr(&H2) & SerNum &
                ChrW(piOpCode) & ChrW(FloorNumber) & ChrW(&H80) & FloorControl & Chr(&H10) & Chr(&H3) & ChkSumL
            End If
        End If

    End Function

End Class
