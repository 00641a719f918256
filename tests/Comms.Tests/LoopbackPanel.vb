Imports System.Net
Imports System.Net.Sockets
Imports System.Reflection
Imports System.Threading

' A panel on 127.0.0.1 for the tests: it takes the service's connection, keeps what it receives,
' and answers each frame (a 16, 2 start) with the next scripted reply.
Friend Class LoopbackPanel
    Implements IDisposable

    Private ReadOnly _listener As New TcpListener(IPAddress.Loopback, 0)
    Private _client As TcpClient
    Private ReadOnly _replies As New Queue(Of Byte())
    Public ReadOnly Received As New List(Of Byte)
    Public FramesReceived As Integer

    Sub New(ParamArray replies()() As Byte)
        For Each r In replies
            _replies.Enqueue(r)
        Next
        _listener.Start()
    End Sub

    ' Connects the service's thread-static link (as OpenNICPort leaves it) to this panel.
    ReadOnly Property Port As Integer
        Get
            Return CType(_listener.LocalEndpoint, IPEndPoint).Port
        End Get
    End Property

    Sub Attach(serviceType As Type)
        Dim sock As New Chilkat.Socket With {.MaxReadIdleMs = 150, .MaxSendIdleMs = 1000}
        sock.Connect("127.0.0.1", Port, False, 2000)
        _client = _listener.AcceptTcpClient()
        SetShared(serviceType, "Socket", sock)
        SetShared(serviceType, "usingnic", True)
        Dim t As New Thread(AddressOf Answer) With {.IsBackground = True}
        t.Start()
    End Sub

    Private Sub Answer()
        Dim buf(4095) As Byte
        Try
            Do
                Dim n = _client.GetStream().Read(buf, 0, buf.Length)
                If n = 0 Then Exit Do
                SyncLock Received
                    Dim start = Received.Count
                    Received.AddRange(buf.Take(n))
                    For i = Math.Max(1, start) To Received.Count - 1
                        If Received(i - 1) = 16 AndAlso Received(i) = 2 Then
                            FramesReceived += 1
                            If _replies.Count > 0 Then
                                Dim r = _replies.Dequeue()
                                If r.Length > 0 Then _client.GetStream().Write(r, 0, r.Length)
                            End If
                        End If
                    Next
                End SyncLock
            Loop
        Catch ex As Exception
        End Try
    End Sub

    ' What the service has sent so far, one character a byte.
    Function SentText() As String
        Thread.Sleep(200)
        SyncLock Received
            Return New String(Received.Select(Function(b) ChrW(b)).ToArray())
        End SyncLock
    End Function

    ' Sends bytes to the service straight away.
    Sub Send(data() As Byte)
        _client.GetStream().Write(data, 0, data.Length)
    End Sub

    Shared Sub SetShared(serviceType As Type, name As String, value As Object)
        serviceType.GetField(name, BindingFlags.NonPublic Or BindingFlags.Static).SetValue(Nothing, value)
    End Sub

    ' The panel's answer to a command: 149, 16, 2, then the result code, padded to 10 bytes.
    Shared Function AckReply(code As Char) As Byte()
        Return {149, 16, 2, CByte(AscW(code)), 0, 0, 0, 16, 3, 0}
    End Function

    ' A reply frame as a panel sends it: 16, 2, the data, 16, 3, the length through 16, 3 and the
    ' byte sum through the length, both low byte first.
    Shared Function Frame(data As String) As Byte()
        Dim body = Bytes(ChrW(16) & ChrW(2) & data & ChrW(16) & ChrW(3)).ToList()
        body.AddRange({CByte(body.Count Mod 256), CByte(body.Count \ 256)})
        Dim sum = body.Sum(Function(b) CInt(b))
        body.AddRange({CByte(sum Mod 256), CByte(sum \ 256)})
        Return body.ToArray()
    End Function

    Shared Function Bytes(s As String) As Byte()
        Return s.Select(Function(c) CByte(AscW(c) And 255)).ToArray()
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        If _client IsNot Nothing Then _client.Close()
        _listener.Stop()
    End Sub
End Class
