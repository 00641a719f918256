Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Reflection
Imports System.Runtime.Serialization

Public Class FrameLayerTests

    <Fact>
    Public Sub UnlockUnitSendsTheFramedPasswordAndTakesTheAck()
        Using panel As New LoopbackPanel(LoopbackPanel.AckReply("Y"c))
            Dim service As New ValvivioBrivoNo()
            panel.Attach(GetType(ValvivioBrivoNo))
            Dim succ As Integer
            service.UnlockUnit("ABC1234", "PASS", succ)

            Assert.Equal(-1, succ)
            ' CancelPackage's three 16, 24 pairs come first, then the GO_ONLINE (115) frame with the
            ' password, a CR and NUL padding to 7, and the trailer after 16, 3.
            Dim sent = panel.SentText()
            Assert.StartsWith(ChrW(16) & ChrW(24) & ChrW(16) & ChrW(24) & ChrW(16) & ChrW(24) & ChrW(16) & ChrW(2) & "ABC1234" & ChrW(115) & "PASS" & vbCr & ChrW(0) & ChrW(0) & ChrW(16) & ChrW(3), sent)
            Assert.Equal(6 + 23, sent.Length)
        End Using
    End Sub

    <Fact>
    Public Sub UnlockUnitRetriesUnknownAnswersThreeTimesAndPassesANakBack()
        Dim service As New ValvivioBrivoNo()
        Dim succ As Integer
        Using panel As New LoopbackPanel(LoopbackPanel.AckReply("X"c), LoopbackPanel.AckReply("X"c), LoopbackPanel.AckReply("X"c), LoopbackPanel.AckReply("X"c))
            panel.Attach(GetType(ValvivioBrivoNo))
            service.UnlockUnit("ABC1234", "PASS", succ)
            Assert.Equal(0, succ)
            panel.SentText()
            Assert.Equal(3, panel.FramesReceived)
        End Using
        Using panel As New LoopbackPanel(LoopbackPanel.AckReply("N"c))
            panel.Attach(GetType(ValvivioBrivoNo))
            service.UnlockUnit("ABC1234", "PASS", succ)
            Assert.Equal(78, succ)
            panel.SentText()
            Assert.Equal(1, panel.FramesReceived)
        End Using
    End Sub

    <Fact>
    Public Sub AReceivedFrameIsCheckedAndUnwrapped()
        Dim service As New ValvivioBrivoNo()
        Dim frame = service.GsAssembleDataPackage(149, "ABC1234")
        Dim badChecksum = Left(frame, Len(frame) - 1) & ChrW(AscW(Right(frame, 1)) Xor 1)
        Dim data As String = Nothing, chk As Integer, err As Integer

        ' A good frame: length and checksum match, the leading opcode byte is checked and removed.
        Using panel As New LoopbackPanel()
            panel.Attach(GetType(ValvivioBrivoNo))
            panel.Send(LoopbackPanel.Bytes(frame))
            service.ReceiveDataPkg(data, chk, err)
            service.VerifyData(data, chk, AscW("A"c), err)
            Assert.Equal(0, err)
            Assert.Equal("BC1234" & ChrW(149), data)

            ' The same frame with another opcode expected sets bit 2.
            panel.Send(LoopbackPanel.Bytes(frame))
            service.ReceiveDataPkg(data, chk, err)
            service.VerifyData(data, chk, AscW("B"c), err)
            Assert.Equal(2, err)
            Assert.Null(data)

            ' The door bulk lock/unlock frame doubles a data byte of 16 and still checks out.
            panel.Send(LoopbackPanel.Bytes(service.gsAssembleDataPackageDoorBulkLockUnlock("ABC1234", 16, 1)))
            service.ReceiveDataPkg(data, chk, err)
            service.VerifyData(data, chk, AscW("A"c), err)
            Assert.Equal(0, err)
            Assert.Equal("BC1234" & ChrW(157) & ChrW(16) & ChrW(1), data)

            ' A bad checksum is refused.
            panel.Send(LoopbackPanel.Bytes(badChecksum))
            service.ReceiveDataPkg(data, chk, err)
            service.VerifyData(data, chk, AscW("A"c), err)
            Assert.Equal(-1, err)
            Assert.Null(data)
        End Using
    End Sub

    <Fact>
    Public Sub PollDoorStatusSendsOnceAndPadsTheDoorStates()
        ' Door 1 byte 129 (bit 7 set) is unlocked, door 2 byte 4 is locked; the text is padded to
        ' 16 with spaces.
        Using panel As New LoopbackPanel(LoopbackPanel.Frame(ChrW(129) & ChrW(4)))
            Dim service As New ValvivioBrivoNo()
            panel.Attach(GetType(ValvivioBrivoNo))
            Dim answer As String = Nothing
            service.PollDoorStatus("ABC1234", Nothing, 100, 8, 0, 0, answer)
            Assert.Equal("UKLK" & Space(12), answer)
            panel.SentText()
            Assert.Equal(1, panel.FramesReceived)
        End Using
    End Sub

    <Fact>
    Public Sub ReaderAccessPollPadsTheReaderStates()
        ' Bytes 2, 0 and 3 are relay locked out, off and reader defective.
        Using panel As New LoopbackPanel(LoopbackPanel.Frame(ChrW(2) & ChrW(0) & ChrW(3)))
            Dim service As New ValvivioBrivoNo()
            panel.Attach(GetType(ValvivioBrivoNo))
            Dim answer As String = Nothing
            service.PollreaderaccessStatus("ABC1234", Nothing, 100, 8, 0, 0, answer)
            Assert.Equal("102" & Space(5), answer)
        End Using
    End Sub

    <Fact>
    Public Sub GetTransFetchesWaitingTransactionsAndAcknowledgesThem()
        ' The panel reports a waiting transaction, sends it on request, takes the ack (no answer)
        ' and then reports nothing waiting.
        Dim record = ChrW(1) & ChrW(2) & ChrW(3) & New String("A"c, 30)
        Using panel As New LoopbackPanel(LoopbackPanel.Frame(ChrW(144) & "FT"), LoopbackPanel.Frame(ChrW(8) & record), {}, LoopbackPanel.Frame(ChrW(144) & "FF"))
            Dim service As New ValvivioBrivoNo()
            panel.Attach(GetType(ValvivioBrivoNo))
            Dim acuList() As ACUListType = {New ACUListType With {.ID = Guid.NewGuid(), .Serial = "ABC1234", .ACUConnectionType = 1, .ACUIP = "127.0.0.1", .ACUPort = panel.Port, .ACUStatus = 3, .TransactionLength = 33}}
            service.GetTrans(Guid.NewGuid(), acuList)

            Assert.Equal(4, panel.FramesReceived)
            Dim sent = panel.SentText()
            ' CHECK_STATUS (144), TRANS_REQ (8), TRANS_ACK (149), CHECK_STATUS, each after the serial.
            Assert.Equal({144, 8, 149, 144}, sent.Split({ChrW(16) & ChrW(2) & "ABC1234"}, StringSplitOptions.None).Skip(1).Select(Function(f) AscW(f(0))).ToArray())
            Assert.False(acuList(0).HasTransactions)
        End Using
    End Sub

    <Fact>
    Public Sub AssembleTransNewParsesEachRecordAndPassesItBackWithItsTimeStamp()
        ' Device type 0, transaction 9 (no card), device 1, 8 card bytes, BCD 13:45:30 15/12/26,
        ' then the 16-byte credential. Such a record needs no lookup before its time stamp is
        ' appended; the database steps after that fail here, are logged and end the record.
        Dim service As New ValvivioBrivoNo()
        Dim panel As New ACUListType With {.TransactionLength = 33, .Name = "Panel 1"}
        Dim stamp = Function(h As Integer, m As Integer, sec As Integer) ChrW(h) & ChrW(m) & ChrW(sec) & ChrW(&H15) & ChrW(&H12) & ChrW(&H26)
        Dim record1 = ChrW(0) & ChrW(9) & ChrW(1) & New String(ChrW(0), 8) & stamp(&H13, &H45, &H30) & New String(ChrW(0), 16)
        Dim record2 = ChrW(0) & ChrW(9) & ChrW(2) & New String(ChrW(0), 8) & stamp(&H8, &H5, &H0) & New String(ChrW(0), 16)
        Dim data = record1 & record2
        service.AssembleTransNew(data, Guid.NewGuid(), panel, False)
        Dim day = CStr(New Date(2026, 12, 15))
        Assert.Equal(record1 & day & " 13:45:30" & record2 & day & " 08:05:00", data)
    End Sub

    <Fact>
    Public Sub OutputModuleWritesTheTransactionToItsFileAndUdpPort()
        Dim file = Path.GetTempFileName()
        Using receiver As New UdpClient(New IPEndPoint(IPAddress.Loopback, 0))
            Dim output = Configure(file, CType(receiver.Client.LocalEndPoint, IPEndPoint).Port, "127.0.0.1")
            Send(output)
            Dim from As IPEndPoint = Nothing
            receiver.Client.ReceiveTimeout = 2000
            Assert.Equal("5,Front Door,1234", Text.Encoding.ASCII.GetString(receiver.Receive(from)))
            Assert.Equal({"5,Front Door,1234"}, IO.File.ReadAllLines(file))

            ' A bad local address fails the UDP send only; the file still gets the line.
            Send(Configure(file, CType(receiver.Client.LocalEndPoint, IPEndPoint).Port, "not-an-address"))
            Assert.Equal(2, IO.File.ReadAllLines(file).Length)
        End Using
        IO.File.Delete(file)
    End Sub

    ' The settings GetSettings reads from CommunicationServers, set on an instance whose
    ' constructor (a database read) is skipped.
    Private Shared Function Configure(file As String, remotePort As Integer, localAddress As String) As OutputModule
        Dim output = CType(FormatterServices.GetUninitializedObject(GetType(OutputModule)), OutputModule)
        Dim columns As New List(Of OutputModuleColumn) From {
            New OutputModuleColumn With {.OutputModuleType = OutputModuleTypes.CredentialNumber, .Position = 3, .Used = True},
            New OutputModuleColumn With {.OutputModuleType = OutputModuleTypes.TransactionType, .Position = 1, .Used = True},
            New OutputModuleColumn With {.OutputModuleType = OutputModuleTypes.DeviceName, .Position = 2, .Used = True}}
        For Each setting In {Tuple.Create(Of String, Object)("_columns", columns), Tuple.Create(Of String, Object)("_outputFilePath", file),
                             Tuple.Create(Of String, Object)("_udpRemoteHost", "127.0.0.1"), Tuple.Create(Of String, Object)("_udpRemotePort", remotePort),
                             Tuple.Create(Of String, Object)("_udpLocalIPAddress", localAddress), Tuple.Create(Of String, Object)("_udpLocalPort", 0)}
            GetType(OutputModule).GetField(setting.Item1, BindingFlags.NonPublic Or BindingFlags.Instance).SetValue(output, setting.Item2)
        Next
        Return output
    End Function

    Private Shared Sub Send(output As OutputModule)
        output.Send(5, Date.Now, 1, "Front Door", Guid.Empty, Guid.Empty, "Panel", Guid.Empty, "", "Site", Guid.Empty, "1234", Guid.Empty, "", "Ann", "Lee", "")
    End Sub

End Class
