Imports System.Net
Imports System.Net.Sockets
Imports System.Reflection
Imports JallaTra.Enums

''' <summary>
''' The KONE link: messages this side builds, and what Receive makes of what the KONE side sends
''' (both byte orders, several messages in one read).
''' </summary>
Public Class KoneTests

    Private Shared Function U16(b As Byte(), i As Integer) As Integer
        Return BitConverter.ToUInt16(b, i)
    End Function

    <Fact>
    Public Sub HeartBeatCarriesItsTypeAndTheTimeSince1601()
        Dim hb As Byte() = JallaTra.KONE.HeartBeat()
        Assert.Equal(17, hb.Length)
        Assert.Equal(&H81, hb(0))
        Assert.Equal(17, BitConverter.ToInt32(hb, 1))
        Assert.Equal(CInt(MessageType.MSG_HEARTBEAT), U16(hb, 7))
        Dim sent As Date = New Date(1601, 1, 1).AddTicks(BitConverter.ToInt64(hb, 9))
        Assert.InRange(sent, Now.AddMinutes(-1), Now.AddMinutes(1))
    End Sub

    <Fact>
    Public Sub DopMessageHasHeaderSubHeaderAndBody()
        Dim p As New JallaTra.Panel(Nothing) With {.Kiosk = 7, .Floor_Number = 300}
        Dim first As Byte() = JallaTra.KONE.Dop_Message(p)
        Dim second As Byte() = JallaTra.KONE.Dop_Message(p)
        Assert.Equal(34, first.Length)
        Assert.Equal(&H81, first(0))
        Assert.Equal(34, BitConverter.ToInt32(first, 1))
        Assert.Equal(CInt(ApplicationID.APP_ACCESS_CONTROL), U16(first, 5))
        Assert.Equal(CInt(MessageType.MSG_ACCESS_CONTROL), U16(first, 7))
        ' Sub-header: type, event and act flags, sequence number (one more each message).
        Assert.Equal(CInt(ApplicationMessageType.DOP_MESSAGE), U16(first, 9))
        Assert.Equal({1, 1}, {first(11), first(12)}.Select(Function(b) CInt(b)))
        Assert.Equal(BitConverter.ToInt32(first, 13) + 1, BitConverter.ToInt32(second, 13))
        ' Body: kiosk, floor, one message.
        Assert.Equal(7, first(29))
        Assert.Equal(300, U16(first, 30))
        Assert.Equal(1, U16(first, 32))
    End Sub

    <Fact>
    Public Sub DestinationCallNamesPassengerAndFloors()
        Dim p As New JallaTra.Panel(Nothing) With {.Kiosk = 2, .Floor_Number = 4}
        Dim passenger As Guid = Guid.NewGuid()
        Dim msg As Byte() = JallaTra.KONE.DESTINATION_CALL(passenger, p, 9, 1)
        Assert.Equal(CInt(ApplicationID.APP_DESTINATION_CALL), U16(msg, 5))
        Assert.Equal(CInt(ApplicationMessageType.DESTINATION_CALL), U16(msg, 9))
        Assert.Equal(msg.Length, BitConverter.ToInt32(msg, 1))
        Assert.Equal(2, U16(msg, 29))
        Assert.Equal(passenger, New Guid(msg.Skip(34).Take(16).ToArray()))
        Assert.Equal({4, 255, 9, 1}, msg.Skip(50).Take(4).Select(Function(b) CInt(b)))
    End Sub

    ''' <summary>
    ''' An access-control message of the given sub-type as the KONE side sends it, 31 bytes.
    ''' </summary>
    Private Shared Function AccessControl(subType As ApplicationMessageType, bigEndian As Boolean) As Byte()
        Dim m(30) As Byte
        Dim put = Sub(at As Integer, bytes As Byte())
                      If bigEndian Then Array.Reverse(bytes)
                      bytes.CopyTo(m, at)
                  End Sub
        m(0) = If(bigEndian, MessageOrder.BYTE_ORDER_BIG_ENDIAN, MessageOrder.BYTE_ORDER_LITTLE_ENDIAN)
        put(1, BitConverter.GetBytes(31))
        put(5, BitConverter.GetBytes(CUShort(ApplicationID.APP_ACCESS_CONTROL)))
        put(7, BitConverter.GetBytes(CUShort(MessageType.MSG_ACCESS_CONTROL)))
        put(9, BitConverter.GetBytes(CUShort(subType)))
        put(21, BitConverter.GetBytes(Now.Ticks))
        Return m
    End Function

    ''' <summary>
    ''' Sends data from a KONE side to a connection made the way Comms holds it, runs Receive, and
    ''' says whether the link is still open.
    ''' </summary>
    Private Shared Function LinkOpenAfter(data As Byte()) As Boolean
        Dim kone As New TcpListener(IPAddress.Loopback, 0)
        kone.Start()
        Try
            Dim port As Integer = CType(kone.LocalEndpoint, IPEndPoint).Port
            Dim conn = CType(Runtime.Serialization.FormatterServices.GetUninitializedObject(GetType(JallaTra.KONE).Assembly.GetType("JallaTra.KONEConnection")), Object)
            Dim t As Type = conn.GetType()
            Dim sock As New Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp) With {.ReceiveTimeout = 1000}
            sock.Connect("127.0.0.1", port)
            t.GetField("_sock", BindingFlags.NonPublic Or BindingFlags.Instance).SetValue(conn, sock)
            t.GetField("_host", BindingFlags.NonPublic Or BindingFlags.Instance).SetValue(conn, "127.0.0.1")
            t.GetField("_port", BindingFlags.NonPublic Or BindingFlags.Instance).SetValue(conn, port.ToString)
            Using side = kone.AcceptTcpClient()
                side.GetStream().Write(data, 0, data.Length)
                Threading.Thread.Sleep(200)
                GetType(JallaTra.KONE).GetMethod("Receive", BindingFlags.NonPublic Or BindingFlags.Static).Invoke(Nothing, {conn})
                Return sock.Connected
            End Using
        Finally
            kone.Stop()
        End Try
    End Function

    <Fact>
    Public Sub DisconnectAfterAnotherMessageInOneReadClosesTheLink()
        Assert.True(LinkOpenAfter(AccessControl(ApplicationMessageType.STATUS_RESPONSE, False)))
        Assert.False(LinkOpenAfter(AccessControl(ApplicationMessageType.STATUS_RESPONSE, False).Concat(AccessControl(ApplicationMessageType.DISCONNECT, False)).ToArray()))
    End Sub

    <Fact>
    Public Sub BigEndianSenderIsReadToo()
        Assert.True(LinkOpenAfter(AccessControl(ApplicationMessageType.STATUS_RESPONSE, True)))
        Assert.False(LinkOpenAfter(AccessControl(ApplicationMessageType.STATUS_RESPONSE, True).Concat(AccessControl(ApplicationMessageType.DISCONNECT, True)).ToArray()))
    End Sub

    <Fact>
    Public Sub ShortOrZeroLengthMessageStopsTheRead()
        Dim bad As Byte() = AccessControl(ApplicationMessageType.STATUS_RESPONSE, False)
        BitConverter.GetBytes(0).CopyTo(bad, 1)
        Assert.True(LinkOpenAfter(bad.Concat(AccessControl(ApplicationMessageType.DISCONNECT, False)).ToArray()))
        Assert.True(LinkOpenAfter(AccessControl(ApplicationMessageType.DISCONNECT, False).Take(8).ToArray()))
    End Sub

End Class
