Imports System.Runtime.Serialization.Formatters
Imports System.Security.Cryptography
Imports Comms.DAL
Imports System.Timers

<Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Friend Class ValvivioBrivoNo
    Inherits System.ServiceProcess.ServiceBase

    'Required by the Component Designer
    Private components As System.ComponentModel.IContainer

    Public WithEvents EventLog1 As System.Diagnostics.EventLog

    Dim kUnlock As String = "CHILKAT-UNLOCK-CODE-PLACEHOLDER"
    Private valvivioListenSock As Chilkat.Socket
    Private valvivioSerialPort As Comm64.Comm = New Comm64.Comm
    Private SendRecWaitTimer As Integer
    ''' <summary>
    ''' Each thread that touches these ThreadStatic fields gets its own copy. Their initializers run
    ''' only on the first thread that touches the class, so other threads start with Nothing or the
    ''' default date. That is why MainThread and Serial assign adapter and TryInactivePanelsCOM
    ''' themselves.
    ''' </summary>
    <ThreadStatic> Private Shared nicConnection As Integer
    <ThreadStatic> Private Shared command As Common.DbCommand
    <ThreadStatic> Private Shared Socket As New Chilkat.Socket
    <ThreadStatic> Private Shared adapter As Common.DbDataAdapter = Common.GetNewDataAdapter()
    <ThreadStatic> Private Shared TryInactivePanelsCOM As DateTime = DateTime.UtcNow
    <ThreadStatic> Private Shared UpldCardArray() As String
    <ThreadStatic> Private Shared usingnic As Boolean
    <ThreadStatic> Private Shared UpldGroupArray() As String
    <ThreadStatic> Private Shared RecPkg() As Byte
    <ThreadStatic> Private Shared NICCheckInactive As Boolean
    Private exitloop As Boolean = False
    Private IPConnected As New List(Of String)
    Private AlreadyDoingSerial As Boolean = False
    Private SerialCheckInactive As Boolean
    Public gotoutputmodule As Boolean
    Public tmpbaudrate As Integer
    Public DatabaseFull As Boolean = False

    Public OutputModuleSettings As OutputModule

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
    Public Const SetAntiPassBackResetTimer = 92
    Public Const InputAccessDenied = 93

    Private Const CallbackTime As Integer = 131

    Public Const TRIGGER_CARDCOUNT = 155
    Public Const TOGGLE_LD = 156
    Public Const DoorBulkLockUnlock As Integer = 157

    Public In17ByteMode As Boolean = False
    Public IsCYVORIA As Boolean = False
    Public AutoDeleteOnExpiryType As Integer = 0

    Public Sub New()
        InitializeComponent()
        ' Creating an event source needs administrative rights, so the first run must have them.
        If Not System.Diagnostics.EventLog.SourceExists("ValvivioBrivoNo") Then
            System.Diagnostics.EventLog.CreateEventSource("ValvivioBrivoNo", "ValvivioBrivoNo")
        End If
        EventLog1.Source = "ValvivioBrivoNo"
        EventLog1.Log = "ValvivioBrivoNo"
    End Sub

    Private ReadOnly Property ConnectionStatusTimer As Timer
        Get

            If _connectionStatusTimer Is Nothing Then
                _connectionStatusTimer = New Timer(10000)
                AddHandler _connectionStatusTimer.Elapsed, Sub() UpdateLastSeen()
            End If
            Return _connectionStatusTimer
        End Get
    End Property

    Protected Overrides Sub OnStart(ByVal args() As String)

        ' A numeric first start argument sets SendRecWaitTimer in milliseconds; otherwise 175 is
        ' used. A value such as "12.7" passes IsNumeric and is rounded to 13.
        If args.Length > 0 AndAlso IsNumeric(args(0)) Then
            SendRecWaitTimer = args(0)
        Else
            SendRecWaitTimer = 175
        End If
        EventLog1.WriteEntry("Valvivio BrivoNo Started")
        ' MainThread runs on its own thread so OnStart returns at once while MainThread keeps
        ' retrying the database. The thread is a foreground thread, so it keeps the process alive
        ' until exitloop ends it.
        Dim thread = New System.Threading.Thread(Sub() MainThread())
        thread.Start()
    End Sub


    Protected Overrides Sub OnStop()
        Try
            EventLog1.WriteEntry("Valvivio BrivoNo Stopped")
            ' The Try ensures that a failing log or status write still lets exitloop be set.
            WriteSystemLog(Nothing, SystemLogType.ServerStopped, Nothing)
            ' The timer is stopped first so that no new tick starts UpdateLastSeen after the final
            ' status is written.
            ConnectionStatusTimer.Stop()
            UpdateConnectionStatus(False, False)
        Catch
        End Try
        ' The loops see this flag at their next pass. OnStop does not wait for them.
        exitloop = True
    End Sub

    Public CommsID As Guid = Guid.Empty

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
            Using connection As Common.DbConnection = Common.GetNewConnection()
                Using command As Common.DbCommand = Common.GetNewCommand(sql, connection)
                    command.Parameters.Add(Common.CreateParameterWithValue("@ID", DbDataType.UniqueIdentifier, 16, CommsID))
                    connection.Open()
                    command.ExecuteNonQuery()
                    connection.Close()
                End Using
            End Using
            Using connection As Common.DbConnection = Common.GetNewConnection()
                ' History older than 24 hours is removed, measured against the database server's
                ' UTC clock.
                Using command As Common.DbCommand = Common.GetNewCommand("DELETE FROM ServerPackageHistory WHERE DateCreated < DATEADD(Hour, -24, GETUTCDATE());", connection)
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

    Private Sub MainThread()
        Dim databaseStatus As Boolean = False
        ' The whole startup repeats every 60 seconds until a CommsID is known. Each retry writes
        ' another ServerStarted log entry and status update.
        While Not databaseStatus
            Try
                WriteSystemLog(Nothing, SystemLogType.ServerStarted, Nothing)
                UpdateConnectionStatus(True, True)

                'Determine whether the database is full
                If IsSQLServerExpress() Then
                    If DatabaseSize() >= 9.5 Then
                        DatabaseFull = True
                    End If
                End If
                ConnectionStatusTimer.Start()

                CommsID = CheckIfCommsExists()

                ' If no row matched, this machine registers itself under its name, listening on
                ' port 3001.
                If CommsID = Guid.Empty Then
                    Using connection As Common.DbConnection = Common.GetNewConnection()
                        Using command As Common.DbCommand = Common.GetNewCommand("INSERT INTO CommunicationServers (ID, Name, ListenPort) VALUES (@ID, @Name, @Port)", connection)
                            Dim newID As Guid = Guid.NewGuid()
                            command.Parameters.Add(Common.CreateParameterWithValue("@ID", DbDataType.UniqueIdentifier, 16, newID))
                            command.Parameters.Add(Common.CreateParameterWithValue("@Name", DbDataType.NVarChar, 50, System.Environment.MachineName))
                            command.Parameters.Add(Common.CreateParameterWithValue("@Port", DbDataType.Int, 4, 3001))
                            connection.Open()
                            command.ExecuteNonQuery()
                            CommsID = newID
                        End Using
                    End Using

                End If

                OutputModuleSettings = New OutputModule(CommsID)

                Using connection As Common.DbConnection = Common.GetNewConnection()
                    Using command As Common.DbCommand = Common.GetNewCommand("Select Top 1 SymelorMode, AutoDeleteOnExpiry FROM ApplicationSettings", connection)
                        connection.Open()
                        Using reader = command.ExecuteReader()
                            ' With no settings row, In17ByteMode stays False and
                            ' AutoDeleteOnExpiryType stays 0.
                            If reader.HasRows Then
                                reader.Read()
                                In17ByteMode = reader("SymelorMode")
                                AutoDeleteOnExpiryType = reader("AutoDeleteOnExpiry")
                            End If
                        End Using
                        connection.Close()
                    End Using
                End Using

                Using connection As Common.DbConnection = Common.GetNewConnection()
                    Using command As Common.DbCommand = Common.GetNewCommand("Select Top 1 LicenseValue FROM License WHERE LicenseValue = 'LICENSE-KEY-PLACEHOLDER' ", connection)
                        connection.Open()
                        Using reader = command.ExecuteReader()
                            ' IsCYVORIA is True only when a matching license row exists.
                            IsCYVORIA = reader.HasRows
                        End Using
                        connection.Close()
                    End Using
                End Using

                If CommsID <> Guid.Empty Then
                    databaseStatus = True
                End If

            Catch ex As Exception
                EventLog1.WriteEntry("Cannot connect to database " & Now, EventLogEntryType.Error)
                Threading.Thread.Sleep(60000)
            End Try
        End While

        'Perform midnight sync immediately upon launching
        MidNightSync()

        Dim last = DateTime.Today
        ' This assignment gives MainThread its own adapter, because the ThreadStatic initializer
        ' may not have run on this thread.
        adapter = Common.GetNewDataAdapter()
        While Not exitloop
            Try

                ' last starts at today because the startup sync has already covered today. After
                ' that the sync runs once per day, on the first loop pass during the local 4
                ' o'clock hour. If no pass happens in that hour, that day's sync is skipped.
                If last < DateTime.Today And Date.Now.Hour = 4 Then
                    'Run midnight sync daily
                    MidNightSync()
                    last = DateTime.Today
                End If
                ' The flag keeps the number of Serial threads to one. Serial clears it when its
                ' loop ends.
                If Not AlreadyDoingSerial Then
                    'Check if we have any 232Ports or Serial Panels

                    command = Common.GetNewCommand("SELECT Count(*) AS HowMany FROM Panel WITH (NOLOCK) " +
                     "INNER JOIN DeviceStatus WITH (NOLOCK) ON  DeviceStatus.Device_ID = Panel.ID " +
                     "INNER JOIN Site WITH (NOLOCK) ON Site.ID = Panel.Site_ID " +
                     "WHERE Panel.Deleted = 0 AND Panel.CommsType = 0 AND (Panel.Type BETWEEN 0 AND 5 OR Panel.Type = 10 OR Panel.Type = 12) AND " +
                     "DeviceStatus.Status <> 1 AND Panel.CommsLocation = @ID AND Site.PollingSuspended = 0 ", Common.GetNewConnection)
                    command.Parameters.Add(Common.CreateParameterWithValue("@ID", DbDataType.UniqueIdentifier, 16, CommsID))
                    adapter.SelectCommand = command
                    Dim data As New DataTable
                    adapter.Fill(data)

                    ' A Count(*) query always returns exactly one row, so Rows(0) is present.
                    If data.Rows(0)("HowMany") > 0 Then
                        Dim threadSerial = New System.Threading.Thread(Sub() Serial())
                        threadSerial.Start()
                        AlreadyDoingSerial = True
                    End If
                End If
                Dim sql As String = "SELECT DISTINCT(Panel.CommsIPAddress) FROM Panel WITH (NOLOCK) " &
                    "INNER JOIN DeviceStatus ON DeviceStatus.Device_ID = Panel.ID " &
                    "INNER JOIN Site WITH (NOLOCK) ON Site.ID = Panel.Site_ID " &
                    "WHERE Panel.Deleted = 0 AND DeviceStatus.Status <> 1 AND Panel.CommsType = 1 AND (Panel.Type BETWEEN 0 AND 5 OR Panel.Type = 10 OR Panel.Type = 12) AND  Panel.CommsLocation = @ID AND Site.PollingSuspended = 0 "
                Using connection As Common.DbConnection = Common.GetNewConnection()
                    Using command As Common.DbCommand = Common.GetNewCommand(sql, connection)
                        command.Parameters.Add(Common.CreateParameterWithValue("@ID", DbDataType.UniqueIdentifier, 16, CommsID))
                        connection.Open()
                        Using reader = command.ExecuteReader
                            If reader.HasRows Then
                                While reader.Read()
                                    Dim ip As String = reader("CommsIPAddress")
                                    ' Only one Nic thread is started per distinct IP address. ip
                                    ' is declared inside the loop, so each thread captures its own
                                    ' value.
                                    If Not IPConnected.Contains(ip) Then
                                        IPConnected.Add(ip)
                                        Dim threadnic As New System.Threading.Thread(Sub() Nic(ip))
                                        threadnic.Start()
                                    End If
                                End While
                            End If
                        End Using
                        connection.Close()
                    End Using
                End Using

                DeleteFailedServerPackages()

                ' New panels and new addresses are picked up within about 5 seconds of the
                ' previous pass.
                System.Threading.Thread.Sleep(5000) 'waits 5 seconds to start threads again

            Catch ex As Exception
                EventLog1.WriteEntry("Cannot connect to database " & Now, EventLogEntryType.Error)
                Threading.Thread.Sleep(60000)
            End Try
        End While
    End Sub

    Private Function CheckIfCommsExists() As Guid

        Dim result As Guid
        Dim commandText As String = "DECLARE @ID uniqueidentifier; " &
                                    "SET @ID = (SELECT TOP 1 ID FROM CommunicationServers WHERE Name IN ({0})); " &
                                    "SELECT @ID AS ID "

        Using connection As Common.DbConnection = Common.GetNewConnection()
            Using command As Common.DbCommand = Common.GetNewCommand(commandText, connection)
                command.Parameters.Add(Common.CreateParameterWithValue("@MachineName", DbDataType.NVarChar, -1, System.Environment.MachineName))
                command.Parameters.Add(Common.CreateParameterWithValue("@Name0", DbDataType.NVarChar, -1, System.Environment.MachineName))

                Dim ParameterList As New List(Of String)
                ParameterList.Add("@Name0")

                ' If the DNS lookup fails, only the machine name is matched.
                Try
                    Dim myHost As System.Net.IPHostEntry = System.Net.Dns.GetHostEntry(System.Environment.MachineName)
                    Dim ipData = (From x In myHost.AddressList
                                 Where x.AddressFamily = Net.Sockets.AddressFamily.InterNetwork
                                 Select address = x.ToString()).ToList()

                    For Each ip As System.Net.IPAddress In (From x In System.Net.Dns.GetHostEntry(System.Environment.MachineName).AddressList Where x.AddressFamily = Net.Sockets.AddressFamily.InterNetwork)
                        Dim name As String = String.Format("@Name{0}", ParameterList.Count)
                        ParameterList.Add(name)
                        command.Parameters.Add(Common.CreateParameterWithValue(name, DbDataType.NVarChar, -1, ip.ToString))
                    Next
                Catch ex As Exception
                    Console.WriteLine(ex.ToString)
                End Try
                ' Only parameter names go into the SQL text; the names and addresses themselves
                ' stay as parameter values.
                command.CommandText = String.Format(commandText, String.Join(",", ParameterList))
                connection.Open()
                Using reader = command.ExecuteReader()
                    If reader.HasRows Then
                        reader.Read()
                        ' SELECT @ID always returns one row. It is NULL when nothing matched, and
                        ' that case falls through to Guid.Empty.
                        If Not IsDBNull(reader("ID")) Then
                            result = CType(reader("ID"), Guid)
                            Return result
                        End If
                    End If
                End Using
                connection.Close()
            End Using
        End Using

        Return Guid.Empty
    End Function

    Private Sub Serial()
        adapter = Common.GetNewDataAdapter()
        valvivioSerialPort = New Comm64.Comm()
        ' This thread starts with its own ThreadStatic copy, so the time is set here.
        TryInactivePanelsCOM = DateTime.UtcNow
        While Not exitloop
            Dim siteID As Guid = New Guid
            ProcessPackage(Nothing, siteID)
            ' Once every four minutes one pass runs with SerialCheckInactive set to True. The
            ' first pass does this because the time set at startup is not later than now. For
            ' example, a pass at 10:00 sets the next time to 10:04, and passes before then run
            ' with the flag False.
            If TryInactivePanelsCOM > DateTime.UtcNow Then
                SerialCheckInactive = False
            Else
                TryInactivePanelsCOM = DateTime.UtcNow.AddMinutes(4)
                SerialCheckInactive = True
            End If
            Try
                command = Common.GetNewCommand("SELECT DISTINCT(Site.ID), Site.Name, Site.Deleted FROM Site WITH (NOLOCK) " +
                     "INNER JOIN Panel WITH (NOLOCK) ON Panel.Site_ID = Site.ID " +
                     "WHERE Site.Deleted = 0 AND Site.PollingSuspended = 0 " +
                     "AND Panel.CommsType = 0 AND Panel.CommsLocation = @ID ", Common.GetNewConnection)
                command.Parameters.Add(Common.CreateParameterWithValue("@ID", DbDataType.UniqueIdentifier, 16, CommsID))
                adapter.SelectCommand = command
                Dim data As New DataTable
                adapter.Fill(data)

                For Each dr As DataRow In data.Rows
                    Dim acuList() As ACUListType = Nothing
                    LoadACUList(dr("ID"), acuList, Nothing)
                    GetTrans(dr("ID"), acuList)
                    ' The pause after each site is half of SendRecWaitTimer. With the default 175
                    ' this is 87.5, which converts to 88 ms because Visual Basic rounds halves to
                    ' the even number.
                    System.Threading.Thread.Sleep(SendRecWaitTimer / 2)
                Next
                ' When there are no sites, the thread still pauses so that the loop does not spin.
                If data.Rows.Count = 0 Then
                    System.Threading.Thread.Sleep(SendRecWaitTimer / 2)
                End If
            Catch ex As Exception
                EventLog1.WriteEntry("Cannot connect to database " & Now, EventLogEntryType.Error)
                Threading.Thread.Sleep(60000)
            End Try
        End While
        ' The flag is cleared after the loop ends so that MainThread can start a new Serial thread
        ' later.
        AlreadyDoingSerial = False
        valvivioSerialPort.PortOpen = False
    End Sub

End Class
