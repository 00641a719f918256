' Exchanges request and reply packets with a panel to read its status, and writes status strings
' into DeviceStatus and TimeZoneStatus rows. The two Poll functions follow one sequence:
' CreateDownloadPackage builds the request, Senddata sends it, ReceiveDataPkg and VerifyData read
' and check the reply, and CancelPackage runs when the reply is empty or fails verification.
' Otherwise the reply bits are turned into a character string that is returned through
' tmpsvranswer. The Update methods take such a string, load the panel's doors, inputs, outputs,
' floors, time zones or IOCB rows, and map characters to status values. Most Update methods
' reassign the shared command and adapter fields for their select, so those fields hold whichever
' select ran last; UpdateTZStatus then turns that same command into its update and disposes it.
Imports System.Data.Common

Imports System.Net.Mail
Imports System.IO.Ports
Imports System.Environment

Imports GalriVex.DAL
Imports DbDataType
Imports GalriVex.DAL.Common

Partial Class Service1
    Inherits System.ServiceProcess.ServiceBase



    ''' <summary>
    ''' Requests the given memory location, amount and bank, then decodes the first four reply bytes
    ''' into a 16-character string of "A" and "D" in tmpsvranswer. The return value is the send
    ''' result, not the receive or verify result, and tmpsvranswer is left untouched when the
    ''' package is cancelled.
    ''' </summary>
    Function PollAIStatus(ByVal tmpsvrpackageserial As String, ByVal tmpsvrpackage As String, ByVal tmpsvrpackagememlocation As Long, ByVal tmpsvrpackagememamount As Long, ByVal tmpsvrpackagemembank As Integer, ByVal tmpconnectonnumber As Integer, ByRef tmpsvranswer As String, ByVal tmpsvrpackageaculisttype As String) As Integer
        Dim i As Integer
        Dim tmplong1 As Long
        Dim tmpsvrpackageresult As Integer
        Dim tmpreceiveresult As Integer
        ' Package to download If it's the first packet

        CreateDownloadPackage(tmpsvrpackageserial, tmpsvrpackage, tmpsvrpackagememlocation, tmpsvrpackagememamount, tmpsvrpackagemembank)

        ' Send it
        Dim tmppacketresend As Integer
        ' Senddata is retried while its result still equals E_SYSTEM.FAIL, for at most three
        ' attempts; the result variable starts at the Integer default of zero before the first
        ' test.
        tmppacketresend = 0
        Do While tmppacketresend < 3 And tmpsvrpackageresult = E_SYSTEM.FAIL
            Senddata(tmpsvrpackage, tmpsvrpackageresult)
            tmppacketresend = tmppacketresend + 1
        Loop


        ' The request buffer is reused for the reply; clearing it first means a COMERROR on send
        ' or receive leaves it empty, which the test below treats as failure.
        tmpsvrpackage = Nothing
        If tmpsvrpackageresult <> E_SYSTEM.COMERROR Then
            ' Receive datalen correct data.
            ReceiveDataPkg(tmpsvrpackage, tmplong1, tmpreceiveresult, False)
            If tmpreceiveresult = E_SYSTEM.COMERROR Then
                tmpsvrpackage = Nothing
            Else
                ' Verify
                tmpreceiveresult = 0
                VerifyData(tmpsvrpackage, tmplong1, 0, tmpreceiveresult)
            End If
        End If
        ' Or mixes the Boolean length test with the Integer result numerically, so an empty reply
        ' or any nonzero verify result cancels the package instead of decoding it.
        If Len(tmpsvrpackage) = 0 Or tmpreceiveresult Then
            CancelPackage()
        Else


            Dim tmpcardstatus1 As String
            Dim tmpcardstatus2 As String
            ' Both halves start as all "A"; a position only becomes "D" when its bit is clear in
            ' the loop below.
            tmpcardstatus1 = New String("A", 8)
            tmpcardstatus2 = New String("A", 8)

            Dim tmppnaulissort As Integer

            ' Comparing the string with 200 converts it to a number. The value chosen here is only
            ' tested against 0 and 8 below, so only the default 16 lets the second half follow
            ' tmphigh.
            Select Case tmpsvrpackageaculisttype
                Case 200
                    tmppnaulissort = 8
                Case SETPANEL_Version
                    tmppnaulissort = 2
                Case Else
                    tmppnaulissort = 16
            End Select


            Dim tmplow As Integer
            Dim tmphigh As Integer

            ' Each status byte is the bitwise And of two reply bytes, bytes 1 and 3 for the low
            ' half and bytes 2 and 4 for the high half, so a bit counts as set only when both
            ' bytes carry it.
            tmplow = AscB(CChar(Mid$(tmpsvrpackage, 1, 1))) And AscB(CChar(Mid$(tmpsvrpackage, 3, 1)))
            tmphigh = AscB(CChar(Mid$(tmpsvrpackage, 2, 1))) And AscB(CChar(Mid$(tmpsvrpackage, 4, 1)))
            ' (tmppnaulissort > 0) is True, which is -1 as a number and keeps every bit in the
            ' And; a set bit makes IIf return 0 and leaves "A", a clear bit returns 1 and writes
            ' "D". For example tmplow = 5 (bits 0 and 2) gives "ADADDDDD".
            For i = 0 To 7
                ' If left bit (0 - 3) if right bit (4 - 7)

                If CBool(IIf((tmplow And (2 ^ i) And (tmppnaulissort > 0)) <> 0, 0, 1)) Then Mid$(tmpcardstatus1, i + 1, 1) = "D"
                ' When tmppnaulissort is 8 or 2, (tmppnaulissort > 8) is False, which is zero, so
                ' the whole test is zero and every position of tmpcardstatus2 becomes "D".
                If CBool(IIf((tmphigh And (2 ^ i) And (tmppnaulissort > 8)) <> 0, 0, 1)) Then Mid$(tmpcardstatus2, i + 1, 1) = "D"
            Next i


            ' The first eight characters come from the low byte, the last eight from the high
            ' byte.
            tmpsvranswer = tmpcardstatus1 & tmpcardstatus2
        End If

        PollAIStatus = tmpsvrpackageresult
    End Function


    ''' <summary>
    ''' Runs the same send, receive and verify exchange as PollAIStatus, then expands the reply
    ''' bytes into a 254-character string where "O" marks a set bit and "F" a clear one. The return
    ''' value is the send result.
    ''' </summary>
    Function PollTZStatus(ByVal tmpsvrpackageserial As String, ByVal tmpsvrpackage As String, ByVal tmpsvrpackagememlocation As Long, ByVal tmpsvrpackagememamount As Long, ByVal tmpsvrpackagemembank As Integer, ByVal tmpconnectonnumber As Integer, ByRef tmpsvranswer As String, ByVal tmpsvrpackageaculisttype As String) As Integer
        Dim i As Integer, tmpx As Integer
        Dim tmplong1 As Long
        Dim tmpsvrpackageresult As Integer
        Dim tmpreceiveresult As Integer
        Dim tmpint3 As Integer

        ' Package to download If it's the first packet

        CreateDownloadPackage(tmpsvrpackageserial, tmpsvrpackage, tmpsvrpackagememlocation, tmpsvrpackagememamount, tmpsvrpackagemembank)

        ' Send it
        Dim tmppacketresend As Integer
        tmppacketresend = 0
        Do While tmppacketresend < 3 And tmpsvrpackageresult = E_SYSTEM.FAIL
            Senddata(tmpsvrpackage, tmpsvrpackageresult)
            tmppacketresend = tmppacketresend + 1
        Loop


        tmpsvrpackage = Nothing
        If tmpsvrpackageresult <> E_SYSTEM.COMERROR Then
            ' Receive datalen correct data.
            ReceiveDataPkg(tmpsvrpackage, tmplong1, tmpreceiveresult, False)
            If tmpreceiveresult = E_SYSTEM.COMERROR Then
                tmpsvrpackage = Nothing
            Else
                ' Verify
                tmpreceiveresult = 0
                VerifyData(tmpsvrpackage, tmplong1, 0, tmpreceiveresult)
            End If
        End If
        If Len(tmpsvrpackage) = 0 Or tmpreceiveresult Then
            CancelPackage()
        Else


            ' Positions the loop below never reaches stay "F".
            tmpsvranswer = New String("F", 254)



            For tmpx = 1 To SETPANEL_ASSIGNOUTPUTREADERKEYPAD
                Dim tmploopfor As Integer = AscB(CChar(Mid$(tmpsvrpackage, tmpx, 1)))
                ' Every byte fills eight positions except the last, which fills six (bits 0 to 5).
                ' Position is (tmpx - 1) * 8 + i + 1; for example byte 2 with value 9 (bits 0 and
                ' 3) sets positions 9 and 12 to "O".
                tmpint3 = IIf(tmpx = SETPANEL_ASSIGNOUTPUTREADERKEYPAD, 5, 7)
                For i = 0 To tmpint3
                    ' If left bit (0 - 3) if right bit (4 - 7)

                    If tmploopfor And (2 ^ i) Then
                        Mid$(tmpsvranswer, ((tmpx - 1) * 8) + i + 1, 1) = "O"
                    Else
                        Mid$(tmpsvranswer, ((tmpx - 1) * 8) + i + 1, 1) = "F"
                    End If
                Next

            Next tmpx

        End If

        PollTZStatus = tmpsvrpackageresult
    End Function

    ''' <summary>
    ''' Answer holds two characters per door, taken in door-number order: the first door reads
    ''' positions 1 and 2, the next 3 and 4, whatever the Door.Number values are. "LK" gives
    ''' ArmedStatus 1 and anything else, including a short Answer, gives 2; for example "LKUL" sets
    ''' the first door to 1 and the second to 2.
    ''' </summary>
    Sub UpdateDoorStatus(ByVal Panel_ID As Guid, ByVal Answer As String)
        Dim Row As DataRow
        Dim i As Integer = 1

        ' The select runs through the shared command and adapter fields; Fill opens and closes its
        ' connection itself, while the updates below use a separate connection.
        command = GetNewCommand("SELECT Door.ID, Door.Number FROM Door WHERE Door.Panel_ID = @Panel_ID ORDER BY Door.Number", GetNewConnection)
        command.Parameters.Add(CreateParameterWithValue("@Panel_ID", DbDataType.UniqueIdentifier, 16, Panel_ID))

        adapter.SelectCommand = command
        Dim DS As New DataTable

        adapter.Fill(DS)



        Using conn As DbConnection = GetNewConnection()
            Using tableCommand As DbCommand = GetNewCommand("UPDATE DeviceStatus SET ArmedStatus = @ArmedStatus, ArmedStatusUpdateOn = @ArmedStatusUpdateOn WHERE Device_ID = @Door_ID ", conn)
                ' Parameters are created once and only their values change per row, so one command
                ' serves every door.
                tableCommand.Parameters.Add(CreateParameter("@Door_ID", DbDataType.UniqueIdentifier, 16))
                tableCommand.Parameters.Add(CreateParameter("@ArmedStatusUpdateOn", DbDataType.DateTime, 8))
                tableCommand.Parameters.Add(CreateParameter("@ArmedStatus", DbDataType.Int, 4))

                conn.Open()

                For Each Row In DS.Rows
                    tableCommand.Parameters("@Door_ID").Value = Row.Item("ID")
                    ' Each row takes its own UtcNow, so rows from one call can carry slightly
                    ' different timestamps.
                    tableCommand.Parameters("@ArmedStatusUpdateOn").Value = Date.UtcNow
                    tableCommand.Parameters("@ArmedStatus").Value = If(Mid$(Answer, i, 2) = "LK", 1, 2)
                    tableCommand.ExecuteNonQuery()
                    i += 2
                Next

                conn.Close()
            End Using
        End Using


    End Sub
    ''' <summary>
    ''' Unlike doors, each input reads the single character at the position given by its own
    ''' Input.Number (1-based): "A" gives ArmedStatus 1, anything else 2. Input number 3 reads the
    ''' third character.
    ''' </summary>
    Sub UpdateInputStatus(ByVal Panel_ID As Guid, ByVal Answer As String)
        Dim Row As DataRow

        command = GetNewCommand("SELECT Input.ID, Input.Number FROM Input WHERE Input.Panel_ID = @Panel_ID ORDER BY Input.Number", GetNewConnection)
        command.Parameters.Add(CreateParameterWithValue("@Panel_ID", DbDataType.UniqueIdentifier, 16, Panel_ID))

        adapter.SelectCommand = command
        Dim DS As New DataTable

        adapter.Fill(DS)



        Using conn As DbConnection = GetNewConnection()
            Using tableCommand As DbCommand = GetNewCommand("UPDATE DeviceStatus SET ArmedStatus = @ArmedStatus, ArmedStatusUpdateOn = @ArmedStatusUpdateOn WHERE Device_ID = @Input_ID ", conn)
                tableCommand.Parameters.Add(CreateParameter("@Input_ID", DbDataType.UniqueIdentifier, 16))
                tableCommand.Parameters.Add(CreateParameter("@ArmedStatusUpdateOn", DbDataType.DateTime, 8))
                tableCommand.Parameters.Add(CreateParameter("@ArmedStatus", DbDataType.Int, 4))

                conn.Open()

                For Each Row In DS.Rows
                    tableCommand.Parameters("@Input_ID").Value = Row.Item("ID")
                    tableCommand.Parameters("@ArmedStatusUpdateOn").Value = Date.UtcNow
                    ' Mid$ needs a start of at least 1, so an input numbered 0 would raise an
                    ' ArgumentException and stop the remaining updates.
                    tableCommand.Parameters("@ArmedStatus").Value = If(Mid$(Answer, Row.Item("Number"), 1) = "A", 1, 2)
                    tableCommand.ExecuteNonQuery()
                Next

                conn.Close()
            End Using
        End Using


    End Sub
    ''' <summary>
    ''' Each auxiliary output reads the character at its Number: "O" gives ArmedStatus 1, anything
    ''' else 2.
    ''' </summary>
    Sub UpdateAuxOutputStatus(ByVal Panel_ID As Guid, ByVal Answer As String)
        Dim Row As DataRow

        command = GetNewCommand("SELECT AuxiliaryOutput.ID, AuxiliaryOutput.Number FROM AuxiliaryOutput WHERE AuxiliaryOutput.Panel_ID = @Panel_ID ORDER BY AuxiliaryOutput.Number", GetNewConnection)
        command.Parameters.Add(CreateParameterWithValue("@Panel_ID", DbDataType.UniqueIdentifier, 16, Panel_ID))

        adapter.SelectCommand = command
        Dim DS As New DataTable

        adapter.Fill(DS)


        Using conn As DbConnection = GetNewConnection()
            Using tableCommand As DbCommand = GetNewCommand("UPDATE DeviceStatus SET ArmedStatus = @ArmedStatus, ArmedStatusUpdateOn = @ArmedStatusUpdateOn WHERE Device_ID = @AuxiliaryOutput_ID ", conn)
                tableCommand.Parameters.Add(CreateParameter("@AuxiliaryOutput_ID", DbDataType.UniqueIdentifier, 16))
                tableCommand.Parameters.Add(CreateParameter("@ArmedStatusUpdateOn", DbDataType.DateTime, 8))
                tableCommand.Parameters.Add(CreateParameter("@ArmedStatus", DbDataType.Int, 4))

                conn.Open()

                For Each Row In DS.Rows
                    tableCommand.Parameters("@AuxiliaryOutput_ID").Value = Row.Item("ID")
                    tableCommand.Parameters("@ArmedStatusUpdateOn").Value = Date.UtcNow
                    tableCommand.Parameters("@ArmedStatus").Value = If(Mid$(Answer, Row.Item("Number"), 1) = "O", 1, 2)
                    tableCommand.ExecuteNonQuery()
                Next

                conn.Close()
            End Using
        End Using


    End Sub
    ''' <summary>
    ''' Floors use the reverse mapping: "O" gives ArmedStatus 2 and anything else 1.
    ''' </summary>
    Sub UpdateFloorStatus(ByVal Panel_ID As Guid, ByVal Answer As String)
        Dim Row As DataRow

        ' Floors are reached through BankFloors, Bank and ECU, so a floor linked through more than
        ' one ECU of the panel appears once per link and is written again with the same value.
        command = GetNewCommand("SELECT Floor.ID, Floor.Number FROM Floor INNER JOIN BankFloors ON BankFloors.Floor_ID = Floor.ID INNER JOIN Bank ON Bank.ID = BankFloors.Bank_ID INNER JOIN ECU ON ECU.Bank_ID = Bank.ID WHERE ECU.Panel_ID = @Panel_ID ORDER BY Floor.Number", GetNewConnection)
        command.Parameters.Add(CreateParameterWithValue("@Panel_ID", DbDataType.UniqueIdentifier, 16, Panel_ID))

        adapter.SelectCommand = command
        Dim DS As New DataTable

        adapter.Fill(DS)


        Using conn As DbConnection = GetNewConnection()
            Using tableCommand As DbCommand = GetNewCommand("UPDATE DeviceStatus SET ArmedStatus = @ArmedStatus, ArmedStatusUpdateOn = @ArmedStatusUpdateOn WHERE Device_ID = @Floor_ID ", conn)
                tableCommand.Parameters.Add(CreateParameter("@Floor_ID", DbDataType.UniqueIdentifier, 16))
                tableCommand.Parameters.Add(CreateParameter("@ArmedStatusUpdateOn", DbDataType.DateTime, 8))
                tableCommand.Parameters.Add(CreateParameter("@ArmedStatus", DbDataType.Int, 4))

                conn.Open()

                For Each Row In DS.Rows
                    tableCommand.Parameters("@Floor_ID").Value = Row.Item("ID")
                    tableCommand.Parameters("@ArmedStatusUpdateOn").Value = Date.UtcNow
                    tableCommand.Parameters("@ArmedStatus").Value = If(Mid$(Answer, Row.Item("Number"), 1) = "O", 2, 1)
                    tableCommand.ExecuteNonQuery()
                Next

                conn.Close()
            End Using
        End Using

    End Sub
    ''' <summary>
    ''' Writes TimeZoneStatus.Status for every time zone of the panel's site: 1 where the character
    ''' at TimeZoneNumber is "O", otherwise 0, matching the "O"/"F" string PollTZStatus produces.
    ''' </summary>
    Sub UpdateTZStatus(ByVal Panel_ID As Guid, ByVal Answer As String)
        Dim Row As DataRow

        command = GetNewCommand("SELECT SiteTimeZones.TimeZoneNumber, SiteTimeZones.TimeZone_ID FROM SiteTimeZones INNER JOIN Panel ON Panel.Site_ID = SiteTimeZones.Site_ID WHERE Panel.ID = @Panel_ID ", GetNewConnection)
        command.Parameters.Add(CreateParameterWithValue("@Panel_ID", DbDataType.UniqueIdentifier, 16, Panel_ID))

        adapter.SelectCommand = command
        Dim DS As New DataTable

        adapter.Fill(DS)

        ' The same command is reused for the update: it keeps @Panel_ID from the select and gains
        ' @TimeZone_ID and @Status, which only works because Fill has already finished with it.
        command.Parameters.Add(CreateParameter("@TimeZone_ID", DbDataType.UniqueIdentifier, 16, "TimeZone_ID", DataRowVersion.Current, False, ParameterDirection.Input))
        command.Parameters.Add(CreateParameterWithValue("@Status", DbDataType.Int, 4, 0))
        command.CommandText = "UPDATE TimeZoneStatus SET Status = @Status WHERE Panel_ID = @Panel_ID AND TimeZone_ID = @TimeZone_ID "

        ' ExecuteNonQuery needs an open connection; the Finally block closes it and disposes the
        ' command even if an update fails, leaving the command field disposed until another method
        ' reassigns it.
        command.Connection.Open()
        Try

        For Each Row In DS.Rows
            command.Parameters("@TimeZone_ID").Value = Row.Item("TimeZone_ID")
            command.Parameters("@Status").Value = If(Mid$(Answer, Row.Item("TimeZoneNumber"), 1) = "O", 1, 0)
            command.ExecuteNonQuery()
        Next
        Finally
            command.Connection.Close()

            command.Dispose()
        End Try
    End Sub
    ''' <summary>
    ''' Type selects both which IOCB rows are read and how they are decoded: Type 0 uses Answer
    ''' alone, Type 1 combines Answer and SIAnswer, and any other Type writes nothing. Each row's
    ''' update opens its own connection.
    ''' </summary>
    Sub UpdateIOCBStatus(ByVal Panel_ID As Guid, ByVal Answer As String, ByVal Type As Integer, Optional ByVal SIAnswer As String = Nothing)
        Dim Row As DataRow
        Dim tmpstatement As String

        command = GetNewCommand("SELECT IOCB.ID, IOCB.Number FROM IOCB WHERE IOCB.Panel_ID = @Panel_ID AND IOCB.Type = @Type ORDER BY IOCB.Number", GetNewConnection)
        command.Parameters.Add(CreateParameterWithValue("@Panel_ID", DbDataType.UniqueIdentifier, 16, Panel_ID))
        command.Parameters.Add(CreateParameterWithValue("@Type", DbDataType.Int, 4, Type))

        adapter.SelectCommand = command
        Dim DS As New DataTable

        adapter.Fill(DS)

        For Each Row In DS.Rows
            tmpstatement = ""
            If Type = 0 Then
                ' Type 0 always writes Status 4: "A" gives ArmedStatus 2 reason 3, "T" 1 and 3,
                ' "F" 2 and 2, "O" 1 and 2; any other character skips the row.
                Select Case Mid$(Answer, Row.Item("Number"), 1)
                    Case "A"
                        tmpstatement = "UPDATE DeviceStatus SET Status = '4', ArmedStatus = '2', ArmedStatusReason = '3', ArmedStatusUpdateOn = @ArmedStatusUpdateOn WHERE Device_ID = @IOCB_ID "
                    Case "T"
                        tmpstatement = "UPDATE DeviceStatus SET Status = '4', ArmedStatus = '1', ArmedStatusReason = '3', ArmedStatusUpdateOn = @ArmedStatusUpdateOn WHERE Device_ID = @IOCB_ID "
                    Case "F"
                        tmpstatement = "UPDATE DeviceStatus SET Status = '4', ArmedStatus = '2', ArmedStatusReason = '2', ArmedStatusUpdateOn = @ArmedStatusUpdateOn WHERE Device_ID = @IOCB_ID "
                    Case "O"
                        tmpstatement = "UPDATE DeviceStatus SET Status = '4', ArmedStatus = '1', ArmedStatusReason = '2', ArmedStatusUpdateOn = @ArmedStatusUpdateOn WHERE Device_ID = @IOCB_ID "
                End Select


            ElseIf Type = 1 Then
                ' Case 0 and Case 1 compare the character numerically: "0" gives Status 4, "1"
                ' gives 2, and other characters keep 0.
                Dim tmpstatus As Integer = 0
                Select Case Mid$(Answer, Row.Item("Number"), 1)
                    Case 0
                        tmpstatus = 4
                    Case 1
                        tmpstatus = 2
                End Select
                ' SIAnswer picks the armed status and reason, and "B" and "D" also override Status
                ' to 1. For example Answer "1" with SIAnswer "X" writes Status 2, ArmedStatus 2,
                ' reason 3. With SIAnswer omitted, every row falls to Case Else.
                Select Case Mid$(SIAnswer, Row.Item("Number"), 1)
                    Case "B"
                        tmpstatus = 1
                        tmpstatement = "UPDATE DeviceStatus SET Status = '" & tmpstatus & "', ArmedStatus = 2, ArmedStatusReason = 2, ArmedStatusUpdateOn = @ArmedStatusUpdateOn WHERE Device_ID = @IOCB_ID "
                    Case "X"
                        tmpstatement = "UPDATE DeviceStatus SET Status = '" & tmpstatus & "', ArmedStatus = 2, ArmedStatusReason = 3, ArmedStatusUpdateOn = @ArmedStatusUpdateOn WHERE Device_ID = @IOCB_ID "
                    Case "D"

                        tmpstatus = 1
                        tmpstatement = "UPDATE DeviceStatus SET Status = '" & tmpstatus & "', ArmedStatus = 1, ArmedStatusReason = 2, ArmedStatusUpdateOn = @ArmedStatusUpdateOn WHERE Device_ID = @IOCB_ID"
                    Case "A"

                        tmpstatement = "UPDATE DeviceStatus SET Status = '" & tmpstatus & "', ArmedStatus = 1, ArmedStatusReason = 3, ArmedStatusUpdateOn = @ArmedStatusUpdateOn WHERE Device_ID = @IOCB_ID "
                    Case Else
                        tmpstatement = "UPDATE DeviceStatus SET Status = '" & tmpstatus & "', ArmedStatus = 0, ArmedStatusReason = 0, ArmedStatusUpdateOn = @ArmedStatusUpdateOn WHERE Device_ID = @IOCB_ID "
                End Select
            End If
            ' Rows with no matching Type 0 character keep the empty statement and are skipped.
            If tmpstatement <> "" Then
            Using conn As DbConnection = GetNewConnection()
                Using tableCommand As DbCommand = GetNewCommand(tmpstatement, conn)
                    tableCommand.Parameters.Add(CreateParameterWithValue("@IOCB_ID", DbDataType.UniqueIdentifier, 16, Row.Item("ID")))
                    tableCommand.Parameters.Add(CreateParameterWithValue("@ArmedStatusUpdateOn", DbDataType.DateTime, 8, Date.UtcNow))
                    conn.Open()
                    tableCommand.ExecuteNonQuery()
                    conn.Close()
                End Using
            End Using
            End If
        Next

    End Sub
    ''' <summary>
    ''' Sets the status of one time zone on one panel. On Error sends any failure to the label at
    ''' the end, so the method returns without raising.
    ''' </summary>
    Sub UpdateTimeZoneStatus(ByVal thistimezone As Guid, ByVal thisstatus As Integer, ByVal Panel_ID As Guid)

        On Error GoTo UpdateTZStatusError
        Dim tableCommand As DbCommand

        Using conn As DbConnection = GetNewConnection()
            tableCommand = GetNewCommand("UPDATE TimeZoneStatus SET TimeZoneStatus.Status = @Status WHERE Panel_ID = @Panel_ID AND TimeZone_ID = @TimeZone_ID ", conn)
            tableCommand.Parameters.Add(CreateParameterWithValue("@Panel_ID", DbDataType.UniqueIdentifier, 16, Panel_ID))
            tableCommand.Parameters.Add(CreateParameterWithValue("@TimeZone_ID", DbDataType.UniqueIdentifier, 16, thistimezone))
            tableCommand.Parameters.Add(CreateParameterWithValue("@Status", DbDataType.Int, 4, thisstatus))

            conn.Open()
            tableCommand.ExecuteNonQuery()
            conn.Close()
        End Using

UpdateTZStatusError:
    End Sub
    ''' <summary>
    ''' Answer is "active,inactive": the first field goes to DefaultArmedStatus and the second to
    ''' TroubleStatus of the panel's own DeviceStatus row, so "250,12" writes 250 and 12. With fewer
    ''' than two fields, count(1) raises IndexOutOfRangeException.
    ''' </summary>
    Sub UpdatePanelCardCount(ByVal Panel_ID As Guid, ByVal Answer As String)
        Dim count() As String = Split(Answer, ",")

        Using conn As DbConnection = GetNewConnection()
            Using tableCommand As DbCommand = GetNewCommand("UPDATE DeviceStatus SET DefaultArmedStatus = @ActiveCredentials, TroubleStatus = @InactiveCredentials WHERE Device_ID = @Device_ID ", conn)
                tableCommand.Parameters.Add(CreateParameterWithValue("@ActiveCredentials", DbDataType.Int, 4, count(0)))
                tableCommand.Parameters.Add(CreateParameterWithValue("@InactiveCredentials", DbDataType.Int, 4, count(1)))
                tableCommand.Parameters.Add(CreateParameterWithValue("@Device_ID", DbDataType.UniqueIdentifier, 16, Panel_ID))

                conn.Open()
                tableCommand.ExecuteNonQuery()
                conn.Close()
            End Using
        End Using

    End Sub


    ''' <summary>
    ''' The first two comma fields are compared numerically with 128: if either reaches 128 the
    ''' panel's ArmedStatus becomes 2, otherwise 3. For example "130,0" gives 2 and "5,7" gives 3.
    ''' </summary>
    Sub UpdateLockDownStatus(ByVal Panel_ID As Guid, ByVal Answer As String)
        Dim CMD As String

        Dim strs() As String = Split(Answer, ",")

        If strs(0) >= 128 Or strs(1) >= 128 Then
            CMD = "UPDATE DeviceStatus SET ArmedStatus = 2 WHERE Device_ID = @Panel_ID "
        Else
            CMD = "UPDATE DeviceStatus SET ArmedStatus = 3 WHERE Device_ID = @Panel_ID "
        End If

        Using conn As DbConnection = GetNewConnection()
            Using tableCommand As DbCommand = GetNewCommand(CMD, conn)
                tableCommand.Parameters.Add(CreateParameterWithValue("@Panel_ID", DbDataType.UniqueIdentifier, 16, Panel_ID))

                conn.Open()
                tableCommand.ExecuteNonQuery()
                conn.Close()
            End Using
        End Using

    End Sub


End Class
