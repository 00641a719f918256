' Accepts inbound TCP connections from panels and runs one worker thread per connected panel.
' ReverseNetworking retries database setup every 60 seconds until this machine has a
' CommunicationServers row, then starts the MainLoop timer and listens on that row's ListenPort.
' Each accepted socket gets its own CheckIfConnectionIsGood thread, which sends the encryption
' vector, asks the panel for its serial number, matches it to a Panel row and adds an entry to
' IPList. MainLoop starts a Process thread for each IPList entry not yet in CurrentIPThreads, and
' Process removes the entry from both when its socket drops; SyncLock IPList guards both lists.
Imports System.ServiceProcess
Imports System.Timers
Imports System.Data.SqlClient
Imports System.Security.Cryptography

Imports System.ComponentModel
Imports System.Configuration.Install
Imports System.Threading
Imports System.IO.Ports
Imports Chilkat
Imports System.Net.Sockets

Partial Friend Class Service1
    Inherits ServiceBase

    ''' <summary>
    ''' Passed to UnlockComponent on the listening socket before any bind or accept.
    ''' </summary>
    Dim kUnlock As String
    ''' <summary>
    ''' Listening socket. It is bound once, and AcceptNextConnection hands back one socket per
    ''' incoming panel.
    ''' </summary>
    Dim valvivioListenSock As Chilkat.Socket
    ''' <summary>
    ''' Milliseconds used as each Process thread's read idle limit; half of it is the pause between
    ''' polling passes.
    ''' </summary>
    Dim SendRecWaitTimer As Integer

    ''' <summary>
    ''' Set only when IsSQLServerExpress is true and DatabaseSize returns 9.5 or more; nothing here
    ''' clears it.
    ''' </summary>
    Public DatabaseFull As Boolean
    ''' <summary>
    ''' Calls UpdateLastSeen every 10 seconds once setup reaches that step.
    ''' </summary>
    Public ConnectionStatusTimer As System.Timers.Timer
    ''' <summary>
    ''' ID of this machine's CommunicationServers row. It is Guid.Empty until setup finds or inserts
    ''' the row, and it scopes the panel lookups and updates.
    ''' </summary>
    Public CommsID As Guid


    ''' <summary>
    ''' Its only use here is as (returncode &lt;&gt; 0), passed to GetReverseACUSerialNumber.
    ''' </summary>
    Private returncode As Integer

    ''' <summary>
    ''' Stop flag. The setup loop, the accept loop and every Process loop check it.
    ''' </summary>
    Dim exitloop As Boolean

    ''' <summary>
    ''' One-shot timer. MainLoop restarts it itself, so passes never overlap.
    ''' </summary>
    Dim maintimer As Timers.Timer
    ''' <summary>
    ''' Connections whose serial number matched a Panel row, one entry per remote IP and port. Every
    ''' read and write locks this list.
    ''' </summary>
    Dim IPList As List(Of IPListType)
    ''' <summary>
    ''' "ip:port" keys of entries that already have a Process thread. It is guarded by the same
    ''' SyncLock IPList.
    ''' </summary>
    Dim CurrentIPThreads As List(Of String)

    ''' <summary>
    ''' ThreadStatic gives each Process thread its own next inactive-check time. Process sets it to
    ''' the current time on entry, so the first pass always checks.
    ''' </summary>
    <ThreadStatic>
    Shared TryInactivePanels As DateTime

    Public Sub ReverseNetworking()

        Dim ConnectionSuccess As Boolean = False

        ' Setup repeats every 60 seconds until a server ID is known or the service is stopped. Any exception in these steps
        ' starts the whole block again.
        While ConnectionSuccess = False AndAlso Not exitloop
            'Try to Connect to Database
            Try
                ' Each pass through the retry loop repeats all steps below, including creating a
                ' new status timer and writing another Started log entry.
                UpdateConnectionStatus(True, True)
                If (IsSQLServerExpress() = True) Then

                    If DatabaseSize() >= 9.5 Then
                        DatabaseFull = True
                    End If
                End If

                ConnectionStatusTimer = New System.Timers.Timer(10000)
                AddHandler ConnectionStatusTimer.Elapsed, AddressOf UpdateLastSeen
                ConnectionStatusTimer.Start()

                WriteSystemLog(Nothing, SystemTransactionType.Started, Nothing)

                ' When no row matches this machine's name or IPv4 addresses, a row is inserted
                ' with the machine name and listen port 3001. Later steps can therefore rely on
                ' CommsID being set.
                CommsID = CheckIfCommsExists()
                If CommsID.Equals(Guid.Empty) Then
                    Using conn As System.Data.Common.DbConnection = DAL.Common.GetNewConnection,
                        cmd As System.Data.Common.DbCommand = DAL.Common.GetNewCommand("INSERT INTO CommunicationServers (ID, Name, ListenPort) VALUES (@ID, @Name, @Port)", conn)
                        Dim id = Guid.NewGuid
                        cmd.Parameters.Add(DAL.Common.CreateParameterWithValue("@ID", DbDataType.UniqueIdentifier, 16, id))
                        cmd.Parameters.Add(DAL.Common.CreateParameterWithValue("@Name", DbDataType.NVarChar, 50, Environment.MachineName))
                        cmd.Parameters.Add(DAL.Common.CreateParameterWithValue("@Port", DbDataType.Int, 4, 3001))
                        conn.Open()
                        cmd.ExecuteNonQuery()
                        CommsID = id
                    End Using
                End If

                ' CommsID must already be set at this point, so the output module is built for
                ' this server's row.
                OutputModuleSettings = New OutputModule(CommsID)
                ' Mode: SymelorMode True = 17 Byte Mode False = 30 Byte Mode
                Using conn As System.Data.Common.DbConnection = DAL.Common.GetNewConnection,
                      cmd As System.Data.Common.DbCommand = DAL.Common.GetNewCommand("Select Top 1 SymelorMode, AutoDeleteOnExpiry FROM ApplicationSettings", conn)
                    conn.Open()
                    Using reader As System.Data.Common.DbDataReader = cmd.ExecuteReader()
                        ' If ApplicationSettings has no row, In17ByteMode and
                        ' AutoDeleteOnExpiryType keep their current values.
                        If reader.HasRows Then
                            reader.Read()
                            In17ByteMode = CBool(reader("SymelorMode"))
                            AutoDeleteOnExpiryType = CInt(reader("AutoDeleteOnExpiry"))
                        End If
                    End Using
                    conn.Close()
                End Using

                ' IsCYVORIA and IsAmazon are true only when a License row holds exactly the
                ' literal value in the query; the row's contents are not read.
                Using conn As System.Data.Common.DbConnection = DAL.Common.GetNewConnection,
                      cmd As System.Data.Common.DbCommand = DAL.Common.GetNewCommand("Select Top 1 LicenseValue FROM License WHERE LicenseValue = 'AUR150-42799-81319-58587-87211' ", conn)
                    conn.Open()
                    Using reader As System.Data.Common.DbDataReader = cmd.ExecuteReader()
                        IsCYVORIA = reader.HasRows
                    End Using
                    conn.Close()
                End Using

                Using conn As System.Data.Common.DbConnection = DAL.Common.GetNewConnection,
                      cmd As System.Data.Common.DbCommand = DAL.Common.GetNewCommand("Select Top 1 LicenseValue FROM License WHERE LicenseValue = 'AUR150-51020-75813-68693-43732' ", conn)
                    conn.Open()
                    Using reader As System.Data.Common.DbDataReader = cmd.ExecuteReader()
                        IsAmazon = reader.HasRows
                    End Using
                    conn.Close()
                End Using

                ' This can only be false if an exception was thrown earlier, and then this line is
                ' never reached.
                If Not (CommsID.Equals(Guid.Empty)) Then
                    ConnectionSuccess = True
                End If
            Catch ex As Exception

                ' Any failure in the setup steps lands here. The thread waits 60 seconds before
                ' the While condition is tested again.
                EventLog1.WriteEntry("Cannot connect to database " & Now, EventLogEntryType.[Error])
                Thread.Sleep(60000)
            End Try
        End While
        ' A stop during setup ends the method before any timer or socket is created.
        If exitloop Then Exit Sub
        ' With AutoReset False the first MainLoop fires once after 1 second. MainLoop's Finally
        ' restarts it, so it runs about every 2 seconds: 1 second of sleep plus the 1-second
        ' interval.
        maintimer = New Timers.Timer(1000)
        maintimer.AutoReset = False
        AddHandler maintimer.Elapsed, AddressOf MainLoop

        maintimer.Start()

        ' Runs once at startup. The accept loop repeats it at most once per day after that.
        MidNightSync()

        ' Holds the date of the last MidNightSync. Starting at today means the first repeat
        ' happens tomorrow.
        Dim CheckMidnightForSSID As Date = Date.Today

        valvivioListenSock = New Chilkat.Socket

        adapter = DAL.Common.GetNewDataAdapter()

        ' The return value is kept in a local and not checked before BindAndListen.
        Dim unlocked As Boolean = valvivioListenSock.UnlockComponent(kUnlock)

        Try
            ' command and adapter are shared fields here, unlike the local adapter that
            ' CheckIfConnectionIsGood creates per call.
            command = DAL.Common.GetNewCommand("SELECT * FROM CommunicationServers WHERE ID = @ID", DAL.Common.GetNewConnection())
            command.Parameters.Add(DAL.Common.CreateParameterWithValue("@ID", DbDataType.UniqueIdentifier, 16, CommsID))
            adapter.SelectCommand = command
            Dim settings As New DataTable
            adapter.Fill(settings)

            If settings.Rows.Count > 0 Then
                With settings.Rows(0)
                    Dim ServerPort As Integer = .Item("ListenPort")
                    ' CInt throws on a NULL EncryptionLength. Control then goes to the outer
                    ' Catch, and listening never starts.
                    Dim iEncryptionLength As Integer = CInt(.Item("EncryptionLength"))
                    ' A NULL EncryptionKey is replaced by a fixed 64-character default string.
                    Dim sEncryptionKey As String = If(IsDBNull(.Item("EncryptionKey")), New String(ChrW("0"), 64), .Item("EncryptionKey"))

                    ' The second argument is the backlog size. If binding fails the method returns
                    ' without logging.
                    If valvivioListenSock.BindAndListen(ServerPort, 1000) = True Then

                        While Not exitloop

                            ' Repeats the sync once per day during the 4 o'clock hour. Example:
                            ' started Monday 10:00, the first repeat is the first loop pass on
                            ' Tuesday between 04:00 and 04:59, and the stored date then blocks
                            ' further runs that day.
                            If CheckMidnightForSSID < Date.Today And (Now.Hour = 4) Then
                                MidNightSync()
                                CheckMidnightForSSID = Date.Today
                            End If

                            Socket = New Chilkat.Socket

                            ' Waits up to 5 seconds, so exitloop and the 4 o'clock test are
                            ' re-checked at least that often even with no incoming connections.
                            Socket = valvivioListenSock.AcceptNextConnection(5000)
                            If Socket IsNot Nothing Then
                                If Socket.IsConnected Then
                                    ' Copied into a local so the lambda keeps this socket even
                                    ' after the next accept overwrites the shared Socket field.
                                    Dim acceptedSocket As Chilkat.Socket = Socket
                                    Dim t As New Thread(Sub() CheckIfConnectionIsGood(acceptedSocket, iEncryptionLength, sEncryptionKey))
                                    t.Start()
                                End If
                            End If
                        End While
                    End If
                End With
            End If


        Catch ex As Exception

            ' Unlike the setup loop, this path does not retry. After the pause the method returns
            ' and no further connections are accepted.
            EventLog1.WriteEntry("Cannot connect to database " & Now, EventLogEntryType.[Error])
            Thread.Sleep(60000)
        End Try

    End Sub

    ''' <summary>
    ''' Returns the ID of the first CommunicationServers row whose Name equals the machine name or
    ''' one of its IPv4 address strings, or Guid.Empty if there is none.
    ''' </summary>
    Private Function CheckIfCommsExists() As Guid

        ' {0} is replaced later with the generated parameter list. With no match the SELECT still
        ' returns one row with a NULL ID.
        Dim sql As String = "DECLARE @ID uniqueidentifier; " &
                           "SET @ID = (SELECT TOP 1 ID FROM CommunicationServers WHERE Name IN ({0})); " &
                           "SELECT @ID AS ID "

        Using conn As System.Data.Common.DbConnection = DAL.Common.GetNewConnection,
            cmd As System.Data.Common.DbCommand = DAL.Common.GetNewCommand(sql, conn)
            cmd.Parameters.Add(DAL.Common.CreateParameterWithValue("@MachineName", DbDataType.NVarChar, -1, Environment.MachineName))
            cmd.Parameters.Add(DAL.Common.CreateParameterWithValue("@Name0", DbDataType.NVarChar, -1, Environment.MachineName))
            Dim nameParams As New List(Of String)
            nameParams.Add("@Name0")
            Try
                Dim inetAddresses = System.Net.Dns.GetHostEntry(System.Environment.MachineName).AddressList
                Dim ipAddresses = (From hostAddr In inetAddresses
                                  Where hostAddr.AddressFamily = Net.Sockets.AddressFamily.InterNetwork
                                  Select addrText = hostAddr.ToString()).ToList

                ' Each IPv4 address gets the next numbered parameter. Example: a host with two
                ' IPv4 addresses produces "@Name0,@Name1,@Name2", with @Name0 holding the machine
                ' name.
                For Each ipAddr In (
                        From hostAddr In System.Net.Dns.GetHostEntry(System.Environment.MachineName).AddressList
                        Where hostAddr.AddressFamily = Net.Sockets.AddressFamily.InterNetwork)
                    Dim paramName = String.Format("@Name{0}", nameParams.Count())
                    nameParams.Add(paramName)
                    cmd.Parameters.Add(DAL.Common.CreateParameterWithValue(paramName, DbDataType.NVarChar, -1, ipAddr.ToString()))
                Next
            Catch ex As System.Exception
                System.Console.WriteLine(ex.ToString())
            End Try

            cmd.CommandText = String.Format(sql, String.Join(",", nameParams))

            conn.Open()
            Using reader As System.Data.Common.DbDataReader = cmd.ExecuteReader()
                If reader.HasRows Then
                    reader.Read()
                    ' A NULL ID means no row matched, and execution falls through to return
                    ' Guid.Empty.
                    If Not IsDBNull(reader.Item("ID")) Then
                        Return reader.Item("ID")
                    End If
                End If
            End Using
            conn.Close()
        End Using
        Return Guid.Empty
    End Function


    ''' <summary>
    ''' Runs on its own thread for each accepted socket. It decides whether the socket becomes an
    ''' IPList entry: a missing, malformed or unknown serial number closes or drops the socket.
    ''' </summary>
    Public Sub CheckIfConnectionIsGood(checkSocket As Chilkat.Socket, KeyLength As Integer, Key As String)
        Dim conditionTable As New DataTable
        Dim adapter As System.Data.Common.DbDataAdapter = DAL.Common.GetNewDataAdapter()
        Try
            Socket = checkSocket
            EventLog1.WriteEntry("IP Connected: " & Socket.RemoteIpAddress.ToString & " :" & Socket.RemotePort.ToString)
            usingnic = True
            ' Bounds each read during the serial-number exchange to 5 seconds of idle time.
            Socket.MaxReadIdleMs = 5000

            ' The ThreadEncryptVector produced here is sent to the panel as raw bytes, then stored
            ' in the IPList entry so Process can continue with the same state.
            InitEncryption(ThreadEncryptVector, Key, KeyLength)

            Socket.SendBytes(ThreadEncryptVector)

            Dim ReturnedACUSerialNumber As String
            ReturnedACUSerialNumber = String.Empty


            ' Waits 3 seconds after sending the vector before requesting the serial number.
            System.Threading.Thread.Sleep(3000)
            ' On any failure the serial number stays empty, which the checks below treat as a
            ' rejection.
            GetReverseACUSerialNumber(ReturnedACUSerialNumber, returncode <> 0)
            EventLog1.WriteEntry("Serial Number: " & ReturnedACUSerialNumber)

            ' Serial number check

            If Not String.IsNullOrWhiteSpace(Trim(ReturnedACUSerialNumber)) Then


                ' Accepts only three uppercase letters A–Z (codes 65–90) followed by four digits
                ' 0–9 (codes 48–57). Example: "ABC1234" passes, but "AB12345" is cleared because
                ' its third character has code 49.
                If Len(ReturnedACUSerialNumber) = 7 Then
                    Dim PackChar As Integer
                    Dim PackNum As Integer
                    For PackNum = 1 To 3
                        PackChar = Asc(Mid(ReturnedACUSerialNumber, PackNum, 1))
                        If PackChar < 65 OrElse PackChar > 90 Then
                            ReturnedACUSerialNumber = ""
                            WriteSystemLog(Nothing, SystemTransactionType.Rejected, "Remote Connection Rejected Invalid Data Characters - " & Socket.RemoteIpAddress & ":" & Socket.RemotePort)
                        End If
                    Next
                    For PackNum = 4 To 7
                        PackChar = Asc(Mid(ReturnedACUSerialNumber, PackNum, 1))
                        If PackChar < 48 OrElse PackChar > 57 Then
                            ReturnedACUSerialNumber = ""
                            WriteSystemLog(Nothing, SystemTransactionType.Rejected, "Remote Connection Rejected Invalid Data Characters (4-7) - " & Socket.RemoteIpAddress & ":" & Socket.RemotePort)
                        End If
                    Next
                Else
                    ' Any length other than 7 closes the socket with a 5-second timeout.
                    ReturnedACUSerialNumber = ""
                    Socket.Close(5000)
                End If
            Else
                ReturnedACUSerialNumber = ""
                Socket.Close(5000)
            End If

            ' Update Comms Server ID for Amazon
            If IsAmazon AndAlso Not String.IsNullOrWhiteSpace(Trim(ReturnedACUSerialNumber)) Then
                ' Runs before the Panel lookup, which requires CommsLocation to equal this server,
                ' so the reassigned panel can be found in the same call.
                AmazonUpdateCommsServer(ReturnedACUSerialNumber)
            End If

            If Not String.IsNullOrWhiteSpace(Trim(ReturnedACUSerialNumber)) Then
                ' Matches only non-deleted panels with this serial that have CommsType 2, Type
                ' 0–5, 10 or 12, and CommsLocation pointing at this server. Only the first
                ' matching row is used.
                command = DAL.Common.GetNewCommand("SELECT * FROM Panel WHERE SerialNumber = @SerialNumber AND Deleted = 0 AND CommsType = 2 AND (Type BETWEEN 0 AND 5 OR Type = 10 OR Type = 12) AND CommsLocation = @ID ", DAL.Common.GetNewConnection())
                command.Parameters.Add(DAL.Common.CreateParameterWithValue("@ID", DbDataType.UniqueIdentifier, 16, CommsID))
                command.Parameters.Add(DAL.Common.CreateParameterWithValue("@SerialNumber", DbDataType.NVarChar, 50, ReturnedACUSerialNumber))
                adapter.SelectCommand = command
                adapter.Fill(conditionTable)

                If conditionTable.Rows.Count > 0 Then
                    With conditionTable.Rows(0)
                        SyncLock IPList
                            ' A remote IP and port already in the list is not added again, so one
                            ' entry per remote address exists.
                            If IPList.ToList.FindIndex(Function(x) x.ACUIP = Socket.RemoteIpAddress AndAlso x.ACUPort = Socket.RemotePort) = -1 Then
                                Dim item As New IPListType()
                                item.ACUIP = Socket.RemoteIpAddress
                                item.ACUPort = Socket.RemotePort
                                item.Site_ID = .Item("Site_ID")
                                item.ACUSocket = Socket
                                ' The encryption handle and both vectors are saved with the socket
                                ' because Process restores them into the thread fields before each
                                ' pass.
                                item.IPencHandle = encHandle
                                item.decryptVector = ThreadDecryptVector
                                item.encryptVector = ThreadEncryptVector
                                item.MasterSerial = ReturnedACUSerialNumber
                                item.Master_ID = .Item("ID")
                                IPList.Add(item)
                            End If
                        End SyncLock

                    End With
                Else
                    ' A serial number not matched to a panel on this server closes the connection.
                    Socket.Close(5000)
                End If
            End If

        Catch ex As Exception
        Finally
            If adapter.SelectCommand IsNot Nothing Then
                adapter.SelectCommand.Connection.Close()
            End If
            adapter.Dispose()
            conditionTable.Dispose()
        End Try
    End Sub


    ''' <summary>
    ''' Sends a serial-number request package (opcode 38, serial "####", no password) and reads the
    ''' reply into ReturnedACUSerialNumber. Any runtime error jumps to the label at the end and
    ''' leaves the value as it was.
    ''' </summary>
    Sub GetReverseACUSerialNumber(ByRef ReturnedACUSerialNumber As String, ByVal Succ As Boolean)

        On Error GoTo err_GsGetReverseACUSerialNumber

        Dim sDataLen As Long
        Dim ErrCode As Integer
        Dim txdata As String
        Dim i As Integer

        CancelPackage()

        ' The resulting package is passed to Senddata on each pass of the loop below.
        txdata = oldGsAssembleDataPackage(38, StrDup(4, "#"), vbNullString)
        Succ = False
        ErrCode = 0
        For i = 0 To 2 And ErrCode = 0
            Senddata(txdata, ErrCode)
        Next i

        txdata = vbNullString
        ' An ErrCode of -3 from sending or receiving ends the request with no serial number.
        If ErrCode = -3 Then
            Exit Sub
        End If

        ReceiveDataPkg(ReturnedACUSerialNumber, sDataLen, ErrCode, False)
        If ErrCode = -3 Then
            txdata = vbNullString
            Exit Sub
        End If
        ErrCode = 0
        ' ErrCode is reset first, so the check below reflects only VerifyData.
        VerifyData(ReturnedACUSerialNumber, sDataLen, 0, ErrCode)

        ' Any nonzero ErrCode or an empty result calls CancelPackage.
        If (Len(ReturnedACUSerialNumber) = 0) Or ErrCode Then
            CancelPackage()
        End If

        Exit Sub

err_GsGetReverseACUSerialNumber:
    End Sub


    ''' <summary>
    ''' Builds a frame: 16, 2, serial, opcode, optional password, 16, 3, then two length bytes and
    ''' two checksum bytes. Any byte equal to 16 inside the password or the trailer is doubled.
    ''' </summary>
    Function oldGsAssembleDataPackage(ByVal piOpCode As Short,
                                      ByVal psSNum As String,
                                      ByVal psPWord As String) As String

        ' Assembles data into a data package

        Dim txData As String
        Dim SerNumStr, PasswordStr, ChkSumStr As String
        Dim PasswordLen, SerNumInt, PasswordInt, IntVal, ChkSumInt As Short
        Dim OpCodeInt As Integer
        Dim k As Short

        SerNumStr = psSNum
        PasswordStr = psPWord
        PasswordLen = 9
        ' The checksum starts from SETPANEL_AUXOUTPUTNAMES plus the opcode, plus 16 and 3 for the
        ' closing marker bytes. The byte values of the first four serial characters are added
        ' next; with "####" that adds 4 × 35 = 140.
        OpCodeInt = SETPANEL_AUXOUTPUTNAMES + piOpCode + 16 + 3
        For i As Int16 = 1 To 4

            OpCodeInt = OpCodeInt + AscB(CChar(Mid(SerNumStr, i, 1)))
        Next i

        ' Only the three online opcodes carry a password. It gets a carriage return, is padded by
        ' PadN to 7, and each of its bytes is added to the checksum.
        If piOpCode = GO_ONLINE OrElse piOpCode = GO_ONLINEKEPP OrElse piOpCode = CYVORIA_GO_ONLINE Then
            PasswordStr = PadN(RTrim(PasswordStr) + vbCr, 7)
            k = 0
            For J As Int16 = 1 To Len(PasswordStr)
                k += 1
                PasswordLen += 1
                IntVal = AscB(CChar(Mid(PasswordStr, k, 1)))
                OpCodeInt = OpCodeInt + IntVal
                ' A byte value of 16 is written twice. The extra copy counts toward both the
                ' length and the checksum, and k skips past it.
                If IntVal = 16 Then
                    PasswordStr = Left(PasswordStr, k) & Chr(16) & Mid(PasswordStr, k + 1)
                    OpCodeInt = OpCodeInt + 16
                    k += 1
                    PasswordLen += 1
                End If
            Next J
        Else
            PasswordStr = Nothing
        End If

        ' PasswordLen starts at 9, so with no password these bytes are 9 and 0. Their sum is added
        ' to the checksum before the final checksum is split.
        ChkSumInt = PasswordLen Mod 256
        SerNumInt = PasswordLen \ 256 Mod 256
        OpCodeInt = OpCodeInt + ChkSumInt + SerNumInt

        ChkSumStr = ChrW(ChkSumInt)
        If ChkSumInt = 16 Then
            ChkSumStr += Chr(16)
            OpCodeInt = OpCodeInt + 16
        End If
        ChkSumStr += ChrW(SerNumInt)
        If SerNumInt = 16 Then
            ChkSumStr += Chr(16)
            OpCodeInt = OpCodeInt + 16
        End If
        ' The low and high bytes of the running sum are appended last. Doubling a 16 here does not
        ' change the sum, because it has already been taken.
        ChkSumInt = OpCodeInt Mod 256
        SerNumInt = OpCodeInt \ 256 Mod 256
        ChkSumStr += ChrW(ChkSumInt)
        If ChkSumInt = 16 Then
            ChkSumStr += Chr(16)
        End If
        ChkSumStr += ChrW(SerNumInt)
        If SerNumInt = 16 Then
            ChkSumStr += Chr(16)
        End If
        txData = Chr(16) + Chr(2) + SerNumStr + ChrW(piOpCode) + PasswordStr + Chr(16) + Chr(3) + ChkSumStr

        oldGsAssembleDataPackage = txData

    End Function

    ''' <summary>
    ''' If no panel with this serial is already assigned to this server, moves that panel, and every
    ''' non-deleted panel whose CommsMasterPanel_ID points to it, onto CommsID. Failures are logged
    ''' only.
    ''' </summary>
    Private Sub AmazonUpdateCommsServer(ReverseIPSerialNumber As String)
        Try
            Dim sql As String = "IF NOT EXISTS (SELECT TOP 1 ID FROM [Panel] WHERE SerialNumber = @SerialNumber AND CommsLocation = @CommsID) " &
                                "UPDATE [Panel] SET CommsLocation = @CommsID FROM [Panel] WHERE [Panel].Deleted = 0 AND (SerialNumber = @SerialNumber OR CommsMasterPanel_ID = (SELECT TOP 1 ID FROM [Panel] WHERE Deleted = 0 AND SerialNumber = @SerialNumber)) "

            Using conn As System.Data.Common.DbConnection = DAL.Common.GetNewConnection,
                cmd As System.Data.Common.DbCommand = DAL.Common.GetNewCommand(sql, conn)
                cmd.Parameters.Add(DAL.Common.CreateParameterWithValue("@CommsID", DbDataType.UniqueIdentifier, 16, CommsID))
                cmd.Parameters.Add(DAL.Common.CreateParameterWithValue("@SerialNumber", DbDataType.NVarChar, 50, ReverseIPSerialNumber))
                conn.Open()
                cmd.ExecuteNonQuery()
                conn.Close()
            End Using
        Catch ex As Exception
            EventLog1.WriteEntry("Failed to update update comms server")
        End Try
    End Sub
    ''' <summary>
    ''' Runs on the one-shot timer. Each pass starts a thread for each new IPList entry, then runs
    ''' the periodic status and cleanup calls. It never re-enters, because the timer is restarted
    ''' only in Finally.
    ''' </summary>
    Private Sub MainLoop()
        Try
            If IPList IsNot Nothing Then

                SyncLock IPList
                    For Each item In IPList.Where(Function(x) Not CurrentIPThreads.Contains($"{x.ACUIP}:{x.ACUPort}"))
                        ' The key is added before the thread starts, so the next pass skips this
                        ' entry even if the thread has not begun.
                        CurrentIPThreads.Add($"{item.ACUIP}:{item.ACUPort}")
                        Dim t As New Thread(Sub() Process(item))
                        t.Start()
                    Next
                End SyncLock

                ' Runs on every pass once IPList exists, whether or not any panel is connected.
                PanelStatusNotCommunicating()
                JallaTra.Comms.DeleteFailedServerPackages()
            End If
        Catch ex As Exception
        Finally
            ' The 1-second sleep plus the 1-second timer interval spaces passes about 2 seconds
            ' apart, even after an exception.
            Thread.Sleep(1000)
            maintimer.Start()
        End Try


    End Sub

    ' Uses a structure to keep info on IP and associated Serial, encryption vector, and Socket handle
    Private Sub Process(ipItem As IPListType)
        Try

            Socket = New Chilkat.Socket
            Socket = ipItem.ACUSocket

            adapter = DAL.Common.GetNewDataAdapter()
            usingnic = True

            Socket.MaxReadIdleMs = SendRecWaitTimer
            Socket.MaxSendIdleMs = 5000
            TryInactivePanels = DateTime.UtcNow

            ' Called once per connection with the master panel's ID and its current remote IP.
            UpdateIPAddress(ipItem.Master_ID, ipItem.ACUIP)

            Do While Not exitloop

                ' The disconnected branch is the only exit apart from exitloop or an exception.
                If Socket.IsConnected Then
                    Dim tt As DateTime = TryInactivePanels
                    ' CheckInactive is true on one pass and then false until 4 minutes have
                    ' passed. Example: a check at 10:00 sets the next check to 10:04.
                    If tt > DateTime.UtcNow Then
                        CheckInactive = False
                    Else
                        TryInactivePanels = DateTime.UtcNow.AddMinutes(4)
                        CheckInactive = True
                    End If

                    ' The thread-level encryption fields are restored from the entry before any
                    ' traffic and written back after it, so the state carries over between passes.
                    ThreadEncryptVector = ipItem.encryptVector
                    ThreadDecryptVector = ipItem.decryptVector

                    encHandle = ipItem.IPencHandle
                    ProcessPackage(ipItem.Master_ID, ipItem.Site_ID)

                    Dim acuList() As ACUListType = Nothing
                    LoadACUList(ipItem.Master_ID, ipItem.Site_ID, acuList)
                    GetTrans(ipItem.Site_ID, acuList)

                    ipItem.encryptVector = ThreadEncryptVector
                    ipItem.decryptVector = ThreadDecryptVector
                    ipItem.IPencHandle = encHandle
                    ' Example: a SendRecWaitTimer of 10000 gives a 5000 ms pause between passes.
                    System.Threading.Thread.Sleep(SendRecWaitTimer / 2)

                Else
                    EventLog1.WriteEntry($"IP No Longer Connected: {ipItem.ACUIP}:{ipItem.ACUPort}")
                    ' Removing both the key and the entry under the lock lets a reconnection from
                    ' the same IP and port be registered and given a new thread.
                    SyncLock IPList
                        If CurrentIPThreads.Contains($"{ipItem.ACUIP}:{ipItem.ACUPort}") Then
                            CurrentIPThreads.Remove($"{ipItem.ACUIP}:{ipItem.ACUPort}")
                        End If

                        Dim index As Integer = IPList.ToList.FindIndex(Function(x) x.ACUIP = ipItem.ACUIP AndAlso x.ACUPort = ipItem.ACUPort)
                        If index >= 0 Then IPList.RemoveAt(index)
                    End SyncLock
                    Socket.Dispose()
                    Exit Sub
                End If
            Loop
        Catch ex As Exception
            ' An exception ends the thread without removing its CurrentIPThreads key or IPList
            ' entry.
            EventLog1.WriteEntry($"Process: {ex.Message}")
        End Try
    End Sub

End Class
