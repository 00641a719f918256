' Builds group-data packages for upload to the panels, checks panel status over a serial or
' network link, reads per-byte lock states from a panel reply, and writes audit and alarm rows to
' the database. Both package builders read UpldGroupArray column by column, taking one byte from
' each group per column. Each doubles byte 16 and keeps a running checksum, and callers get the
' checksum back by reference. GetStatus opens the port and calls CheckStatus to exchange a status
' packet. It then counts consecutive failures on the panel record, raises alarms at fixed counts,
' and writes the count, poll time and status to DeviceStatus. PollDoorStatus sends a prepared
' package and turns the reply into a two-letter code per byte.
Imports System.Xml.XPath
Imports System.Text
Imports System.Net.Sockets
Imports System.Security.Cryptography
Imports System.ServiceProcess
Imports System.Net.Mail
Imports Microsoft.VisualBasic
Imports Microsoft.VisualBasic.DateAndTime
Imports Microsoft.VisualBasic.ControlChars
Imports Comms.DAL
Imports System.Configuration.Install
Imports Microsoft.Win32

Partial Friend Class ValvivioBrivoNo
    Inherits System.ServiceProcess.ServiceBase

    ''' <summary>
    ''' Alarm TransType 99, written and sent by GetStatus when the failure count reaches
    ''' SETPANEL_ACUNAME.
    ''' </summary>
    Public Const ENTER_COMMAND As Integer = 99
    ''' <summary>
    ''' Count of consecutive failed polls at which GetStatus marks a panel as status 2. The stored
    ''' count is also capped at this value.
    ''' </summary>
    Public Const SETPANEL_DOORTIMER2 As Integer = 20
    ''' <summary>
    ''' Number of columns that CreateGroupPackage packs in each turn.
    ''' </summary>
    Public Const READERDIAG_ENTRY As Integer = 64

    ''' <summary>
    ''' Packs a 64-column slice of the first eight group strings, selected by XTurn. Within each
    ''' column it emits one byte per group, so with no escapes the result is 64 × 8 = 512 bytes. For
    ''' example, XTurn = 2 covers columns 129 to 192.
    ''' </summary>
    Public Sub CreateGroupPackage(ByRef SendPkg As String, ByRef PKgLen As Integer, ByRef PkgChkSum As Long, ByVal XTurn As Integer)
        Dim LCount As Integer
        Dim GrpCount As Integer
        Dim Xgrouparray(7) As String
        Dim tmpchr As Integer
        Dim ChrCount As Integer
        Dim CompLimit As Integer

        ' Any of the eight slots that UpldGroupArray does not fill stays as 512 zero characters.
        For LCount = 0 To 7
            Xgrouparray(LCount) = New String(ChrW(CInt("000")), 512)
        Next LCount

        SendPkg = Nothing
        PKgLen = 0
        PkgChkSum = 0

        GrpCount = 0
        ' This upper bound also decides, in the packing loop, which group slots count as present.
        CompLimit = UBound(UpldGroupArray)
        For LCount = 0 To CompLimit
            ' At most eight groups go into one package. Any further entries in UpldGroupArray are
            ' ignored here.
            If GrpCount = 8 Then Exit For
            GrpCount = GrpCount + 1
            Xgrouparray(GrpCount - 1) = UpldGroupArray(LCount)
        Next LCount

        For LCount = 1 + XTurn * READERDIAG_ENTRY To READERDIAG_ENTRY + XTurn * READERDIAG_ENTRY
            For ChrCount = 0 To 7
                tmpchr = AscB(Mid(Xgrouparray(ChrCount), LCount, 1))
                ' Slots above the array's upper bound are sent as zero. With only three groups
                ' (bound 2), slots 3 to 7 give byte 0 in every column.
                If ChrCount > CompLimit Then tmpchr = 0
                Select Case tmpchr
                    Case 0
                        SendPkg = SendPkg & Chr(0)
                        PkgChkSum = PkgChkSum + 0
                    Case 1 To 254
                        SendPkg = SendPkg & ChrW(tmpchr)
                        PkgChkSum = PkgChkSum + tmpchr
                        ' A data byte of 16 is sent twice, and both copies count toward the length
                        ' and the checksum. So a column containing one 16 adds 9 bytes, not 8.
                        If tmpchr = 16 Then
                            SendPkg = SendPkg & ChrW(tmpchr)
                            PkgChkSum = PkgChkSum + tmpchr
                            PKgLen = PKgLen + 1
                        End If
                    ' Any value outside 0 to 254 is sent as 255.
                    Case Else
                        SendPkg = SendPkg & ChrW(255)
                        PkgChkSum = PkgChkSum + 255
                End Select
                PKgLen = PKgLen + 1
            Next ChrCount
        Next LCount
    End Sub
    ''' <summary>
    ''' Packs bytes from UpldGroupArray entries 0 to SETPANEL_GROUPUPDATE, one column at a time,
    ''' starting at the column after GroupIndex. It stops once the package reaches 820 bytes.
    ''' GroupIndex comes back as the last column packed, so the next call resumes from there. It
    ''' comes back as -1 when the columns are exhausted.
    ''' </summary>
    Public Sub CreateElevGroupPackage(ByRef SPkg As String, ByRef PKgLen As Integer, ByRef PkgChkSum As Long, ByRef GroupIndex As Integer, ByRef ElevType As Integer)
        Dim LCount As Integer
        Dim ChrCount As Integer
        Dim tmpchr As Integer
        Dim firstelement As Integer

        firstelement = GroupIndex + 1
        SPkg = Nothing
        PKgLen = 0
        PkgChkSum = 0

        ' Columns are 1-based positions into 512-character strings.
        For LCount = firstelement To 512
            For ChrCount = 0 To SETPANEL_GROUPUPDATE
                tmpchr = AscB(Mid(UpldGroupArray(ChrCount), LCount, 1))
                Select Case tmpchr
                    Case 0
                        SPkg = SPkg & Chr(0)
                        PkgChkSum = PkgChkSum + 0
                    Case 1 To 254
                        SPkg = SPkg & ChrW(tmpchr)
                        PkgChkSum = PkgChkSum + tmpchr
                        ' Byte 16 is doubled here as well, so one column can add more bytes than
                        ' there are groups.
                        If tmpchr = 16 Then
                            SPkg = SPkg & ChrW(tmpchr)
                            PkgChkSum = PkgChkSum + tmpchr
                            PKgLen = PKgLen + 1
                        End If
                    Case Else
                        SPkg = SPkg & ChrW(255)
                        PkgChkSum = PkgChkSum + 255
                End Select
                PKgLen = PKgLen + 1
            Next ChrCount
            ' The length is checked only after a whole column, so a package can pass 820 by up to
            ' one column's bytes.
            If PKgLen >= 820 Then
                GroupIndex = LCount
                Exit For
            End If
        Next LCount

        ' When the loop runs to the end, LCount is 513 and GroupIndex becomes -1. A break at
        ' column 512 also gives -1, since no columns remain.
        If LCount >= 512 Then
            GroupIndex = -1
        End If
    End Sub

    ''' <summary>
    ''' Writes a Comms entry to SystemTransaction. Any failure goes to the event log and is not
    ''' rethrown.
    ''' </summary>
    ' ProcessPackage, shared with GalriVex, logs with the site's Guid.
    Private Sub WriteSystemLog(ByVal Site_ID As Guid, ByVal SysTransType As Integer, ByVal Description As String)
        ' Passes the Guid's text form, so this entry always takes the branch that includes
        ' Site_ID.
        WriteSystemLog(Site_ID.ToString, SysTransType, Description)
    End Sub

    Private Sub WriteSystemLog(ByVal Site_ID As String, ByVal SysTransType As Integer, ByVal Description As String)
        Dim connection As System.Data.Common.DbConnection = Nothing
        Try
            ' A missing description is stored as an empty string rather than NULL.
            If Description = vbNullString Then
                Description = String.Empty
            End If

            Dim SqlString As String
            ' In VB, both Nothing and "" compare equal to vbNullString, so either one leaves
            ' Site_ID out of the insert. A non-empty value must parse as a Guid, or New Guid
            ' throws into the Catch below.
            If Site_ID = vbNullString Then
                SqlString = "INSERT INTO SystemTransaction (ID, TransactionDate,  Type, ObjectType, ObjectString, ValvivioPrincipal_ID,  Workstation,  DescriptionFormat) " &
  "VALUES (NEWID(), @DateTime, @SysTransType, 'Comms', @MachineName, 'afcba8ca-6327-4e6b-b7a5-dc04c7df884b', @MachineName, @Description)"
            Else
                SqlString = "INSERT INTO SystemTransaction (ID,  Site_ID,  TransactionDate,  Type, ObjectType, ObjectString, ValvivioPrincipal_ID,  Workstation,  DescriptionFormat) " &
  "VALUES (NEWID(), @Site_ID, @DateTime, @SysTransType, 'Comms', @MachineName, 'afcba8ca-6327-4e6b-b7a5-dc04c7df884b', @MachineName, @Description)"
            End If

            connection = DAL.Common.GetNewConnection
            command = DAL.Common.GetNewCommand(SqlString, connection)

            If Site_ID <> vbNullString Then command.Parameters.Add(DAL.Common.CreateParameterWithValue("@Site_ID", DbDataType.UniqueIdentifier, 16, New Guid(Site_ID)))
            ' The time is taken in UTC and passed as formatted text, not as a Date.
            command.Parameters.Add(DAL.Common.CreateParameterWithValue("@DateTime", DbDataType.DateTime, 8, Format(Now.ToUniversalTime, "yyyy-MM-dd HH:mm:ss")))
            command.Parameters.Add(DAL.Common.CreateParameterWithValue("@SysTransType", DbDataType.Int, 4, SysTransType))
            command.Parameters.Add(DAL.Common.CreateParameterWithValue("@MachineName", DbDataType.NVarChar, -1, Environment.MachineName))
            command.Parameters.Add(DAL.Common.CreateParameterWithValue("@Description", DbDataType.NVarChar, -1, Description))

            command.Connection.Open()
            command.ExecuteNonQuery()
            command.Connection.Close()
        Catch ex As Exception
            EventLog1.WriteEntry("Failed to write system Log", EventLogEntryType.Error)
            EventLog1.WriteEntry(ex.Message)
        Finally
            ' The connection is disposed even when the insert fails.
            If connection IsNot Nothing Then connection.Dispose()
        End Try
    End Sub
    ''' <summary>
    ''' Sends one status request to Panel and reads the reply into its flags. ComErr ends as 0 on
    ''' success, -3 if the send failed, or -1 for a dropped socket, failed receive, empty reply or
    ''' failed verification.
    ''' </summary>
    Private Sub CheckStatus(ByRef Panel As ACUListType, ByRef ComErr As Integer)
        Dim ResponseStr As String
        Dim PktInLen As Long

        ' The flags are cleared first, so any early exit leaves the panel showing no alarms, no
        ' transactions and no response.
        Panel.HasAlarms = False
        Panel.HasTransactions = False
        Panel.GotStatusResponse = False
        ' The request command depends on IsCYVORIA. The same choice is passed to VerifyData, so
        ' the check matches the request that was sent.
        ResponseStr = GsAssembleDataPackage(If(IsCYVORIA, CYVORIA_CHECK_STATUS, CHECK_STATUS), Panel.Serial, "")
        ' On a network link that is already disconnected, nothing is sent.
        If (usingnic AndAlso (Not Socket.IsConnected)) Then
            ComErr = -1
            Exit Sub
        End If
        Senddata(ResponseStr, ComErr)
        ' A send failure of -3 skips the receive and is returned unchanged.
        If ComErr <> -3 Then
            ReceiveDataPkg(ResponseStr, PktInLen, ComErr, False)
            If ComErr = -3 Then
                ComErr = -1
                Exit Sub
            End If
            If Len(ResponseStr) > 0 Then
                VerifyData(ResponseStr, PktInLen, If(IsCYVORIA, CYVORIA_CHECK_STATUS, CHECK_STATUS), ComErr)
                If ComErr <> 0 Then
                    ResponseStr = Nothing
                    ComErr = -1
                    Exit Sub
                End If
                ' Only a reply that starts with F or T counts as a status response. For example,
                ' "TF" followed by byte 1 sets HasAlarms, leaves HasTransactions false and sets
                ' TransactionLength.
                If Mid(ResponseStr, 1, 1) = "F" Or Mid(ResponseStr, 1, 1) = "T" Then
                    Panel.GotStatusResponse = True
                    If Mid(ResponseStr, 1, 1) = "T" Then
                        Panel.HasAlarms = True
                    End If
                    If Mid(ResponseStr, 2, 1) = "T" Then Panel.HasTransactions = True
                    If ResponseStr.Length >= 3 Then
                        If AscB(Mid(ResponseStr, 3, 1)) = 1 Then
                            Panel.TransactionLength = SETPANEL_NEWPASSWORD
                        End If
                    End If
                End If
            Else
                ComErr = -1
            End If
        End If
    End Sub
    ''' <summary>
    ''' Polls one panel and records the result. A failure adds to CommsErrorCount, and a success
    ''' resets it. Alarm rows and OutputModuleSettings messages are raised at set counts, and the
    ''' DeviceStatus row is updated.
    ''' </summary>
    Public Sub GetStatus(ByRef Site_ID As Guid, ByRef Panel As ACUListType, ByRef ComErr As Integer)
        On Error GoTo L1
        ' From here on, any runtime error, including in the database writes, is skipped and
        ' execution continues with the next statement.
        On Error Resume Next

        ComErr = 0
        Dim LastPolledSql As String = Nothing
        Dim DoorSql As String = Nothing

        ' Connection type 1 uses the network address and port. Any other value opens a serial port
        ' at the panel's speed.
        If Panel.ACUConnectionType = 1 Then
            OpenNICPort(Panel.ACUIP, Site_ID, Panel.ACUPort)
        Else
            OpenComPort(Panel.ACUPort, Panel.ACUPortSpeed, Site_ID)
        End If

        CheckStatus(Panel, ComErr)

        ' For a panel with status 3, counting and alarms are skipped, and only LastPolled is
        ' updated unless the poll returned -1.
        If Panel.ACUStatus <> 3 Then
            ' Any nonzero ComErr is treated as a failure.
            If ComErr Then
                Panel.CommsErrorCount += 1

                ' This alarm fires only on the poll that brings the count to exactly
                ' SETPANEL_ACUNAME.
                If Panel.CommsErrorCount = SETPANEL_ACUNAME Then
                    Dim DateTime As Date = Date.UtcNow

                    Dim stringbuilder As String = "INSERT INTO Alarm (ID, Site_ID, Panel_ID, TransType, [DateTime], Status, Type, DeviceType, Device_Number) " & _
            "VALUES (NEWID(), @Site_ID, @Panel_ID, 99, @DateTime, 'N', 1, 6, @Device_Number)"

                    Using connection As System.Data.Common.DbConnection = DAL.Common.GetNewConnection(), _
                          command As System.Data.Common.DbCommand = DAL.Common.GetNewCommand(stringbuilder, connection)

                        command.Parameters.Add(DAL.Common.CreateParameterWithValue("@Site_ID", DbDataType.UniqueIdentifier, 16, Site_ID))
                        command.Parameters.Add(DAL.Common.CreateParameterWithValue("@Panel_ID", DbDataType.UniqueIdentifier, 16, Panel.ID))
                        command.Parameters.Add(DAL.Common.CreateParameterWithValue("@DateTime", DbDataType.DateTime, 8, DateTime))
                        command.Parameters.Add(DAL.Common.CreateParameterWithValue("@Device_Number", DbDataType.Int, 4, Panel.Number))

                        connection.Open()
                        command.ExecuteNonQuery()
                        connection.Close()
                    End Using

                    OutputModuleSettings.Send(ENTER_COMMAND, DateTime, Panel.Number, Panel.Name, Nothing, Panel.ID, Panel.Name, Panel.Site_ID, Panel.SiteCustomID, Panel.SiteName, Nothing, _
    String.Empty, Nothing, String.Empty, String.Empty, String.Empty, String.Empty)
                ElseIf Panel.CommsErrorCount = SETPANEL_DOORTIMER2 Then
                    Dim DateTime As Date = Date.UtcNow

                    Dim stringbuilder As String = "INSERT INTO Alarm (ID, Site_ID, Panel_ID, TransType, [DateTime], Status, Type, DeviceType, Device_Number) " & _
            "VALUES (NEWID(), @Site_ID, @Panel_ID, 98, @DateTime, 'N', 1, 6, @Device_Number)"

                    Using connection As System.Data.Common.DbConnection = DAL.Common.GetNewConnection(), _
                          command As System.Data.Common.DbCommand = DAL.Common.GetNewCommand(stringbuilder, connection)

                        command.Parameters.Add(DAL.Common.CreateParameterWithValue("@Site_ID", DbDataType.UniqueIdentifier, 16, Site_ID))
                        command.Parameters.Add(DAL.Common.CreateParameterWithValue("@Panel_ID", DbDataType.UniqueIdentifier, 16, Panel.ID))
                        command.Parameters.Add(DAL.Common.CreateParameterWithValue("@DateTime", DbDataType.DateTime, 8, DateTime))
                        command.Parameters.Add(DAL.Common.CreateParameterWithValue("@Device_Number", DbDataType.Int, 4, Panel.Number))

                        connection.Open()
                        command.ExecuteNonQuery()
                        connection.Close()
                    End Using

                    OutputModuleSettings.Send(98, DateTime, Panel.Number, Panel.Name, Nothing, Panel.ID, Panel.Name, Panel.Site_ID, Panel.SiteCustomID, Panel.SiteName, Nothing, _
    String.Empty, Nothing, String.Empty, String.Empty, String.Empty, String.Empty)

                    ' The status is written only when it changes, so repeat failures do not
                    ' rewrite Status.
                    If Not Panel.ACUStatus = 2 Then
                        DoorSql = ", Status = 2"

                        Panel.ACUStatus = 2
                        Panel.CommsErrorCount = SETPANEL_DOORTIMER2
                    End If
                End If

                ' Capping at 20 means later failures go 21 → 20 each time. That count never equals
                ' 20 straight after the increment again, so the TransType 98 alarm fires once per
                ' run of failures.
                If Panel.CommsErrorCount > SETPANEL_DOORTIMER2 Then Panel.CommsErrorCount = SETPANEL_DOORTIMER2
            Else
                If Not Panel.ACUStatus = 0 Then
                    DoorSql = ", Status = 0"

                    Panel.ACUStatus = 0
                End If

                ' A count at or above 20 means the panel went through the offline step. This
                ' success therefore raises a one-time TransType 97 alarm before the count is
                ' reset.
                If Panel.CommsErrorCount >= SETPANEL_DOORTIMER2 Then
                    Dim DateTime As Date = Date.UtcNow

                    Dim stringbuilder As String = "INSERT INTO Alarm (ID, Site_ID, Panel_ID, TransType, [DateTime], Status, Type, DeviceType, Device_Number) " & _
            "VALUES (NEWID(), @Site_ID, @Panel_ID, 97, @DateTime, 'N', 1, 6, @Device_Number)"

                    Using connection As System.Data.Common.DbConnection = DAL.Common.GetNewConnection(), _
                          command As System.Data.Common.DbCommand = DAL.Common.GetNewCommand(stringbuilder, connection)

                        command.Parameters.Add(DAL.Common.CreateParameterWithValue("@Site_ID", DbDataType.UniqueIdentifier, 16, Site_ID))
                        command.Parameters.Add(DAL.Common.CreateParameterWithValue("@Panel_ID", DbDataType.UniqueIdentifier, 16, Panel.ID))
                        command.Parameters.Add(DAL.Common.CreateParameterWithValue("@DateTime", DbDataType.DateTime, 8, DateTime))
                        command.Parameters.Add(DAL.Common.CreateParameterWithValue("@Device_Number", DbDataType.Int, 4, Panel.Number))

                        connection.Open()
                        command.ExecuteNonQuery()
                        connection.Close()
                    End Using

                    OutputModuleSettings.Send(97, DateTime, Panel.Number, Panel.Name, Nothing, Panel.ID, Panel.Name, Panel.Site_ID, Panel.SiteCustomID, Panel.SiteName, Nothing, _
    String.Empty, Nothing, String.Empty, String.Empty, String.Empty, String.Empty)
                End If

                Panel.CommsErrorCount = 0

                ' This poll time is only recorded after a successful poll.
                LastPolledSql = String.Format(", LastPolled = '{0}' ", Format(Now.ToUniversalTime, "yyyy-MM-dd HH:mm:ss"))
            End If

            ' A count of 0 is written as NULL. For example, after a success that follows a
            ' status-2 period, the statement sets CommsErrorCount = NULL, LastPolled, and Status =
            ' 0.
            Using connection As System.Data.Common.DbConnection = DAL.Common.GetNewConnection(), _
                  command As System.Data.Common.DbCommand = DAL.Common.GetNewCommand(String.Format("UPDATE DeviceStatus SET CommsErrorCount = {0} {1} {2} WHERE DeviceStatus.Device_ID = '{3}' ", If(Panel.CommsErrorCount, Panel.CommsErrorCount.ToString, "NULL"), LastPolledSql, DoorSql, Panel.ID.ToString), connection)

                connection.Open()
                command.ExecuteNonQuery()
                connection.Close()
            End Using
        ElseIf Panel.ACUStatus = 3 AndAlso ComErr <> -1 Then
            Using connection As System.Data.Common.DbConnection = DAL.Common.GetNewConnection(), _
                  command As System.Data.Common.DbCommand = DAL.Common.GetNewCommand("UPDATE DeviceStatus SET LastPolled = @DateTime WHERE DeviceStatus.Device_ID = @Panel_ID ", connection)

                command.Parameters.Add(DAL.Common.CreateParameterWithValue("@Panel_ID", DbDataType.UniqueIdentifier, 16, Panel.ID))
                command.Parameters.Add(DAL.Common.CreateParameterWithValue("@DateTime", DbDataType.DateTime, 8, Format(Now.ToUniversalTime, "yyyy-MM-dd HH:mm:ss")))

                connection.Open()
                command.ExecuteNonQuery()
                connection.Close()
            End Using
        End If

L1:
    End Sub
    ''' <summary>
    ''' Sends a package built by CreateDownloadPackage and decodes up to eight reply bytes into
    ''' tmpsvranswer. The return value is the last Senddata status.
    ''' </summary>
    Public Function PollDoorStatus(ByVal tmpsvrpackageserial As String, ByVal tmpsvrpackage As String, ByVal tmpsvrpackagememlocation As Long, ByVal tmpsvrpackagememamount As Long, ByVal tmpsvrpackagemembank As Integer, ByVal tmpconnectonnumber As Integer, ByRef tmpsvranswer As String) As Integer

        Dim a As Integer
        Dim x As Integer
        Dim y As Integer
        Dim z As Integer
        Dim PktInLen As Long
        CreateDownloadPackage(tmpsvrpackageserial, tmpsvrpackage, tmpsvrpackagememlocation, tmpsvrpackagememamount, tmpsvrpackagemembank)

        z = 0
        ' Senddata writes its status into the function's return value. Sending stops after three
        ' attempts or as soon as that status is nonzero.
        Do While z < 3 And PollDoorStatus = 0
            Senddata(tmpsvrpackage, PollDoorStatus)
            z = z + 1
        Loop
        tmpsvrpackage = Nothing
        If PollDoorStatus <> -3 Then
            ' The receive status goes into a, separately from the send status being returned.
            ReceiveDataPkg(tmpsvrpackage, PktInLen, a, False)
            If a = -3 Then
                tmpsvrpackage = Nothing
            Else
                a = 0
                VerifyData(tmpsvrpackage, PktInLen, 0, a)
            End If
        End If

        ' An empty or unverified reply cancels the package and returns with tmpsvranswer
        ' unchanged.
        If Len(tmpsvrpackage) = 0 Or a Then

            CancelPackage()

            Exit Function
        End If
        For x = 0 To Len(tmpsvrpackage) - 1
            If x > 7 Then Exit For
            y = AscB(Mid$(tmpsvrpackage, x + 1, 1))
            ' A byte with bit 7, bit 1 or bit 0 set gives "UK", and any other byte gives "LK". For
            ' example, 0x80 gives "UK" and 0x04 gives "LK".
            If (y And 128L) <> 0 Or (y And 2L) <> 0 Or (y And 1L) <> 0 Then
                ' Codes are appended, so the caller must pass tmpsvranswer in empty or its old
                ' text stays at the front.
                tmpsvranswer = tmpsvranswer & "UK"
            Else
                tmpsvranswer = tmpsvranswer & "LK"
            End If
        Next x

        ' Eight bytes at two characters each give the 16 characters passed to Padblank.
        tmpsvranswer = Padblank(16, tmpsvranswer)

    End Function

End Class
