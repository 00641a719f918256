' The panel protocol's constants and link routines, shared by both comms services: this file is
' compiled into ValvivioBrivoNo here and, with REVERSE_NETWORKING set, into GalriVex's Service1.
#If REVERSE_NETWORKING Then
Partial Friend Class Service1
#Else
Partial Friend Class ValvivioBrivoNo
#End If

    Public Const DLE = &H10 : Public Const STX = &H2
    Public Const ETX = &H3 : Public Const ACK = &H6
    ''' <summary>
    ''' &amp;H1FFF covers bits 0 to 12 (values 0 to 8191) and &amp;H2000 is bit 13, so a unit ID and
    ''' this flag never overlap.
    ''' </summary>
    Public Const gcCOM_UNITID = &H1FFF
    Public Const gcCOM_DATAPENDING = &H2000
    Public Const VOID_CARDS = 37
    Public Const ENABLE_CARDS = 56
    Public Const DOWNLOAD_TO_ACU = 22
    Public Const UPLOAD_FROM_ACU = 73
    Public Const TEST_COMMS = 85
    Public Const SWITCH_UNIT = 116
    Public Const CANCEL_DATA = 24
    Public Const TRANS_REQ = 8
    Public Const TRANS_ACK = 149
    Public Const ALARM_REQ = 118
    Public Const ALARM_ACK = 81
    Public Const GO_ONLINE = 115
    Public Const GO_OFFLINE = 132
    Public Const GO_ONLINEKEPP = 114
    Public Const CYVORIA_GO_ONLINE = 122
    'door relay status types
    Public Const DOOR_LOCK = 0
    Public Const GETPANEL_ENTRY = 0
    Public Const DOOR_UNLOCK = 1
    Public Const DOOR_PULSE = 2
    Public Const DOOR_LOCK_ALL = 3
    Public Const DOOR_UNLOCK_ALL = 4
    Public Const DOOR_STATUS = 5
    Public Const AUXOUTPUT_STATUS = 6
    Public Const AUXOUTPUT_UPDATESTATUS = 7
    'download codes
    Public Const SETPANEL_TIME_OLD = 8
    Public Const SETPANEL_TIME = 9
    Public Const SETPANEL_AUXINPUTNAMES = 13
    Public Const SETPANEL_SUPINPUTNAMES = 14
    Public Const DOOR_LOCK_ALL_PANELS = 16
    Public Const SETPANEL_DOORTIMER1 = 19
    Public Const SETPANEL_DOORTIMER3 = 21
    Public Const SETPANEL_HOLIDAYS = 22
    Public Const SETPANEL_AUXOUTPUTAUXINPUT = 23
    Public Const SETPANEL_AUXOUTPUTSUPINPUT = 24
    Public Const SETPANEL_AUXOUTPUTDOORALARMS = 25
    Public Const SETPANEL_READERINFO = 26
    Public Const SETPANEL_DAYLIGHT = 27
    Public Const SETPANEL_AUTODIALCOMMAND = 28
    Public Const SETPANEL_FACILITYCODES = 30
    Public Const SETPANEL_AUXOUTPUTPOWERFAILURE = 31
    Public Const SETPANEL_NEWPASSWORD = 34
    Public Const CARD_INOUTSTATUS = 35
    Public Const AI_STATUS = 36
    Public Const SI_STATUS = 37
    Public Const TZ_STATUS = 38
    Public Const SETPANEL_TZ = 40
    Public Const SETPANEL_TZAI = 41
    Public Const SETPANEL_TZAO = 42
    Public Const SETPANEL_TZDOORS = 43
    Public Const SETPANEL_TZSI = 44
    Public Const SETPANEL_TZREADERS = 45
    Public Const SETPANEL_ELVTZ = 46
    Public Const SETPANEL_ELVTZFLOORS = 47
    Public Const SETPANEL_UPLOADALLCARDS = 48
    Public Const SETPANEL_UPLOADCHANGEDCARDS = 49
    'status
    'new
    Public Const AUXINPUT_STATUS = 51
    Public Const SUPERINPUT_STATUS = 52
    'triggers
    Public Const CLIENTTEST_PANELS = 53
    Public Const CHECKCOMM_SERVERSTATUS = 54
    Public Const RESETAP_STATUS = 55
    'PAGE1 - version 1.57
    Public Const SETPANEL_TZALL = 56
    Public Const SETPANEL_DOORTIMER4 = 58
    Public Const SETPANEL_DOORTIMER5 = 59
    Public Const READERACCESS_STATUS = 61
    Public Const DMA_DATA_REQUEST = 62
    Public Const RESET_TRANSACTION_POINTERS = 63
    Public Const DOOR_TIMEDUNLOCK = 65
    Public Const LOCKER_STATUS = 66
    Public Const LOCKER_SHUNTSTATUS = 67
    Public Const IOCBOUTPUT_STATUS = 68
    Public Const IOCBINPUT_STATUS = 69
    Public Const SDIM_STATUS = 70
    Public Const VIEWMEMORY = 71
    Public Const VIEWMEMORYLOOPBACK = 72
    Public Const PULSE_IOCBOUTPUT = 73
    Public Const SETPANEL_TZALLDELETE = 74
    Public Const SETPANEL_ELVTZALLDELETE = 75
    Public Const DOORALARM_STATUSR11 = 76
    Public Const SETPANEL_ELVTZFLOORSMANUAL = 77
    Public Const TOGGLE_TZON = 78
    Public Const TOGGLE_TZOFF = 79
    Public Const CLEAR_PARKINGCOUNTERS = 80
    Public Const SET_PARKINGCOUNTERS = 81
    Public Const PULSE_BRKS = 82
    Public Const PULSE_BRKSDENIED = 83
    Public Const ELV_FLOOR_SECURE = 84
    Public Const ELV_FLOOR_UNSECURE = 85
    Public Const GETCARD_COUNT = 86
    Public Const WatchDog = 87
    Public Const JumperSettings = 88
    Public Const TOGGLE_LDON = 90
    Public Const TOGGLE_LDOFF As Integer = 91
    Public Const SetAntiPassBackResetTimer = 92
    Public Const InputAccessDenied = 93

    Private Const CallbackTime As Integer = 131

    Public Const TRIGGER_CARDCOUNT = 155
    Public Const TOGGLE_LD = 156
    Public Const DoorBulkLockUnlock As Integer = 157

    Private Sub MidNightSync()
        Try

            'Determine whether the database is full
            If IsSQLServerExpress() Then
                ' This check can only set DatabaseFull; it never clears it.
                If DatabaseSize() >= 9.5 Then
                    DatabaseFull = True
                End If
            End If

            ' The cursor queues one server package, each with its own NEWID, for every panel this
            ' server serves. A panel qualifies if it is not deleted, has a status other than 1,
            ' uses comms type 0 or 1, and has one of the listed types. Unlike the polling queries,
            ' this one does not exclude sites with polling suspended.
            Dim sql As String = "DECLARE @PanelID uniqueidentifier; " &
                "DECLARE @SiteID uniqueidentifier; " &
                "DECLARE @NewID uniqueidentifier; " &
                "Declare PanelCursor CURSOR FOR " &
                "SELECT Panel.ID, Panel.Site_ID FROM Panel " &
                "INNER JOIN DeviceStatus ds ON ds.Device_ID = Panel.ID " &
                "INNER JOIN CommunicationServers On CommunicationServers.ID = Panel.CommsLocation " &
                "WHERE Panel.Deleted = 0 And ds.[Status] <> 1 " &
                "AND (Panel.CommsType = 1 OR Panel.CommsType = 0) " &
                "AND CommunicationServers.ID = @ID " &
                "AND Panel.[Type] IN (0, 1, 2, 3, 4, 5, 10, 12); " &
                "OPEN PanelCursor " &
                "FETCH NEXT FROM PanelCursor INTO @PanelID, @SiteID " &
                "WHILE @@FETCH_STATUS = 0 " &
                "BEGIN " &
                    "SET @NewID = NEWID(); " &
                    "EXEC [InsertServerPackage] @ID = @NewID, @Site_ID = @SiteID, @Panel_ID = @PanelID, @RequestedAction = 9, @MemoryLocation = 32865; " &
                    "FETCH NEXT FROM PanelCursor INTO  @PanelID, @SiteID " &
                "END " &
                "CLOSE PanelCursor " &
                "DEALLOCATE PanelCursor"
            Using connection As System.Data.Common.DbConnection = Common.GetNewConnection()
                Using command As System.Data.Common.DbCommand = Common.GetNewCommand(sql, connection)
                    command.Parameters.Add(Common.CreateParameterWithValue("@ID", DbDataType.UniqueIdentifier, 16, CommsID))
                    connection.Open()
                    command.ExecuteNonQuery()
                    connection.Close()
                End Using
            End Using
            Using connection As System.Data.Common.DbConnection = Common.GetNewConnection()
                ' History older than 24 hours is removed, measured against the database server's
                ' UTC clock.
                Using command As System.Data.Common.DbCommand = Common.GetNewCommand("DELETE FROM ServerPackageHistory WHERE DateCreated < DATEADD(Hour, -24, GETUTCDATE());", connection)
                    connection.Open()
                    command.ExecuteNonQuery()
                    connection.Close()
                End Using
            End Using
        Catch ex As Exception
            ' The error is logged and swallowed, so the main loop carries on. The queued packages
            ' may already be committed when the history delete fails.
            EventLog1.WriteEntry("Nightly sync failed " & Now, EventLogEntryType.Error)
        End Try
    End Sub

    Public Sub CreateUploadPackage(ByVal SNum As String, ByRef pkg As String, ByVal MemLoc As Int64, ByVal MemBank As Integer)
        '' This procedure basically takes a package like this:
        '' 10HEX 2HEX SNum HEX UU UU Count Loop
        ''this procedure processes the count loop of the above package.
        ''it replaces all the 16units in the loop with 1616 hex
        Dim Counter As Integer
        Dim Pkglen As Integer
        Dim ttlen As Integer
        Dim PkCheckSum As Int64
        Dim TT As Integer

        ' ttlen keeps the unstuffed length, which becomes the length field. Example: payload 65,
        ' 16, 66 becomes 65, 16, 16, 66, with checksum 65+16+16+66 = 163 and length 3.
        ttlen = Len(pkg)
        Pkglen = ttlen

        PkCheckSum = 0

        TT = 0

        ' The For bound is evaluated once, so the loop visits each original character exactly once
        ' even though Pkglen grows. TT skips the inserted copy so it is not doubled again.
        For Counter = 1 To Pkglen

            TT = TT + 1
            Dim ThisASC As Integer
            ThisASC = AscB(Mid(pkg, TT, 1))
            PkCheckSum = PkCheckSum + ThisASC
            If ThisASC = 16 Then
                pkg = Left(pkg, TT) & Chr(16) & Mid(pkg, TT + 1)
                PkCheckSum = PkCheckSum + 16
                Pkglen = Pkglen + 1
                TT = TT + 1
            End If
        Next Counter

        MakeUpdatePackage(SNum, pkg, PkCheckSum, ttlen, MemLoc, MemBank)
    End Sub

    Public Sub MakeUpdatePackage(ByVal SNum As String, ByRef Package As String, ByRef PkgChkSum As Int64, ByRef PKgLen As Integer, ByVal MemLoc As Int64, ByVal MemBank As Integer)
        Dim lenhigh As Integer
        Dim lenlow As Integer
        Dim loc As Integer
        Dim parta As Integer
        Dim partb As Integer
        Dim Counter As Integer
        Dim PKno As Integer
        Dim Cstype As Integer
        Dim checkpkg As String
        Dim endpkg As String
        Dim a As Integer
        Dim b As Integer


        lenlow = PKgLen Mod 256
        lenhigh = (PKgLen \ 256) Mod 256
        parta = MemLoc Mod 256
        partb = (MemLoc \ 256) Mod 256


        PKno = Len(Package)
        ' The header is 16, 2, the seven serial characters, 22, address low and high, length low
        ' and high, then the bank. Address 4660 is sent as 52 then 18.
        checkpkg = Chr(16) & Chr(2) & SNum & Chr(22) & ChrW(parta) & ChrW(partb) & ChrW(lenlow) & ChrW(lenhigh) & ChrW(MemBank)

        PkgChkSum = PkgChkSum + 16 + 2 + 22 + parta + partb + lenlow + lenhigh + MemBank
        ' The frame length counts the stuffed payload, seven serial characters and the eight other
        ' header bytes. The 2 added below is the closing 16, 3.
        PKno = PKno + 7 + 8


        For Counter = 1 To 7
            PkgChkSum = PkgChkSum + AscB(Mid(SNum, Counter, 1))
        Next Counter

        ' Scanning starts at position 8, so the doubling covers the last two serial characters,
        ' the 22 and the five address, length and bank bytes. This assumes SNum is seven
        ' characters.
        a = 8
        For b = 8 To 15
            If AscB(Mid(checkpkg, a, 1)) = 16 Then
                checkpkg = Left(checkpkg, a) & Chr(16) & Mid(checkpkg, a + 1)
                PKno = PKno + 1
                PkgChkSum = PkgChkSum + 16
                a = a + 1
            End If
            a = a + 1
        Next


        PKno = PKno + 2
        lenlow = PKno Mod 256
        lenhigh = (PKno \ 256) Mod 256

        endpkg = Chr(16) & Chr(3) & ChrW(lenlow)
        ' The checksum takes in both length bytes and any 16 doubled for them, but not the
        ' doubling added after the checksum bytes.
        PkgChkSum = PkgChkSum + 16 + 3 + lenlow + lenhigh
        If lenlow = 16 Then
            endpkg = endpkg & Chr(16)
            PkgChkSum = PkgChkSum + 16
        End If
        endpkg = endpkg & ChrW(lenhigh)
        If lenhigh = 16 Then
            endpkg = endpkg & Chr(16)
            PkgChkSum = PkgChkSum + 16
        End If

        ' The checksum is the byte sum modulo 65536, sent low byte first.
        Cstype = PkgChkSum Mod 256
        loc = (PkgChkSum \ 256) Mod 256

        endpkg = endpkg & ChrW(Cstype)
        If Cstype = 16 Then
            endpkg = endpkg & Chr(16)
        End If
        endpkg = endpkg & ChrW(loc)
        If loc = 16 Then
            endpkg = endpkg & Chr(16)
        End If

        Package = checkpkg & Package & endpkg
    End Sub

    Public Sub CreateDownloadPackage(ByVal SNum As String, ByRef Package As String, ByVal MemLoc As Int64, ByVal NumBytes As Integer, ByVal Bank As Integer)
        '' uploads a 36 byte message to the acu from a given memory location
        '' DO NOT send control code as part of the sub-package

        'creates an upload package of this format
        '' 10HEX 2HEX SNum 16HEX MemAddr Bytes Count Loop
        '' Memory address is 4HEX
        '' Bytes to download is 3HEX
        '' Count Loop is 5HEX

        ''First step is to put the Memory location bytes in the correct order

        Dim Counter As Integer
        Dim parta As Integer
        Dim partb As Integer
        Dim lenhigh As Integer
        Dim lenlow As Integer
        Dim PkgChkSum As Int64

        parta = MemLoc Mod 256
        partb = (MemLoc \ 256) Mod 256

        ' Example: NumBytes 36 gives count bytes 36 and 0.
        lenlow = NumBytes Mod 256
        lenhigh = (NumBytes \ 256) Mod 256
        Package = Chr(16) & Chr(2) & SNum & "I" & ChrW(parta) & ChrW(partb) & ChrW(lenlow) & ChrW(lenhigh) & _
           ChrW(Bank) & Chr(16) & Chr(3)

        ' 91 is 16 + 2 + 73, the code of "I". The 16 + 3 covers the closing pair.
        PkgChkSum = 91 + parta + partb + lenlow + lenhigh + Bank + 16 + 3
        Dim a As Integer
        ' 17 is the unstuffed frame length: 2 start bytes, 7 serial characters, the command, the 5
        ' address, count and bank bytes, and 2 end bytes. Each doubled 16 adds one.
        a = 17
        For Counter = 1 To 7
            PkgChkSum = PkgChkSum + AscB(Mid(SNum, Counter, 1))
        Next Counter

        Dim pos As Integer
        pos = 11
        For Counter = 11 To 15
            If AscB(Mid(Package, pos, 1)) = 16 Then
                Package = Left(Package, pos) & Chr(16) & Mid(Package, pos + 1)
                a = a + 1
                PkgChkSum = PkgChkSum + 16
                pos = pos + 1
            End If
            pos = pos + 1
        Next Counter

        lenlow = a Mod 256
        lenhigh = (a \ 256) Mod 256

        PkgChkSum = PkgChkSum + lenlow + lenhigh
        Package = Package & ChrW(lenlow)
        If lenlow = 16 Then
            Package = Package & Chr(16)
            PkgChkSum = PkgChkSum + 16
        End If

        Package = Package & ChrW(lenhigh)
        If lenhigh = 16 Then
            Package = Package & Chr(16)
            PkgChkSum = PkgChkSum + 16
        End If

        lenlow = PkgChkSum Mod 256
        lenhigh = (PkgChkSum \ 256) Mod 256

        Package = Package & ChrW(lenlow)
        If lenlow = 16 Then
            Package = Package & Chr(16)
        End If

        Package = Package & ChrW(lenhigh)
        If lenhigh = 16 Then
            Package = Package & Chr(16)
        End If
    End Sub

    Public Sub Senddata(ByRef package As String, ByRef success As Boolean)
        ' i is a Short, so a package must stay within 32767 characters.
        Dim i As Short

        i = 0
        While i < Len(package)
            i = i + 1

            'send the packet
            Commprint(Mid(package, i, 1))
        End While

        ' Only the serial link waits after sending, so the panel can process. The network path
        ' goes straight on to reading.
        If usingnic = False Then
            'wait for the panel to process
            System.Threading.Thread.Sleep(SendRecWaitTimer)
        End If

        success = True
    End Sub

    Public Sub ReceivePkg()
        'I added this because otherwise the nic will not work
        If usingnic = True Then
            Socket.ReceivedCount = 0

            RecPkg = Socket.ReceiveBytes()
        Else
#If Not REVERSE_NETWORKING Then
            Try
                RecPkg = valvivioSerialPort.readBytes(0)
            Catch ex As Exception
                ' A failed serial read yields an empty array, which ReceiveDataPkg counts as an
                ' empty poll.
                ReDim RecPkg(-1)

            End Try
#End If

        End If

    End Sub

    Public Sub ReceiveDataPkg(ByRef PkgData As String, ByRef chksum As Integer, ByRef RErr As Integer, Optional ByVal Transactions As Boolean = False)
        Dim ThisChar As String
        Dim DataPkgStage As Short
        Dim counter As Integer
        Dim cntr As Integer
        Dim ByteCount As Integer

        PkgData = Nothing

        DataPkgStage = 0
        chksum = 0
        ByteCount = 0
        RErr = 0
        For counter = 1 To 11
            Call ReceivePkg()

            If RecPkg.Length <> 0 Then
                ' Any data resets the poll count. Reading gives up after ten consecutive empty
                ' polls following the last data, or eleven if nothing arrives at all.
                counter = 1
            Else
                If Not usingnic Then
                    System.Threading.Thread.Sleep(SendRecWaitTimer)
                End If
            End If

            cntr = 0

            While RecPkg.Length > cntr
                If cntr < RecPkg.Length Then
                    ThisChar = RecPkg(cntr)
                    cntr = cntr + 1
                Else
                    ThisChar = Nothing
                End If
                ByteCount = ByteCount + 1
                PkgData = PkgData & ChrW(ThisChar)
                chksum = chksum + ThisChar
                ' Stage 0 waits for a 16, stage 1 expects 2, stages 2 and 3 read the body where a
                ' doubled 16 is one data byte, stages 4 to 7 read the length low and high bytes,
                ' and stages 8 to 11 read the checksum low and high bytes. Stages 5, 7, 9 and 11
                ' consume the extra 16 that follows a trailer byte equal to 16.
                Select Case DataPkgStage
                    Case 0
                        If ThisChar = 16 Then
                            DataPkgStage = 1
                        End If
                    Case 1
                        If ThisChar = 2 Then
                            DataPkgStage = 2
                        Else
                            DataPkgStage = 0
                        End If
                        ByteCount = 2
                        chksum = 18
                        ' Restarting the buffer here drops anything received before the frame
                        ' start, so chksum begins at 16 + 2 = 18.
                        PkgData = Chr(16) & Chr(2)
                    Case 2
                        If ThisChar = 16 Then
                            DataPkgStage = 3
                        End If
                    Case 3
                        If ThisChar = 16 Then
                            DataPkgStage = 2
                        Else
                            DataPkgStage = 4
                        End If
                    Case 4
                        If ThisChar = 16 Then
                            DataPkgStage = 5
                        Else
                            DataPkgStage = 6
                        End If
                        ' Trailer bytes are taken off ByteCount, leaving it as the frame length
                        ' through the closing 16, 3.
                        ByteCount = ByteCount - 1
                    Case 5
                        DataPkgStage = 6
                        ByteCount = ByteCount - 1
                    Case 6
                        If ThisChar = 16 Then
                            DataPkgStage = 7
                        Else
                            DataPkgStage = 8
                        End If
                        ByteCount = ByteCount - 1
                    Case 7
                        DataPkgStage = 8
                        ByteCount = ByteCount - 1
                    Case 8
                        If ThisChar = 16 Then
                            DataPkgStage = 9
                        Else
                            DataPkgStage = 10
                        End If
                        ' Checksum bytes are subtracted back out, so chksum ends as the sum of
                        ' every byte through the length field, doubled 16s included, which is what
                        ' the package builders add up.
                        chksum = chksum - ThisChar
                        ByteCount = ByteCount - 1
                    Case 9
                        DataPkgStage = 10
                        chksum = chksum - ThisChar
                        ByteCount = ByteCount - 1
                    Case 10
                        chksum = chksum - ThisChar
                        ByteCount = ByteCount - 1
                        If ThisChar = 16 Then
                            DataPkgStage = 11
                        Else
                            ' A checksum high byte other than 16 ends the frame. A 16 needs its
                            ' duplicate read in stage 11 first.
                            Exit For
                        End If

                    Case 11
                        chksum = chksum - ThisChar
                        ByteCount = ByteCount - 0
                        Exit Sub

                End Select

            End While

        Next counter
    End Sub
    ' One polling pass over a site's panels, as LoadACUList lists them. Each panel's status is
    ' read; while it reports alarms or transactions waiting, the next record is requested, taken
    ' in by AssembleTransNew and acknowledged. A failed step leaves the panel for the next pass.
    Public Sub GetTrans(ByVal Site_ID As Guid, ByRef ACUList() As ACUListType)
        If ACUList Is Nothing Then Exit Sub
        For i As Integer = 0 To UBound(ACUList)
            ' LoadACUList's first entry stays empty when the site has no panel to poll.
            If ACUList(i).ID.Equals(Guid.Empty) Then Continue For
            Dim ComErr As Integer = 0
            GetStatus(Site_ID, ACUList(i), ComErr)
            Do While ComErr = 0 AndAlso (ACUList(i).HasAlarms OrElse ACUList(i).HasTransactions) AndAlso Not exitloop
                Dim Alarm As Boolean = ACUList(i).HasAlarms
                Dim OpCode As Integer = If(Alarm, ALARM_REQ, TRANS_REQ)
                Dim Data As String = GsAssembleDataPackage(OpCode, ACUList(i).Serial, "")
                Dim Sent As Boolean
                Dim ChkSum As Integer
                Senddata(Data, Sent)
                ReceiveDataPkg(Data, ChkSum, ComErr, True)
                If ComErr <> 0 Then Exit Do
                VerifyData(Data, ChkSum, OpCode, ComErr)
                If ComErr <> 0 OrElse Len(Data) = 0 Then Exit Do
#If REVERSE_NETWORKING Then
                AssembleTransNew(Data, Site_ID, ACUList(i), CInt(Alarm), ACUList(i).ACUType)
#Else
                AssembleTransNew(Data, Site_ID, ACUList(i), Alarm)
#End If
                SendACK(ACUList(i).Serial, Alarm)
                CheckStatus(ACUList(i), ComErr)
            Loop
        Next
    End Sub

    ' The door bulk lock/unlock command: Doors selects the doors (one bit each) and State gives
    ' each selected door's new state. Framed as GsAssembleDataPackage frames a command, with any
    ' byte of &H10 after the start sent twice.
    Public Function gsAssembleDataPackageDoorBulkLockUnlock(psSNum As String, Doors As Byte, State As Byte) As String
        Dim DataLen As Integer = 12 + 2
        Dim CheckSum As Integer = DLE + STX + DoorBulkLockUnlock + Doors + State + DLE + ETX
        For i As Integer = 1 To 7
            CheckSum += AscB(Mid(psSNum, i, 1))
        Next
        Dim Body As String = ChrW(Doors) & If(Doors = DLE, ChrW(DLE), "") & ChrW(State) & If(State = DLE, ChrW(DLE), "")
        If Doors = DLE Then DataLen += 1 : CheckSum += DLE
        If State = DLE Then DataLen += 1 : CheckSum += DLE
        Dim Trailer As String = ""
        For Each b As Integer In {DataLen Mod 256, (DataLen \ 256) Mod 256}
            CheckSum += b
            Trailer &= ChrW(b)
            If b = DLE Then Trailer &= ChrW(DLE) : CheckSum += DLE
        Next
        For Each b As Integer In {CheckSum Mod 256, (CheckSum \ 256) Mod 256}
            Trailer &= ChrW(b)
            If b = DLE Then Trailer &= ChrW(DLE)
        Next
        Return Chr(DLE) & Chr(STX) & psSNum & ChrW(DoorBulkLockUnlock) & Body & Chr(DLE) & Chr(ETX) & Trailer
    End Function

End Class
