Imports System.Net
Imports System.Net.Sockets
Imports System.Reflection

''' <summary>
''' The intrusion service's panel protocols, run on the test thread: the worker state the service
''' keeps per thread (panel list, socket, last reply, heartbeat) is set and read by name.
''' </summary>
Public Class PanelProtocolTests

    Private Shared ReadOnly ServiceType As Type = GetType(AuroraIntrusionComms.ICU_ENUM).Assembly.GetType("AuroraIntrusionComms.ValvivioAuroraIntrusionCommunications")
    Private ReadOnly svc As Object = Activator.CreateInstance(ServiceType, True)

    Private Shared Function Field(name As String) As FieldInfo
        Return ServiceType.GetField(name, BindingFlags.NonPublic Or BindingFlags.Public Or BindingFlags.Static Or BindingFlags.Instance)
    End Function

    Private Sub SetPanel(type As Integer, account As String)
        ' Held as ValueType, so the fields are set on this one box and not on copies of it.
        Dim icu As ValueType = CType(Activator.CreateInstance(ServiceType.GetNestedType("ICUListType")), ValueType)
        icu.GetType().GetField("Type").SetValue(icu, type)
        icu.GetType().GetField("AccountNumber").SetValue(icu, account)
        Dim list = Array.CreateInstance(icu.GetType(), 1)
        list.SetValue(icu, 0)
        Field("ICUL").SetValue(Nothing, list)
    End Sub

    Private Sub Run(method As String, ParamArray args() As Object)
        ServiceType.GetMethod(method).Invoke(svc, args)
    End Sub

    <Fact>
    Public Sub DscReplyWithGoodChecksumIsTakenAndBadOneDropped()
        SetPanel(6, "  123")
        Field("Heartbeat").SetValue(Nothing, Date.MinValue)
        ' "500" acknowledges command "001": 53+48+48+48+48+49 = 294, low byte 0x26.
        Run("ProcessDataDSC", New Object() {New String() {"50000126" & vbCr}})
        Assert.Equal("001", Field("DSCResponse").GetValue(Nothing))
        Assert.True(CDate(Field("Heartbeat").GetValue(Nothing)) > Date.UtcNow.AddMinutes(-1))

        Field("Heartbeat").SetValue(Nothing, Date.MinValue)
        Run("ProcessDataDSC", New Object() {New String() {"50000227" & vbCr, "50000199" & vbCr}})
        Assert.Equal("002", Field("DSCResponse").GetValue(Nothing))

        Field("Heartbeat").SetValue(Nothing, Date.MinValue)
        Run("ProcessDataDSC", New Object() {New String() {"50000199" & vbCr}})
        Assert.Equal("002", Field("DSCResponse").GetValue(Nothing))
        Assert.Equal(Date.MinValue, Field("Heartbeat").GetValue(Nothing))
    End Sub

    <Fact>
    Public Sub DscPartitionArmAckIsCleared()
        SetPanel(6, "  123")
        ' "500" acknowledging "070" (partition arm): 53+48+48+48+55+48 = 300, low byte 0x2C.
        Run("ProcessDataDSC", New Object() {New String() {"5000702C" & vbCr}})
        Assert.Equal("", Field("DSCResponse").GetValue(Nothing))
    End Sub

    <Fact>
    Public Sub DscElementWithoutLineEndDoesNotReplayThePreviousFrame()
        SetPanel(6, "  123")
        Field("DSCResponse").SetValue(Nothing, "-")
        ' Noise before a "500" frame fails the checksum; the partial "5" after it must not
        ' bring that frame's tail back as a reply.
        Run("ProcessDataDSC", New Object() {New String() {"XYZ50000126" & vbCr, "5"}})
        Assert.Equal("-", Field("DSCResponse").GetValue(Nothing))
    End Sub

    <Fact>
    Public Sub DscBadZoneFieldDoesNotDropTheRestOfTheBatch()
        SetPanel(6, "  123")
        Field("DSCResponse").SetValue(Nothing, "-")
        ' "605" (zone fault) with zone "ABC": 54+48+53+65+66+67 = 353, low byte 0x61.
        Run("ProcessDataDSC", New Object() {New String() {"605ABC61" & vbCr, "50000126" & vbCr}})
        Assert.Equal("001", Field("DSCResponse").GetValue(Nothing))
    End Sub

    <Fact>
    Public Sub DmpEventReplySetsNextTransactionAndHeartbeat()
        SetPanel(11, "  123")
        Field("DMPNextTransNumber").SetValue(Nothing, -1)
        Field("Heartbeat").SetValue(Nothing, Date.MinValue)
        Run("ProcessDataDMP", New Object() {New String() {"@  123  +EI-----"}})
        Assert.Equal(-1, Field("DMPNextTransNumber").GetValue(Nothing))
        Assert.True(CDate(Field("Heartbeat").GetValue(Nothing)) > Date.UtcNow.AddMinutes(-1))

        Run("ProcessDataDMP", New Object() {New String() {"@  123  +EI00041"}})
        Assert.Equal(41, Field("DMPNextTransNumber").GetValue(Nothing))

        ' Without "+" at position 9 the entry is not a reply: no heartbeat.
        Field("Heartbeat").SetValue(Nothing, Date.MinValue)
        Run("ProcessDataDMP", New Object() {New String() {"@  123  -EI00050"}})
        Assert.Equal(41, Field("DMPNextTransNumber").GetValue(Nothing))
        Assert.Equal(Date.MinValue, Field("Heartbeat").GetValue(Nothing))
    End Sub

    <Fact>
    Public Sub DmpBadTransactionNumberDoesNotDropTheRestOfTheBatch()
        SetPanel(11, "  123")
        Field("DMPNextTransNumber").SetValue(Nothing, -1)
        Run("ProcessDataDMP", New Object() {New String() {"@  123  +EIABCDE", "@  123  +EI00041"}})
        Assert.Equal(41, Field("DMPNextTransNumber").GetValue(Nothing))
    End Sub

    <Fact>
    Public Sub DmpPollAsksForTheNextEvent()
        Dim listener As New TcpListener(IPAddress.Loopback, 0)
        listener.Start()
        Try
            SetPanel(11, "  123")
            Dim sock As New Chilkat.Socket() With {.MaxReadIdleMs = 200}
            Assert.True(sock.Connect("127.0.0.1", CType(listener.LocalEndpoint, IPEndPoint).Port, False, 2000))
            Field("Socket").SetValue(Nothing, sock)
            Using panel = listener.AcceptTcpClient()
                Dim read = Function()
                               Dim waited = 0
                               While panel.Available = 0 AndAlso waited < 3000
                                   Threading.Thread.Sleep(20) : waited += 20
                               End While
                               Dim buf(255) As Byte
                               Dim n = panel.GetStream().Read(buf, 0, buf.Length)
                               Return Text.Encoding.ASCII.GetString(buf, 0, n)
                           End Function

                Field("DMPNextTransNumber").SetValue(Nothing, -1)
                Run("GetData", False)
                Assert.Equal("@  123?EMS6553500000" & vbCr, read())

                Field("DMPNextTransNumber").SetValue(Nothing, 41)
                Run("GetData", False)
                Dim sent As String = read()
                If Not sent.Contains("?EI") Then sent &= read()
                Assert.Equal("@  123?EMS6553500000" & vbCr & "@  123?EI00042" & vbCr, sent)
            End Using
        Finally
            listener.Stop()
        End Try
    End Sub

    <Fact>
    Public Sub DscArmCommandIsSentWithItsChecksumAndLineEnd()
        ' ProcessPackageDSC's arm (action 200) is "030" and the partition, as CommPrint sends it:
        ' the sum of the characters mod 256 as two hex digits, then CR LF. "0303": 198 = C6.
        Dim listener As New TcpListener(IPAddress.Loopback, 0)
        listener.Start()
        Try
            Dim sock As New Chilkat.Socket()
            Assert.True(sock.Connect("127.0.0.1", CType(listener.LocalEndpoint, IPEndPoint).Port, False, 2000))
            Field("Socket").SetValue(Nothing, sock)
            Using panel = listener.AcceptTcpClient()
                Run("CommPrint", Field("DSCPoll030").GetValue(Nothing) & "3")
                Dim buf(15) As Byte
                panel.GetStream().ReadTimeout = 3000
                Dim n = panel.GetStream().Read(buf, 0, buf.Length)
                Assert.Equal("0303C6" & vbCrLf, Text.Encoding.ASCII.GetString(buf, 0, n))
            End Using
        Finally
            listener.Stop()
        End Try
    End Sub

    <Fact>
    Public Sub PanelPortStaysClosedWhileTheSocketComponentIsLocked()
        Dim listener As New TcpListener(IPAddress.Loopback, 0)
        listener.Start()
        Try
            SetPanel(11, "  123")
            Dim icu As ValueType = CType(CType(Field("ICUL").GetValue(Nothing), Array).GetValue(0), ValueType)
            icu.GetType().GetField("IP").SetValue(icu, "127.0.0.1")
            icu.GetType().GetField("Port").SetValue(icu, CType(listener.LocalEndpoint, IPEndPoint).Port)
            Field("Socket").SetValue(Nothing, New Chilkat.Socket())
            Dim args As Object() = {icu}
            ServiceType.GetMethod("OpenNICPort").Invoke(svc, args)
            Assert.False(CType(Field("Socket").GetValue(Nothing), Chilkat.Socket).IsConnected)
            Assert.False(listener.Pending())
        Finally
            listener.Stop()
        End Try
    End Sub

End Class
