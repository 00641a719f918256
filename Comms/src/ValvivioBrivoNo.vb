' Runs as a Windows service that finds or registers this machine as a communication server and
' then keeps starting worker threads for the panels assigned to it. OnStart hands control to
' MainThread. MainThread loads settings once, runs a daily sync, and every five seconds starts one
' Serial thread for serial panels and one Process thread per distinct network address. OnStop sets
' exitloop, which every loop checks. The ThreadStatic fields give each thread its own command,
' adapter and socket, so each thread has to assign the ones it uses before using them.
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
    ''' <summary>
    ''' Serial replaces this object when it starts and closes it by setting PortOpen to False when
    ''' its loop ends.
    ''' </summary>
    Private valvivioSerialPort As Comm64.Comm = New Comm64.Comm
    ''' <summary>
    ''' Wait in milliseconds. Serial sleeps for half of it, and VB rounds the division when passing
    ''' it to Sleep, so 175 / 2 = 87.5 becomes 88 ms.
    ''' </summary>
    Private SendRecWaitTimer As Integer
    ''' <summary>
    ''' A ThreadStatic initializer runs only on the first thread that touches the class. On every
    ''' other thread these fields start as Nothing or default, which is why MainThread and Serial
    ''' create their own adapter.
    ''' </summary>
    <ThreadStatic> Private Shared nicConnection As Integer
    <ThreadStatic> Private Shared command As System.Data.Common.DbCommand
    <ThreadStatic> Private Shared Socket As New Chilkat.Socket
    <ThreadStatic> Private Shared adapter As System.Data.Common.DbDataAdapter = Common.GetNewDataAdapter()
    <ThreadStatic> Private Shared TryInactivePanelsCOM As DateTime = DateTime.UtcNow
    <ThreadStatic> Private Shared UpldCardArray() As String
    <ThreadStatic> Private Shared usingnic As Boolean
    <ThreadStatic> Private Shared UpldGroupArray() As String
    <ThreadStatic> Private Shared RecPkg() As Byte
    <ThreadStatic> Private Shared NICCheckInactive As Boolean
    ''' <summary>
    ''' OnStop sets this, and the MainThread and Serial loops read it to end at their next
    ''' iteration.
    ''' </summary>
    Private exitloop As Boolean = False
    ''' <summary>
    ''' Network addresses that already have a Process thread. MainThread adds an address under
    ''' SyncLock only when it is absent, so each address gets at most one thread.
    ''' </summary>
    Private IPConnected As New List(Of String)
    ''' <summary>
    ''' MainThread sets this after starting the serial thread, and Serial clears it when its loop
    ''' ends, so at most one Serial thread is started while the flag is set.
    ''' </summary>
    Private AlreadyDoingSerial As Boolean = False
    ''' <summary>
    ''' True for one Serial pass about every four minutes and False on the passes between.
    ''' </summary>
    Private SerialCheckInactive As Boolean
    Public gotoutputmodule As Boolean
    Public tmpbaudrate As Integer
    ''' <summary>
    ''' Only ever set to True in this code, and only when the server is SQL Server Express and
    ''' DatabaseSize reports 9.5 or more.
    ''' </summary>
    Public DatabaseFull As Boolean = False

    Public OutputModuleSettings As OutputModule


    ''' <summary>
    ''' Read from ApplicationSettings.SymelorMode at startup. It stays False if that table has no
    ''' rows.
    ''' </summary>
    Public In17ByteMode As Boolean = False
    Public IsCYVORIA As Boolean = False
    ''' <summary>
    ''' Read from ApplicationSettings.AutoDeleteOnExpiry. It stays 0 when the table is empty.
    ''' </summary>
    Public AutoDeleteOnExpiryType As Integer = 0

    Public Sub New()
        InitializeComponent()
        ' Creating an event source needs administrative rights. The source and the log share one
        ' name, so entries go to a dedicated log rather than the Application log.
        If Not System.Diagnostics.EventLog.SourceExists("ValvivioBrivoNo") Then
            System.Diagnostics.EventLog.CreateEventSource("ValvivioBrivoNo", "ValvivioBrivoNo")
        End If
        EventLog1.Source = "ValvivioBrivoNo"
        EventLog1.Log = "ValvivioBrivoNo"
    End Sub

    ''' <summary>
    ''' Created lazily with a 10000 ms interval that calls UpdateLastSeen on each Elapsed. OnStop
    ''' reads this property too, so the timer is created even if MainThread never started it.
    ''' </summary>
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

        ' A numeric first start parameter replaces the default wait, so starting with "300" gives
        ' 300 ms and anything else gives 175. The work runs on a new thread so OnStart returns
        ' promptly to the service controller.
        If args.Length > 0 AndAlso IsNumeric(args(0)) Then
            SendRecWaitTimer = args(0)
        Else
            SendRecWaitTimer = 175
        End If
        EventLog1.WriteEntry("Valvivio BrivoNo Started")
        Dim thread = New System.Threading.Thread(Sub() MainThread())
        thread.Start()
    End Sub


    Protected Overrides Sub OnStop()
        ' Any failure while logging or updating the status is ignored, so exitloop is still set. A
        ' loop that is sleeping for 60 seconds only notices after it wakes.
        Try
            EventLog1.WriteEntry("Valvivio BrivoNo Stopped")
            WriteSystemLog(vbNullString, SystemTransactionType.Stopped, Nothing)
            ConnectionStatusTimer.Stop()
            UpdateConnectionStatus(False, False)
        Catch
        End Try
        exitloop = True
    End Sub

    ''' <summary>
    ''' Stays Guid.Empty until MainThread finds or inserts this server's row. Every panel query
    ''' filters on it.
    ''' </summary>
    Public CommsID As Guid = Guid.Empty


    Private Sub MainThread()
        Dim databaseStatus As Boolean = False
        ' The whole startup repeats every 60 seconds until a CommsID is known or the service is
        ' stopped. Each retry writes another ServerStarted log entry and status update.
        While Not databaseStatus AndAlso Not exitloop
            Try
                WriteSystemLog(vbNullString, SystemTransactionType.Started, Nothing)
                UpdateConnectionStatus(True, True)

                'Determine whether the database is full
                If IsSQLServerExpress() Then
                    If DatabaseSize() >= 9.5 Then
                        DatabaseFull = True
                    End If
                End If
                ConnectionStatusTimer.Start()

                CommsID = CheckIfCommsExists()

                ' No row matched the machine name or any of its IPv4 addresses, so a row is
                ' inserted with the machine name and listen port 3001.
                If CommsID = Guid.Empty Then
                    Using connection As System.Data.Common.DbConnection = Common.GetNewConnection()
                        Using command As System.Data.Common.DbCommand = Common.GetNewCommand("INSERT INTO CommunicationServers (ID, Name, ListenPort) VALUES (@ID, @Name, @Port)", connection)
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

                Using connection As System.Data.Common.DbConnection = Common.GetNewConnection()
                    Using command As System.Data.Common.DbCommand = Common.GetNewCommand("Select Top 1 SymelorMode, AutoDeleteOnExpiry FROM ApplicationSettings", connection)
                        connection.Open()
                        Using reader = command.ExecuteReader()
                            If reader.HasRows Then
                                reader.Read()
                                ' The column values are converted implicitly, so a NULL in either
                                ' column throws and the whole startup pass is retried.
                                In17ByteMode = reader("SymelorMode")
                                AutoDeleteOnExpiryType = reader("AutoDeleteOnExpiry")
                            End If
                        End Using
                        connection.Close()
                    End Using
                End Using

                Using connection As System.Data.Common.DbConnection = Common.GetNewConnection()
                    Using command As System.Data.Common.DbCommand = Common.GetNewCommand("Select Top 1 LicenseValue FROM License WHERE LicenseValue = 'LICENSE-KEY-PLACEHOLDER' ", connection)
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
        ' A stop during startup skips the sync and the polling entirely.
        If exitloop Then Exit Sub

        'Perform midnight sync immediately upon launching
        MidNightSync()

        ' Starting with today's date makes the startup sync count as today's run. For example, if
        ' the service starts at 10:00 Monday, the next sync runs on the first pass during the
        ' 04:00 hour on Tuesday.
        Dim last = DateTime.Today
        adapter = Common.GetNewDataAdapter()
        While Not exitloop
            Try

                If last < DateTime.Today And Date.Now.Hour = 4 Then
                    'Run midnight sync daily
                    MidNightSync()
                    last = DateTime.Today
                End If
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

                    ' COUNT(*) always returns exactly one row, so Rows(0) exists even when there
                    ' are no panels.
                    If data.Rows(0)("HowMany") > 0 Then
                        Dim threadSerial = New System.Threading.Thread(Sub() Serial())
                        threadSerial.Start()
                        AlreadyDoingSerial = True
                    End If
                End If
                ' DISTINCT groups the network panels by address, so several panels behind one
                ' address share one Process thread.
                Dim sql As String = "SELECT DISTINCT(Panel.CommsIPAddress) FROM Panel WITH (NOLOCK) " &
                    "INNER JOIN DeviceStatus ON DeviceStatus.Device_ID = Panel.ID " &
                    "INNER JOIN Site WITH (NOLOCK) ON Site.ID = Panel.Site_ID " &
                    "WHERE Panel.Deleted = 0 AND DeviceStatus.Status <> 1 AND Panel.CommsType = 1 AND (Panel.Type BETWEEN 0 AND 5 OR Panel.Type = 10 OR Panel.Type = 12) AND  Panel.CommsLocation = @ID AND Site.PollingSuspended = 0 "
                Using connection As System.Data.Common.DbConnection = Common.GetNewConnection()
                    Using command As System.Data.Common.DbCommand = Common.GetNewCommand(sql, connection)
                        command.Parameters.Add(Common.CreateParameterWithValue("@ID", DbDataType.UniqueIdentifier, 16, CommsID))
                        connection.Open()
                        Using reader = command.ExecuteReader
                            If reader.HasRows Then
                                While reader.Read()
                                    Dim ip As String = reader("CommsIPAddress")
                                    SyncLock IPConnected
                                    If Not IPConnected.Contains(ip) Then
                                        IPConnected.Add(ip)
                                        ' ip is declared inside the loop, so each lambda captures
                                        ' its own address and not the last value read.
                                        Dim threadnic As New System.Threading.Thread(Sub() Process(ip))
                                        threadnic.Start()
                                    End If
                                    End SyncLock
                                End While
                            End If
                        End Using
                        connection.Close()
                    End Using
                End Using

                ' Runs on every pass, roughly every five seconds plus the query time.
                JallaTra.Comms.DeleteFailedServerPackages()

                System.Threading.Thread.Sleep(5000) 'waits 5 seconds to start threads again

            Catch ex As Exception
                ' Any failure in a pass, including a lost database, pauses for 60 seconds, and
                ' then polling continues.
                EventLog1.WriteEntry("Cannot connect to database " & Now, EventLogEntryType.Error)
                Threading.Thread.Sleep(60000)
            End Try
        End While
    End Sub

    Private Function CheckIfCommsExists() As Guid

        Dim commandText As String = "DECLARE @ID uniqueidentifier; " &
                                    "SET @ID = (SELECT TOP 1 ID FROM CommunicationServers WHERE Name IN ({0})); " &
                                    "SELECT @ID AS ID "

        Using connection As System.Data.Common.DbConnection = Common.GetNewConnection()
            Using command As System.Data.Common.DbCommand = Common.GetNewCommand(commandText, connection)
                command.Parameters.Add(Common.CreateParameterWithValue("@MachineName", DbDataType.NVarChar, -1, System.Environment.MachineName))
                command.Parameters.Add(Common.CreateParameterWithValue("@Name0", DbDataType.NVarChar, -1, System.Environment.MachineName))

                Dim ParameterList As New List(Of String)
                ParameterList.Add("@Name0")

                Try
                    Dim myHost As System.Net.IPHostEntry = System.Net.Dns.GetHostEntry(System.Environment.MachineName)
                    Dim ipData = (From x In myHost.AddressList
                                 Where x.AddressFamily = Net.Sockets.AddressFamily.InterNetwork
                                 Select address = x.ToString()).ToList()

                    ' Each name comes from the list count before the add, so with one IPv4 address
                    ' the list becomes @Name0,@Name1. If name resolution fails, the catch leaves
                    ' only @Name0 and the query still runs.
                    For Each ip As System.Net.IPAddress In (From x In System.Net.Dns.GetHostEntry(System.Environment.MachineName).AddressList Where x.AddressFamily = Net.Sockets.AddressFamily.InterNetwork)
                        Dim name As String = String.Format("@Name{0}", ParameterList.Count)
                        ParameterList.Add(name)
                        command.Parameters.Add(Common.CreateParameterWithValue(name, DbDataType.NVarChar, -1, ip.ToString))
                    Next
                Catch ex As Exception
                    Console.WriteLine(ex.ToString)
                End Try
                ' Replaces {0} with the parameter names, for example giving WHERE Name IN
                ' (@Name0,@Name1).
                command.CommandText = String.Format(commandText, String.Join(",", ParameterList))
                connection.Open()
                Using reader = command.ExecuteReader()
                    If reader.HasRows Then
                        reader.Read()
                        If Not IsDBNull(reader("ID")) Then
                            Return CType(reader("ID"), Guid)
                        End If
                    End If
                End Using
                connection.Close()
            End Using
        End Using

        Return Guid.Empty
    End Function

    ''' <summary>
    ''' Serial panel loop: each pass calls ProcessPackage, updates the inactive check flag, and then
    ''' loads the ACU list and fetches transactions for every non-deleted, unsuspended site that has
    ''' serial panels on this server. It sleeps half the wait between sites, or once when there are
    ''' no sites.
    ''' </summary>
    Private Sub Serial()
        adapter = Common.GetNewDataAdapter()
        valvivioSerialPort = New Comm64.Comm()
        TryInactivePanelsCOM = DateTime.UtcNow
        While Not exitloop
            Dim siteID As Guid = New Guid
            ProcessPackage(Nothing, siteID)
            ' The deadline starts at the thread's start time, so the first pass checks inactive
            ' panels. After that the deadline moves four minutes ahead, and the passes in between
            ' leave the flag False.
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
                    System.Threading.Thread.Sleep(SendRecWaitTimer / 2)
                Next
                If data.Rows.Count = 0 Then
                    System.Threading.Thread.Sleep(SendRecWaitTimer / 2)
                End If
            Catch ex As Exception
                EventLog1.WriteEntry("Cannot connect to database " & Now, EventLogEntryType.Error)
                Threading.Thread.Sleep(60000)
            End Try
        End While
        ' Cleared after the loop ends so that MainThread's check can start a new serial thread.
        ' The port is then closed.
        AlreadyDoingSerial = False
        valvivioSerialPort.PortOpen = False
    End Sub

End Class
