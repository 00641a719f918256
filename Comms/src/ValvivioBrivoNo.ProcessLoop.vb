' Runs the polling worker for one network address, along with the helpers it uses to load panels
' and send packages. Process repeats until exitloop is set. On each pass it reads the active sites
' whose network panels use the given address and this server's CommsID. For each site it then
' calls ProcessPackage, LoadACUList and GetTrans in that order, so the ACU array is rebuilt for
' every site on every pass. The NICCheckInactive flag lives in class state: Process raises it
' about every four minutes, and LoadACUList reads it to widen its status filter. SendPackage wraps
' Senddata and CheckAck with up to three attempts.
Imports System.Data
Imports System.Data.SqlClient
Imports System.ServiceProcess
Imports System.Math
Imports System.Convert
Imports System.Threading

Partial Friend Class ValvivioBrivoNo
    Inherits System.ServiceProcess.ServiceBase

    ''' <summary>
    ''' Integer codes used by the class. LoadACUList reuses four of them: two as panel type values
    ''' and two as transaction lengths.
    ''' </summary>
    Public Const SETPANEL_ACUNAME As Integer = 10
    Public Const SETPANEL_MASTERPIN As Integer = 11
    Public Const SETPANEL_DOORNAMES As Integer = 12
    Public Const SETPANEL_READERNAMES As Integer = 15
    Public Const DOOR_UNLOCK_ALL_PANELS As Integer = 17
    Public Const SETPANEL_AUXOUTPUTNAMES As Integer = 18
    Public Const SETPANEL_AUTOCOLLECTACTIVITIES As Integer = 29
    Public Const SETPANEL_SETREADERACCESSMODES As Integer = 33
    Public Const MemoryViewer As Integer = 89

    ''' <summary>
    ''' Each call creates a fresh socket and data adapter and polls until exitloop is set. On exit
    ''' it closes the socket and removes this address from the shared IPConnected list.
    ''' </summary>
    Private Sub Process(ByVal IP As String)
        nicConnection = 0
        Socket = New Chilkat.Socket

        adapter = DAL.Common.GetNewDataAdapter()

        ' The timer starts at the current time, so the first pass finds it already due and
        ' includes inactive panels in that first poll.
        TryInactivePanelsCOM = Date.UtcNow

        'loop until exitloop is set to true
        Do Until exitloop = True

            Try
                ' Start by getting a table of sites
                Dim dbConnection As System.Data.Common.DbConnection = DAL.Common.GetNewConnection()
                ' Returns only sites that are not deleted and not suspended, and that have at
                ' least one network panel (CommsType 1) at this address handled by this server.
                ' DISTINCT turns a site with several such panels into one row.
                command = DAL.Common.GetNewCommand("SELECT DISTINCT(Site.ID), Site.Name, Site.Deleted FROM Site WITH (NOLOCK) INNER JOIN Panel WITH (NOLOCK) ON Panel.Site_ID = Site.ID INNER JOIN CommunicationServers WITH (NOLOCK) ON CommunicationServers.ID = Panel.CommsLocation WHERE Site.Deleted = 0 AND Site.PollingSuspended = 0 AND Panel.CommsType = 1 AND Panel.CommsIPAddress = @IP AND Panel.CommsLocation = @ID ", dbConnection)
                command.Parameters.Add(DAL.Common.CreateParameterWithValue("@ID", DbDataType.UniqueIdentifier, 16, CommsID))
                Dim ipParameter As System.Data.Common.DbParameter = command.CreateParameter()
                ipParameter.ParameterName = "@IP"
                ' A null address is sent as an empty string.
                ipParameter.Value = If(IP, "")
                command.Parameters.Add(ipParameter)
                adapter.SelectCommand = command

                Dim dtTableOfSites As New DataTable
                ' Fill opens the closed connection itself and closes it afterwards, so no explicit
                ' Open is needed here.
                adapter.Fill(dtTableOfSites)

                ' When the due time has passed, NICCheckInactive is raised for one pass and the
                ' next due time moves four minutes ahead; other passes clear it. For example, a
                ' pass at 10:00 sets 10:04 and checks inactive panels, and passes before 10:04
                ' skip them.
                If TryInactivePanelsCOM > Date.UtcNow Then
                    NICCheckInactive = False
                Else
                    TryInactivePanelsCOM = Date.UtcNow.AddMinutes(4)
                    NICCheckInactive = True
                End If

                For Each Row As DataRow In dtTableOfSites.Rows
                    Dim guSiteID As Guid = Row("ID")
                    Dim ACUList() As ACUListType

                    ' Sites with an empty ID are skipped. ProcessPackage runs before the panel
                    ' list is loaded, and GetTrans then uses the list just loaded for this site.
                    If guSiteID <> Guid.Empty Then
                        ProcessPackage(Guid.Empty, guSiteID, IP)
                        LoadACUList(guSiteID, ACUList, IP)

                        GetTrans(guSiteID, ACUList)

                    End If
                Next
                ' Pauses between sweeps for half of SendRecWaitTimer.
                Thread.Sleep(SendRecWaitTimer / 2)

            Catch ex As Exception
                ' Any exception raised during a pass is logged with this message, and the worker
                ' then waits one minute before the next pass.
                EventLog1.WriteEntry("Cannot connect to database " & Now(), EventLogEntryType.Error)
                Thread.Sleep(60000)

            End Try
        Loop

        ' Close waits up to 5000 ms before the socket is released.
        Socket.Close(5000)
        Socket = Nothing

        Try
            ' IPConnected is shared across threads, so removal runs under its lock and drops every
            ' entry equal to this address.
            SyncLock IPConnected
                IPConnected.RemoveAll(Function(ip_adr As String) ip_adr = IP)
            End SyncLock
        Catch ex As Exception
            ' A failed removal is retried once after a small random delay.
            Thread.Sleep(101 * Rnd() + 500)
            SyncLock IPConnected
                IPConnected.RemoveAll(Function(ip_adr As String) ip_adr = IP)
            End SyncLock
        End Try

    End Sub

    ''' <summary>
    ''' Fills ACUList with the panels of one site and returns how many were read. Passing an address
    ''' selects network panels at that address; passing none selects serial panels.
    ''' </summary>
    Public Function LoadACUList(ByVal pSiteID As Guid, ByRef ACUList() As ACUListType, Optional ByVal IP As String = Nothing) As Integer
        ' Any error jumps to the end. The function then returns the count reached so far, and the
        ' last row may be only partly filled.
        On Error GoTo L0
        Dim inoACUListRow As Integer
        Dim sql As String

        ' The result stays -1 until a row is read. The array always keeps at least one element, so
        ' with no rows callers get a single placeholder with blank serial and password and status
        ' -1.
        LoadACUList = -1
        ReDim ACUList(0)
        ACUList(0).ID = Nothing
        ACUList(0).Site_ID = Nothing
        ACUList(0).Serial = Space(7)
        ACUList(0).Password = Space(8)
        ACUList(0).OldPass = ""
        ACUList(0).ACUType = Nothing
        ACUList(0).ACUConnectionType = Nothing
        ACUList(0).ACUPort = 1
        ACUList(0).ACUIP = ""
        ACUList(0).ACUPortSpeed = Nothing
        ACUList(0).ACUStatus = -1
        ACUList(0).CommsErrorCount = Nothing

        'get list of panels
        If Not IP Is Nothing Then
            ' Only network panels (CommsType 1) at the given address are read, limited to types 0
            ' through 5, 10 and 12. When NICCheckInactive is set, any status except 1 is accepted;
            ' otherwise only status 0 or 3.
            sql = String.Format("SELECT Panel.ID, Panel.Type, Panel.SerialNumber, Panel.Password, Panel.OldPassword, Panel.CommsBaudRate, Panel.CommsType, Panel.CommsPort, Panel.CommsIPAddress, DeviceStatus.Status, " & _
                              "DeviceStatus.CommsErrorCount, Site.Name AS SiteName, Site.CustomID, Site.ID AS Site_ID, Panel.Name, Panel.RegionalTimeZone, Panel.Number FROM Panel WITH (NOLOCK) INNER JOIN DeviceStatus WITH (NOLOCK) ON " & _
                              " DeviceStatus.Device_ID = Panel.ID INNER JOIN Site WITH (NOLOCK) ON Site.ID = Panel.Site_ID WHERE Panel.Site_ID = @Site_ID And Panel.Deleted = 0 And Panel.CommsType = 1 And (Panel.Type BETWEEN 0 And 5 Or Panel.Type = 10 " & _
                              "Or Panel.Type = 12) And {0} And CommsIPAddress = @IP AND Panel.CommsLocation = @ID AND Site.PollingSuspended = 0 ", _
                        If(NICCheckInactive, "DeviceStatus.Status <> 1", "(DeviceStatus.Status = 0 OR DeviceStatus.Status = 3)"))

        Else
            ' Without an address, serial panels (CommsType 0) are read instead, and
            ' SerialCheckInactive chooses the status filter in the same way.
            sql = String.Format("SELECT Panel.ID, Panel.Type, Panel.SerialNumber, Panel.Password, Panel.OldPassword, Panel.CommsBaudRate, Panel.CommsType, Panel.CommsPort, Panel.CommsIPAddress, DeviceStatus.Status, " &
                                "DeviceStatus.CommsErrorCount, Site.Name AS SiteName, Site.CustomID, Site.ID AS Site_ID, Panel.Name, Panel.RegionalTimeZone, Panel.Number FROM Panel WITH (NOLOCK) INNER JOIN DeviceStatus WITH (NOLOCK) ON " &
                                " DeviceStatus.Device_ID = Panel.ID INNER JOIN Site WITH (NOLOCK) ON Site.ID = Panel.Site_ID WHERE Panel.Site_ID = @Site_ID AND Panel.Deleted = 0 AND Panel.CommsType = 0 AND (Panel.Type BETWEEN 0 AND 5 OR Panel.Type = 10 " &
                                "OR Panel.Type = 12) AND {0} AND Panel.CommsLocation = @ID AND Site.PollingSuspended = 0 ",
                                         If(SerialCheckInactive, "DeviceStatus.Status <> 1", "(DeviceStatus.Status = 0 OR DeviceStatus.Status = 3)"))
        End If

        'open a connection to the database
        Using dbConnection As System.Data.Common.DbConnection = DAL.Common.GetNewConnection()
            Using tmpCommand As System.Data.Common.DbCommand = DAL.Common.GetNewCommand(sql, dbConnection)
                tmpCommand.Parameters.Add(DAL.Common.CreateParameterWithValue("@Site_ID", DbDataType.UniqueIdentifier, 16, pSiteID))
                tmpCommand.Parameters.Add(DAL.Common.CreateParameterWithValue("@ID", DbDataType.UniqueIdentifier, 16, CommsID))
                ' The @IP parameter is added only when the query text uses it.
                If Not IP Is Nothing Then
                    Dim ipParameter As System.Data.Common.DbParameter = tmpCommand.CreateParameter()
                    ipParameter.ParameterName = "@IP"
                    ipParameter.Value = IP
                    tmpCommand.Parameters.Add(ipParameter)
                End If

                dbConnection.Open()
                'Get the Panels

                Using Reader As System.Data.Common.DbDataReader = tmpCommand.ExecuteReader()
                    If Reader.HasRows Then
                        While Reader.Read()

                            ' The return value doubles as the row count. The first row turns -1
                            ' into 1 at index 0, the second gives 2 at index 1, and ReDim Preserve
                            ' grows the array by one each time while keeping earlier entries.
                            LoadACUList = IIf(LoadACUList = -1, 1, LoadACUList + 1)
                            inoACUListRow = LoadACUList - 1
                            ReDim Preserve ACUList(inoACUListRow)
                            'save entry
                            ACUList(inoACUListRow).TransactionLength = If(In17ByteMode, SETPANEL_AUTOCOLLECTACTIVITIES, SETPANEL_SETREADERACCESSMODES)
                            ACUList(inoACUListRow).Name = Reader("Name")
                            ACUList(inoACUListRow).Number = Reader("Number")
                            ACUList(inoACUListRow).SiteName = Reader("SiteName")
                            ACUList(inoACUListRow).Site_ID = Reader("Site_ID")
                            If Not IsDBNull(Reader("CustomID")) Then ACUList(inoACUListRow).SiteCustomID = Reader("CustomID")
                            ACUList(inoACUListRow).RegionalTimeZone = Reader("RegionalTimeZone")
                            ACUList(inoACUListRow).ACUType = Reader("Type")
                            ACUList(inoACUListRow).Serial = Reader("SerialNumber")
                            ACUList(inoACUListRow).ACUStatus = Reader("Status")

                            ' Types 0 to 5 are kept as read. Types 10 and 12 are set through
                            ' constants with the same values, so ACUType ends equal to the stored
                            ' type. The default branch only covers types the query already
                            ' excludes.
                            Select Case Reader("Type")
                                Case 0
                                    ACUList(inoACUListRow).ACUType = 0
                                Case 1
                                    ACUList(inoACUListRow).ACUType = 1
                                Case 2
                                    ACUList(inoACUListRow).ACUType = 2
                                Case 3
                                    ACUList(inoACUListRow).ACUType = 3
                                Case 4
                                    ACUList(inoACUListRow).ACUType = 4
                                Case 5
                                    ACUList(inoACUListRow).ACUType = 5
                                Case 10
                                    ACUList(inoACUListRow).ACUType = SETPANEL_ACUNAME
                                Case 12
                                    ACUList(inoACUListRow).ACUType = SETPANEL_DOORNAMES
                                Case Else
                                    ACUList(inoACUListRow).ACUType = 0  'Default type
                            End Select

                            ACUList(inoACUListRow).ID = Reader("ID")
                            ACUList(inoACUListRow).Password = Reader("Password")
                            ' A missing old password falls back to the current password.
                            If Not IsDBNull(Reader("OldPassword")) Then
                                ACUList(inoACUListRow).OldPass = Reader("OldPassword")
                            Else
                                ACUList(inoACUListRow).OldPass = Reader("Password")
                            End If
                            ' A null error count is stored as 0.
                            If Not IsDBNull(Reader("CommsErrorCount")) Then
                                ACUList(inoACUListRow).CommsErrorCount = Reader("CommsErrorCount")
                            Else
                                ACUList(inoACUListRow).CommsErrorCount = 0
                            End If

                            ' A null baud rate becomes 0. Values other than 0 or 1 leave
                            ' ACUPortSpeed unchanged.
                            If Not IsDBNull(Reader("CommsBaudRate")) Then
                                Select Case Reader("CommsBaudRate")
                                    Case 0
                                        ACUList(inoACUListRow).ACUPortSpeed = 0 ' 2400
                                    Case 1
                                        ACUList(inoACUListRow).ACUPortSpeed = 1 ' 9600
                                End Select
                            Else
                                ACUList(inoACUListRow).ACUPortSpeed = 0 ' 2400
                            End If

                            ' Both branches read CommsPort. Only network panels keep an address,
                            ' with null stored as an empty string.
                            Select Case Reader("CommsType")
                                Case 0
                                    ACUList(inoACUListRow).ACUConnectionType = 0
                                    ACUList(inoACUListRow).ACUPort = Reader("CommsPort")
                                    ACUList(inoACUListRow).ACUIP = ""
                                    Exit Select
                                Case 1
                                    ACUList(inoACUListRow).ACUConnectionType = 1
                                    ACUList(inoACUListRow).ACUPort = Reader("CommsPort")
                                    If Not IsDBNull(Reader("CommsIPAddress")) Then
                                        ACUList(inoACUListRow).ACUIP = Reader("CommsIPAddress")
                                    Else
                                        ACUList(inoACUListRow).ACUIP = ""
                                    End If
                            End Select
                        End While
                    ElseIf IP = Nothing Then
                        ' When a query returns no panels and no address was passed, the serial
                        ' port is marked closed. VB treats an empty string as equal to Nothing
                        ' here, so an empty address also reaches this branch.
                        valvivioSerialPort.PortOpen = False
                    End If
                End Using

                dbConnection.Close()
            End Using
        End Using

L0:
    End Function



    ''' <summary>
    ''' Sends SendPkg and waits for an acknowledgement, trying at most three times. UpSucc ends as
    ''' -1 on success and 0 on failure. An empty package returns 0 at once without sending.
    ''' </summary>
    Public Sub SendPackage(ByVal ui As Integer, ByRef UpSucc As Integer, ByRef SendPkg As String)
        Dim Cntr As Integer

        UpSucc = 0
        If Len(SendPkg) <= 0 Then
            Exit Sub
        Else
            Cntr = 0
            UpSucc = 0
            Do Until UpSucc <> 0 Or Cntr >= 3
                Call Senddata(SendPkg, UpSucc)

                ' A Senddata result of -3 counts as a failed attempt, and no acknowledgement is
                ' read.
                If UpSucc = -3 Then
                    UpSucc = 0
                Else
                    UpSucc = CheckAck()
                    ' Only an acknowledgement code of 89 succeeds. The Boolean comparison stores
                    ' True as -1 and False as 0, which the loop test and Not rely on.
                    UpSucc = (UpSucc = 89)
                End If

                Cntr = Cntr + 1

                ' Not 0 is -1, so every failed attempt calls CancelPackage before the next try;
                ' Not -1 is 0, so success skips it. For example, acknowledgements of 0 then 89
                ' cause one CancelPackage and end with UpSucc at -1 after two attempts.
                If Not UpSucc Then
                    Call CancelPackage()
                End If
            Loop

            ' (Not UpSucc) = 0 holds only when UpSucc is -1, so a success stays at -1 and a
            ' failure stays at 0.
            If (Not UpSucc) = 0 Then
                UpSucc = -1
            End If
        End If
    End Sub

End Class
