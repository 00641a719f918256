' Polls an access-control panel over the service's link and turns each reply into panel state,
' database rows or decoded status strings. GetStatus runs a status poll through CheckStatus, which
' sends one status request, reads and verifies the reply, and sets the alarm and transaction flags
' on the panel. GetStatus then counts consecutive failures, writes Alarm rows and
' OutputModuleSettings events at set counts, and updates the panel's DeviceStatus row.
' PollDoorStatus and PollAuxOutputStatus share one send, receive and verify sequence built on
' CreateDownloadPackage, then decode reply bits into "UK"/"LK" or "O"/"F" strings for the caller.
' A -3 from Senddata or ReceiveDataPkg ends an exchange early throughout.
Imports GalriVex.DAL
Imports System.Data.Common

Partial Friend Class Service1
    Inherits System.ServiceProcess.ServiceBase

#Region "Declarations"

    ''' <summary>
    ''' Command codes passed to both GsAssembleDataPackage and VerifyData; IsCYVORIA chooses between
    ''' this one and the next at each call.
    ''' </summary>
    Public Const CHECK_STATUS As Integer = 144

    Public Const CYVORIA_CHECK_STATUS As Integer = 159

    ''' <summary>
    ''' GetStatus uses this as the ceiling for CommsErrorCount. Reaching it raises event 98 and
    ''' status 2, and later failures are clamped back to it. A success while the count is at or
    ''' above it raises event 97.
    ''' </summary>
    Public Const SETPANEL_DOORTIMER2 As Integer = 20

#End Region

#Region "Protocol Commands"


#End Region

#Region "System Activity Display"


#End Region

#Region "creating and sending the pkkg"

    ''' <summary>
    ''' Receives the 99, 98 and 97 panel events that GetStatus raises next to each matching Alarm
    ''' insert.
    ''' </summary>
    Public OutputModuleSettings As OutputModule

    Private Sub CheckStatus(ByRef Panel As ACUListType, ByRef ComErr As Integer)

        ' Cleared first so a failed or malformed reply leaves the flags False, rather than
        ' carrying over the previous poll's values.
        Panel.HasAlarms = False
        Panel.HasTransactions = False
        Panel.GotStatusResponse = False

        ' The package is built before the socket check, so a dropped network link still costs one
        ' assembly but sends nothing.
        Dim ACUString As String = GsAssembleDataPackage(If(IsCYVORIA, CYVORIA_CHECK_STATUS, CHECK_STATUS), Panel.Serial, "")
        If usingnic = True Then
            If Socket.IsConnected = False Then
                ComErr = -1
                Exit Sub
            End If
        End If

        Dim PkgCheckSum As Long

        Senddata(ACUString, ComErr)
        ' A send failure of -3 is returned unchanged; GetStatus treats any nonzero ComErr as a
        ' failed poll.
        If ComErr = -3 Then
            Exit Sub
        End If

        ReceiveDataPkg(ACUString, PkgCheckSum, ComErr, False)
        ' A receive failure is normalised to -1, the same code used for empty or unverifiable
        ' replies.
        If ComErr = -3 Then
            ComErr = -1
            Exit Sub
        End If

        If Len(ACUString) > 0 Then

            VerifyData(ACUString, PkgCheckSum, If(IsCYVORIA, CYVORIA_CHECK_STATUS, CHECK_STATUS), ComErr)
            ' Any nonzero code from VerifyData counts as failure, and the reply is discarded.
            If ComErr Then
                ACUString = Nothing
                ComErr = -1
                Exit Sub
            End If

            ' The first character carries alarms ('T'/'F') and the second carries transactions.
            ' For example, "TF" followed by a byte of 1 gives HasAlarms True, HasTransactions
            ' False and TransactionLength 34. A reply starting with any other character leaves
            ' ComErr 0 but GotStatusResponse False.
            If Mid(ACUString, 1, 1) = "F" Or Mid(ACUString, 1, 1) = "T" Then
                Panel.GotStatusResponse = True
                If Mid(ACUString, 1, 1) = "T" Then
                    Panel.HasAlarms = True
                End If
                If Mid(ACUString, 2, 1) = "T" Then
                    Panel.HasTransactions = True
                End If
                ' TransactionLength is set only when the third byte is 1; otherwise it keeps
                ' whatever value the panel already had.
                If ACUString.Length >= 3 Then
                    If AscB(CType(Mid(ACUString, 3, 1), Char)) = 1 Then
                        Panel.TransactionLength = 34
                        Exit Sub
                    End If
                End If
            End If
        Else
            ' An empty reply is a failed poll.
            ComErr = -1
        End If

    End Sub

    ''' <summary>
    ''' Polls one panel, keeps its consecutive failure count, raises alarm rows and events when that
    ''' count reaches set values, and writes the outcome to the panel's DeviceStatus row.
    ''' </summary>
    Public Sub GetStatus(ByRef Site_ID As Guid, ByRef Panel As ACUListType, ByRef ComErr As Integer)

        On Error GoTo FatalErr
        ' The second On Error replaces the first. A runtime error in any step, including the
        ' database calls, is skipped, and execution continues at the next statement; FatalErr just
        ' ends the method.
        On Error Resume Next
        ComErr = 0
        Dim StatusString As String = Nothing
        Dim LastPoll As String = Nothing

        CheckStatus(Panel, ComErr)

        ' The counting, alarm and DeviceStatus update below apply only to panels not in status 3.
        If Panel.ACUStatus <> 3 Then 'if not manual

            If Not ComErr = 0 Then

                Panel.CommsErrorCount += 1

                ' The two thresholds are tested with ElseIf, so at most one of the events 99 and
                ' 98 is raised per poll.
                If Panel.CommsErrorCount = SETPANEL_ACUNAME Then

                    Dim TimeAndDate As DateTime = DateTime.UtcNow

                    ' Each Alarm row gets a fresh id from NEWID(), a fixed TransType, Status 'N',
                    ' Type 1 and DeviceType 6. The same UTC time goes into the row and the
                    ' OutputModuleSettings event, so the two match.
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

                    ' The panel moves to status 2 only once per outage; the count is reasserted at
                    ' the ceiling.
                    If Panel.ACUStatus <> 2 Then
                        StatusString = ", Status = 2"
                        Panel.ACUStatus = 2
                        Panel.CommsErrorCount = SETPANEL_DOORTIMER2
                    End If

                End If

                ' Worked example: a failure makes the count 20, so event 98 fires. The next
                ' failure makes it 21 and it is clamped back to 20; the one after makes it 21
                ' again. Equality with 20 is therefore not reached again, and 98 fires once per
                ' outage.
                If Panel.CommsErrorCount > SETPANEL_DOORTIMER2 Then
                    Panel.CommsErrorCount = SETPANEL_DOORTIMER2
                End If
            Else
                ' Status = 0 is queued for the UPDATE below only when the panel is not already 0.
                If Panel.ACUStatus <> 0 Then

                    StatusString = ", Status = 0"

                End If
                ' The recovery event 97 is raised only after an outage reached the ceiling, that
                ' is, after 98 was raised.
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

                ' A successful poll clears the count and adds the LastPolled clause.
                Panel.CommsErrorCount = 0
                LastPoll = ", LastPolled = @LastPolled "
            End If
            ' {0} takes LastPoll and {1} takes StatusString, and Nothing formats as empty. A first
            ' failure at 20 gives "SET CommsErrorCount = @CommsErrorCount  , Status = 2 WHERE
            ' ...". A success after it gives "... , LastPolled = @LastPolled  , Status = 0 WHERE
            ' ...".
            Using Conn As DbConnection = GetNewConnection()
                Using tmpCmd As DbCommand = GetNewCommand(String.Format("UPDATE DeviceStatus SET CommsErrorCount = @CommsErrorCount {0} {1} " _
                & "WHERE DeviceStatus.Device_ID = @Panel_ID ", LastPoll, StatusString), Conn)
                    ' A count of zero is stored as NULL, not 0.
                    tmpCmd.Parameters.Add(CreateParameterWithValue("@CommsErrorCount", DbDataType.Int, 4, If(Panel.CommsErrorCount = 0, CObj(DBNull.Value), Panel.CommsErrorCount)))
                    ' @LastPolled is added only when its clause is in the text, and it is sent as
                    ' UTC time formatted as text.
                    If LastPoll IsNot Nothing Then tmpCmd.Parameters.Add(CreateParameterWithValue("@LastPolled", DbDataType.DateTime, 8, Format(Now.ToUniversalTime, "yyyy-MM-dd HH:mm:ss")))
                    tmpCmd.Parameters.Add(CreateParameterWithValue("@Panel_ID", DbDataType.UniqueIdentifier, 16, Panel.Id))
                    Conn.Open()
                    tmpCmd.ExecuteNonQuery()
                    Conn.Close()
                End Using
            End Using

        ElseIf Panel.ACUStatus = 3 Then
            ' Not on an Integer is bitwise. ComErr 0 gives -1 (True), so LastPolled is stamped;
            ' ComErr -1 gives 0, so it is skipped. Panels in status 3 never have their count or
            ' Status changed.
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
    ''' Builds a package from serial, memory location, amount and bank through
    ''' CreateDownloadPackage, then sends it and reads back the reply. It then appends a two-letter
    ''' code per reply byte to tmpsvranswer. The return value is the send error, so a bad reply
    ''' shows only through CancelPackage and an unpadded answer.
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

        ' The loop sends up to three times and stops at the first nonzero error. When every send
        ' succeeds, the package goes out three times.
        Do Until z = 3 Or err <> 0
            Senddata(tmpsvrpackage, err)
            z = z + 1
        Loop

        ' The variable is cleared to hold the reply. After a -3 send failure it stays Nothing, and
        ' Len gives 0, which leads to CancelPackage below.
        tmpsvrpackage = Nothing

        If err <> -3 Then
            ReceiveDataPkg(tmpsvrpackage, PkgCheckSum, ComEr, False)
            If ComEr = -3 Then
                tmpsvrpackage = Nothing
            Else
                ' ComEr is reset before verification; command 0 is passed to VerifyData for this
                ' reply.
                ComEr = 0
                VerifyData(tmpsvrpackage, PkgCheckSum, 0, ComEr)
            End If
        End If

        If Len(tmpsvrpackage) = 0 Or ComEr Then
            CancelPackage()
            PollDoorStatus = err
            Exit Function
        End If

        ' At most the first 8 reply bytes are decoded, giving up to 16 characters before padding.
        For k = 0 To Len(tmpsvrpackage) - 1
            If k > 7 Then Exit For
            x = AscB(CType(Mid(tmpsvrpackage, k + 1, 1), Char))
            ' A byte reads "UK" if any of bits 7, 1 or 0 is set. For example, &H81 gives "UK" and
            ' &H04 gives "LK".
            If (x And &H80) Or (x And &H2) Or (x And &H1) Then
                tmpsvranswer = tmpsvranswer & "UK"
            Else
                tmpsvranswer = tmpsvranswer & "LK"
            End If
        Next
        tmpsvranswer = Padblank(16, tmpsvranswer)

        PollDoorStatus = err
        Exit Function
    End Function

    ''' <summary>
    ''' Same send, receive and verify sequence as PollDoorStatus, then decodes output bits as "O"
    ''' (set) or "F" (clear) according to memory location and panel type. tmpsvrpackageaculisttype
    ''' is a String matched against numeric Case values, so both forms listed in each Case match.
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

        ' Bits 0 to 7 of the first byte are read lowest bit first, appending 8 characters.
        If tmpsvrpackagememlocation = 1716 Then 'clock aux
            For k = 0 To 7
                If (AscB(CType(Mid(tmpsvrpackage, 1, 1), Char)) And Math.Pow(2, k)) Then
                    tmpsvranswer = tmpsvranswer & "O"
                Else
                    tmpsvranswer = tmpsvranswer & "F"
                End If
            Next

        Else
            Select Case tmpsvrpackageaculisttype
                ' Uses bits 0 to 7 of the second byte, lowest first.
                Case 8000, 0

                    For k = 0 To 7
                        If (AscB(CType(Mid(tmpsvrpackage, 2, 1), Char)) And Math.Pow(2, k)) Then
                            tmpsvranswer = tmpsvranswer & "O"
                        Else
                            tmpsvranswer = tmpsvranswer & "F"
                        End If
                    Next


                ' Bits 4 to 7 of byte 1 are followed by bits 0 to 3 of byte 2. For example, byte1
                ' &H30 and byte2 &H01 give "OOFFOFFF".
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

                ' Only bits 2 to 7 of the first byte are decoded, giving six characters; bits 0
                ' and 1 are ignored.
                Case 200, 2

                    For k = 2 To 7
                        If (AscB(CType(Mid(tmpsvrpackage, 1, 1), Char)) And Math.Pow(2, k)) Then
                            tmpsvranswer = tmpsvranswer & "O"
                        Else
                            tmpsvranswer = tmpsvranswer & "F"
                        End If
                    Next

                ' Decoded the same way as the previous case: bits 2 to 7 of byte 1.
                Case SETPANEL_Version, 3
                    For k = 2 To 7
                        If (AscB(CType(Mid(tmpsvrpackage, 1, 1), Char)) And Math.Pow(2, k)) Then
                            tmpsvranswer = tmpsvranswer & "O"
                        Else
                            tmpsvranswer = tmpsvranswer & "F"
                        End If
                    Next

                ' Two 20-character buffers start as all 'F' and are written by position with the
                ' Mid statement. Their joined 40 characters replace tmpsvranswer rather than being
                ' appended to it.
                Case 1000, 2000, 4, 5

                    Dim DoorAuxAnswer As String = New String("F"c, 20)
                    Dim AuxAnswer As String = New String("F"c, 20)
                    Dim Inp1, Inp2, Inp3, Inp4, Inp5 As Integer
                    Inp1 = AscB(CType(Mid(tmpsvrpackage, 1, 1), Char))
                    Inp2 = AscB(CType(Mid(tmpsvrpackage, 2, 1), Char))
                    Inp3 = AscB(CType(Mid(tmpsvrpackage, 3, 1), Char))
                    Inp4 = AscB(CType(Mid(tmpsvrpackage, 4, 1), Char))
                    Inp5 = AscB(CType(Mid(tmpsvrpackage, 5, 1), Char))


                    ' Byte 1 fills DoorAuxAnswer positions 1 to 8 and byte 2 fills 9 to 16. Byte
                    ' 3's low nibble goes to 17 to 20, and its high nibble goes to AuxAnswer 1 to
                    ' 4. Byte 4 fills AuxAnswer 5 to 12.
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
                            ' Byte 5's bits are placed in AuxAnswer at an offset of
                            ' SETPANEL_DOORNAMES.
                            Mid(AuxAnswer, x + SETPANEL_DOORNAMES + 1, 1) = "O"
                        Else
                            Mid(AuxAnswer, x + SETPANEL_DOORNAMES + 1, 1) = "F"
                        End If
                    Next

                    tmpsvranswer = DoorAuxAnswer & AuxAnswer
            End Select

        End If
        ' A panel type matching no Case leaves tmpsvranswer unchanged; the send error is returned
        ' in every path.
        PollAuxOutputStatus = err
        Exit Function

    End Function

#End Region

End Class
