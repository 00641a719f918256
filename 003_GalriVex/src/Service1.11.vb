Imports GalriVex.DAL
Imports System.Data.Common

Partial Friend Class Service1
    Inherits System.ServiceProcess.ServiceBase

#Region "Declarations"

    Public Const CHECK_STATUS As Integer = 144

    Public Const CYVORIA_CHECK_STATUS As Integer = 159

    Public Const SETPANEL_DOORTIMER2 As Integer = 20

#End Region

#Region "Protocol Commands"

    ''' <summary>
    ''' Builds one 64-position slice of the access-group table for up to 8 groups, interleaved
    ''' position by position: one byte from each of the 8 group rows per character position. XTurn
    ''' picks the slice: XTurn 0 covers positions 1-64, XTurn 2 covers 129-192.
    ''' </summary>
    Public Sub CreateGroupPackage(ByRef SendPkg As String, ByRef PKgLen As Integer, ByRef PkgChkSum As Long, XTurn As Integer)

        Dim AuxArray(7) As String

        For n = 0 To 7
            ' CInt("000") is 0, so each row starts as 512 NUL characters and a group that is not
            ' supplied sends zeros.
            AuxArray(n) = New String(ChrW(CInt("000")), 512)
        Next

        SendPkg = Nothing
        PKgLen = 0
        PkgChkSum = 0
        Dim x As Integer
        Dim y As Integer

        y = 0
        ' UpldGroupArray must already be assigned on this thread. Only its first 8 entries are
        ' copied.
        x = UBound(UpldGroupArray)
        For i = 0 To x
            If y = 8 Then Exit For
            y = y + 1
            AuxArray(y - 1) = UpldGroupArray(i)
        Next

        Dim j As Integer
        Dim Value As Integer

        ' READERDIAG_ENTRY (64) is used here only as the slice width. Without stuffing, a slice is
        ' 64 × 8 = 512 bytes.
        For i = 1 + (XTurn * READERDIAG_ENTRY) To READERDIAG_ENTRY + (XTurn * READERDIAG_ENTRY)
            j = 0
            Do
                Value = AscB(CType(Mid(AuxArray(j), i, 1), Char))
                ' Rows past the last supplied group are sent as 0 whatever the row holds.
                If j > x Then Value = 0
                Select Case Value
                    Case 0
                        SendPkg = SendPkg & ChrW(0)
                        PkgChkSum = PkgChkSum + 0
                    Case 1 To 254
                        SendPkg = SendPkg & ChrW(Value)
                        PkgChkSum = PkgChkSum + Value
                        ' A 16 byte is sent twice, and the extra copy counts toward both the
                        ' length and the checksum. Example: bytes 16, 5 give length 3 and checksum
                        ' 37.
                        If Value = 16 Then
                            SendPkg = SendPkg & ChrW(Value)  'stuff
                            PkgChkSum = PkgChkSum + Value
                            PKgLen = PKgLen + 1
                        End If
                    ' Values outside 1-254 go out as 255.
                    Case Else
                        SendPkg = SendPkg & ChrW(255)
                        PkgChkSum = PkgChkSum + 255
                End Select
                PKgLen = PKgLen + 1
                j = j + 1
            Loop While j <= 7
        Next
    End Sub

    ''' <summary>
    ''' Builds an elevator group package from 40 rows, so UpldGroupArray needs at least 40 entries.
    ''' It starts at position GroupIndex + 1 and stops once the package reaches 820 bytes.
    ''' GroupIndex returns the last position sent so the next call resumes after it, or -1 when
    ''' position 512 has been reached.
    ''' </summary>
    Public Sub CreateElevGroupPackage(ByRef SPkg As String, ByRef PKgLen As Integer, ByRef PkgChkSum As Long,
                                     ByRef GroupIndex As Integer, ByRef ElevType As Integer)

        Dim StartGrIdx As Integer = GroupIndex + 1
        Dim Value As Integer
        Dim i As Integer

        SPkg = Nothing
        PKgLen = 0
        PkgChkSum = 0

        For i = StartGrIdx To 512
            For j = 0 To 39
                Value = AscB(CType(Mid(UpldGroupArray(j), i, 1), Char))
                Select Case Value
                    Case 0
                        SPkg = SPkg & ChrW(0)
                        PkgChkSum = PkgChkSum + 0
                    Case 1 To 254
                        SPkg = SPkg & ChrW(Value)
                        PkgChkSum = PkgChkSum + Value
                        If Value = 16 Then
                            SPkg = SPkg & ChrW(Value)  'stuff
                            PkgChkSum = PkgChkSum + Value
                            PKgLen = PKgLen + 1
                        End If
                    Case Else
                        SPkg = SPkg & ChrW(255)
                        PkgChkSum = PkgChkSum + 255
                End Select
                PKgLen = PKgLen + 1
            Next
            ' Each position adds at least 40 bytes, so without stuffing 21 positions fit: 20 × 40
            ' = 800 is under 820, and 21 × 40 = 840 stops. From GroupIndex 0 this sends positions
            ' 1-21 and returns 21.
            If PKgLen >= (768 + 52) Then

                GroupIndex = i
                Exit For
            End If
        Next

        ' After a full For loop i is 513. A stop exactly on position 512 also counts as finished.
        If i >= 512 Then
            GroupIndex = -1
        End If

    End Sub

#End Region

#Region "System Activity Display"

    ''' <summary>
    ''' Writes a SystemTransaction row under a fixed principal ID, with the machine name as both
    ''' object and workstation. Failures go only to the event log and are not rethrown.
    ''' </summary>
    Private Sub WriteSystemLog(ByVal Site_ID As Guid, ByVal SysTransType As Integer, ByVal Description As String)
        Try
            If Description = Nothing Then Description = ""
            Dim SQLText As String
            ' With an empty Site_ID, the Site_ID column is left out of the INSERT. The @Site_ID
            ' parameter below is added under the same test, so the two must change together.
            If Site_ID = Guid.Empty Then
                SQLText = "INSERT INTO SystemTransaction (ID, TransactionDate,  Type, ObjectType, ObjectString, ValvivioPrincipal_ID,  Workstation,  DescriptionFormat) " _
                & "VALUES (NEWID(), @DateTime, @SysTransType, 'Comms', @MachineName, 'afcba8ca-6327-4e6b-b7a5-dc04c7df884b', @MachineName, @Description )"
            Else
                SQLText = "INSERT INTO SystemTransaction (ID,  Site_ID,  TransactionDate,  Type, ObjectType, ObjectString, ValvivioPrincipal_ID,  Workstation,  DescriptionFormat) VALUES (NEWID(), @Site_ID, @DateTime, @SysTransType, 'Comms', @MachineName, 'afcba8ca-6327-4e6b-b7a5-dc04c7df884b', @MachineName, @Description )"
            End If

            command = GetNewCommand(SQLText, GetNewConnection)
            If Site_ID <> Guid.Empty Then command.Parameters.Add(CreateParameterWithValue("@Site_ID", DbDataType.UniqueIdentifier, 16, Site_ID))
            ' Stored as UTC text formatted yyyy-MM-dd HH:mm:ss.
            command.Parameters.Add(CreateParameterWithValue("@DateTime", DbDataType.DateTime, 8, Format(Now.ToUniversalTime, "yyyy-MM-dd HH:mm:ss")))
            command.Parameters.Add(CreateParameterWithValue("@SysTransType", DbDataType.Int, 4, SysTransType))
            command.Parameters.Add(CreateParameterWithValue("@MachineName", DbDataType.NVarChar, -1, Environment.MachineName))
            command.Parameters.Add(CreateParameterWithValue("@Description", DbDataType.NVarChar, -1, Description))

            command.Connection.Open()
            command.ExecuteNonQuery()
            command.Connection.Close()

        Catch ex As Exception
            EventLog1.WriteEntry("Failed to write system Log", EventLogEntryType.Error)
            EventLog1.WriteEntry(ex.Message)
        End Try
    End Sub

#End Region

#Region "creating and sending the pkkg"

    Public OutputModuleSettings As OutputModule

    ''' <summary>
    ''' Sends one status request and reads the reply. ComErr is -3 when sending fails. It is -1 when
    ''' the socket is down, the receive fails, the reply is empty or the reply fails VerifyData.
    ''' </summary>
    Private Sub CheckStatus(ByRef Panel As ACUListType, ByRef ComErr As Integer)

        ' The flags are cleared first so that any early exit leaves them False.
        Panel.HasAlarms = False
        Panel.HasTransactions = False
        Panel.GotStatusResponse = False

        Dim ACUString As String = GsAssembleDataPackage(If(IsCYVORIA, CYVORIA_CHECK_STATUS, CHECK_STATUS), Panel.Serial, "")
        ' Over the network, the request is not sent while the socket is disconnected.
        If usingnic = True Then
            If Socket.IsConnected = False Then
                ComErr = -1
                Exit Sub
            End If
        End If

        Dim PkgCheckSum As Long

        Senddata(ACUString, ComErr)
        If ComErr = -3 Then
            Exit Sub
        End If

        ReceiveDataPkg(ACUString, PkgCheckSum, ComErr, False)
        If ComErr = -3 Then
            ComErr = -1
            Exit Sub
        End If

        If Len(ACUString) > 0 Then

            VerifyData(ACUString, PkgCheckSum, If(IsCYVORIA, CYVORIA_CHECK_STATUS, CHECK_STATUS), ComErr)
            If ComErr Then
                ACUString = Nothing
                ComErr = -1
                Exit Sub
            End If

            ' A first byte of 'T' or 'F' marks a valid status, and 'T' means alarms are waiting. A
            ' second byte of 'T' means transactions are waiting. Any other first byte leaves
            ' GotStatusResponse False with ComErr still 0.
            If Mid(ACUString, 1, 1) = "F" Or Mid(ACUString, 1, 1) = "T" Then
                Panel.GotStatusResponse = True
                If Mid(ACUString, 1, 1) = "T" Then
                    Panel.HasAlarms = True
                End If
                If Mid(ACUString, 2, 1) = "T" Then
                    Panel.HasTransactions = True
                End If
                ' A third byte of 1 sets TransactionLength to 34. Otherwise TransactionLength
                ' keeps its previous value.
                If ACUString.Length >= 3 Then
                    If AscB(CType(Mid(ACUString, 3, 1), Char)) = 1 Then
                        Panel.TransactionLength = 34
                        Exit Sub
                    End If
                End If
            End If
        Else
            ComErr = -1
        End If

    End Sub

    ''' <summary>
    ''' Polls one panel and counts consecutive failures. It raises alarms at fixed counts and writes
    ''' the count, status and poll time to DeviceStatus. ACUStatus 3 (manual) skips counting and
    ''' alarms.
    ''' </summary>
    Public Sub GetStatus(ByRef Site_ID As Guid, ByRef Panel As ACUListType, ByRef ComErr As Integer)

        On Error GoTo FatalErr
        ' This replaces the GoTo handler. A failing statement, such as a database error, is
        ' skipped and the rest of the method still runs.
        On Error Resume Next
        ComErr = 0
        Dim StatusString As String = Nothing
        Dim LastPoll As String = Nothing

        CheckStatus(Panel, ComErr)

        If Panel.ACUStatus <> 3 Then 'if not manual

            If Not ComErr = 0 Then

                Panel.CommsErrorCount += 1

                ' SETPANEL_ACUNAME (10) is used here only as a failure count. The tenth
                ' consecutive failure writes a TransType 99 alarm.
                If Panel.CommsErrorCount = SETPANEL_ACUNAME Then

                    Dim TimeAndDate As DateTime = DateTime.UtcNow

                    Dim SQLText As String = "INSERT INTO Alarm (ID, Site_ID, Panel_ID, TransType, [DateTime], Status, Type, DeviceType, Device_Number) " _
                    & "VALUES (NEWID(), @Site_ID, @Panel_ID, 99, @DateTime, 'N', 1, 6, @Device_Number)"

                    Using Conn As DbConnection = GetNewConnection()
                        Using DatCmd As DbCommand = GetNewCommand(SQLText, Conn)
                            DatCmd.Parameters.Add(CreateParameterWithValue("@Site_ID", DbDataType.UniqueIdentifier, 16, Site_ID))
                            DatCmd.Parameters.Add(CreateParameterWithValue("@Panel_ID", DbDataType.UniqueIdentifier, 16, Panel.Id))
                            DatCmd.Parameters.Add(CreateParameterWithValue("@DateTime", DbDataType.DateTime, 8, TimeAndDate))
                            DatCmd.Parameters.Add(CreateParameterWithValue("@Device_Number", DbDataType.Int, 4, Panel.Number))

                            Conn.Open()
                            DatCmd.ExecuteNonQuery()
                            Conn.Close()
                        End Using
                    End Using

                    OutputModuleSettings.Send(99, TimeAndDate, Panel.Number, Panel.Name, Guid.Empty, Panel.Id, Panel.Name, Panel.Site_ID, Panel.SiteCustomID, Panel.SiteName, Guid.Empty, String.Empty, Guid.Empty, String.Empty, String.Empty, String.Empty, String.Empty)

                ElseIf Panel.CommsErrorCount = SETPANEL_DOORTIMER2 Then

                    ' At 20 failures (SETPANEL_DOORTIMER2), a TransType 98 alarm is written and
                    ' the panel is set to status 2.
                    Dim TimeAndDate As DateTime = DateTime.UtcNow

                    Dim SQLText As String = "INSERT INTO Alarm (ID, Site_ID, Panel_ID, TransType, [DateTime], Status, Type, DeviceType, Device_Number) " _
                    & "VALUES (NEWID(), @Site_ID, @Panel_ID, 98, @DateTime, 'N', 1, 6, @Device_Number)"

                    Using Conn As DbConnection = GetNewConnection()
                        Using DatCmd As DbCommand = GetNewCommand(SQLText, Conn)
                            DatCmd.Parameters.Add(CreateParameterWithValue("@Site_ID", DbDataType.UniqueIdentifier, 16, Site_ID))
                            DatCmd.Parameters.Add(CreateParameterWithValue("@Panel_ID", DbDataType.UniqueIdentifier, 16, Panel.Id))
                            DatCmd.Parameters.Add(CreateParameterWithValue("@DateTime", DbDataType.DateTime, 8, TimeAndDate))
                            DatCmd.Parameters.Add(CreateParameterWithValue("@Device_Number", DbDataType.Int, 4, Panel.Number))

                            Conn.Open()
                            DatCmd.ExecuteNonQuery()
                            Conn.Close()
                        End Using
                    End Using

                    OutputModuleSettings.Send(98, TimeAndDate, Panel.Number, Panel.Name, Guid.Empty, Panel.Id, Panel.Name, Panel.Site_ID, Panel.SiteCustomID, Panel.SiteName, Guid.Empty, String.Empty, Guid.Empty, String.Empty, String.Empty, String.Empty, String.Empty)

                    If Panel.ACUStatus <> 2 Then
                        StatusString = ", Status = 2"
                        Panel.ACUStatus = 2
                        Panel.CommsErrorCount = SETPANEL_DOORTIMER2
                    End If

                End If

                ' The count is capped at 20. The next failure makes it 21, which is clamped back,
                ' so the 99 and 98 alarms are each raised once per outage.
                If Panel.CommsErrorCount > SETPANEL_DOORTIMER2 Then
                    Panel.CommsErrorCount = SETPANEL_DOORTIMER2
                End If
            Else
                If Panel.ACUStatus <> 0 Then

                    StatusString = ", Status = 0"

                End If
                ' A success after the count reached 20 writes a TransType 97 alarm. Recovery
                ' before 20 writes none.
                If Panel.CommsErrorCount >= SETPANEL_DOORTIMER2 Then

                    Dim TimeAndDate As DateTime = DateTime.UtcNow

                    Dim SQLText As String = "INSERT INTO Alarm (ID, Site_ID, Panel_ID, TransType, [DateTime], Status, Type, DeviceType, Device_Number) " _
                                            & "VALUES (NEWID(), @Site_ID, @Panel_ID, 97, @DateTime, 'N', 1, 6, @Device_Number)"

                    Using Conn As DbConnection = GetNewConnection()
                        Using DatCmd As DbCommand = GetNewCommand(SQLText, Conn)
                            DatCmd.Parameters.Add(CreateParameterWithValue("@Site_ID", DbDataType.UniqueIdentifier, 16, Site_ID))
                            DatCmd.Parameters.Add(CreateParameterWithValue("@Panel_ID", DbDataType.UniqueIdentifier, 16, Panel.Id))
                            DatCmd.Parameters.Add(CreateParameterWithValue("@DateTime", DbDataType.DateTime, 8, TimeAndDate))
                            DatCmd.Parameters.Add(CreateParameterWithValue("@Device_Number", DbDataType.Int, 4, Panel.Number))

                            Conn.Open()
                            DatCmd.ExecuteNonQuery()
                            Conn.Close()
                        End Using
                    End Using

                    OutputModuleSettings.Send(97, TimeAndDate, Panel.Number, Panel.Name, Guid.Empty, Panel.Id, Panel.Name, Panel.Site_ID, Panel.SiteCustomID, Panel.SiteName, Guid.Empty, String.Empty, Guid.Empty, String.Empty, String.Empty, String.Empty, String.Empty)

                End If

                Panel.CommsErrorCount = 0
                LastPoll = ", LastPolled = @LastPolled "
            End If
            Using Conn As DbConnection = GetNewConnection()
                ' The optional fragments go in the order LastPolled, then Status. With both
                ' Nothing, only the count is updated. After recovery the SQL reads "SET
                ' CommsErrorCount = @CommsErrorCount , LastPolled = @LastPolled  , Status = 0
                ' WHERE ...". LastPolled changes only on a successful poll.
                Using tmpCmd As DbCommand = GetNewCommand(String.Format("UPDATE DeviceStatus SET CommsErrorCount = @CommsErrorCount {0} {1} " _
                & "WHERE DeviceStatus.Device_ID = @Panel_ID ", LastPoll, StatusString), Conn)
                    ' A zero count is stored as NULL.
                    tmpCmd.Parameters.Add(CreateParameterWithValue("@CommsErrorCount", DbDataType.Int, 4, If(Panel.CommsErrorCount = 0, CObj(DBNull.Value), Panel.CommsErrorCount)))
                    ' @LastPolled is added only when its fragment is in the SQL.
                    If LastPoll IsNot Nothing Then tmpCmd.Parameters.Add(CreateParameterWithValue("@LastPolled", DbDataType.DateTime, 8, Format(Now.ToUniversalTime, "yyyy-MM-dd HH:mm:ss")))
                    tmpCmd.Parameters.Add(CreateParameterWithValue("@Panel_ID", DbDataType.UniqueIdentifier, 16, Panel.Id))
                    Conn.Open()
                    tmpCmd.ExecuteNonQuery()
                    Conn.Close()
                End Using
            End Using

        ElseIf Panel.ACUStatus = 3 Then
            If Not ComErr Then
                Using Conn As DbConnection = GetNewConnection()
                    Using tmpCmd As DbCommand = GetNewCommand("UPDATE DeviceStatus SET LastPolled = @DateTime " _
                        & "WHERE DeviceStatus.Device_ID = @Panel_ID ", Conn)
                        tmpCmd.Parameters.Add(CreateParameterWithValue("@Panel_ID", DbDataType.UniqueIdentifier, 16, Panel.Id))
                        tmpCmd.Parameters.Add(CreateParameterWithValue("@DateTime", DbDataType.DateTime, 8, Format(Now.ToUniversalTime, "yyyy-MM-dd HH:mm:ss")))
                        Conn.Open()
                        tmpCmd.ExecuteNonQuery()
                        Conn.Close()
                    End Using
                End Using
            End If
        End If
FatalErr:
    End Sub

    ''' <summary>
    ''' Reads door lock states. The return value is the send result. A receive or verify failure
    ''' calls CancelPackage and still returns it, leaving tmpsvranswer unchanged.
    ''' </summary>
    Public Function PollDoorStatus(ByVal tmpsvrpackageserial As String, _
                                       ByVal tmpsvrpackage As String, _
                                       ByVal tmpsvrpackagememlocation As Long, _
                                       ByVal tmpsvrpackagememamount As Long, _
                                       ByVal tmpsvrpackagemembank As Integer, _
                                       ByVal tmpconnectonnumber As Integer, _
                                       ByRef tmpsvranswer As String) As Integer


        CreateDownloadPackage(tmpsvrpackageserial, tmpsvrpackage, tmpsvrpackagememlocation, tmpsvrpackagememamount, tmpsvrpackagemembank)

        Dim err As Integer = 0
        Dim z As Integer = 0
        Dim PkgCheckSum As Long
        Dim ComEr As Integer
        Dim k As Integer
        Dim x As Integer

        ' Sending stops at the first nonzero err.
        Do Until z = 3 Or err <> 0
            Senddata(tmpsvrpackage, err)
            z = z + 1
        Loop

        tmpsvrpackage = Nothing

        If err <> -3 Then
            ReceiveDataPkg(tmpsvrpackage, PkgCheckSum, ComEr, False)
            If ComEr = -3 Then
                tmpsvrpackage = Nothing
            Else
                ComEr = 0
                VerifyData(tmpsvrpackage, PkgCheckSum, 0, ComEr)
            End If
        End If

        If Len(tmpsvrpackage) = 0 Or ComEr Then
            CancelPackage()
            PollDoorStatus = err
            Exit Function
        End If

        ' One reply byte per door, at most 8 doors. Any of bits 0x80, 0x02 or 0x01 set gives "UK",
        ' otherwise "LK"; for example, 0x81 gives UK and 0x04 gives LK. The text is appended to
        ' whatever tmpsvranswer already holds, then padded to 16 (8 doors × 2 characters).
        For k = 0 To Len(tmpsvrpackage) - 1
            If k > 7 Then Exit For
            x = AscB(CType(Mid(tmpsvrpackage, k + 1, 1), Char))
            If (x And &H80) Or (x And &H2) Or (x And &H1) Then
                tmpsvranswer = tmpsvranswer & "UK"
            Else
                tmpsvranswer = tmpsvranswer & "LK"
            End If
        Next
        tmpsvranswer = Padblank(tmpsvranswer, 16)

        PollDoorStatus = err
        Exit Function
    End Function

    ''' <summary>
    ''' Reads auxiliary output states as one character per output: "O" for a set bit and "F" for a
    ''' clear one. Errors are handled as in PollDoorStatus.
    ''' </summary>
    Public Function PollAuxOutputStatus(ByVal tmpsvrpackageserial As String, _
                                       ByVal tmpsvrpackage As String, _
                                       ByVal tmpsvrpackagememlocation As Long, _
                                       ByVal tmpsvrpackagememamount As Long, _
                                       ByVal tmpsvrpackagemembank As Integer, _
                                       ByVal tmpconnectonnumber As Integer, _
                                       ByRef tmpsvranswer As String, _
                                       ByVal tmpsvrpackageaculisttype As String) As Integer

        CreateDownloadPackage(tmpsvrpackageserial, tmpsvrpackage, tmpsvrpackagememlocation, tmpsvrpackagememamount, tmpsvrpackagemembank)

        Dim err As Integer = 0
        Dim z As Integer = 0
        Dim PkgCheckSum As Long
        Dim ComEr As Integer
        Dim k As Integer
        Dim x As Integer

        Do Until z = 3 Or err <> 0
            Senddata(tmpsvrpackage, err)
            z = z + 1
        Loop

        tmpsvrpackage = Nothing

        If err <> -3 Then
            ReceiveDataPkg(tmpsvrpackage, PkgCheckSum, ComEr, False)
            If ComEr = -3 Then
                tmpsvrpackage = Nothing
            Else
                ComEr = 0
                VerifyData(tmpsvrpackage, PkgCheckSum, 0, ComEr)
            End If
        End If

        If Len(tmpsvrpackage) = 0 Or ComEr Then
            CancelPackage()
            PollAuxOutputStatus = err
            Exit Function
        End If

        ' Location 1716 takes bits 0-7 of byte 1 regardless of panel type.
        If tmpsvrpackagememlocation = 1716 Then 'clock aux
            For k = 0 To 7
                If (AscB(CType(Mid(tmpsvrpackage, 1, 1), Char)) And Math.Pow(2, k)) Then
                    tmpsvranswer = tmpsvranswer & "O"
                Else
                    tmpsvranswer = tmpsvranswer & "F"
                End If
            Next

        Else
            ' tmpsvrpackageaculisttype is a string compared against numbers, so "8000" and "0"
            ' both match the first case. A non-numeric value throws.
            Select Case tmpsvrpackageaculisttype
                Case 8000, 0

                    For k = 0 To 7
                        If (AscB(CType(Mid(tmpsvrpackage, 2, 1), Char)) And Math.Pow(2, k)) Then
                            tmpsvranswer = tmpsvranswer & "O"
                        Else
                            tmpsvranswer = tmpsvranswer & "F"
                        End If
                    Next


                ' Outputs 1-4 come from the high nibble (bits 4-7) of byte 1, and outputs 5-8 from
                ' the low nibble of byte 2.
                Case 4000, 1

                    For k = 0 To 7
                        If k < 4 Then
                            If (AscB(CType(Mid(tmpsvrpackage, 1, 1), Char)) And Math.Pow(2, k + 4)) Then
                                tmpsvranswer = tmpsvranswer & "O"
                            Else
                                tmpsvranswer = tmpsvranswer & "F"
                            End If
                        Else
                            If (AscB(CType(Mid(tmpsvrpackage, 2, 1), Char)) And Math.Pow(2, k - 4)) Then
                                tmpsvranswer = tmpsvranswer & "O"
                            Else
                                tmpsvranswer = tmpsvranswer & "F"
                            End If
                        End If
                    Next

                ' Only bits 2-7 of byte 1 are read, giving six characters.
                Case 200, 2

                    For k = 2 To 7
                        If (AscB(CType(Mid(tmpsvrpackage, 1, 1), Char)) And Math.Pow(2, k)) Then
                            tmpsvranswer = tmpsvranswer & "O"
                        Else
                            tmpsvranswer = tmpsvranswer & "F"
                        End If
                    Next

                ' SETPANEL_Version (100) is used here as a panel type value.
                Case SETPANEL_Version, 3
                    For k = 2 To 7
                        If (AscB(CType(Mid(tmpsvrpackage, 1, 1), Char)) And Math.Pow(2, k)) Then
                            tmpsvranswer = tmpsvranswer & "O"
                        Else
                            tmpsvranswer = tmpsvranswer & "F"
                        End If
                    Next

                ' Builds a 40-character answer: 20 door-aux positions, then 20 aux positions, both
                ' prefilled with "F". Byte 1 maps to positions 1-8, byte 2 to 9-16 and the low
                ' nibble of byte 3 to 17-20. The high nibble of byte 3 maps to aux 1-4, byte 4 to
                ' aux 5-12 and byte 5 to aux 13-20. Example: bit 0 of byte 4 sets aux position 5,
                ' which is character 25 of the answer.
                Case 1000, 2000, 4, 5

                    Dim DoorAuxAnswer As String = New String("F"c, 20)
                    Dim AuxAnswer As String = New String("F"c, 20)
                    Dim Inp1, Inp2, Inp3, Inp4, Inp5 As Integer
                    Inp1 = AscB(CType(Mid(tmpsvrpackage, 1, 1), Char))
                    Inp2 = AscB(CType(Mid(tmpsvrpackage, 2, 1), Char))
                    Inp3 = AscB(CType(Mid(tmpsvrpackage, 3, 1), Char))
                    Inp4 = AscB(CType(Mid(tmpsvrpackage, 4, 1), Char))
                    Inp5 = AscB(CType(Mid(tmpsvrpackage, 5, 1), Char))


                    For x = 0 To 7
                        If (Inp1 And Math.Pow(2, x)) Then
                            Mid(DoorAuxAnswer, x + 1, 1) = "O"
                        Else
                            Mid(DoorAuxAnswer, x + 1, 1) = "F"
                        End If
                        If (Inp2 And Math.Pow(2, x)) Then
                            Mid(DoorAuxAnswer, x + 8 + 1, 1) = "O"
                        Else
                            Mid(DoorAuxAnswer, x + 8 + 1, 1) = "F"
                        End If

                        If x < 4 Then
                            If (Inp3 And Math.Pow(2, x)) Then
                                Mid(DoorAuxAnswer, x + 16 + 1, 1) = "O"
                            Else
                                Mid(AuxAnswer, x + 16 + 1, 1) = "F"
                            End If
                        Else
                            If (Inp3 And Math.Pow(2, x)) Then
                                Mid(AuxAnswer, x - 4 + 1, 1) = "O"
                            Else
                                Mid(AuxAnswer, x - 4 + 1, 1) = "F"
                            End If
                        End If

                        If (Inp4 And Math.Pow(2, x)) Then
                            Mid(AuxAnswer, x + 4 + 1, 1) = "O"
                        Else
                            Mid(AuxAnswer, x + 4 + 1, 1) = "F"
                        End If

                        If (Inp5 And Math.Pow(2, x)) Then
                            ' SETPANEL_DOORNAMES (12) is used here only as the offset.
                            Mid(AuxAnswer, x + SETPANEL_DOORNAMES + 1, 1) = "O"
                        Else
                            Mid(AuxAnswer, x + SETPANEL_DOORNAMES + 1, 1) = "F"
                        End If
                    Next

                    ' This case replaces tmpsvranswer, while the other cases append to it.
                    tmpsvranswer = DoorAuxAnswer & AuxAnswer
            End Select

        End If
        PollAuxOutputStatus = err
        Exit Function

    End Function

#End Region

End Class
