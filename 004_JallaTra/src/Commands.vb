Imports System.Data.Common
Imports JallaTra.Enums

''' <summary>
''' Commands to the older panels over the port PackagesComm uses (SharedValues.Socket or the
''' serial port): each builds its package, sends it up to three times and waits for the ACK.
''' Also the system log every job writes to.
''' </summary>
Friend Class Commands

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
    ''' Adds a SystemTransaction row ('Comms', this machine). A blank Site_ID writes none.
    ''' </summary>
    Friend Shared Sub WriteSystemLog(ByVal Site_ID As String, ByVal SysTransType As Integer, ByVal Description As String)
        Try
            Dim hasSite As Boolean = Not String.IsNullOrEmpty(Site_ID)
            Dim sql As String = $"INSERT INTO SystemTransaction (ID, {If(hasSite, "Site_ID, ", "")}TransactionDate, Type, ObjectType, ObjectString, ValvivioPrincipal_ID, Workstation, DescriptionFormat) " &
                                $"VALUES (NEWID(), {If(hasSite, "@Site_ID, ", "")}@DateTime, @SysTransType, 'Comms', @MachineName, 'afcba8ca-6327-4e6b-b7a5-dc04c7df884b', @MachineName, @Description)"
            Using conn As DbConnection = GetNewConnection(), cmd As DbCommand = GetNewCommand(sql, conn)
                If hasSite Then cmd.Parameters.Add(CreateParameterWithValue("@Site_ID", DbDataType.UniqueIdentifier, 16, New Guid(Site_ID)))
                cmd.Parameters.Add(CreateParameterWithValue("@DateTime", DbDataType.DateTime, 8, Date.UtcNow))
                cmd.Parameters.Add(CreateParameterWithValue("@SysTransType", DbDataType.Int, 4, SysTransType))
                cmd.Parameters.Add(CreateParameterWithValue("@MachineName", DbDataType.NVarChar, -1, Environment.MachineName))
                cmd.Parameters.Add(CreateParameterWithValue("@Description", DbDataType.NVarChar, -1, If(Description, String.Empty)))
                conn.Open()
                cmd.ExecuteNonQuery()
            End Using
        Catch ex As Exception
            If SharedValues.Debug Then LogError(ex.ToString)
        End Try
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

    ''' <summary>
    ''' The panel's reader jumper settings as six binary digits; Nothing when the panel does not
    ''' answer.
    ''' </summary>
    Friend Shared Function GetReaderJumperSettings(ByVal Panel_ID As Guid) As String
        Dim serial As String = Nothing, type As Integer
        Using conn As DbConnection = GetNewConnection(), cmd As DbCommand = GetNewCommand("SELECT SerialNumber, Type FROM Panel WHERE Panel.ID = @Panel_ID ", conn)
            cmd.Parameters.Add(CreateParameterWithValue("@Panel_ID", DbDataType.UniqueIdentifier, 16, Panel_ID))
            conn.Open()
            Using r As DbDataReader = cmd.ExecuteReader()
                If Not r.Read() Then Return Nothing
                serial = r("SerialNumber")
                type = r("Type")
            End Using
        End Using
        Dim data As String = Nothing
        ' Panel types 4 and 5 keep the jumpers at 1522, the others at 962.
        If Not Status.PollPanelTypeStatus(serial, Nothing, If(type = 4 OrElse type = 5, 1522, 962), 2, 0, data) Then Return Nothing
        Dim bits As String = Utils.LongToBinary(Utils.AscB(Mid(data, 1, 1)), True)
        If Len(bits) <= 6 Then Return bits
        If type = 3 Then
            ' This board reports the jumpers in the opposite bit order.
            Return StrReverse(Left(StrReverse(Right(bits, 8)), 6))
        End If
        Return Right(bits, 6)
    End Function

#End Region

#Region "Groups"

    ''' <summary>
    ''' One string per group (511 time-zone bytes each: one per reader, or per floor for an
    ''' elevator panel). Time zone "always" is 255, "never" 0. An elevator panel gets empty groups
    ''' up to SETPANEL_GROUPUPDATE when it has exactly 16.
    ''' </summary>
    Friend Shared Function LoadGroup(ByVal Panel_ID As Guid, ByVal elevator As Boolean) As List(Of String)
        Dim groups As New List(Of String)
        Dim always As New Guid("846e966e-2400-2400-2400-2400846e966e")
        Dim never As New Guid("846e966e-0000-0000-0000-0000846e966e")
        Dim sql As String = If(elevator,
            "SELECT SiteTimeZones.TimeZoneNumber, [Group].Number AS GNum, ElevatorGroupAccessLevel.TimeZone_ID FROM ElevatorGroupAccessLevel WITH (NOLOCK) " &
            "INNER JOIN [Floor] ON [Floor].ID = ElevatorGroupAccessLevel.Floor_ID INNER JOIN BankFloors WITH (NOLOCK) ON BankFloors.Floor_ID = [Floor].ID " &
            "INNER JOIN ECU WITH (NOLOCK) ON ECU.Bank_ID = BankFloors.Bank_ID INNER JOIN [Group] WITH (NOLOCK) ON [Group].ID = ElevatorGroupAccessLevel.Group_ID " &
            "LEFT JOIN SiteTimeZones WITH (NOLOCK) ON SiteTimeZones.TimeZone_ID = ElevatorGroupAccessLevel.TimeZone_ID WHERE ECU.Panel_ID = @Panel_ID ORDER BY [Floor].Number, [Group].Number ",
            "SELECT SiteTimeZones.TimeZoneNumber, [Group].Number AS GNum, DoorGroupAccessLevel.TimeZone_ID FROM DoorGroupAccessLevel WITH (NOLOCK) " &
            "INNER JOIN Reader WITH (NOLOCK) ON Reader.ID = DoorGroupAccessLevel.Reader_ID INNER JOIN DoorReaders WITH (NOLOCK) ON DoorReaders.Reader_ID = Reader.ID " &
            "INNER JOIN Door WITH (NOLOCK) ON Door.ID = DoorReaders.Door_ID INNER JOIN [Group] WITH (NOLOCK) ON [Group].ID = DoorGroupAccessLevel.Group_ID " &
            "LEFT JOIN SiteTimeZones WITH (NOLOCK) ON SiteTimeZones.TimeZone_ID = DoorGroupAccessLevel.TimeZone_ID WHERE Door.Panel_ID = @Panel_ID ORDER BY Reader.Number, [Group].Number")
        Dim dt As New DataTable
        Using cmd As DbCommand = GetNewCommand(sql)
            cmd.Parameters.Add(CreateParameterWithValue("@Panel_ID", DbDataType.UniqueIdentifier, 16, Panel_ID))
            FillDataTable(cmd, dt)
        End Using
        Dim access As String = Nothing
        For Each row As DataRow In dt.Rows
            If row("GNum") = 1 Then access = Nothing
            If row("GNum") < 512 Then
                If Object.Equals(row("TimeZone_ID"), always) Then
                    access &= ChrW(255)
                ElseIf Object.Equals(row("TimeZone_ID"), never) OrElse IsDBNull(row("TimeZoneNumber")) Then
                    access &= ChrW(0)
                Else
                    access &= ChrW(CInt(row("TimeZoneNumber")))
                End If
                If row("GNum") = 511 Then groups.Add(access)
            End If
        Next
        If elevator AndAlso groups.Count = 16 Then
            While groups.Count <= SETPANEL_GROUPUPDATE
                groups.Add(New String(ChrW(0), 511))
            End While
        End If
        Return groups
    End Function

    ''' <summary>
    ''' Part XTurn (0 to 7) of the door group upload: for each of READERDIAG_ENTRY groups, one byte
    ''' for each of the first eight readers. DLE (16) is doubled; PackageLength and Checksum count
    ''' what is added.
    ''' </summary>
    Friend Shared Sub CreateGroupPackage(ByVal groupData As List(Of String), ByRef Package As String, ByRef Checksum As Long, ByRef PackageLength As Long, ByVal XTurn As Integer)
        Package = Nothing : PackageLength = 0 : Checksum = 0
        For groupNumber = 1 + XTurn * READERDIAG_ENTRY To READERDIAG_ENTRY + XTurn * READERDIAG_ENTRY
            For reader = 0 To 7
                Dim b As Integer = If(reader < groupData.Count, Utils.AscB(Mid(groupData(reader).PadRight(512, ChrW(0)), groupNumber, 1)), 0)
                AddByte(b, Package, Checksum, PackageLength)
            Next
        Next
    End Sub

    ''' <summary>
    ''' The elevator group upload from group GroupIndex + 1: one byte per floor list for each group,
    ''' up to about 820 bytes; GroupIndex is left at the last group sent, or -1 when all are sent.
    ''' </summary>
    Friend Shared Sub CreateElevGroupPackage(ByVal groupData As List(Of String), ByRef Package As String, ByRef Checksum As Long, ByRef PackageLength As Long, ByRef GroupIndex As Integer)
        Package = Nothing : PackageLength = 0 : Checksum = 0
        Dim groupNumber As Integer
        For groupNumber = GroupIndex + 1 To 512
            For Each floors In groupData
                AddByte(Utils.AscB(Mid(floors.PadRight(512, ChrW(0)), groupNumber, 1)), Package, Checksum, PackageLength)
            Next
            If PackageLength >= 820 Then
                GroupIndex = groupNumber
                Exit For
            End If
        Next
        If groupNumber >= 512 Then GroupIndex = -1
    End Sub

    ''' <summary>
    ''' Adds byte b to a package, doubling DLE (16); Checksum and Length count what is added.
    ''' </summary>
    Friend Shared Sub AddByte(ByVal b As Integer, ByRef Package As String, ByRef Checksum As Long, ByRef Length As Long)
        Package &= ChrW(b)
        Checksum += b
        Length += 1
        If b = 16 Then
            Package &= ChrW(16)
            Checksum += 16
            Length += 1
        End If
    End Sub

#End Region

End Class
