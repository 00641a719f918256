Imports System.Collections.Concurrent
Imports System.Data.Common
Imports System.Net.Sockets
Imports JallaTra.Enums

''' <summary>
''' The communication server this library runs as. Made once by MainLoop.StartComms: it finds or
''' registers its CommunicationServers row, reads the application settings, and for the virtual
''' elevator keeps the KONE link and the TKE link, sending their queued messages once a second.
''' </summary>
Public Class Comms

    Private ReadOnly _koneQueue As New ConcurrentQueue(Of Byte())
    Private ReadOnly _tkeQueue As New ConcurrentQueue(Of Byte())
    Private _sendTimer As Timers.Timer
    Private _tkeSocket As Socket

    Public ReadOnly Property Type As CommsType
    Public ReadOnly Property ID As Guid
    Public Property StopLooping As Boolean
    Public ReadOnly Property ConnectedIPs As New List(Of IPInfo)
    Public ReadOnly Property In17ByteMode As Boolean
    Public ReadOnly Property IsCYVORIA As Boolean
    Friend ReadOnly Property KONEConnection As KONEConnection
    Public ReadOnly Property OutputModuleSettings As OutputModule

    ''' <summary>
    ''' Throws when the database cannot be reached; StartComms retries.
    ''' </summary>
    Public Sub New(ByVal type As CommsType)
        Me.Type = type
        ID = CommsSettings.GetCommunicationServerID()
        Using conn As DbConnection = GetNewConnection()
            conn.Open()
            Using cmd As DbCommand = GetNewCommand("SELECT TOP 1 SymelorMode FROM ApplicationSettings", conn)
                Dim mode = cmd.ExecuteScalar()
                If mode IsNot Nothing AndAlso Not IsDBNull(mode) Then _In17ByteMode = CBool(mode)
            End Using
            Using cmd As DbCommand = GetNewCommand("SELECT TOP 1 LicenseValue FROM License WHERE LicenseValue = @LicenseValue", conn)
                cmd.Parameters.Add(CreateParameterWithValue("@LicenseValue", DbDataType.NVarChar, -1, "LICENSE-KEY-PLACEHOLDER"))
                _IsCYVORIA = cmd.ExecuteScalar() IsNot Nothing
            End Using
        End Using
        _OutputModuleSettings = New OutputModule(ID)
        If type = CommsType.VirtualElevator Then
            _KONEConnection = New KONEConnection(Me, True)
            _sendTimer = New Timers.Timer(1000) With {.AutoReset = False}
            AddHandler _sendTimer.Elapsed, AddressOf SendQueued
            _sendTimer.Start()
        End If
    End Sub

    Public Sub AddToKONEMsgQueue(ByVal message As Byte())
        If message IsNot Nothing AndAlso message.Length > 0 Then _koneQueue.Enqueue(message)
    End Sub

    Public Sub AddToTKEMsgQueue(ByVal message As Byte())
        If message IsNot Nothing AndAlso message.Length > 0 Then _tkeQueue.Enqueue(message)
    End Sub

    ''' <summary>
    ''' Sends what is queued for KONE (connecting first, which sends the heartbeat) and for TKE.
    ''' A message that cannot be sent stays queued for the next pass.
    ''' </summary>
    Private Sub SendQueued(sender As Object, e As Timers.ElapsedEventArgs)
        Try
            Dim msg As Byte() = Nothing
            If Not String.IsNullOrEmpty(KONEConnection.Host) AndAlso KONE.IsConnected(KONEConnection) Then
                While _koneQueue.TryPeek(msg)
                    KONEConnection.Sock.Send(msg)
                    _koneQueue.TryDequeue(msg)
                End While
            End If
            If Not _tkeQueue.IsEmpty AndAlso TKEConnected() Then
                While _tkeQueue.TryPeek(msg)
                    _tkeSocket.Send(msg)
                    _tkeQueue.TryDequeue(msg)
                End While
            End If
        Catch ex As Exception
            If SharedValues.Debug Then LogError(ex.ToString)
        Finally
            If Not StopLooping Then _sendTimer.Start()
        End Try
    End Sub

    ''' <summary>
    ''' The TKE link: CommunicationServers.thyssenkruppHost, written as host:port.
    ''' </summary>
    Private Function TKEConnected() As Boolean
        If _tkeSocket IsNot Nothing AndAlso _tkeSocket.Connected Then Return True
        Dim host As String = CommsSettings.GetTKEHost(ID)
        Dim sep As Integer = If(host, "").LastIndexOf(":"c)
        If sep <= 0 Then Return False
        _tkeSocket = New Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp) With {.SendTimeout = 5000}
        Try
            _tkeSocket.Connect(host.Substring(0, sep), CInt(host.Substring(sep + 1)))
        Catch ex As SocketException
            LogError($"Failed to open Network Port : {host}")
        End Try
        Return _tkeSocket.Connected
    End Function

    Public Sub StopTimers()
        If _sendTimer IsNot Nothing Then _sendTimer.Stop()
        If KONEConnection IsNot Nothing AndAlso KONEConnection.Sock.Connected Then KONE.Disconnect(KONEConnection)
        If _tkeSocket IsNot Nothing Then _tkeSocket.Close()
    End Sub

    Public Shared Sub DeleteFailedServerPackages()
        Try
            Using DBCon As DbConnection = DAL.Common.GetNewConnection,
                        DBCmd As DbCommand = DAL.Common.GetNewCommand("DELETE FROM ServerPackage " &
                                                               "WHERE Status = 20 " &
                                                               "AND (DateCompleted < @DateTime OR DateCompleted IS NULL) ", DBCon)
                ' The cutoff is five minutes back in UTC. At 12:00 UTC, status 20 packages
                ' completed before 11:55 are deleted, along with those that have no completion
                ' date.
                DBCmd.Parameters.Add(DAL.Common.CreateParameterWithValue("@DateTime", DbDataType.DateTime, 8, Date.UtcNow.AddMinutes(-5)))
                DBCon.Open()
                DBCmd.ExecuteNonQuery()
                DBCon.Close()
            End Using
        Catch ex As Exception
            ' A failure goes only to the console.
            Console.WriteLine("Failed to Delete FailedServerPackages")
        End Try
    End Sub

End Class
