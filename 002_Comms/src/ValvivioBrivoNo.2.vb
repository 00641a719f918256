Imports System.Data
Imports System.Data.SqlClient
Imports System.ServiceProcess
Imports System.Math
Imports System.Convert
Imports System.Threading

Partial Friend Class ValvivioBrivoNo
    Inherits System.ServiceProcess.ServiceBase

    Public Const SETPANEL_ACUNAME As Integer = 10
    Public Const SETPANEL_MASTERPIN As Integer = 11
    Public Const SETPANEL_DOORNAMES As Integer = 12
    Public Const SETPANEL_READERNAMES As Integer = 15
    Public Const DOOR_UNLOCK_ALL_PANELS As Integer = 17
    Public Const SETPANEL_AUXOUTPUTNAMES As Integer = 18
    Public Const SETPANEL_AUTOCOLLECTACTIVITIES As Integer = 29
    Public Const SETPANEL_SETREADERACCESSMODES As Integer = 33
    Public Const MemoryViewer As Integer = 89
    Public Const TOGGLE_LDOFF As Integer = 91

    Private Sub Process(ByVal IP As String)
        nicConnection = 0
        Socket = New Chilkat.Socket

        adapter = Comms.DAL.Common.GetNewDataAdapter()

        TryInactivePanelsCOM = Date.UtcNow

        'loop until exitloop is set to true
        Do Until exitloop = True

            Try
                ' Start by getting a table of sites
                Dim dbConnection As System.Data.Common.DbConnection = Comms.DAL.Common.GetNewConnection()
                command = Comms.DAL.Common.GetNewCommand("SELECT DISTINCT(Site.ID), Site.Name, Site.Deleted FROM Site WITH (NOLOCK) INNER JOIN Panel WITH (NOLOCK) ON Panel.Site_ID = Site.ID INNER JOIN CommunicationServers WITH (NOLOCK) ON CommunicationServers.ID = Panel.CommsLocation WHERE Site.Deleted = 0 AND Site.PollingSuspended = 0 AND Panel.CommsType = 1 AND Panel.CommsIPAddress = @IP AND Panel.CommsLocation = @ID ", dbConnection)
                command.Parameters.Add(Comms.DAL.Common.CreateParameterWithValue("@ID", Comms.DAL.DbDataType.UniqueIdentifier, 16, CommsID))
                Dim ipParameter As System.Data.Common.DbParameter = command.CreateParameter()
                ipParameter.ParameterName = "@IP"
                ' A missing IP is sent as an empty string, so the parameter is never null.
                ipParameter.Value = If(IP, "")
                command.Parameters.Add(ipParameter)
                adapter.SelectCommand = command

                Dim dtTableOfSites As New DataTable
                adapter.Fill(dtTableOfSites)

                ' Every four minutes one pass sets NICCheckInactive. This widens the panel query
                ' in LoadACUList from status 0 or 3 to any status other than 1, so those panels
                ' are tried again.
                If TryInactivePanelsCOM > Date.UtcNow Then
                    NICCheckInactive = False
                Else
                    TryInactivePanelsCOM = Date.UtcNow.AddMinutes(4)
                    NICCheckInactive = True
                End If

                For Each Row As DataRow In dtTableOfSites.Rows
                    Dim guSiteID As Guid = Row("ID")
                    Dim ACUList() As ACUListType

                    If guSiteID <> Guid.Empty Then
                        ProcessPackage(IP, guSiteID)
                        LoadACUList(guSiteID, ACUList, IP)

                        GetTrans(guSiteID, ACUList)

                    End If
                Next
                ' The pass over the sites pauses for half the send/receive interval before
                ' repeating.
                Thread.Sleep(SendRecWaitTimer / 2)

            Catch ex As Exception
                EventLog1.WriteEntry("Cannot connect to database " & Now(), EventLogEntryType.Error)
                ' Any failure in a pass waits a minute before the next try.
                Thread.Sleep(60000)

            End Try
        Loop

        ' The socket is closed only once exitloop ends the loop, with a 5000 ms timeout.
        Socket.Close(5000)
        Socket = Nothing

        Try
            ' This thread's IP is removed from the shared IPConnected list once its loop ends.
            IPConnected.RemoveAll(Function(ip_adr As String) ip_adr = IP)
        Catch ex As Exception
            'Because of the way list.removeall is performed, there are some collisions. Add a small random delay with retry.
            Thread.Sleep(101 * Rnd() + 500)
            IPConnected.Remove(IP)
        End Try

    End Sub

    Public Function LoadACUList(ByVal pSiteID As Guid, ByRef ACUList() As ACUListType, Optional ByVal IP As String = Nothing) As Integer
        ' Any error jumps to L0, so the caller gets the count and list as far as they had been
        ' filled.
        On Error GoTo L0
        Dim inoACUListRow As Integer
        Dim sql As String

        ' With no rows the result is -1, and ACUList keeps one blank entry with status -1.
        LoadACUList = -1
        ReDim ACUList(0)
        ACUList(0).ID = Nothing
        ACUList(0).Site_ID = Nothing
        ACUList(0).Serial = Space(7)
        ACUList(0).Password = Space(8)
        ACUList(0).OldPass = ""
        ACUList(0).ACUType = Nothing
        ACUList(0).ACUConnectionType = Nothing
        ACUList(0).ACUPort = 1
        ACUList(0).ACUIP = ""
        ACUList(0).ACUPortSpeed = Nothing
        ACUList(0).ACUStatus = -1
        ACUList(0).CommsErrorCount = Nothing

        'get list of panels
        If Not IP Is Nothing Then
            ' Network panels are CommsType 1 matched on IP. The serial query below uses CommsType
            ' 0 and SerialCheckInactive instead.
            sql = String.Format("SELECT Panel.ID, Panel.Type, Panel.SerialNumber, Panel.Password, Panel.OldPassword, Panel.CommsBaudRate, Panel.CommsType, Panel.CommsPort, Panel.CommsIPAddress, DeviceStatus.Status, " & _
                              "DeviceStatus.CommsErrorCount, Site.Name AS SiteName, Site.CustomID, Site.ID AS Site_ID, Panel.Name, Panel.RegionalTimeZone, Panel.Number FROM Panel WITH (NOLOCK) INNER JOIN DeviceStatus WITH (NOLOCK) ON " & _
                              " DeviceStatus.Device_ID = Panel.ID INNER JOIN Site WITH (NOLOCK) ON Site.ID = Panel.Site_ID WHERE Panel.Site_ID = @Site_ID And Panel.Deleted = 0 And Panel.CommsType = 1 And (Panel.Type BETWEEN 0 And 5 Or Panel.Type = 10 " & _
                              "Or Panel.Type = 12) And {0} And CommsIPAddress = @IP AND Panel.CommsLocation = @ID AND Site.PollingSuspended = 0 ", _
                        If(NICCheckInactive, "DeviceStatus.Status <> 1", "(DeviceStatus.Status = 0 OR DeviceStatus.Status = 3)"))

        Else
            sql = String.Format("SELECT Panel.ID, Panel.Type, Panel.SerialNumber, Panel.Password, Panel.OldPassword, Panel.CommsBaudRate, Panel.CommsType, Panel.CommsPort, Panel.CommsIPAddress, DeviceStatus.Status, " &
                                "DeviceStatus.CommsErrorCount, Site.Name AS SiteName, Site.CustomID, Site.ID AS Site_ID, Panel.Name, Panel.RegionalTimeZone, Panel.Number FROM Panel WITH (NOLOCK) INNER JOIN DeviceStatus WITH (NOLOCK) ON " &
                                " DeviceStatus.Device_ID = Panel.ID INNER JOIN Site WITH (NOLOCK) ON Site.ID = Panel.Site_ID WHERE Panel.Site_ID = @Site_ID AND Panel.Deleted = 0 AND Panel.CommsType = 0 AND (Panel.Type BETWEEN 0 AND 5 OR Panel.Type = 10 " &
                                "OR Panel.Type = 12) AND {0} AND Panel.CommsLocation = @ID AND Site.PollingSuspended = 0 ",
                                         If(SerialCheckInactive, "DeviceStatus.Status <> 1", "(DeviceStatus.Status = 0 OR DeviceStatus.Status = 3)"))
        End If

        'open a connection to the database
        Using dbConnection As System.Data.Common.DbConnection = Comms.DAL.Common.GetNewConnection()
            Using tmpCommand As System.Data.Common.DbCommand = Comms.DAL.Common.GetNewCommand(sql, dbConnection)
                tmpCommand.Parameters.Add(Comms.DAL.Common.CreateParameterWithValue("@Site_ID", Comms.DAL.DbDataType.UniqueIdentifier, 16, pSiteID))
                tmpCommand.Parameters.Add(Comms.DAL.Common.CreateParameterWithValue("@ID", Comms.DAL.DbDataType.UniqueIdentifier, 16, CommsID))
                If Not IP Is Nothing Then
                    Dim ipParameter As System.Data.Common.DbParameter = tmpCommand.CreateParameter()
                    ipParameter.ParameterName = "@IP"
                    ipParameter.Value = IP
                    tmpCommand.Parameters.Add(ipParameter)
                End If

                dbConnection.Open()
                'Get the Panels

                Using Reader As System.Data.Common.DbDataReader = tmpCommand.ExecuteReader()
                    If Reader.HasRows Then
                        While Reader.Read()

                            ' The first row turns -1 into 1 and overwrites the blank entry at
                            ' index 0.
                            LoadACUList = IIf(LoadACUList = -1, 1, LoadACUList + 1)
                            inoACUListRow = LoadACUList - 1
                            ReDim Preserve ACUList(inoACUListRow)
                            'save entry
                            ACUList(inoACUListRow).TransactionLength = If(In17ByteMode, SETPANEL_AUTOCOLLECTACTIVITIES, SETPANEL_SETREADERACCESSMODES)
                            ACUList(inoACUListRow).Name = Reader("Name")
                            ACUList(inoACUListRow).Number = Reader("Number")
                            ACUList(inoACUListRow).SiteName = Reader("SiteName")
                            ACUList(inoACUListRow).Site_ID = Reader("Site_ID")
                            If Not IsDBNull(Reader("CustomID")) Then ACUList(inoACUListRow).SiteCustomID = Reader("CustomID")
                            ACUList(inoACUListRow).RegionalTimeZone = Reader("RegionalTimeZone")
                            ACUList(inoACUListRow).ACUType = Reader("Type")
                            ACUList(inoACUListRow).Serial = Reader("SerialNumber")
                            ACUList(inoACUListRow).ACUStatus = Reader("Status")

                            ' Types 10 and 12 are stored through constants with the same values.
                            ' The query already limits Type to 0 to 5, 10 and 12, so Case Else
                            ' only matters if that filter changes.
                            Select Case Reader("Type")
                                Case 0
                                    ACUList(inoACUListRow).ACUType = 0
                                Case 1
                                    ACUList(inoACUListRow).ACUType = 1
                                Case 2
                                    ACUList(inoACUListRow).ACUType = 2
                                Case 3
                                    ACUList(inoACUListRow).ACUType = 3
                                Case 4
                                    ACUList(inoACUListRow).ACUType = 4
                                Case 5
                                    ACUList(inoACUListRow).ACUType = 5
                                Case 10
                                    ACUList(inoACUListRow).ACUType = SETPANEL_ACUNAME
                                Case 12
                                    ACUList(inoACUListRow).ACUType = SETPANEL_DOORNAMES
                                Case Else
                                    ACUList(inoACUListRow).ACUType = 0  'Default type
                            End Select

                            ACUList(inoACUListRow).ID = Reader("ID")
                            ACUList(inoACUListRow).Password = Reader("Password")
                            ' A null old password falls back to the current password.
                            If Not IsDBNull(Reader("OldPassword")) Then
                                ACUList(inoACUListRow).OldPass = Reader("OldPassword")
                            Else
                                ACUList(inoACUListRow).OldPass = Reader("Password")
                            End If
                            If Not IsDBNull(Reader("CommsErrorCount")) Then
                                ACUList(inoACUListRow).CommsErrorCount = Reader("CommsErrorCount")
                            Else
                                ACUList(inoACUListRow).CommsErrorCount = 0
                            End If

                            ' Baud values other than 0 and 1 leave the speed at its default.
                            If Not IsDBNull(Reader("CommsBaudRate")) Then
                                Select Case Reader("CommsBaudRate")
                                    Case 0
                                        ACUList(inoACUListRow).ACUPortSpeed = 0 ' 2400
                                    Case 1
                                        ACUList(inoACUListRow).ACUPortSpeed = 1 ' 9600
                                End Select
                            Else
                                ACUList(inoACUListRow).ACUPortSpeed = 0 ' 2400
                            End If

                            Select Case Reader("CommsType")
                                Case 0
                                    ACUList(inoACUListRow).ACUConnectionType = 0
                                    ACUList(inoACUListRow).ACUPort = Reader("CommsPort")
                                    ACUList(inoACUListRow).ACUIP = ""
                                    Exit Select
                                Case 1
                                    ACUList(inoACUListRow).ACUConnectionType = 1
                                    ACUList(inoACUListRow).ACUPort = Reader("CommsPort")
                                    If Not IsDBNull(Reader("CommsIPAddress")) Then
                                        ACUList(inoACUListRow).ACUIP = Reader("CommsIPAddress")
                                    Else
                                        ACUList(inoACUListRow).ACUIP = ""
                                    End If
                            End Select
                        End While
                    ElseIf IP = Nothing Then
                        ' A serial pass that finds no panels for the site closes the serial port.
                        valvivioSerialPort.PortOpen = False
                    End If
                End Using

                dbConnection.Close()
            End Using
        End Using

L0:
    End Function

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

    Public Sub SendPackage(ByVal ui As Integer, ByRef UpSucc As Integer, ByRef SendPkg As String)
        Dim Cntr As Integer

        UpSucc = 0
        If Len(SendPkg) <= 0 Then
            Exit Sub
        Else
            Cntr = 0
            UpSucc = 0
            ' At most three attempts are made, and each failed one is cancelled before the next.
            Do Until UpSucc <> 0 Or Cntr >= 3
                Call Senddata(SendPkg, UpSucc)

                If UpSucc = -3 Then
                    UpSucc = 0
                Else
                    UpSucc = CheckAck()
                    ' The comparison yields a Boolean. Stored in the Integer it becomes -1 for an
                    ' acknowledgement and 0 otherwise, so the loop stops on the first acknowledged
                    ' attempt.
                    UpSucc = (UpSucc = 89)
                End If

                Cntr = Cntr + 1

                If Not UpSucc Then
                    Call CancelPackage()
                End If
            Loop

            ' The end result is -1 after an acknowledgement and 0 after three failures.
            If (Not UpSucc) = 0 Then
                UpSucc = -1
            End If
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
            Try
                RecPkg = valvivioSerialPort.readBytes(0)
            Catch ex As Exception
                ' A failed serial read yields an empty array, which ReceiveDataPkg counts as an
                ' empty poll.
                ReDim RecPkg(-1)

            End Try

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
                    Thread.Sleep(SendRecWaitTimer)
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
End Class
