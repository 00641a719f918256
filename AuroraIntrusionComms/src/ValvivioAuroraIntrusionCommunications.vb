Imports Chilkat
Imports System.ComponentModel
Imports AuroraIntrusionComms.DAL
Imports System.Threading
Imports System.Timers
Imports System.Net.Sockets
Imports System.Net
Imports System.Data.SqlClient
Imports System.Data.Common
Imports System.Runtime.InteropServices

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class ValvivioAuroraIntrusionCommunications
    Inherits System.ServiceProcess.ServiceBase

#Region "Declarations - Variables"
    Private kUnlock As String = "YOUR_CHILKAT_UNLOCK_CODE"

    <ThreadStatic()> '<-- gives each thread a different copy of the variable
    Private Shared command As DbCommand
    ''' <summary>
    ''' Each worker keeps its own last DSC response.
    ''' </summary>
    <ThreadStatic()>
    Private Shared DSCResponse As String

    Private SendRecWaitTimer As Integer
    Private LongSleep As Integer

    Public DatabaseFull As Boolean = False

    Public ConnectionStatusTimer As System.Timers.Timer
    Public CommsID As Guid = Guid.Empty

    Private maintimer As System.Timers.Timer
    Public valviviotzi() As VALVIVIO_TIME_ZONE_INFORMATION
    Public complexpw As Boolean
#End Region

#Region "Constants"

    'Poll Requests
    'Request Writes
    Public Const DSCPoll000 As String = "000" 'Ack
    Public Const DSCPoll001 As String = "001" 'Send Keypress
    Public Const DSCPoll002 As String = "002" 'Poll Response (Last command sent with an 820-823 response) - Ack if not intersting
    Public Const DSCPoll010 As String = "010" 'Baud Change
    Public Const DSCPoll020 As String = "020" 'Prgm Data Request
    Public Const DSCPoll030 As String = "030" 'Send Temp Chg Cmd
    Public Const DSCPoll031 As String = "031" 'Temp Program Data Request
    Public Const DSCPoll032 As String = "032" 'Temp Program Data Req
    Public Const DSCPoll033 As String = "033" 'Temp Program Data Load
    Public Const DSCPoll040 As String = "040" 'Save Prgm Data
    Public Const DSCPoll055 As String = "055" 'Request User PIN
    Public Const DSCPoll056 As String = "056" 'Change Programming
    Public Const DSCPoll057 As String = "057" 'Zone Bypass Toggle
    Public Const DSCPoll058 As String = "058" 'User PIN Set - Ack in according of validity of command
    Public Const DSCPoll060 As String = "060" 'Key Strokes - Ack if not intedresting
    Public Const DSCPoll070 As String = "070" 'Partition Arm
    Public Const DSCPoll080 As String = "080" 'Auto Test Only - Unk Doco
    Public Const DSCPoll095 As String = "095" 'Set Date and Time to Viking - Ack back if time value valid
    Public Const DSCPoll096 As String = "096" 'Auto Time Broadcast On - Attempts to update time every hour - Ack
    Public Const DSCPoll097 As String = "097" 'Set Temperature Broadcast - Ack only
    Public Const DSCPoll100 As String = "100" 'Output Control Request - Ack only
    Public Const DSCPoll101 As String = "101" 'Trigger Panic
    ' Keypad request
    Public Const DSCPoll200 As String = "200" 'Key Inquiry / Heartbeat

#Region "Respond Constants"

    'Write

    Public Const DSCRespond500 As String = "500" 'Acknowledge Alarm Command Received
    Public Const DSCRespond501 As String = "501" 'Keys Pressed Acknowledge
    Public Const DSCRespond502 As String = "502" 'Last Command Output Reponse XXX (Invalid Command)

    Public Const DSCRespond550 As String = "550" 'Dialler Hanging up
    Public Const DSCRespond560 As String = "560" 'Ring Detected
    Public Const DSCRespond561 As String = "561" 'Indicate Output or Buttons (Group 1)
    Public Const DSCRespond562 As String = "562" 'Indicate Output or Buttons (Group 2)
    Public Const DSCRespond563 As String = "563" 'Indicate Output or Buttons (Group 3)
    Public Const DSCRespond570 As String = "570" 'Indicate Zones Bypassed
    Public Const DSCRespond580 As String = "580" 'Baud Change Acknowledge
    'Request Response
    Public Const DSCRespond601 As String = "601" 'Alarm in Zone (1-4)
    Public Const DSCRespond602 As String = "602" 'Alarm in Zone (5-8)
    Public Const DSCRespond603 As String = "603" 'Alarm in Zone (9-12)
    Public Const DSCRespond604 As String = "604" 'Alarm in Zone (13-16)
    Public Const DSCRespond605 As String = "605" 'Alarm in Zone (17-20)
    Public Const DSCRespond606 As String = "606" 'Alarm in Zone (21-24)
    Public Const DSCRespond607 As String = "607" 'Alarm in Zone (25-28)
    Public Const DSCRespond608 As String = "608" 'Alarm in Zone (29-32)
    Public Const DSCRespond609 As String = "609" 'Alarm in Zone (33-36)
    Public Const DSCRespond610 As String = "610" 'Alarm in Zone (37-40)

    Public Const DSCRespond620 As String = "620" 'Zone With Tamper (1-4)
    Public Const DSCRespond621 As String = "621" 'Zone With Tamper (5-8)
    Public Const DSCRespond622 As String = "622" 'Zone With Tamper (9-12)
    Public Const DSCRespond623 As String = "623" 'Zone With Tamper (13-16)
    Public Const DSCRespond624 As String = "624" 'Zone With Tamper (17-20)
    Public Const DSCRespond625 As String = "625" 'Zone With Tamper (21-24)
    Public Const DSCRespond626 As String = "626" 'Zone With Tamper (25-28)

    Public Const DSCRespond631 As String = "631" 'Zone Fault/Zone Alarms
    Public Const DSCRespond632 As String = "632" 'Zone Open/Zone Alarms

    Public Const DSCRespond650 As String = "650" 'Partition Ready
    Public Const DSCRespond651 As String = "651" 'Partition Not Ready
    Public Const DSCRespond652 As String = "652" 'Partition Armed
    Public Const DSCRespond653 As String = "653" 'Partition In Alarm
    Public Const DSCRespond654 As String = "654" 'Partition Disarmed
    Public Const DSCRespond655 As String = "655" 'Partition Entry Delay Active
    Public Const DSCRespond656 As String = "656" 'Partition Exit Delay Active
    Public Const DSCRespond657 As String = "657" 'Partition Arm Button Held Down
    Public Const DSCRespond658 As String = "658" 'Partition In Fire Alarm
    Public Const DSCRespond659 As String = "659" 'Partition Armed: no entry delay
    Public Const DSCRespond660 As String = "660" 'Partition armed: stay

    Public Const DSCRespond670 As String = "670" 'Invalid Access Code
    Public Const DSCRespond671 As String = "671" 'Function Not Available
    Public Const DSCRespond672 As String = "672" 'Failure to Arm
    Public Const DSCRespond673 As String = "673" 'Partition Busy

    Public Const DSCRespond700 As String = "700" 'User Closing
    Public Const DSCRespond701 As String = "701" 'Special Closing
    Public Const DSCRespond702 As String = "702" 'Partial Closing

    Public Const DSCRespond750 As String = "750" 'User Opening
    Public Const DSCRespond751 As String = "751" 'Special Opening

    Public Const DSCRespond800 As String = "800" 'Reply to Request Temp - Response
    Public Const DSCRespond801 As String = "801" 'Accept Change Temp Request - Response
    Public Const DSCRespond802 As String = "802" 'Temp Change Cmd Invalid - Response
    Public Const DSCRespond803 As String = "803" 'Temperature Program Data - Response
    Public Const DSCRespond806 As String = "806" 'Temperature Data

    Public Const DSCRespond807 As String = "807" 'Programming Enabled - Response
    Public Const DSCRespond810 As String = "810" 'Programming Data (HEX Dump of Data) - Response
    Public Const DSCRespond811 As String = "811" 'Programming Data (Alpha Data) - Response
    Public Const DSCRespond812 As String = "812" 'End of Data Programming Data Request - Response
    Public Const DSCRespond813 As String = "813" 'Accept Program Data
    Public Const DSCRespond814 As String = "814" 'Programming Mode Exited
    Public Const DSCRespond816 As String = "816" 'Program Data Invalid

    Public Const DSCRespond821 As String = "821" 'User PIN Reply
    Public Const DSCRespond822 As String = "822" 'User PIN Invalid
    Public Const DSCRespond825 As String = "825" 'Door Chime Enabled/Disabled
    Public Const DSCRespond826 As String = "826" 'Date Time Broadcast
    Public Const DSCRespond827 As String = "827" 'RESERVED
    Public Const DSCRespond828 As String = "828" 'RESERVED
    Public Const DSCRespond829 As String = "829" 'System Tamper
    Public Const DSCRespond830 As String = "830" '0: Outstanding Delete Request
    Public Const DSCRespond831 As String = "831" 'Zone Inhibit
    Public Const DSCRespond832 As String = "832" 'Partition Silenced Zone Alarms

    Public Const DSCRespond840 As String = "840" 'Partition Trouble Status
    Public Const DSCRespond841 As String = "841" 'Partition Trouble Status (Cont.)
    Public Const DSCRespond842 As String = "842" 'Firmware Version
    Public Const DSCRespond843 As String = "843" 'Real Panel Time Clock Reply

    Public Const DSCRespond900 As String = "900" 'Module Supervisory Message
    Public Const DSCRespond901 As String = "901" 'RESERVED
    Public Const DSCRespond902 As String = "902" 'RESERVED
    Public Const DSCRespond903 As String = "903" '0: LCD Cursor Display
    Public Const DSCRespond904 As String = "904" 'LED Status Output Update
    Public Const DSCRespond905 As String = "905" 'Expanded Zone Status
    Public Const DSCRespond906 As String = "906" 'RESERVED
    Public Const DSCRespond907 As String = "907" 'RESERVED
    Public Const DSCRespond908 As String = "908" 'Working Temperature Response

    'Functions

    Public Const DSC_PARTARMAWAY As Integer = &HC8 '200
    Public Const DSC_PARTARMSTAY As Integer = &HC9 '201
    Public Const DSC_PARTARMNOENTRYDELAY As Integer = &HCA '202
    Public Const DSC_PARTARMWITHCODE As Integer = &HCB '203
    Public Const DSC_DISARMPARTITION As Integer = &HCC '204
    Public Const DSC_REQUESTSTATUS As Integer = &HCD     '205
    Public Const DSC_VIRTUALKEYPADON As Integer = &HCE     '206
    Public Const DSC_VIRTUALKEYPADOFF As Integer = &HCF    '207
    Public Const DSC_REQUESTLABELS As Integer = &HD0      '208
    Public Const DSC_SETDATETIME As Integer = &HD1       '209
    Public Const DSC_DATETIMEBROADCASTON As Integer = &HD2  '210
    Public Const DSC_DATETIMEBROADCASTOFF As Integer = &HD3  '211
    Public Const DSC_POLLREQUEST As Integer = &HD4           '212
    Public Const DSC_COMMANDOUTPUTCONTROL As Integer = &HD5 '213
    Public Const DSC_TEMPBROADCASTON As Integer = &HD6     '214
    Public Const DSC_TEMPBROADCASTOFF As Integer = &HD7     '215
    Public Const DSC_TRIGGERPANICFIRE As Integer = &HD8   '216
    Public Const DSC_TRIGGERPANICAMBULANCE As Integer = &HD9  '217
    Public Const DSC_TRIGGERPANICPANIC As Integer = &HDA     '218
    Public Const DSC_KEYPRESS As Integer = &HDB             '219
    Public Const DSC_BAUDRATECHANGE As Integer = &HDC       '220
    Public Const DSC_GETTEMPSETPOINT As Integer = &HDD       '221
    Public Const DSC_TEMPCHANGE As Integer = &HDE           '222
    Public Const DSC_SAVETEMPSETTING As Integer = &HDF       '223
    Public Const DSC_SENDCODE As Integer = &HE0             '224
    Public Const DSC_USERCODECHANGE As Integer = &HE1       '225
    Public Const DSC_USERCODEDELETE As Integer = &HE2       '226
    Public Const DSC_USERCODEALLUPDATE As Integer = &HE3   '227
    Public Const DSC_BYPASSZONECONTROL As Integer = &HE4    '228
    Public Const DSC_UNBYPASSZONECONTROL As Integer = &HE5  '229

#Region "DMP Constants"

    Public Const DMPRespondZX1 As String = "ZX1"
    Public Const DMPRespondZY1 As String = "ZY1"

    'Parameter Needed 1 xxx (area no) - Zero based byte, CHR(00) = Area 1, CHR(01) = Area 2
    Public Const DMPRespondArmSystem As String = "*C"
    Public Const DMPRespondDisarmSystem As String = "*O"
    Public Const DMPRespondBypassZone As String = "X"
    Public Const DMPRespondResetBypassZone As String = "Y"

    'Parameter Needed (areas) 3 bytes - one byte for each bank (1,1,1) (1-3,4-6,7-9)
    Public Const DMPRespondOutputs_On_Off As String = "Q"

    ' Output / Zone / Area / System Status Outputs
    Public Const DMPRespondOutputStatus As String = "*WQ"
    Public Const DMPRespondZoneStatus As String = "*WB"
    Public Const DMPRespondAreaStatus As String = "*WA"
    Public Const DMPRespondSystemStatus As String = "*WS"


    ' Request logged off events for area
    Public Const DMPRespondRequestEvents As String = "%P"

    Public Const DMP_Arm_System As Integer = 401 'AREA
    Public Const DMP_Disarm_System As Integer = 402 'AREA
    Public Const DMP_Time_of_Day As Integer = 403
    Public Const DMP_Bypass_Zone As Integer = 404 'ZONE
    Public Const DMP_Reset_Bypass_Zone As Integer = 405 'ZONE
    Public Const DMP_Outputs_On_Off As Integer = 406
    Public Const DMP_Output_Status As Integer = 407
    Public Const DMP_Zone_Status As Integer = 408
    Public Const DMP_Area_Status As Integer = 409
    Public Const DMP_System_Status As Integer = 411
    Public Const DMP_Sensor_Reset As Integer = 412
    Public Const DMP_Event_Request As Integer = 414

#End Region

#End Region
#End Region
    Private exitloop As Boolean = False
    ''' <summary>
    ''' IPConnected is shared by all threads. MainThread adds to it and each worker removes its own
    ''' IP when it exits.
    ''' </summary>
    Private IPConnected As New List(Of String)

    ''' <summary>
    ''' Each worker thread holds its own panel list, DMP transaction number and inactive-check flag.
    ''' </summary>
    <ThreadStatic()>
    Private Shared ICUL() As ICUListType
    <ThreadStatic()>
    Private Shared DMPNextTransNumber As Integer
    <ThreadStatic()>
    Private Shared NICCheckInactive As Boolean

    'Required by the Component Designer
    Private components As System.ComponentModel.IContainer

    Friend WithEvents EventLog1 As System.Diagnostics.EventLog

    <ThreadStatic()>
    Private Shared Socket As Chilkat.Socket = New Chilkat.Socket()
    <ThreadStatic()>
    Private Shared adapter As DbDataAdapter = DAL.Common.GetNewDataAdapter()
    <ThreadStatic()>
    Private Shared TryInactivePanelsCOM As Date = Date.UtcNow
    <ThreadStatic()>
    Private Shared Heartbeat As Date = Date.UtcNow

    Protected Overrides Sub OnStart(ByVal args() As String)
        ' If the first start argument is numeric, it replaces the default of 400. CInt rounds
        ' fractions, and a value beyond Integer range throws, which makes OnStart fail.
        If args.Length > 0 AndAlso IsNumeric(args(0)) Then
            SendRecWaitTimer = CInt(args(0))
        Else
            SendRecWaitTimer = 400
        End If
        EventLog1.WriteEntry("Valvivio Aurora Intrusion Communications Started")
        ' The work runs on its own thread so that OnStart returns to the service controller at
        ' once.
        Dim workerThread As New Thread(Sub() MainThread())
        workerThread.Start()
    End Sub

    Protected Overrides Sub OnStop()
        Try
            EventLog1.WriteEntry("Valvivio Aurora Intrusion Communications Stopped")
            ' ConnectionStatusTimer is Nothing if a stop arrives before MainThread has created it.
            ' The empty Catch makes sure exitloop is still set in that case.
            WriteSystemLog(Nothing, Valvivio.Enums.SystemTransactionType.Stopped, Nothing)
            ConnectionStatusTimer.Stop()
            UpdateConnectionStatus(False, False)
        Catch ex As Exception
        End Try
        ' The main and worker loops only see this flag between passes, so each thread can take up
        ' to its current sleep, as long as 60 s, to exit.
        exitloop = True
    End Sub

    Public Sub New()
        InitializeComponent()
        ' The source and log share one name, and creating a source requires administrator rights.
        If Not System.Diagnostics.EventLog.SourceExists("IntrusionCommunications") Then
            System.Diagnostics.EventLog.CreateEventSource("IntrusionCommunications", "IntrusionCommunications")
        End If
        EventLog1.Source = "IntrusionCommunications"
        EventLog1.Log = "IntrusionCommunications"
    End Sub

#Region "The Process And Routines That Deal with the CMFP Protocol"

    ''' <summary>
    ''' Once a day this marks the database full on SQL Server Express, and queues a date/time
    ''' package for each active type 6 to 9 panel on this server. It then deletes package history
    ''' older than 24 hours. Type 11 panels are not selected here, and unlike the worker scan, sites
    ''' with polling suspended are included.
    ''' </summary>
    Private Sub MidNightSync()
        If IsSQLServerExpress() Then
            ' The same 9.5 check appears in MainThread. DatabaseFull is only ever set to True in
            ' this class and never back to False.
            If DatabaseSize() >= 9.5 Then
                DatabaseFull = True
            End If
        End If

        Dim command As DbCommand = DAL.Common.GetNewCommand("SELECT Panel.ID, Panel.Site_ID " &
                                            "FROM Panel " &
                                            "INNER JOIN DeviceStatus ON DeviceStatus.Device_ID = Panel.ID " &
                                            "INNER JOIN Site ON Site.ID = Panel.Site_ID " &
                                            "WHERE Panel.Deleted = 0 " &
                                            "AND DeviceStatus.Status = 0 " &
                                            "AND Panel.CommsType = 1 " &
                                            "AND Panel.Type BETWEEN 6 AND 9 " &
                                            "AND Panel.CommsLocation = @ID ", DAL.Common.GetNewConnection)

        command.Parameters.Add(DAL.Common.CreateParameterWithValue("@ID", DbDataType.UniqueIdentifier, 16, CommsID))

        Dim NewAdapter As DbDataAdapter = DAL.Common.GetNewDataAdapter
        NewAdapter.SelectCommand = command

        Dim NewDataTable As New DataTable()
        NewAdapter.Fill(NewDataTable)

        For Each row As DataRow In NewDataTable.Rows
            If Not IsDBNull(row("ID")) Then
                If Not IsDBNull(row("Site_ID")) Then
                    Dim MasterPIN As String = Nothing
                    Using newconnection As DbConnection = DAL.Common.GetNewConnection
                        ' Only the first row for user number 40 is read. A panel with no such
                        ' user, or with an empty PIN, gets no date/time package.
                        Using newcommand As DbCommand = DAL.Common.GetNewCommand("SELECT PIN FROM IntrusionUser WHERE Panel_ID = @Panel_ID AND Number = 40 ", newconnection)
                            newcommand.Parameters.Add(DAL.Common.CreateParameterWithValue("@Panel_ID", DbDataType.UniqueIdentifier, 16, row("ID")))
                            newconnection.Open()
                            Using newreader As DbDataReader = newcommand.ExecuteReader
                                If newreader.HasRows Then
                                    newreader.Read()
                                    MasterPIN = newreader("PIN").ToString()
                                End If
                            End Using
                            newconnection.Close()
                        End Using
                    End Using

                    If Not String.IsNullOrEmpty(MasterPIN) Then
                        Using newcommand As DbCommand = DAL.Common.GetNewCommand("[InsertServerPackage]", DAL.Common.GetNewConnection)

                            newcommand.CommandType = CommandType.StoredProcedure

                            newcommand.Parameters.Add(DAL.Common.CreateParameterWithValue("@ID", DbDataType.UniqueIdentifier, 16, Guid.NewGuid))
                            newcommand.Parameters.Add(DAL.Common.CreateParameterWithValue("@Panel_ID", DbDataType.UniqueIdentifier, 16, row("ID")))
                            newcommand.Parameters.Add(DAL.Common.CreateParameterWithValue("@Site_ID", DbDataType.UniqueIdentifier, 16, row("Site_ID")))
                            newcommand.Parameters.Add(DAL.Common.CreateParameterWithValue("@RequestedAction", DbDataType.Int, 4, DSC_SETDATETIME))
                            ' The set-time package carries the user 40 PIN in @MemoryAmount.
                            newcommand.Parameters.Add(DAL.Common.CreateParameterWithValue("@MemoryAmount", DbDataType.Int, 4, MasterPIN))

                            newcommand.Connection.Open()
                            newcommand.ExecuteNonQuery()
                            newcommand.Connection.Close()

                        End Using
                    End If

                End If
            End If


        Next

        Using newconnection As DbConnection = DAL.Common.GetNewConnection
            ' The cutoff is computed on the database server in UTC, so the local clock of this
            ' machine does not affect which rows are deleted.
            Using newcommand As DbCommand = DAL.Common.GetNewCommand("DELETE FROM ServerPackageHistory WHERE DateCreated < DATEADD(Hour, -24, GETUTCDATE());", newconnection)
                newconnection.Open()
                newcommand.ExecuteNonQuery()
                newconnection.Close()
            End Using
        End Using


    End Sub

    ''' <summary>
    ''' This thread keeps retrying every 60 s until settings load and a CommunicationServers ID is
    ''' found or created, or the service is stopped. After that it rescans panels every 5 s and starts one Process thread per
    ''' new IP.
    ''' </summary>
    Private Sub MainThread()
        Dim success = False
        While success = False AndAlso exitloop = False
            Try
                Using newconnection As DbConnection = DAL.Common.GetNewConnection
                    Using newcommand As DbCommand = DAL.Common.GetNewCommand("SELECT DSCDelay FROM ApplicationSettings", newconnection)
                        newconnection.Open()
                        Using newreader As DbDataReader = newcommand.ExecuteReader
                            If newreader.HasRows Then
                                newreader.Read()
                                LongSleep = CInt(newreader("DSCDelay"))
                            Else
                                ' When ApplicationSettings has no rows, LongSleep falls back to
                                ' 600. A null DSCDelay makes CInt throw and sends startup back
                                ' through the 60 s retry.
                                LongSleep = 600
                            End If
                        End Using
                        newconnection.Close()
                    End Using
                End Using

                UpdateConnectionStatus(True, True)

                If IsSQLServerExpress() Then
                    If DatabaseSize() >= 9.5 Then
                        DatabaseFull = True
                    End If
                End If

                ConnectionStatusTimer = New System.Timers.Timer(10000)
                AddHandler ConnectionStatusTimer.Elapsed, AddressOf updateLastSeen
                ConnectionStatusTimer.Start()
                CommsID = CheckIfCommsExists()
                ' If no row matches this machine's name or IPv4 addresses, the server registers
                ' itself under the machine name with ListenPort 3001.
                If CommsID = Guid.Empty Then

                    Using newconnection As DbConnection = DAL.Common.GetNewConnection()
                        Using newcommand As DbCommand = DAL.Common.GetNewCommand("INSERT INTO CommunicationServers (ID, Name, ListenPort) VALUES (@ID, @Name, @Port)", newconnection)
                            Dim newguid As Guid = Guid.NewGuid()
                            newcommand.Parameters.Add(DAL.Common.CreateParameterWithValue("@ID", DbDataType.UniqueIdentifier, 16, newguid))
                            newcommand.Parameters.Add(DAL.Common.CreateParameterWithValue("@Name", DbDataType.NVarChar, 50, System.Environment.MachineName))
                            newcommand.Parameters.Add(DAL.Common.CreateParameterWithValue("@Port", DbDataType.Int, 4, 3001))

                            newconnection.Open()
                            newcommand.ExecuteNonQuery()

                            CommsID = newguid
                        End Using
                    End Using
                End If

                If Not CommsID = Guid.Empty Then
                    success = True
                End If

            Catch ex As Exception

                EventLog1.WriteEntry("Cannot connect to database " & Now, EventLogEntryType.Error)
                Thread.Sleep(60000)

            End Try


        End While

        If exitloop Then Exit Sub
        ' The main thread needs its own adapter, because the field initializer may have run on
        ' another thread.
        adapter = DAL.Common.GetNewDataAdapter()
        Dim lastdaycheck As Date = Date.Today
        While exitloop = False
            Try
                'need to see if the day has changed so we can roll the db log over to a new day
                If lastdaycheck < Date.Today And Date.Now.Hour = 4 Then
                    MidNightSync()
                    lastdaycheck = Date.Today
                End If
                'now we want to get the list of all the ip's we need to connect to it needs to b unique only
                command = DAL.Common.GetNewCommand("SELECT DISTINCT(Panel.CommsIPAddress), Panel.Site_ID " &
                                                "FROM Panel WITH (NOLOCK) " &
                                                "INNER JOIN DeviceStatus WITH (NOLOCK) ON DeviceStatus.Device_ID = Panel.ID " &
                                                "INNER JOIN Site WITH (NOLOCK) ON Site.ID = Panel.Site_ID " &
                                                "WHERE Panel.Deleted = 0 " &
                                                "AND DeviceStatus.Status = 0 " &
                                                "AND Panel.CommsType = 1 " &
                                                "AND (Panel.Type BETWEEN 6 AND 9 OR Panel.Type = 11) " &
                                                "AND Panel.CommsLocation = @ID " &
                                                "AND Site.PollingSuspended = 0", DAL.Common.GetNewConnection)

                command.Parameters.Add(DAL.Common.CreateParameterWithValue("@ID", DbDataType.UniqueIdentifier, 16, CommsID))

                adapter.SelectCommand = command

                Dim newtable As New DataTable()
                adapter.Fill(newtable)

                'spiw the look out and start a servicing thread if there is no thread servicing that panel
                For Each row As DataRow In newtable.Rows
                    ' A row with a null CommsIPAddress makes CStr throw. The Catch below then logs
                    ' a database error and waits 60 s before the whole scan is repeated.
                    Dim newip As String = CStr(row("CommsIPAddress"))
                    Dim newsiteid As Guid = CType(row("Site_ID"), Guid)
                    ' IPConnected makes sure there is only one worker per IP. An IP stays listed
                    ' until its worker ends, and workers only end once OnStop sets exitloop. A
                    ' panel that later drops out of this query keeps its worker until the service
                    ' stops.
                    SyncLock IPConnected
                    If Not IPConnected.Contains(newip) Then
                        IPConnected.Add(newip)
                        ' newip and newsiteid are declared inside the loop body, so each lambda
                        ' captures that iteration's values rather than the last row's.
                        Dim t2 As New Thread(Sub() Process(newip, newsiteid))
                        t2.Start()
                    End If
                    End SyncLock
                Next

                ' New panels are picked up within about 5 s of being assigned.
                Thread.Sleep(5000)

            Catch ex As Exception
                EventLog1.WriteEntry("Cannot connect to database " & Now, EventLogEntryType.Error)
                Thread.Sleep(60000)
            End Try

        End While

    End Sub

    ''' <summary>
    ''' This returns the ID of a CommunicationServers row whose Name is the machine name or one of
    ''' its IPv4 addresses, or Guid.Empty when none matches. TOP 1 has no ORDER BY, so any matching
    ''' row may be returned.
    ''' </summary>
    Private Function CheckIfCommsExists() As Guid

        ' Base SQL command
        Dim baseQuery As String =
            "DECLARE @ID uniqueidentifier; " &
            "SET @ID = (SELECT TOP 1 ID FROM CommunicationServers WHERE Name IN ({0})); " &
            "SELECT @ID AS ID "

        ' List of parameter names for formatting {0} in the base.Query
        Dim list As List(Of String) = New List(Of String)

        Using newconnection As DbConnection = DAL.Common.GetNewConnection
            Using newcommand As DbCommand = DAL.Common.GetNewCommand(baseQuery, newconnection)

                newcommand.Parameters.Add(DAL.Common.CreateParameterWithValue("@MachineName", DbDataType.NVarChar, -1, System.Environment.MachineName))

                newcommand.Parameters.Add(DAL.Common.CreateParameterWithValue("@Name0", DbDataType.NVarChar, -1, System.Environment.MachineName))
                list.Add("@Name0")

                Try
                    Dim ipAddressList As List(Of String) = System.Net.Dns.GetHostEntry(System.Environment.MachineName).AddressList.Where(Function(x) x.AddressFamily = AddressFamily.InterNetwork).Select(Function(x) x.ToString()).ToList()
                    For Each ip As IPAddress In System.Net.Dns.GetHostEntry(System.Environment.MachineName).AddressList.Where(Function(x) x.AddressFamily = AddressFamily.InterNetwork)
                        Dim paramName As String = $"@Name{list.Count}"
                        list.Add(paramName)
                        newcommand.Parameters.Add(DAL.Common.CreateParameterWithValue(paramName, DbDataType.NVarChar, -1, ip.ToString()))
                    Next
                Catch ex As Exception
                    Console.WriteLine(ex.ToString())
                End Try

                ' CommandText is rebuilt here, after every name parameter has been added.
                newcommand.CommandText = String.Format(baseQuery, String.Join(",", list))

                newconnection.Open()
                Using Newreader As DbDataReader = newcommand.ExecuteReader
                    If Newreader.HasRows Then
                        Newreader.Read()
                        ' When nothing matches, the declared @ID stays NULL, so the row comes back
                        ' as DBNull and Guid.Empty is returned.
                        If Not IsDBNull(Newreader("ID")) Then
                            Return CType(Newreader("ID"), Guid)
                        End If
                    End If
                End Using

                newconnection.Close()

            End Using
        End Using

        Return Guid.Empty

    End Function


    ''' <summary>
    ''' This is the worker for one panel IP. Every 750 ms it reloads the panel list for the site,
    ''' checks link health, handles alarms and then sends queued packages with the DSC or DMP
    ''' routine. Any exception pauses the worker for 60 s, and it then resumes.
    ''' </summary>
    Private Sub Process(IP As String, Site_ID As Guid)

        ' These thread-static fields hold the defaults of a new thread, so each worker sets its
        ' own starting values here.
        DMPNextTransNumber = -1
        Socket = New Chilkat.Socket()

        TryInactivePanelsCOM = Date.UtcNow()

        adapter = DAL.Common.GetNewDataAdapter()

        Heartbeat = Date.UtcNow()
        While exitloop = False

            Try

                ' NICCheckInactive is True on at most one pass in four minutes per worker. On the
                ' first pass TryInactivePanelsCOM equals the start time, so it is not in the
                ' future and the flag is True at once. The next True comes about four minutes
                ' later.
                If TryInactivePanelsCOM > Date.UtcNow() Then
                    NICCheckInactive = False
                Else
                    TryInactivePanelsCOM = Date.UtcNow.AddMinutes(4)
                    NICCheckInactive = True
                End If

                LoadICUList(Site_ID, ICUL, IP)

                ' A type 9 panel whose Heartbeat is more than 5 minutes old gets a heartbeat
                ' request queued. Any panel whose Heartbeat is more than 10 minutes old has its
                ' socket closed, so a silent link is dropped after the request has had about 5
                ' minutes to be answered.
                If Heartbeat < Date.UtcNow.AddMinutes(-5) AndAlso ICUL(0).Type = 9 AndAlso Socket.IsConnected Then
                    CreatePackageToGetHeartBeatForMaxsys(ICUL(0).ID, ICUL(0).Site_ID)
                End If

                If Heartbeat < Date.UtcNow.AddMinutes(-10) AndAlso Socket.IsConnected Then
                    Socket.Close(5000)
                End If

                ProcessAlarmTransactions()
                ' ICUL(0) alone decides the protocol for everything behind this IP. The worker
                ' query admits types 6 to 9, which take the DSC path, and type 11, which takes the
                ' DMP path.
                If ICUL(0).Type < 10 Then
                    ProcessPackageDSC()
                Else
                    ProcessPackageDMP()
                End If

                Thread.Sleep(750)

            Catch ex As Exception
                ' Every exception, including ones not raised by the database, is logged with this
                ' text.
                EventLog1.WriteEntry("Cannot connect to database " & Now, EventLogEntryType.Error)
                Thread.Sleep(60000)
            End Try
        End While

        Socket.Close(5000)
        Socket = Nothing
        Try
            ' Every entry for this IP is removed, so the main loop can start a fresh worker for
            ' it. If the removal throws, the worker waits a random delay of roughly 500 to 601 ms
            ' and tries once more.
            SyncLock IPConnected
            IPConnected.RemoveAll(Function(o As String)
                                      Return o = IP
                                  End Function)
            End SyncLock
        Catch ex As Exception
            Thread.Sleep(CInt(Rnd() * 101 + 500))
            SyncLock IPConnected
            IPConnected.RemoveAll(Function(o As String) o = IP)
            End SyncLock
        End Try

    End Sub

#End Region

End Class
