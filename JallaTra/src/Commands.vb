Imports System.Data.Common
Imports JallaTra.Enums

''' <summary>
''' Commands to the older panels over the port PackagesComm uses (SharedValues.Socket or the
''' serial port): each builds its package, sends it up to three times and waits for the ACK.
''' Also the system log every job writes to (Commands.GroupsAndSystemLog).
''' </summary>
Partial Friend Class Commands

    Private Const TRIGGER_CARDCOUNT As Integer = 155
    Private Const GO_OFFLINE As Integer = 132
    Private Const SETPANEL_UPLOADALLCARDS As Integer = 48
    Private Const TOGGLE_TZ As Integer = 151
    Private Const SYNC_CLOCK As Integer = 152
    Private Const ELEVATOR_FLOOR_CONTROL As Integer = 154
    Private Const TOGGLE_LD As Integer = 156
    Private Const SETPANEL_GROUPUPDATE As Integer = 39
    Private Const READERDIAG_ENTRY As Integer = 64

    ''' <summary>
    ''' The library's callers give the site as text (an Object here, so that Nothing takes the
    ''' Guid form); a blank one writes no Site_ID.
    ''' </summary>
    Friend Shared Sub WriteSystemLog(ByVal Site_ID As Object, ByVal SysTransType As Integer, ByVal Description As String)
        WriteSystemLog(If(String.IsNullOrEmpty(CStr(Site_ID)), Guid.Empty, New Guid(CStr(Site_ID))), SysTransType, Description)
    End Sub

#Region "Ports"

    Friend Shared Sub OpenNICPort(ByVal IP As String, ByVal Site_ID As Guid, ByVal Port As Integer)
        usingnic = True
        If Socket Is Nothing Then Socket = New Net.Sockets.Socket(Net.Sockets.AddressFamily.InterNetwork, Net.Sockets.SocketType.Stream, Net.Sockets.ProtocolType.Tcp) With {.ReceiveTimeout = 500, .SendTimeout = 5000}
        If Socket.Connected Then Return
        Try
            Socket.Connect(IP, Port)
        Catch ex As Net.Sockets.SocketException
            LogError($"Failed to open Network Port {IP}:{Port}")
        End Try
    End Sub

    Friend Shared Sub OpenComPort(ByVal Port As Integer, ByVal PortSpeed As Integer, ByVal Site_ID As Guid)
        usingnic = False
        Dim baud As String = If(PortSpeed = 1, "115200,n,8,1", "57600,n,8,1")
        Try
            With valvivioSerialPort
                If .PortOpen AndAlso .Settings = baud AndAlso .CommPort = Port Then Return
                If .PortOpen Then .PortOpen = False
                .NullDisgard = False
                .EOFChar = 255
                .Settings = baud
                .CommPort = Port
                .PortOpen = True
            End With
        Catch ex As Exception
            LogError($"Communications Error: {Port} {baud}{Environment.NewLine}{ex.Message}")
        End Try
    End Sub

#End Region

#Region "Panel commands"

    ''' <summary>
    ''' GO_ONLINE (CYVORIA_GO_ONLINE on such a system) with the panel's password.
    ''' </summary>
    Friend Shared Function Unlock(ByVal Serial As String, ByVal Password As String, ByVal IsCYVORIA As Boolean) As Boolean
        PackagesComm.CancelPackage()
        Return PackagesComm.SendPackage(PackagesComm.GsAssembleDataPackage(If(IsCYVORIA, OptCodes.CYVORIA_GO_ONLINE, OptCodes.GO_ONLINE), Serial, Password))
    End Function

    Friend Shared Function LockUnit(ByVal Serial As String) As Boolean
        Return PackagesComm.SendPackage(PackagesComm.GsAssembleDataPackage(GO_OFFLINE, Serial, String.Empty))
    End Function

    ''' <summary>
    ''' Asks for the card counts. The reply replaces Serial (the caller reads the counts from it).
    ''' </summary>
    Friend Shared Function TriggerCardCount(ByRef Serial As String, ByVal Password As String) As Boolean
        PackagesComm.CancelPackage()
        If Not PackagesComm.Senddata(PackagesComm.GsAssembleDataPackage(TRIGGER_CARDCOUNT, Serial, Password)) Then Return False
        Dim reply As String = Nothing
        Dim checksum As Integer
        If Not PackagesComm.ReceiveDataPkg(reply, checksum) Then Return False
        Dim dataErr As Boolean
        PackagesComm.VerifyData(reply, checksum, OptCodes.Verify_Data, dataErr)
        If dataErr OrElse String.IsNullOrEmpty(reply) Then
            PackagesComm.CancelPackage()
            Return False
        End If
        Serial = reply
        Return True
    End Function

    Friend Shared Function ResetAnitPass(ByVal Serial As String, ByVal Package As String) As Boolean
        Return PackagesComm.SendPackage(PackagesComm.GsAssembleDataPackage(SETPANEL_UPLOADALLCARDS, Serial, Nothing))
    End Function

    Friend Shared Function ElevatorFloorControl(ByVal Serial As String, ByVal Package As String, ByVal FloorNumber As Long, ByVal SecureFloor As Boolean) As Boolean
        Return PackagesComm.SendPackage(PackagesComm.gsAssembleDataPackageElvFloorControl(ELEVATOR_FLOOR_CONTROL, Serial, FloorNumber, SecureFloor))
    End Function

    Friend Shared Function ToggleTZ(ByVal Serial As String, ByVal Package As String, ByVal MemoryLocation As Long, ByVal TimeZoneNumber As Long, ByVal MemoryBank As Long, ByRef Answer As String, ByVal PanelType As Integer, ByVal TimeZoneState As Boolean) As Boolean
        Return PackagesComm.SendPackage(PackagesComm.gsAssembleDataPackageToggleTZ(TOGGLE_TZ, Serial, TimeZoneNumber, TimeZoneState))
    End Function

    Friend Shared Function ToggleLD(ByVal Serial As String, ByVal Package As String, ByVal LockDownState As Boolean) As Boolean
        Return PackagesComm.SendPackage(PackagesComm.gsAssembleDataPackageToggleLD(TOGGLE_LD, Serial, LockDownState))
    End Function

    Friend Shared Function CallNewSyncClock(ByVal Serial As String, ByVal Package As String) As Boolean
        Return PackagesComm.SendPackage(PackagesComm.gsAssembleDataPackageSyncClock(SYNC_CLOCK, Serial, Package))
    End Function

#End Region

End Class
