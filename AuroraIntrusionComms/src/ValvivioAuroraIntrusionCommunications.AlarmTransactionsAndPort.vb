' Polls one alarm panel, the first entry of ICUL, over the shared Socket and records its
' communication health in the database. ProcessAlarmTransactions first calls OpenNICPort to
' connect or reconnect. It then counts failed polls, inserts Alarm rows when that count crosses
' thresholds or recovers, updates the panel's DeviceStatus row and hands off to GetData.
' OpenNICPort reuses the Socket when it already targets the panel's address and otherwise replaces
' the connection. The remaining helpers pad strings, wait for received bytes, look up user
' descriptions and send checksummed strings on the same Socket.
Imports System.Exception
Imports System.ServiceProcess
Imports System.Runtime.InteropServices.RuntimeEnvironment
Imports System.ComponentModel
Imports System.ComponentModel.Design
Imports System.Data.SqlClient
Imports System.Threading
Imports Chilkat
Imports AuroraIntrusionComms.DAL

Partial Friend Class ValvivioAuroraIntrusionCommunications
    Inherits System.ServiceProcess.ServiceBase

    Public Sub ProcessAlarmTransactions()
        ' Any error skips the rest of the poll and is logged. That includes the DeviceStatus
        ' update, so the count change is lost for that poll.
        On Error GoTo procerr
        ' Connecting first means the IsConnected test below reflects this poll's connection
        ' attempt rather than the previous one.
        OpenNICPort(ICUL(0))

        Dim StatusUpd As String = String.Empty
        Dim PolledUpd As String = String.Empty

        If Not Socket.IsConnected Then
            ' Each failed poll adds one. For example, an outage takes the count to 10, which
            ' inserts a type 99 row, and then to 20, which inserts a type 98 row and sets Status
            ' 2. The next failure makes it 21, which matches neither case and is clamped back to
            ' 20, so each threshold inserts only once per outage.
            ICUL(0).CommsErrorCount += 1
            If ICUL(0).CommsErrorCount = 10 Then

                Dim SQL As String
                SQL = "INSERT INTO Alarm (ID, Site_ID, Panel_ID, TransType, [DateTime], Status, Type, DeviceType, Device_Number) " & _
                      "VALUES (NEWID(), @Site_ID, @Panel_ID, 99, @DateTime, 'N', 1, 6, @Device_Number)"

                Using cn As Common.DbConnection = DAL.Common.GetNewConnection
                    Using cm As Common.DbCommand = DAL.Common.GetNewCommand(SQL, cn)
                        cm.Parameters.Add(DAL.Common.CreateParameterWithValue("@Site_ID", DbDataType.UniqueIdentifier, 16, ICUL(0).Site_ID))
                        cm.Parameters.Add(DAL.Common.CreateParameterWithValue("@Panel_ID", DbDataType.UniqueIdentifier, 16, ICUL(0).ID))
                        cm.Parameters.Add(DAL.Common.CreateParameterWithValue("@DateTime", DbDataType.DateTime, 8, DateTime.UtcNow))
                        cm.Parameters.Add(DAL.Common.CreateParameterWithValue("@Device_Number", DbDataType.Int, 4, ICUL(0).Number))

                        cn.Open()
                        cm.ExecuteNonQuery()
                        cn.Close()
                    End Using
                End Using
            ElseIf ICUL(0).CommsErrorCount = 20 Then

                Dim SQL As String
                SQL = "INSERT INTO Alarm (ID, Site_ID, Panel_ID, TransType, [DateTime], Status, Type, DeviceType, Device_Number) " & _
                    "VALUES (NEWID(), @Site_ID, @Panel_ID, 98, @DateTime, 'N', 1, 6, @Device_Number)"

                Using cn As Common.DbConnection = DAL.Common.GetNewConnection
                    Using cm As Common.DbCommand = DAL.Common.GetNewCommand(SQL, cn)
                        cm.Parameters.Add(DAL.Common.CreateParameterWithValue("@Site_ID", DbDataType.UniqueIdentifier, 16, ICUL(0).Site_ID))
                        cm.Parameters.Add(DAL.Common.CreateParameterWithValue("@Panel_ID", DbDataType.UniqueIdentifier, 16, ICUL(0).ID))
                        cm.Parameters.Add(DAL.Common.CreateParameterWithValue("@DateTime", DbDataType.DateTime, 8, DateTime.UtcNow))
                        cm.Parameters.Add(DAL.Common.CreateParameterWithValue("@Device_Number", DbDataType.Int, 4, ICUL(0).Number))

                        cn.Open()
                        cm.ExecuteNonQuery()
                        cn.Close()
                    End Using
                End Using

                ' Status is changed, and added to the DeviceStatus update, only on a transition,
                ' so an unchanged status leaves that column untouched.
                If ICUL(0).Status <> 2 Then
                    StatusUpd = ", Status = 2"
                    ICUL(0).Status = 2
                    ICUL(0).CommsErrorCount = 20
                End If

            End If
            If ICUL(0).CommsErrorCount > 20 Then ICUL(0).CommsErrorCount = 20
        Else
            If ICUL(0).Status <> 0 Then
                StatusUpd = ", Status = 0"
                ICUL(0).Status = 0
            End If

            ' Only an outage that reached 20 failed polls inserts a type 97 row on recovery;
            ' shorter outages just reset the count.
            If ICUL(0).CommsErrorCount >= 20 Then
                Dim SQL As String
                SQL = "INSERT INTO Alarm (ID, Site_ID, Panel_ID, TransType, [DateTime], Status, Type, DeviceType, Device_Number) " & _
                      "VALUES (NEWID(), @Site_ID, @Panel_ID, 97, @DateTime, 'N', 1, 6, @Device_Number)"

                Using cn As Common.DbConnection = DAL.Common.GetNewConnection
                    Using cm As Common.DbCommand = DAL.Common.GetNewCommand(SQL, cn)
                        cm.Parameters.Add(DAL.Common.CreateParameterWithValue("@Site_ID", DbDataType.UniqueIdentifier, 16, ICUL(0).Site_ID))
                        cm.Parameters.Add(DAL.Common.CreateParameterWithValue("@Panel_ID", DbDataType.UniqueIdentifier, 16, ICUL(0).ID))
                        cm.Parameters.Add(DAL.Common.CreateParameterWithValue("@DateTime", DbDataType.DateTime, 8, DateTime.UtcNow))
                        cm.Parameters.Add(DAL.Common.CreateParameterWithValue("@Device_Number", DbDataType.Int, 4, ICUL(0).Number))

                        cn.Open()
                        cm.ExecuteNonQuery()
                        cn.Close()
                    End Using
                End Using
            End If
            ICUL(0).CommsErrorCount = 0
            ' LastPolled is written only on a connected poll, as UTC text in a sortable format
            ' placed directly in the SQL.
            PolledUpd = String.Format(", LastPolled = '{0}' ", Format(DateTime.UtcNow, "yyyy-MM-dd HH:mm:ss"))
        End If

        Using cn As Common.DbConnection = DAL.Common.GetNewConnection
            ' PolledUpd and StatusUpd are each either empty or start with a comma, so the SET list
            ' stays valid in every combination, e.g. "SET CommsErrorCount = @CommsErrorCount ,
            ' LastPolled = '...'  , Status = 0".
            Using cm As Common.DbCommand = DAL.Common.GetNewCommand(String.Format("UPDATE DeviceStatus " & _
                                                                       "SET CommsErrorCount = @CommsErrorCount " & _
                                                                       "{0} {1} " & _
                                                                       "WHERE DeviceStatus.Device_ID = @Panel_ID ", PolledUpd, StatusUpd), cn)
                cm.Parameters.Add(DAL.Common.CreateParameterWithValue("@Panel_ID", DbDataType.UniqueIdentifier, 16, ICUL(0).ID))
                ' A zero count is stored as NULL rather than as "0"; other counts are sent as
                ' text.
                cm.Parameters.Add(DAL.Common.CreateParameterWithValue("@CommsErrorCount", DbDataType.VarChar, 4, If(ICUL(0).CommsErrorCount <> 0, ICUL(0).CommsErrorCount.ToString, DBNull.Value)))

                cn.Open()
                cm.ExecuteNonQuery()
                cn.Close()
            End Using
        End Using

        GetData(False)
        Exit Sub


procerr:
        ' Only the error description is logged, and GetData is not called on this path.
        EventLog1.WriteEntry("ProcessAlarmTransactions failed: " & Err.Description, EventLogEntryType.Error)
        Exit Sub

    End Sub

    ''' <summary>
    ''' When Socket already targets the ICU's IP and port, it reconnects only if the link dropped.
    ''' Otherwise it closes any connection to another address, unlocks the component if needed,
    ''' connects and calls GetData(True). Connection failures are not raised, so callers check
    ''' Socket.IsConnected afterwards.
    ''' </summary>
    Public Sub OpenNICPort(ByRef ICU As ICUListType)
        Dim bAutoReconnect As Boolean = False
        Dim maxWaitMillisec As Short
        Dim success As Boolean
        ' 5000 fits in a Short, whose limit is 32767; the same wait bounds both connect and close.
        maxWaitMillisec = (5000)

        If Socket.RemoteIpAddress = ICU.IP AndAlso Socket.RemotePort = ICU.Port Then
            If Not Socket.IsConnected Then
                Socket.StringCharset = "ASCII"
                success = Socket.Connect(ICU.IP, ICU.Port, bAutoReconnect, maxWaitMillisec)
                ' For this panel type a successful connect is followed by "@", the account number,
                ' "!V2", space padding and a carriage return.
                If ICU.Type = ICU_ENUM.ETHERNET_NET232_UDM Then
                    If success = True Then
                        Socket.SendString("@" & ICU.AccountNumber & "!V2        " & vbCr)
                    End If
                End If
                Socket.MaxReadIdleMs = SendRecWaitTimer
                Socket.MaxSendIdleMs = 5000
            End If
        Else
            If Socket.IsConnected = True Then
                Socket.Close((maxWaitMillisec))
            End If

            ' Unlocking is attempted only when the component is not already unlocked; if it fails,
            ' the method returns without connecting.
            If Socket.IsUnlocked = True Then
                success = True
            Else
                success = Socket.UnlockComponent(kUnlock)
            End If
            If Not success Then
                GoTo ConnectErr
            End If

            Socket.StringCharset = "ASCII"
            success = Socket.Connect(ICU.IP, ICU.Port, bAutoReconnect, maxWaitMillisec)
            If ICU.Type = ICU_ENUM.ETHERNET_NET232_UDM Then
                If success = True Then
                    Socket.SendString("@" & ICU.AccountNumber & "!V2        " & vbCr)
                End If
            End If
            Socket.MaxReadIdleMs = SendRecWaitTimer
            Socket.MaxSendIdleMs = 5000
            ' GetData(True) runs only after switching to a different address, not after a plain
            ' reconnect to the same one.
            GetData(True)
        End If


        If Socket.IsConnected Then
        End If

        Exit Sub

ConnectErr:
        Exit Sub
    End Sub

    ''' <summary>
    ''' Right-trims pstr, then pads with spaces or truncates to exactly swidth characters: a width
    ''' of 5 turns "ab  " into "ab   " and "abcdefg" into "abcde".
    ''' </summary>
    Public Function Padblank(ByRef swidth As Integer, ByRef pstr As String)
        On Error GoTo Padblankerr
        Dim result As String = RTrim(pstr)
        If (Len(result) < swidth) Then
            Padblank = result + Space(swidth - Len(result))
        Else
            Padblank = Left(result, swidth)
        End If
        Exit Function
Padblankerr:
    End Function

    Public Sub GetDSCResponse()
        On Error GoTo dscerror
        Dim Idx As Integer = 0
        ' Waits at most six LongSleep intervals for any received bytes, calling GetData(False)
        ' after each sleep, and stops as soon as CommLoc is non-zero.
        Do While CommLoc() = 0 And Idx < 6
            Thread.Sleep(LongSleep)
            GetData(False)
            Idx += 1
        Loop
        Exit Sub
dscerror:
        Exit Sub
    End Sub

    Public Function GetDSCUserDescription(ByVal thisdscusercode As String, ByVal Panel_ID As Guid) As String
        On Error GoTo getdesc
        Dim retstr As String

        Using cn As Common.DbConnection = DAL.Common.GetNewConnection
            ' Only the first matching row is read.
            Using cm As Common.DbCommand = DAL.Common.GetNewCommand("SELECT Description FROM IntrusionUser WITH (NOLOCK) WHERE Panel_ID = @Panel_ID AND Number = @Number ", cn)
                cm.Parameters.Add(DAL.Common.CreateParameterWithValue("@Panel_ID", DbDataType.UniqueIdentifier, 16, Panel_ID))
                ' A non-numeric user code makes CInt throw, which jumps to getdesc and returns an
                ' empty string.
                cm.Parameters.Add(DAL.Common.CreateParameterWithValue("@Number", DbDataType.Int, 4, CInt(thisdscusercode)))
                cn.Open()
                Using myReader As Common.DbDataReader = cm.ExecuteReader
                    If myReader.HasRows Then
                        myReader.Read()
                        retstr = Trim(myReader.Item("Description"))
                        Return retstr
                    Else
                        ' Without a matching user row the code itself is returned, so "05" gives
                        ' "USER # 05".
                        retstr = "USER # " & thisdscusercode
                        Return retstr
                    End If
                End Using
            End Using
        End Using

        Exit Function
getdesc:
        Return ""
    End Function

    Public Function CommLoc() As Long
        ' This function checks status of chars received so far
        On Error Resume Next
        Dim tmpStr As Long
        ' If reading ReceivedCount fails, Resume Next leaves tmpStr at 0, so callers see no data
        ' rather than an error.
        tmpStr = Socket.ReceivedCount
        CommLoc = tmpStr
        On Error GoTo 0
        Exit Function

    End Function

    Public Sub CommPrint(ByVal psWhat As String)
        ' This procedure sends a string to the comm port
        ' with the appropriate checksum appended to it.
        On Error Resume Next
        Dim i As Integer
        Dim iSum As Long
        Dim sCkSum As String

        iSum = 0
        ' Sums the character codes of every character in the string.
        For i = 1 To Len(psWhat)
            iSum = iSum + Asc(Mid(psWhat, i, 1))
        Next i

        ' Keeps the low byte of the sum as two uppercase hex digits: "AB" sums to 131, giving
        ' "83"; a sum of 300 gives 44, or "2C"; and a sum of 5 gives "05" through the zero
        ' padding.
        sCkSum = Right("00" & Hex(iSum Mod 256), 2)
        ' The two checksum digits follow the text, then CR LF, so "AB" is sent as "AB83" plus CR
        ' LF.
        psWhat = psWhat & Mid(sCkSum, 1, 1) & Mid(sCkSum, 2, 1) & vbCr & vbLf
        Socket.SendString(psWhat)
        On Error GoTo 0
    End Sub

End Class
