' Runs the polling service. StartComms retries creating the shared Comms object every 60 s until
' it succeeds or a stop is requested, then loops every 5 s, querying the database for the distinct
' IP addresses of panels due for network polling. Each IP not yet in CommsObj.ConnectedIPs is
' recorded there and handed to its own Process thread, which repeatedly loads that IP's panels
' through LoadACUList and handles packages and transactions site by site. When StopLooping becomes
' true, Process threads close Socket and remove their IP from ConnectedIPs, a list that
' ConnectedIPsLock guards between the main loop and the threads.
Imports System.Data
Imports System.Data.Common
Imports System.Data.SqlClient
Imports System.Math
Imports System.Threading
Imports System.Threading.Thread
Imports JallaTra.DAL
Imports JallaTra.DAL.Common
Imports JallaTra.Enums
Imports JallaTra.ErrorManagement
Imports JallaTra.SharedValues
Public Class MainLoop
    ''' <summary>
    ''' Shared by StartComms and every Process thread; stays Nothing until construction succeeds.
    ''' </summary>
    Private Shared CommsObj As Comms = Nothing
    ''' <summary>
    ''' Set once the Serial thread has been started, so later passes of the main loop never start a
    ''' second one.
    ''' </summary>
    Private Shared AlreadyDoingSerial As Boolean = False
    ''' <summary>
    ''' Lets StopComms end StartComms even while CommsObj is still Nothing and StopLooping therefore
    ''' cannot be set.
    ''' </summary>
    Private Shared StopRequested As Boolean = False
    Private Shared ReadOnly ConnectedIPsLock As New Object

    Public Shared Sub StopComms()
        Try
            LogInfo("Valvivio Aurora Virtual Elevator Communications Stopped")
            Commands.WriteSystemLog(Nothing, SystemTransactionType.Stopped, Nothing)
            SoftwareConnections.UpdateConnectionStatus(False, False)
            CommsObj.StopTimers()
        Catch : End Try

        ' Kept in its own Try so that a failure in the logging, status or timer calls above cannot
        ' stop the flags from being set; while CommsObj is still Nothing, StopRequested alone ends
        ' the creation loop.
        Try
            StopRequested = True
            CommsObj.StopLooping = True
        Catch ex As Exception
        End Try
    End Sub

    Public Shared Sub StartComms(ByVal SendRecWaitTimer As Integer)
        ' SharedValues.SendRecWaitTimer becomes 175 whatever the argument; Process sleeps half of
        ' it after each pass.
        SharedValues.SendRecWaitTimer = 175
        LogInfo("Valvivio Aurora Virtual Elevator Communications Started")

        ' Retries until the Comms object is built, which needs the database; each failure waits a
        ' full minute before the next attempt.
        Do Until Not CommsObj Is Nothing OrElse StopRequested 'Waits until DB connection is created before proceeding
            Try
                CommsObj = New Comms(CommsType.VirtualElevator)
            Catch ex As Exception
                If SharedValues.Debug = True Then LogError(String.Format("{1}{0}{2}{0}", Environment.NewLine, ex.ToString, ex.StackTrace))
                CommsObj = Nothing
                If TypeOf ex Is SqlException Then
                    LogError("Cannot connect to database")
                End If
                Thread.Sleep(60000)
            End Try
        Loop


        If CommsObj Is Nothing Then Return
        ' A stop requested while construction was in progress keeps the polling loop from
        ' starting.
        If StopRequested Then CommsObj.StopLooping = True

        ' The IP query is rebuilt on every pass, so changes to the integration flags take effect
        ' on the next pass.
        Do Until CommsObj.StopLooping
            Try
                ' Get the COM Panels
                ' Get the NIC Panels
                ' Create the Threads for each IP Adddress
                Dim sql As String = String.Empty
                Select Case CommsObj.Type
                    Case CommsType.VirtualElevator
                        ' With both or neither integration flag set, types 13 and 14 are both
                        ' included; a single flag narrows the query to type 13 or type 14.
                        Dim PanelTypeCheck As String = "(Panel.Type = 13 OR Panel.Type = 14)"
                        If SharedValues.isKONEIntegration AndAlso SharedValues.isTKEIntegration Then
                            PanelTypeCheck = "(Panel.Type = 13 OR Panel.Type = 14)"
                        ElseIf SharedValues.isKONEIntegration Then
                            PanelTypeCheck = "Panel.Type = 13"
                        ElseIf SharedValues.isTKEIntegration Then
                            PanelTypeCheck = "Panel.Type = 14"
                        End If

                        ' Only network panels (CommsType 1) at this location whose device status
                        ' is not 1 and whose site has polling not suspended.
                        sql = String.Format("SELECT DISTINCT(Panel.CommsIPAddress) FROM Panel WITH (NOLOCK) " &
                                            "INNER JOIN DeviceStatus WITH (NOLOCK) ON DeviceStatus.Device_ID = Panel.ID " &
                                            "INNER JOIN Site WITH (NOLOCK) ON Site.ID = Panel.Site_ID " &
                                            "WHERE Panel.Deleted = 0 AND DeviceStatus.Status <> 1 AND Panel.CommsType = 1 AND {0} AND Panel.CommsLocation = @ID " &
                                            "AND Site.PollingSuspended = 0 ", PanelTypeCheck) ' Not Serial Ports
                    Case CommsType.Reverse

                    Case Else  ' All Normal K32 & K8 Boards
                        ' Counts serial (CommsType 0) panels for this location; a count above zero
                        ' starts the Serial thread, and only the first time.
                        If Not AlreadyDoingSerial Then
                            Dim innerSQL As String = "SELECT Count(*) AS HowMany " &
                                                    "FROM Panel WITH (NOLOCK) " & _
                                                    "INNER JOIN DeviceStatus WITH (NOLOCK) ON  DeviceStatus.Device_ID = Panel.ID " &
                                                    "INNER JOIN Site WITH (NOLOCK) ON Site.ID = Panel.Site_ID " &
                                                    "WHERE Panel.Deleted = 0 AND Panel.CommsType = 0 " &
                                                    "AND (Panel.Type BETWEEN 0 AND 5 OR Panel.Type = 10 OR Panel.Type = 12) " &
                                                    "AND DeviceStatus.Status <> 1 AND Panel.CommsLocation = @ID " &
                                                    "AND Site.PollingSuspended = 0 "
                            Using conn As DbConnection = GetNewConnection()
                                Using comm As DbCommand = GetNewCommand(innerSQL, conn)
                                    comm.Parameters.Add(CreateParameterWithValue("@ID", DbDataType.UniqueIdentifier, 16, CommsObj.ID))
                                    conn.Open()
                                    Using reader As DbDataReader = comm.ExecuteReader
                                        If reader.HasRows Then
                                            reader.Read()
                                            If reader("HowMany") > 0 Then
                                                Dim newThread As New Thread(AddressOf Serial)
                                                newThread.Start()
                                                AlreadyDoingSerial = True
                                            End If
                                        End If
                                    End Using
                                End Using
                            End Using
                        End If

                        ' Not Serial Ports
                        sql = "SELECT DISTINCT(Panel.CommsIPAddress) " &
                            "FROM Panel WITH (NOLOCK) " & _
                            "INNER JOIN DeviceStatus WITH (NOLOCK) ON DeviceStatus.Device_ID = Panel.ID " &
                            "INNER JOIN Site WITH (NOLOCK) ON Site.ID = Panel.Site_ID " &
                            "WHERE Panel.Deleted = 0 AND DeviceStatus.Status <> 1 AND Panel.CommsType = 1 " &
                            "AND (Panel.Type BETWEEN 0 AND 5 OR Panel.Type = 10 OR Panel.Type = 12) AND Site.PollingSuspended = 0 " &
                            "AND Panel.CommsLocation = @ID "
                End Select

                ' Runs the IP query chosen above, with this Comms object's ID as @ID.
                Using connection As DbConnection = GetNewConnection()
                    Using cmd As DbCommand = GetNewCommand(sql, connection)
                        cmd.Parameters.Add(CreateParameterWithValue("@ID", DbDataType.UniqueIdentifier, 16, CommsObj.ID))
                        connection.Open()
                        Using reader As DbDataReader = cmd.ExecuteReader
                            If reader.HasRows Then
                                While reader.Read
                                    Dim IP As String = reader("CommsIPAddress")
                                    ' The scan and the add happen under the lock, so a Process
                                    ' thread removing its IP at the same moment cannot change the
                                    ' list mid-scan.
                                    SyncLock ConnectedIPsLock
                                    ' An IP already in the list has its thread running; that
                                    ' thread removes the IP on exit, so a later pass can start a
                                    ' new thread for it.
                                    If CommsObj.ConnectedIPs.FirstOrDefault(Function(x) x.IP = IP) Is Nothing Then
                                        Dim tmp As New IPInfo()
                                        tmp.IP = IP
                                        CommsObj.ConnectedIPs.Add(tmp)
                                        Dim newThread As New Thread(Sub() Process(IP))
                                        newThread.Start()
                                    End If
                                    End SyncLock
                                End While
                            End If
                        End Using
                        connection.Close()
                    End Using
                End Using

                ' At this point we have a list of the IP's that we want to connect to 
                ' The threads should be removing themselves when disconnected from comms

                Comms.DeleteFailedServerPackages()

                ' Five-second pause between discovery passes; the catch below waits 60 s instead
                ' after any error.
                Sleep(5000)
            Catch ex As Exception
                If SharedValues.Debug = True Then LogError(String.Format("{1}{0}{2}{0}", Environment.NewLine, ex.ToString, ex.StackTrace))
                If TypeOf ex Is SqlException Then
                    LogError("Cannot connect to database")
                End If
                Thread.Sleep(60000)
            End Try
        Loop
    End Sub

    Private Shared Sub Process(IP As String)
        ' Each Process thread assigns Socket a new IPv4 TCP socket with a 500 ms receive timeout
        ' and a 5 s send timeout, and closes it once its loop ends.
        Socket = New System.Net.Sockets.Socket(Net.Sockets.AddressFamily.InterNetwork, Net.Sockets.SocketType.Stream, Net.Sockets.ProtocolType.Tcp)
        Socket.ReceiveTimeout = 500
        Socket.SendTimeout = 5000
        Dim dt As New DataTable
        Dim Panels As New List(Of Panel)
        ' Setting the deadline to now sends the first pass into the Else branch below, so inactive
        ' panels are included on the first pass.
        SharedValues.TryInactivePanelsCOM = DateTime.UtcNow
        ' Runs until StopLooping is set; an error waits 60 s and then carries on, so the thread
        ' ends only on a stop.
        Do Until CommsObj.StopLooping
            Try
                ' Poll the ACU list for this IP address, then process packages and transactions for each site

                If SharedValues.TryInactivePanelsCOM > DateTime.UtcNow Then
                    SharedValues.NICCheckInactive = False
                Else
                    SharedValues.TryInactivePanelsCOM = DateTime.UtcNow.AddMinutes(4)
                    SharedValues.NICCheckInactive = True
                End If

                ' Panels is rebuilt from the database on every pass.
                Panels.Clear()
                LoadACUList(CommsObj, Panels, IP)

                ' Iterates the distinct site IDs among this IP's panels; for example, panels in
                ' sites A, A and B give two iterations, and each one passes the full Panels list.
                For Each site In Panels.ToList.GroupBy(Function(x) x.Site_ID).Select(Function(grps) grps.First.Site_ID)
                    PackageProcessing.ProcessPackage(CommsObj, Panels, IP, site, Nothing)
                    Tranactions.GetTrans(Panels)
                Next
            Catch ex As Exception
                If SharedValues.Debug = True Then LogError(String.Format("{1}{0}{2}{0}", Environment.NewLine, ex.ToString, ex.StackTrace))
                If TypeOf ex Is SqlException Then
                    LogError("Cannot connect to database")
                End If
                Thread.Sleep(60000)

            Finally
                dt.Dispose()
                ' Runs after every pass, including after the 60 s error wait; 175 / 2 is 87.5,
                ' which CType rounds to 88 ms.
                Sleep(CType(SharedValues.SendRecWaitTimer / 2, Integer))
            End Try
        Loop
        ' Reached only after StopLooping is set; allows up to 5 s for queued data to be sent
        ' before closing.
        Socket.Close(5000)
        Socket = Nothing

        ' Removing the IP lets the main loop start a fresh thread for it if the query returns it
        ' again.
        Try
            SyncLock ConnectedIPsLock
            CommsObj.ConnectedIPs.RemoveAll(Function(x) x.IP = IP)
            End SyncLock
        Catch ex As Exception
            ' If the removal throws, waits roughly 500 to 600 ms and retries by index, which
            ' removes only the first matching entry.
            Sleep(CType(Rnd() * 101 + 500, Integer))
            SyncLock ConnectedIPsLock
            Dim indx As Integer = CommsObj.ConnectedIPs.FindIndex(Function(x) x.IP = IP)
            If indx >= 0 Then
                CommsObj.ConnectedIPs.RemoveAt(indx)
            End If
            End SyncLock
        End Try
    End Sub

    Private Shared Sub Serial()

    End Sub

    ''' <summary>
    ''' Fills Panels with one Panel per row at this Comms object's location. For VirtualElevator it
    ''' uses network panels of type 13 or 14 at IP; otherwise it uses the other board types,
    ''' filtered by IP when one is given and limited to serial (CommsType 0) panels when it is not.
    ''' The status filter follows NICCheckInactive for the IP queries and SerialCheckInactive for
    ''' the serial one.
    ''' </summary>
    Private Shared Sub LoadACUList(ByRef CommsObj As Comms, ByRef Panels As List(Of Panel), Optional IP As String = Nothing)
        Dim sql As String = String.Empty
        Select Case CommsObj.Type
            Case CommsType.VirtualElevator
                sql = String.Format("SELECT Panel.ID, Panel.Type, ECU.SubType, Panel.SerialNumber, Panel.Password, Panel.OldPassword, " &
                                    "Panel.CommsBaudRate, Panel.CommsType, Panel.CommsPort, Panel.CommsIPAddress, DeviceStatus.Status, " &
                                    "DeviceStatus.CommsErrorCount, Panel.Name, Panel.RegionalTimeZone, Panel.ExtendedMemory, " &
                                    "Panel.FirmwareVersion, ECU.Kiosk, ECU.Floor_Number, Site.ID AS Site_ID, Site.CustomID, " &
                                    "Site.Name AS Site_Name, Panel.Number " &
                                    "FROM Panel WITH (NOLOCK) " & _
                                    "INNER JOIN DeviceStatus WITH (NOLOCK) ON  DeviceStatus.Device_ID = Panel.ID " &
                                    "INNER JOIN Site WITH (NOLOCK) ON Site.ID = Panel.Site_ID " &
                                    "INNER JOIN ECU ON ECU.Panel_ID = Panel.ID " &
                                    "WHERE Panel.Deleted = 0 AND Panel.CommsType = 1 AND Site.PollingSuspended = 0 " &
                                    "AND Site.Deleted = 0 AND (Panel.Type = 13 OR Panel.Type = 14) AND {0} " &
                                    "AND CommsIPAddress = @IP AND Panel.CommsLocation = @ID ",
                            If(NICCheckInactive, "DeviceStatus.Status <> 1", "(DeviceStatus.Status = 0 OR DeviceStatus.Status = 3)"))
            Case CommsType.Reverse

            Case Else
                If IP IsNot Nothing Then ' NIC Panels
                    sql = String.Format("SELECT Panel.ID, Panel.Type, Panel.SerialNumber, Panel.Password, Panel.OldPassword, " &
                                          "Panel.CommsBaudRate, Panel.CommsType, Panel.CommsPort, Panel.CommsIPAddress, DeviceStatus.Status, " &
                                          "DeviceStatus.CommsErrorCount, Panel.Name, Panel.RegionalTimeZone, Panel.ExtendedMemory, " &
                                          "Panel.FirmwareVersion, Site.ID AS Site_ID, Site.CustomID, Site.Name AS Site_Name, Panel.Number " &
                                          "FROM Panel WITH (NOLOCK) " & _
                                          "INNER JOIN DeviceStatus WITH (NOLOCK) ON  DeviceStatus.Device_ID = Panel.ID " &
                                          "INNER JOIN Site WITH (NOLOCK) ON Site.ID = Panel.Site_ID " &
                                          "WHERE Panel.Deleted = 0 AND Panel.CommsType = 1 AND Site.PollingSuspended = 0 " &
                                          "AND Site.Deleted = 0 AND (Panel.Type BETWEEN 0 AND 5 OR Panel.Type = 10 OR Panel.Type = 12) " &
                                          "AND Panel.CommsLocation = @ID AND CommsIPAddress = @IP AND {0} ",
                                If(NICCheckInactive, "DeviceStatus.Status <> 1", "(DeviceStatus.Status = 0 OR DeviceStatus.Status = 3)")) ' Ignore inactive units 
                Else ' Serial Panels
                    sql = String.Format("SELECT Panel.ID, Panel.Type, Panel.SerialNumber, Panel.Password, Panel.OldPassword, " &
                                          "Panel.CommsBaudRate, Panel.CommsType, Panel.CommsPort, Panel.CommsIPAddress, DeviceStatus.Status, " &
                                          "DeviceStatus.CommsErrorCount, Panel.Name, Panel.RegionalTimeZone, Panel.ExtendedMemory, " &
                                          "Panel.FirmwareVersion, Site.ID AS Site_ID, Site.CustomID, Site.Name AS Site_Name, Panel.Number " &
                                          "FROM Panel WITH (NOLOCK) " & _
                                          "INNER JOIN DeviceStatus WITH (NOLOCK) ON  DeviceStatus.Device_ID = Panel.ID " &
                                          "INNER JOIN Site WITH (NOLOCK) ON Site.ID = Panel.Site_ID " &
                                          "WHERE Panel.Deleted = 0 AND Panel.CommsType = 0 AND Site.PollingSuspended = 0 " &
                                          "AND Site.Deleted = 0 AND (Panel.Type BETWEEN 0 AND 5 OR Panel.Type = 10 OR Panel.Type = 12) " &
                                          "AND {0} AND Panel.CommsLocation = @ID ",
                                If(SerialCheckInactive, "DeviceStatus.Status <> 1", "(DeviceStatus.Status = 0 OR DeviceStatus.Status = 3)"))
                End If
        End Select

        Using conn As DbConnection = GetNewConnection()
            Using comm As DbCommand = GetNewCommand(sql, conn)
                comm.Parameters.Add(CreateParameterWithValue("@ID", DbDataType.UniqueIdentifier, 16, CommsObj.ID))
                Dim ipParam As DbParameter = comm.CreateParameter()
                ipParam.ParameterName = "@IP"
                ' A missing IP is sent as an empty string so the parameter always carries a value;
                ' only the serial query leaves @IP unused.
                ipParam.Value = If(IP, String.Empty)
                comm.Parameters.Add(ipParam)
                conn.Open()
                Using reader As DbDataReader = comm.ExecuteReader()
                    If reader.HasRows Then
                        While reader.Read()
                            Dim myPanel As New Panel(CommsObj)
                            'K32 = 33
                            myPanel.TransactionLength = If(CommsObj.In17ByteMode, 29, 33)

                            myPanel.ID = reader("ID")
                            myPanel.Name = reader("Name")
                            myPanel.Site_ID = reader("Site_ID")
                            myPanel.SiteName = reader("Site_Name")
                            ' A NULL custom ID leaves SiteCustomID at whatever the new Panel
                            ' starts with.
                            If Not IsDBNull(reader("CustomID")) Then
                                myPanel.SiteCustomID = reader("CustomID")
                            End If
                            myPanel.TimeZone = reader("RegionalTimeZone")
                            myPanel.Type = reader("Type")
                            myPanel.SubType = reader("SubType")
                            myPanel.Serial = reader("SerialNumber")
                            myPanel.Status = reader("Status")
                            myPanel.Password = reader("Password")
                            myPanel.ExtendedMemory = reader("ExtendedMemory")
                            myPanel.Number = reader("Number")
                            ' A NULL OldPassword falls back to the current password.
                            If Not IsDBNull(reader("OldPassword")) Then
                                myPanel.OldPass = reader("OldPassword")
                            Else
                                myPanel.OldPass = reader("Password")
                            End If
                            ' A NULL or non-numeric firmware version becomes 0.
                            If Not IsDBNull(reader("FirmwareVersion")) AndAlso IsNumeric(reader("FirmwareVersion")) Then
                                myPanel.FirmwareVersion = reader("FirmwareVersion")
                            Else
                                myPanel.FirmwareVersion = 0
                            End If
                            If Not IsDBNull(reader("CommsErrorCount")) Then
                                myPanel.ErrorCount = reader("CommsErrorCount")
                            Else
                                myPanel.ErrorCount = 0
                            End If
                            If Not IsDBNull(reader("CommsBaudRate")) Then
                                ' Only codes 0 and 1 are mapped; any other value leaves PortSpeed
                                ' at whatever the new Panel starts with, while NULL gives 0.
                                Select Case reader("CommsBaudRate")
                                    Case 0 ' 19200
                                        myPanel.PortSpeed = 0
                                    Case 1 ' 56000
                                        myPanel.PortSpeed = 1
                                End Select
                            Else
                                myPanel.PortSpeed = 0
                            End If
                            myPanel.ConnectionType = Enums.ConnectionType.Network
                            myPanel.Port = reader("CommsPort")
                            ' A NULL IP address becomes an empty string.
                            If Not IsDBNull(reader("CommsIPAddress")) Then
                                myPanel.IP = reader("CommsIPAddress")
                            Else
                                myPanel.IP = String.Empty
                            End If
                            ' Floor number and kiosk are read only for KE panels and for KF
                            ' sub-type 1, with only the kiosk for KF sub-type 2; these columns
                            ' come from the ECU join in the VirtualElevator query.
                            If myPanel.Type = Types.KE Then
                                myPanel.Floor_Number = reader("Floor_Number")
                                myPanel.Kiosk = reader("Kiosk")
                            ElseIf myPanel.Type = Types.KF Then
                                Select Case myPanel.SubType
                                    Case 1
                                        myPanel.Kiosk = reader("Kiosk")
                                        myPanel.Floor_Number = reader("Floor_Number")
                                    Case 2
                                        myPanel.Kiosk = reader("Kiosk")
                                End Select
                            End If

                            Panels.Add(myPanel)
                        End While
                    End If
                End Using
                conn.Close()
            End Using
        End Using
    End Sub
End Class
