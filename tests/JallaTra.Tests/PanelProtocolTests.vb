Imports System.Net
Imports System.Net.Sockets
Imports JallaTra.Enums

''' <summary>
''' The TKE message bodies, the older panels' frame and its send-and-acknowledge rule, and the
''' transaction records those panels return.
''' </summary>
Public Class PanelProtocolTests

    <Fact>
    Public Sub TkeRegisterCallIsHeaderAndSeventeenByteBody()
        Dim p As New JallaTra.Panel(Nothing) With {.Kiosk = 7, .Floor_Number = 5}
        Dim msg As Byte() = New JallaTra.TKERegisterCallCommand(p) With {.UserID = &H1020304, .CarPreference = &H102S}.XSerialize()
        Assert.Equal(4 + 17, msg.Length)
        Assert.Equal(CInt(TKECommands.RegisterCall), BitConverter.ToUInt16(msg, 0))
        Assert.Equal(17, BitConverter.ToUInt16(msg, 2))
        Assert.Equal({1, 5, 7, 1, 0, 4, 3, 2, 1}, msg.Skip(4).Take(9).Select(Function(b) CInt(b)))
        Assert.Equal(&H102, BitConverter.ToInt16(msg, 18))
    End Sub

    <Fact>
    Public Sub TkeEventsAreReadFromHeaderAndBody()
        Dim status As New JallaTra.TKEESStatusCommand(New Byte() {2, 0, 5, 0, 1, 9, 3, 1, 6})
        Assert.Equal({1, 9, 3, 1, 6}, {status.GroupNumber, status.LandingNumber, status.ObjectNumber, status.SideFlags, status.Status}.Select(Function(b) CInt(b)))
        Dim dispatch As New JallaTra.TKEDispatchEventCommand(New Byte() {2, 0, 12, 0, 1, 4, 3, 1, 4, 3, 2, 1, 8, 2, 0})
        Assert.Equal(&H1020304, dispatch.UserID)
        Assert.Equal(8, dispatch.DestinationLanding)
        ' Too short for header and body: nothing is read.
        Dim cut As New JallaTra.TKEDispatchEventCommand(New Byte() {2, 0, 12, 0, 1, 4})
        Assert.Equal(0, cut.UserID)
        Assert.Equal(0, cut.LandingNumber)
    End Sub

    <Fact>
    Public Sub TkeDispatchEventCarriesItsAllocation()
        Dim dispatch As New JallaTra.TKEDispatchEventCommand(New Byte() {2, 0, 12, 0, 1, 4, 3, 1, 4, 3, 2, 1, 8, 2, 5})
        Assert.Equal(5, dispatch.Allocation)
        Assert.Equal(9, New JallaTra.TKEDispatchEventCommand() With {.Allocation = 9}.XSerialize().Last())
    End Sub

    <Fact>
    Public Sub OldPanelFrameDoublesDleAndEndsWithLengthAndChecksum()
        ' Serial chosen so the checksum's low byte is DLE: 18+144+16+3+12 + 335 = 528 = &H210.
        Dim frame As String = JallaTra.PackagesComm.GsAssembleDataPackage(OptCodes.Panel_Status, "000000/", "")
        Assert.Equal(Chr(16) & Chr(2) & "000000/" & ChrW(144) & Chr(16) & Chr(3) & Chr(12) & Chr(0) & Chr(16) & Chr(16) & Chr(2), frame)
    End Sub

    <Fact>
    Public Sub GroupFrameCarriesItsData()
        Dim frame As String = "xyz"
        Dim len As Integer = 3, sum As Long = AscW("x"c) + AscW("y"c) + AscW("z"c)
        JallaTra.PackagesComm.MakeGroupPackage("ABCDEFG", frame, len, sum, 8192)
        Assert.Equal(Chr(16) & Chr(2) & "ABCDEFG" & Chr(22) & ChrW(0) & ChrW(32) & ChrW(3) & ChrW(0) & Chr(3) & "xyz" & Chr(16) & Chr(3) & ChrW(20) & ChrW(0), frame.Substring(0, 22))
    End Sub

    ''' <summary>
    ''' A panel on a local port that answers each frame (ending DLE ETX) with the next of replies
    ''' ("Y" acknowledges, "N" refuses) and records what it receives.
    ''' </summary>
    Private Shared Function SendToPanel(replies As String, ByRef received As String) As Boolean
        Dim panel As New TcpListener(IPAddress.Loopback, 0)
        panel.Start()
        Dim got As New Text.StringBuilder()
        Try
            JallaTra.SharedValues.usingnic = True
            JallaTra.SharedValues.reverseNetworking = False
            JallaTra.SharedValues.Socket = New Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp) With {.ReceiveTimeout = 3000}
            JallaTra.SharedValues.Socket.Connect("127.0.0.1", CType(panel.LocalEndpoint, IPEndPoint).Port)
            Dim side = panel.AcceptSocket()
            Dim answer As New Threading.Thread(
                Sub()
                    Dim next_ As Integer = 0, buf(1023) As Byte
                    Try
                        Do
                            Dim n = side.Receive(buf)
                            If n = 0 Then Exit Do
                            Dim all As String
                            SyncLock got : got.Append(String.Concat(buf.Take(n).Select(Function(b) ChrW(b)))) : all = got.ToString() : End SyncLock
                            ' The frame goes out a byte at a time, so its end (DLE ETX) is counted over all received.
                            Dim ends As Integer = (all.Length - all.Replace(Chr(16) & Chr(3), "").Length) \ 2
                            While next_ < Math.Min(ends, replies.Length)
                                side.Send(Text.Encoding.ASCII.GetBytes(Chr(16) & Chr(2) & "A" & replies(next_) & "0000000" & Chr(16) & Chr(3)))
                                next_ += 1
                            End While
                        Loop
                    Catch ex As SocketException
                    End Try
                End Sub) With {.IsBackground = True}
            answer.Start()
            Dim sent As Boolean = JallaTra.PackagesComm.SendPackage(JallaTra.PackagesComm.GsAssembleDataPackage(OptCodes.GO_ONLINE, "ABCDEFG", "PW"))
            Threading.Thread.Sleep(100)
            JallaTra.SharedValues.Socket.Close()
            SyncLock got : received = got.ToString() : End SyncLock
            Return sent
        Finally
            panel.Stop()
        End Try
    End Function

    <Fact>
    Public Sub RefusedFrameIsCancelledAndSentAgain()
        Dim received As String = Nothing
        Assert.True(SendToPanel("NY", received))
        Dim cancel As String = String.Concat(Enumerable.Repeat(Chr(16) & Chr(24), 3))
        Dim frame As String = JallaTra.PackagesComm.GsAssembleDataPackage(OptCodes.GO_ONLINE, "ABCDEFG", "PW")
        Assert.Equal(frame & cancel & frame, received)
    End Sub

    <Fact>
    Public Sub FrameRefusedThreeTimesFails()
        Dim received As String = Nothing
        Assert.False(SendToPanel("NNNY", received))
        Dim frame As String = JallaTra.PackagesComm.GsAssembleDataPackage(OptCodes.GO_ONLINE, "ABCDEFG", "PW")
        Assert.Equal(3, (received.Length - received.Replace(frame, "").Length) \ frame.Length)
    End Sub

    ''' <summary>A panel on a local port that sends reply and then closes the link.</summary>
    Private Shared Function ReceiveFromPanel(reply As String, ByRef data As String) As Boolean
        Dim panel As New TcpListener(IPAddress.Loopback, 0)
        panel.Start()
        Try
            JallaTra.SharedValues.usingnic = True
            JallaTra.SharedValues.reverseNetworking = False
            JallaTra.SharedValues.Socket = New Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp) With {.ReceiveTimeout = 3000}
            JallaTra.SharedValues.Socket.Connect("127.0.0.1", CType(panel.LocalEndpoint, IPEndPoint).Port)
            Using side = panel.AcceptSocket()
                side.Send(reply.Select(Function(c) CByte(AscW(c))).ToArray())
                side.Shutdown(SocketShutdown.Send)
                Dim chk As Integer
                Dim got As Boolean = JallaTra.PackagesComm.ReceiveDataPkg(data, chk)
                JallaTra.SharedValues.Socket.Close()
                Return got
            End Using
        Finally
            panel.Stop()
        End Try
    End Function

    <Fact>
    Public Sub ReplyCutBeforeItsEndIsNotReceived()
        Dim frame As String = JallaTra.PackagesComm.GsAssembleDataPackage(OptCodes.Panel_Status, "ABCDEFG", "")
        Dim data As String = Nothing
        Assert.True(ReceiveFromPanel(frame, data))
        Assert.Equal(frame, data)
        Assert.False(ReceiveFromPanel(frame.Substring(0, frame.Length - 3), data))
    End Sub

    <Fact>
    Public Sub TransactionRecordIsParsed()
        ' Door 3, type 2, card 8 bytes, 13:45:30 on 24.12.(20)26 in BCD, then the credential ID.
        Dim id As Guid = Guid.NewGuid()
        Dim card As String = String.Concat({&H12, &H34, &H56, &H78, &H9A, &HBC, &HDE, &HF0}.Select(Function(b) ChrW(b)))
        Dim record As String = ChrW(1) & ChrW(2) & ChrW(3) & card & String.Concat({&H13, &H45, &H30, &H24, &H12, &H26}.Select(Function(b) ChrW(b))) &
                               String.Concat(Enumerable.Range(0, 16).Select(Function(i) ChrW(Convert.ToByte(id.ToString("N").Substring(i * 2, 2), 16))))
        Dim t As New JallaTra.TransactionData(record)
        Assert.Equal({1, 2, 3}, {t.DeviceType, t.TransactionType, t.DeviceNumber}.Select(Function(b) CInt(b)))
        Assert.Equal("123456789ABCDEF0", t.CardNumber)
        Assert.Equal(New DateTime(2026, 12, 24, 13, 45, 30), t.TimeStamp)
        Assert.Equal(id, t.CredentialID)
        ' Type 7 keeps bytes 9-11 as a number; a bad date or a blank credential gives the defaults.
        Dim blank As New JallaTra.TransactionData(ChrW(1) & ChrW(7) & ChrW(3) & card & StrDup(6, ChrW(&H1A)) & StrDup(16, " "c))
        Assert.Equal(CStr(&HBCDEF0), blank.CardNumber)
        Assert.Equal(New DateTime(1990, 1, 1), blank.TimeStamp)
        Assert.Equal(Guid.Empty, blank.CredentialID)
    End Sub

End Class
