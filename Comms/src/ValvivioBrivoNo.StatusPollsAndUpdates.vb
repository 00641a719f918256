' Polls a panel for status blocks, turns each reply into a letter string, and writes such strings
' into device and time zone status rows in the database. Each Poll function follows the same
' steps. It builds a request with CreateDownloadPackage, sends it with Senddata, reads the reply
' with ReceiveDataPkg and checks it with VerifyData. When the reply is missing or fails the check
' it calls CancelPackage; only a good reply is decoded into the ByRef answer. The Update subs take
' a panel ID and an answer, read the panel's devices or time zones and write one status per row,
' matching rows to letters by position or by stored number. They share the class fields command
' and adapter, so two of them running at once on one instance would overwrite each other's
' command.
Imports System.Data.Common
Imports Comms.DAL

Partial Friend Class ValvivioBrivoNo

    Inherits System.ServiceProcess.ServiceBase

    Public Const SETPANEL_ASSIGNOUTPUTREADERKEYPAD As Int32 = &H20

    ''' <summary>
    ''' Returns the send result, not the verify result, so the return alone does not show that the
    ''' reply was decoded. On cancel, tmpsvranswer is left as the caller passed it. With
    ''' lockerstatus False the answer is 64 letters, one per reply byte; with True it is 255
    ''' letters.
    ''' </summary>
    Public Function PollSIStatus(ByVal tmpsvrpackageserial As String, ByVal tmpsvrpackage As String, ByVal tmpsvrpackagememlocation As Int64, ByVal tmpsvrpackagememamount As Int64, ByVal tmpsvrpackagemembank As Int32, ByVal tmpconnectonnumber As Int32, ByRef tmpsvranswer As String, ByVal tmpsvrpackageaculisttype As String, ByRef lockerstatus As Boolean) As Integer
        Dim tmpsvrbytecountDL01 As Int64
        Dim i As Int32
        Dim tmptransmitresult As Int32
        Dim tmpresult As Int32
        Dim tmpbytesread As Int32

        Call CreateDownloadPackage(tmpsvrpackageserial, tmpsvrpackage, tmpsvrpackagememlocation, tmpsvrpackagememamount, tmpsvrpackagemembank)

        ' Senddata is called only while tmptransmitresult is still zero. This gives up to three
        ' attempts, and resending stops as soon as Senddata reports any nonzero result.
        For i = 0 To 2
            If tmptransmitresult = 0 Then Call Senddata(tmpsvrpackage, tmptransmitresult)
        Next i

        ' Clearing the request lets the same variable receive the reply. If sending failed it
        ' stays empty, which later leads to CancelPackage.
        tmpsvrpackage = vbNullString

        'Send message ok
        If tmptransmitresult <> &HFFFFFFFD Then
            ' &HFFFFFFFD is -3 as an Int32 literal. Only that send result skips the read; any
            ' other value, including zero after three zero results, still tries to receive.
            Call ReceiveDataPkg(tmpsvrpackage, tmpsvrbytecountDL01, tmpbytesread, False)
            '5AH return OK

            If tmpbytesread = &HFFFFFFFD Then
                ' A read count of -3 throws away whatever arrived, so the empty reply forces the
                ' cancel branch.
                tmpsvrpackage = vbNullString
            Else
                tmpresult = 0

                ' VerifyData leaves a nonzero tmpresult when the reply fails its check.
                Call VerifyData(tmpsvrpackage, tmpsvrbytecountDL01, Nothing, tmpresult)
            End If
        End If

        ' Or is bitwise here, on the Boolean (-1 or 0) and tmpresult, so any nonzero verify result
        ' cancels, as does an empty reply.
        If Len(tmpsvrpackage) = 0 Or tmpresult Then
            Call CancelPackage()
        Else
            ' Return message successful or not
            If lockerstatus = False Then

                ' Starts as 64 A's; a byte with neither of the top two bits set keeps its A.
                tmpsvranswer = New String("A"c, &H40)

                For i = &H1 To &H40
                    ' Bits &H80 and &H40 give four cases per byte: both set gives B (&HC0), only
                    ' &H40 gives X (&H45), only &H80 gives D (&H81), and neither leaves A (&H12).
                    If ((AscB(Mid(tmpsvrpackage, i, &H1)) And &H80) Or (AscB(Mid(tmpsvrpackage, i, &H1)) And &H40)) <> 0 Then
                        If ((AscB(Mid(tmpsvrpackage, i, &H1)) And &H40) <> False) Then
                            If ((AscB(Mid(tmpsvrpackage, i, &H1)) And &H80) <> False) Then
                                Mid(tmpsvranswer, i, &H1) = "B"
                            Else
                                Mid(tmpsvranswer, i, &H1) = "X"
                            End If
                        Else
                            Mid(tmpsvranswer, i, &H1) = "D"
                        End If
                    End If
                Next i
            Else
                ' The locker system returns 00H for non existent accounts and FFH for existing accounts
                tmpsvranswer = New String("N"c, &HFF)
                ' Each of the 255 bytes maps to one letter: &H00 gives N, &HFF gives S, and any
                ' other value keeps the default N.
                For i = &H1 To &HFF
                    Select Case AscB(Mid(tmpsvrpackage, i, &H1))
                        Case &H0
                            Mid(tmpsvranswer, i, &H1) = "N"
                        Case &HFF
                            Mid(tmpsvranswer, i, &H1) = "S"
                    End Select
                Next i
            End If
        End If


        PollSIStatus = tmptransmitresult
    End Function

    ''' <summary>
    ''' Uses the same send, receive and verify steps as PollSIStatus; only the decoding differs.
    ''' tmpsvranswer is appended to rather than reset, so anything the caller passed in stays in
    ''' front of the new letters.
    ''' </summary>
    Public Function PollreaderaccessStatus(ByVal tmpsvrpackageserial As String, ByVal tmpsvrpackage As String, ByVal tmpsvrpackagememlocation As Int64, ByVal tmpsvrpackagememamount As Int64, ByVal tmpsvrpackagemembank As Int32, ByVal tmpconnectonnumber As Int32, ByRef tmpsvranswer As String) As Integer
        Dim tmpsvrbytecountDL01 As Int64
        Dim i As Int32
        Dim tmptransmitresult As Int32
        Dim tmpresult As Int32
        Dim tmpbytesread As Int32
        Dim ReadingValuex As Int32
        Dim LoopVal As Int32

        Call CreateDownloadPackage(tmpsvrpackageserial, tmpsvrpackage, tmpsvrpackagememlocation, tmpsvrpackagememamount, tmpsvrpackagemembank)

        For i = 0 To 2
            If tmptransmitresult = 0 Then Call Senddata(tmpsvrpackage, tmptransmitresult)
        Next i

        tmpsvrpackage = vbNullString

        'Send message ok
        If tmptransmitresult <> &HFFFFFFFD Then
            Call ReceiveDataPkg(tmpsvrpackage, tmpsvrbytecountDL01, tmpbytesread, False)
            '5AH return OK
            If tmpbytesread = &HFFFFFFFD Then
                tmpsvrpackage = vbNullString
            Else
                tmpresult = 0

                Call VerifyData(tmpsvrpackage, tmpsvrbytecountDL01, Nothing, tmpresult)
            End If
        End If

        If Len(tmpsvrpackage) = 0 Or tmpresult Then
            Call CancelPackage()
        Else
            For LoopVal = 0 To Len(tmpsvrpackage) - 1
                ' At most the first eight reply bytes are decoded.
                If LoopVal > 7 Then
                    Exit For
                End If
                ReadingValuex = AscB(Mid(tmpsvrpackage, LoopVal + 1, 1))
                ' Byte values 0 and 1 both give 0, 2 gives 1 and 3 gives 2. Any other value adds
                ' nothing, so the string can be shorter than the bytes read; bytes 00 02 03 07
                ' give 012.
                Select Case ReadingValuex
                    Case 0
                        tmpsvranswer = tmpsvranswer & "0"
                    Case 1
                        tmpsvranswer = tmpsvranswer & "0"
                    Case 2
                        tmpsvranswer = tmpsvranswer & "1"
                    Case 3
                        tmpsvranswer = tmpsvranswer & "2"
                End Select
            Next
            ' Padblank with width 8 is applied to the whole answer, including any prefix the
            ' caller passed in.
            tmpsvranswer = Padblank(8, tmpsvranswer)
        End If
        PollreaderaccessStatus = tmptransmitresult
    End Function

    ''' <summary>
    ''' Decodes a 16-letter answer: eight input letters followed by eight output letters, with A
    ''' where a zone bit is set and D where it is clear.
    ''' </summary>
    Public Function PollAIStatus(ByVal tmpsvrpackageserial As String, ByVal tmpsvrpackage As String, ByVal tmpsvrpackagememlocation As Int64, ByVal tmpsvrpackagememamount As Int64, ByVal tmpsvrpackagemembank As Int32, ByVal tmpconnectonnumber As Int32, ByRef tmpsvranswer As String, ByVal tmpsvrpackageaculisttype As String) As Integer
        Dim tmpsvrbytecountDL01 As Int64
        Dim i As Int32
        Dim tmptransmitresult As Int32
        Dim tmpresult As Int32
        Dim tmpbytesread As Int32
        Dim tmpAIPollString_Input As String
        Dim tmpAIPollString_Output As String
        Dim tmpdatavalue As Int32
        Dim tmpdataoutput As Int32
        Dim tmpdatainput As Int32
        Dim tmpzone As Int32

        Call CreateDownloadPackage(tmpsvrpackageserial, tmpsvrpackage, tmpsvrpackagememlocation, tmpsvrpackagememamount, tmpsvrpackagemembank)

        For i = 0 To 2
            If tmptransmitresult = 0 Then Call Senddata(tmpsvrpackage, tmptransmitresult)
        Next i

        tmpsvrpackage = vbNullString

        'Send message ok
        If tmptransmitresult <> &HFFFFFFFD Then
            Call ReceiveDataPkg(tmpsvrpackage, tmpsvrbytecountDL01, tmpbytesread, False)
            '5AH return OK

            If tmpbytesread = &HFFFFFFFD Then
                tmpsvrpackage = vbNullString
            Else
                tmpresult = 0

                Call VerifyData(tmpsvrpackage, tmpsvrbytecountDL01, Nothing, tmpresult)
            End If
        End If

        If Len(tmpsvrpackage) = 0 Or tmpresult Then
            Call CancelPackage()
        Else
            tmpAIPollString_Input = New String("A"c, 8)
            tmpAIPollString_Output = New String("A"c, 8)

            ' tmpsvrpackageaculisttype is a String compared against numeric cases. The chosen
            ' tmpdatavalue only matters through the tests tmpdatavalue > 0 and tmpdatavalue > 8
            ' below.
            Select Case tmpsvrpackageaculisttype 'CASE FOR EACH PANEL.
                Case 200 'AURORA PRO
                    tmpdatavalue = 8
                Case SETPANEL_Version 'PRO GRADE PRO
                    tmpdatavalue = 2
                Case Else 'AURORA PLUS
                    tmpdatavalue = 16
            End Select

            ' Input bits are the AND of reply bytes 1 and 3, and output bits the AND of bytes 2
            ' and 4, so a zone counts as set only when both bytes have its bit.
            tmpdatainput = AscB(Mid(tmpsvrpackage, 1, 1)) And AscB(Mid(tmpsvrpackage, 3, 1))
            tmpdataoutput = AscB(Mid(tmpsvrpackage, 2, 1)) And AscB(Mid(tmpsvrpackage, 4, 1))

            For tmpzone = 0 To 7
                ' Because ^ and > bind tighter than And, the test is input And 2^zone And True
                ' (-1), which is just the zone's bit. A set bit makes IIf give 0, so the A stays;
                ' a clear bit gives 1 and writes D. Bytes 1 and 3 of &H05 and &H0F give &H05 and
                ' inputs ADADDDDD.
                If CBool(IIf(tmpdatainput And 2 ^ tmpzone And (tmpdatavalue > 0), 0, 1)) Then
                    Mid(tmpAIPollString_Input, tmpzone + 1, 1) = "D"
                End If
                ' tmpdatavalue > 8 is True only for the Case Else value 16. For 8 or 2 the Boolean
                ' is 0, the whole And is 0, and every output letter becomes D.
                If CBool(IIf(tmpdataoutput And 2 ^ tmpzone And (tmpdatavalue > 8), 0, 1)) Then
                    Mid(tmpAIPollString_Output, tmpzone + 1, 1) = "D"
                End If
            Next tmpzone

            tmpsvranswer = tmpAIPollString_Input & tmpAIPollString_Output
        End If

        PollAIStatus = tmptransmitresult
    End Function

    ''' <summary>
    ''' Decodes 254 time zone letters from the first 32 reply bytes, O for a set bit and F for a
    ''' clear one.
    ''' </summary>
    Public Function PollTZStatus(ByVal tmpsvrpackageserial As String, ByVal tmpsvrpackage As String, ByVal tmpsvrpackagememlocation As Int64, ByVal tmpsvrpackagememamount As Int64, ByVal tmpsvrpackagemembank As Int32, ByVal tmpconnectonnumber As Int32, ByRef tmpsvranswer As String, ByVal tmpsvrpackageaculisttype As String) As Integer
        Dim tmpsvrbytecountDL01 As Int64
        Dim i As Int32
        Dim j As Int32
        Dim tmptransmitresult As Int32
        Dim tmpresult As Int32
        Dim tmpbytesread As Int32
        Dim tmpbyte As Int32
        Dim tmplast As Int32

        Call CreateDownloadPackage(tmpsvrpackageserial, tmpsvrpackage, tmpsvrpackagememlocation, tmpsvrpackagememamount, tmpsvrpackagemembank)

        For i = 0 To 2
            If tmptransmitresult = 0 Then Call Senddata(tmpsvrpackage, tmptransmitresult)
        Next i

        tmpsvrpackage = vbNullString

        'Send message ok
        If tmptransmitresult <> &HFFFFFFFD Then
            Call ReceiveDataPkg(tmpsvrpackage, tmpsvrbytecountDL01, tmpbytesread, False)
            '5AH return OK

            If tmpbytesread = &HFFFFFFFD Then
                tmpsvrpackage = vbNullString
            Else
                tmpresult = 0

                Call VerifyData(tmpsvrpackage, tmpsvrbytecountDL01, Nothing, tmpresult)
            End If
        End If

        If Len(tmpsvrpackage) = 0 Or tmpresult Then
            Call CancelPackage()
        Else

            ' &HFE is 254: 31 full bytes of 8 bits plus 6 bits of the last byte.
            tmpsvranswer = New String("F"c, &HFE)

            For i = &H1 To &H20

                tmpbyte = AscB(Mid(tmpsvrpackage, i, &H1))

                ' The 32nd byte gives only bits 0 to 5, so positions stop at 254 and never run
                ' past the string.
                tmplast = IIf(i = &H20, &H5, &H7)

                For j = 0 To tmplast
                    If (tmpbyte And 2 ^ j) Then
                        ' The letter position is (i - 1) * 8 + j + 1; if byte 2 is &H81, bits 0
                        ' and 7 set positions 9 and 16 to O.
                        Mid(tmpsvranswer, (i - 1) * &H8 + j + 1, &H1) = "O"
                    Else
                        Mid(tmpsvranswer, (i - 1) * &H8 + j + 1, &H1) = "F"
                    End If
                Next j
            Next i
        End If
        PollTZStatus = tmptransmitresult
    End Function


    ''' <summary>
    ''' Writes ArmedStatus 1 for each door whose two-letter pair in Answer is LK and 2 otherwise,
    ''' stamped with the current UTC time per row.
    ''' </summary>
    Public Sub UpdateDoorStatus(ByVal Panel_ID As System.Guid, ByVal Answer As String)
        Dim DoorNum As Integer
        Dim Row As DataRow, Table As DataTable

        'Update the Database
        'Retrieve Door ids and numbers in order of number
        command = Common.GetNewCommand("SELECT Door.ID, Door.Number FROM Door WHERE Door.Panel_ID = @Panel_ID ORDER BY Door.Number", Common.GetNewConnection())
        ' The SELECT sorts by door number, but doors are matched to Answer by row position, not by
        ' the Number value. The first row reads letters 1-2, the second 3-4, so a gap in numbering
        ' shifts every later door.
        command.Parameters.Add(Common.CreateParameterWithValue("@Panel_ID", DbDataType.UniqueIdentifier, 16, Panel_ID))

        adapter.SelectCommand = command
        Table = New DataTable
        ' DataAdapter.Fill opens the select command's connection itself when it is closed and
        ' closes it afterwards, so no explicit Open is needed.
        adapter.Fill(Table)
        DoorNum = 1
        Using Connection As DbConnection = Common.GetNewConnection(), UpdateCommand As DbCommand = Common.GetNewCommand("UPDATE DeviceStatus SET ArmedStatus = @ArmedStatus, ArmedStatusUpdateOn = @ArmedStatusUpdateOn " _
                            & "WHERE Device_ID = @Door_ID ", Connection)
            ' The parameters are created once and only their values change per row, so one command
            ' serves every door.
            UpdateCommand.Parameters.Add(Common.CreateParameter("@Door_ID", DbDataType.UniqueIdentifier, 16))
            UpdateCommand.Parameters.Add(Common.CreateParameter("@ArmedStatusUpdateOn", DbDataType.DateTime, 8))
            UpdateCommand.Parameters.Add(Common.CreateParameter("@ArmedStatus", DbDataType.Int, 4))
            Connection.Open()
            For Each Row In Table.Rows
                UpdateCommand.Parameters("@Door_ID").Value = Row("ID")
                UpdateCommand.Parameters("@ArmedStatusUpdateOn").Value = Date.UtcNow
                ' A pair past the end of Answer comes back short or empty from Mid and so yields
                ' 2.
                UpdateCommand.Parameters("@ArmedStatus").Value = If(Mid(Answer, DoorNum, 2) = "LK", 1, 2)
                UpdateCommand.ExecuteNonQuery()
                ' Advances two letters per door to match the pair layout.
                DoorNum = DoorNum + 2
            Next
            Connection.Close()
        End Using
    End Sub

    ''' <summary>
    ''' Unlike doors, each input reads the single letter at its own Number, so row order does not
    ''' matter. Number must be at least 1, because Mid rejects a start of 0. A gives ArmedStatus 1
    ''' and anything else 2.
    ''' </summary>
    Public Sub UpdateInputStatus(ByVal Panel_ID As System.Guid, ByVal Answer As String)
        Dim Row As DataRow, Table As DataTable

        'Update the Database
        'Retrieve Input ids and numbers in order of number
        command = Common.GetNewCommand("SELECT Input.ID, Input.Number FROM Input WHERE Input.Panel_ID = @Panel_ID ORDER BY Input.Number", Common.GetNewConnection())
        command.Parameters.Add(Common.CreateParameterWithValue("@Panel_ID", DbDataType.UniqueIdentifier, 16, Panel_ID))

        adapter.SelectCommand = command
        Table = New DataTable
        adapter.Fill(Table)

        Using Connection As DbConnection = Common.GetNewConnection(), UpdateCommand As DbCommand = Common.GetNewCommand("UPDATE DeviceStatus SET ArmedStatus = @ArmedStatus, ArmedStatusUpdateOn = @ArmedStatusUpdateOn " _
                            & "WHERE Device_ID = @Input_ID ", Connection)

            UpdateCommand.Parameters.Add(Common.CreateParameter("@Input_ID", DbDataType.UniqueIdentifier, 16))
            UpdateCommand.Parameters.Add(Common.CreateParameter("@ArmedStatusUpdateOn", DbDataType.DateTime, 8))
            UpdateCommand.Parameters.Add(Common.CreateParameter("@ArmedStatus", DbDataType.Int, 4))
            Connection.Open()

            For Each Row In Table.Rows
                UpdateCommand.Parameters("@Input_ID").Value = Row("ID")
                UpdateCommand.Parameters("@ArmedStatusUpdateOn").Value = Date.UtcNow
                ' A Number beyond the length of Answer gives an empty letter from Mid and so
                ' ArmedStatus 2.
                UpdateCommand.Parameters("@ArmedStatus").Value = If(Mid(Answer, CType(Row("Number"), Int32), 1) = "A", 1, 2)
                UpdateCommand.ExecuteNonQuery()
            Next

            Connection.Close()
        End Using
    End Sub
    ''' <summary>
    ''' Works like UpdateInputStatus but for auxiliary outputs, where O maps to ArmedStatus 1 and
    ''' any other letter to 2.
    ''' </summary>
    Public Sub UpdateAuxOutputStatus(ByVal Panel_ID As System.Guid, ByVal Answer As String)
        Dim Row As DataRow, Table As DataTable

        'Update the Database
        'Retrieve AuxOutput ids and numbers in order of number
        command = Common.GetNewCommand("SELECT AuxiliaryOutput.ID, AuxiliaryOutput.Number FROM AuxiliaryOutput WHERE AuxiliaryOutput.Panel_ID = @Panel_ID ORDER BY AuxiliaryOutput.Number", Common.GetNewConnection())
        command.Parameters.Add(Common.CreateParameterWithValue("@Panel_ID", DbDataType.UniqueIdentifier, 16, Panel_ID))

        adapter.SelectCommand = command
        Table = New DataTable
        adapter.Fill(Table)

        Using Connection As DbConnection = Common.GetNewConnection(), UpdateCommand As DbCommand = Common.GetNewCommand("UPDATE DeviceStatus SET ArmedStatus = @ArmedStatus, ArmedStatusUpdateOn = @ArmedStatusUpdateOn " _
                            & "WHERE Device_ID = @AuxiliaryOutput_ID ", Connection)

            UpdateCommand.Parameters.Add(Common.CreateParameter("@AuxiliaryOutput_ID", DbDataType.UniqueIdentifier, 16))
            UpdateCommand.Parameters.Add(Common.CreateParameter("@ArmedStatusUpdateOn", DbDataType.DateTime, 8))
            UpdateCommand.Parameters.Add(Common.CreateParameter("@ArmedStatus", DbDataType.Int, 4))
            Connection.Open()

            For Each Row In Table.Rows
                UpdateCommand.Parameters("@AuxiliaryOutput_ID").Value = Row("ID")
                UpdateCommand.Parameters("@ArmedStatusUpdateOn").Value = Date.UtcNow
                UpdateCommand.Parameters("@ArmedStatus").Value = If(Mid(Answer, CType(Row("Number"), Int32), 1) = "O", 1, 2)
                UpdateCommand.ExecuteNonQuery()
            Next

            Connection.Close()
        End Using
    End Sub
    ''' <summary>
    ''' Floors reach the panel through bank and ECU joins, and the letter is read at the floor's
    ''' Number. The mapping is the reverse of the other updates: O gives 2 and anything else 1.
    ''' </summary>
    Public Sub UpdateFloorStatus(ByVal Panel_ID As System.Guid, ByVal Answer As String)
        Dim Row As DataRow, Table As DataTable

        'Update the Database
        'Retrieve Floor ids and numbers in order of number
        command = Common.GetNewCommand("SELECT Floor.ID, Floor.Number FROM Floor INNER JOIN BankFloors ON BankFloors.Floor_ID = Floor.ID INNER JOIN Bank ON Bank.ID = BankFloors.Bank_ID " _
                                & "INNER JOIN ECU ON ECU.Bank_ID = Bank.ID WHERE ECU.Panel_ID = @Panel_ID ORDER BY Floor.Number", Common.GetNewConnection())
        ' A floor whose bank is served by more than one ECU on this panel comes back once per ECU
        ' and is written once per row, with the same value each time.
        command.Parameters.Add(Common.CreateParameterWithValue("@Panel_ID", DbDataType.UniqueIdentifier, 16, Panel_ID))

        adapter.SelectCommand = command
        Table = New DataTable
        adapter.Fill(Table)

        Using Connection As DbConnection = Common.GetNewConnection(), UpdateCommand As DbCommand = Common.GetNewCommand("UPDATE DeviceStatus SET ArmedStatus = @ArmedStatus, ArmedStatusUpdateOn = @ArmedStatusUpdateOn " _
                            & "WHERE Device_ID = @Floor_ID ", Connection)

            UpdateCommand.Parameters.Add(Common.CreateParameter("@Floor_ID", DbDataType.UniqueIdentifier, 16))
            UpdateCommand.Parameters.Add(Common.CreateParameter("@ArmedStatusUpdateOn", DbDataType.DateTime, 8))
            UpdateCommand.Parameters.Add(Common.CreateParameter("@ArmedStatus", DbDataType.Int, 4))
            Connection.Open()

            For Each Row In Table.Rows
                UpdateCommand.Parameters("@Floor_ID").Value = Row("ID")
                UpdateCommand.Parameters("@ArmedStatusUpdateOn").Value = Date.UtcNow
                UpdateCommand.Parameters("@ArmedStatus").Value = If(Mid(Answer, CType(Row("Number"), Int32), 1) = "O", 2, 1)
                UpdateCommand.ExecuteNonQuery()
            Next

            Connection.Close()
        End Using

    End Sub

    ''' <summary>
    ''' Sets TimeZoneStatus.Status to 1 where the letter at the site's time zone number is O, the
    ''' letter PollTZStatus writes for a set bit, and to 0 otherwise.
    ''' </summary>
    Public Sub UpdateTZStatus(ByVal Panel_ID As System.Guid, ByVal Answer As String)

        Dim Row As DataRow, Table As DataTable

        'Update the Database
        'Retrieve time zone ids and numbers for the panel's site
        command = Common.GetNewCommand("SELECT SiteTimeZones.TimeZoneNumber, SiteTimeZones.TimeZone_ID FROM SiteTimeZones INNER JOIN Panel ON Panel.Site_ID = SiteTimeZones.Site_ID WHERE Panel.ID = @Panel_ID ", Common.GetNewConnection())
        command.Parameters.Add(Common.CreateParameterWithValue("@Panel_ID", DbDataType.UniqueIdentifier, 16, Panel_ID))

        adapter.SelectCommand = command
        Table = New DataTable
        adapter.Fill(Table)

        ' The shared command is reused for the update. @Panel_ID stays from the select, and these
        ' two parameters are added before CommandText is switched, so the select must run first.
        command.Parameters.Add(Common.CreateParameter("@TimeZone_ID", DbDataType.UniqueIdentifier, 16, "TimeZone_ID", DataRowVersion.Current, False, ParameterDirection.Input))
        command.Parameters.Add(Common.CreateParameterWithValue("@Status", DbDataType.Int, 4, 0))

        command.CommandText = "UPDATE TimeZoneStatus SET Status = @Status " _
                    & "WHERE Panel_ID = @Panel_ID AND TimeZone_ID = @TimeZone_ID "

        command.Connection.Open()
        Try
        For Each Row In Table.Rows
            command.Parameters("@TimeZone_ID").Value = Row("TimeZone_ID")
            ' The select has no ORDER BY, which is fine because each row reads its own
            ' TimeZoneNumber position; that number must be at least 1 for Mid.
            command.Parameters("@Status").Value = If(Mid(Answer, CType(Row("TimeZoneNumber"), Int32), 1) = "O", 1, 0)
            command.ExecuteNonQuery()
        Next
        Finally
        ' Closing in Finally releases the connection even if an update throws. After disposal, the
        ' shared command field holds a disposed object until it is reassigned.
        command.Connection.Close()

        command.Dispose()
        End Try
    End Sub

End Class
