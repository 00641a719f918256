' Polls a panel for several kinds of status and turns each binary reply into a status string for
' the caller, one character per entry. Most poll functions share one exchange:
' CreateDownloadPackage builds the request, Senddata is tried up to three times, and
' ReceiveDataPkg and VerifyData read and check the reply. A failed or empty reply ends in
' CancelPackage; otherwise the reply bytes are decoded. PulseIOCBOutput builds its request with
' gsAssembleDataPackageIOCB and waits for an acknowledgement instead of decoding data.
' CreatePackage writes one request row to the ServerPackage table.
Imports System.Data.SqlClient
Imports System.ServiceProcess
Imports Microsoft.VisualBasic
Imports System.Math
Imports GalriVex.DAL
Imports GalriVex.DAL.Common


Partial Friend Class Service1
    Inherits System.ServiceProcess.ServiceBase

#Region " (SET) SETPANEL Actions/Responses"

    'SETPANEL Actions

#End Region

#Region " (CLIENTTEST_PANELS) Action request(s)"

    'CLIENTTEST_PANELS

#End Region

#Region " (GETPANEL) READERDIAG_Entry"


    ''' <summary>
    ''' Runs the shared exchange and hands back the verified reply unchanged in tmpsvranswer.
    ''' tmpsvranswer keeps its incoming value when the exchange fails. The send status in
    ''' tmpneedtosend becomes the result.
    ''' </summary>
    Public Function PollPanelTypeStatus(tmpsvrpackageserial As String, tmpsvrpackage As String, tmpsvrpackagememlocation As Long, tmpsvrpackagememamount As Long, tmpsvrpackagemembank As Integer, tmpconnectonnumber As Integer, ByRef tmpsvranswer As String) As Boolean

        Dim tmppanelloadnumber As Long
        Dim tmpwaitcount As Integer
        Dim tmpneedtosend As Integer
        Dim tmpdobreak As Integer

        ' Builds the request from the serial, memory location, amount and bank; the connection
        ' number is not used.
        CreateDownloadPackage(tmpsvrpackageserial, tmpsvrpackage, tmpsvrpackagememlocation, tmpsvrpackagememamount, tmpsvrpackagemembank)
        tmpwaitcount = 0
        tmpneedtosend = 0
        ' Senddata receives tmpneedtosend and the loop ends as soon as it is nonzero, so there are
        ' at most three attempts. If it stays 0 after three tries, execution still goes on to the
        ' receive step.
        Do While tmpwaitcount < 3 And tmpneedtosend = 0
            Senddata(tmpsvrpackage, tmpneedtosend)
            tmpwaitcount = tmpwaitcount + 1
        Loop
        ' Clears the buffer so the reply read below does not mix with the request just sent.
        tmpsvrpackage = Nothing

        ' A send status of -3 skips the receive entirely, which leaves the buffer empty and forces
        ' the cancel branch.
        If tmpneedtosend <> -3 Then
            ReceiveDataPkg(tmpsvrpackage, tmppanelloadnumber, tmpdobreak, False)
            ' A -3 from ReceiveDataPkg clears the buffer, so the test below takes the cancel path.
            If tmpdobreak = -3 Then
                tmpsvrpackage = Nothing
            Else
                ' Resets the flag so only VerifyData's result decides whether the reply is
                ' rejected.
                tmpdobreak = 0
                VerifyData(tmpsvrpackage, tmppanelloadnumber, 0, tmpdobreak)
            End If
        End If

        ' Len of a cleared (Nothing) string is 0, so every path that emptied the buffer ends here.
        ' Any nonzero tmpdobreak also counts as True in this Or.
        If ((Len(tmpsvrpackage) = 0) Or (tmpdobreak)) Then
            CancelPackage()
        Else
            tmpsvranswer = tmpsvrpackage
        End If

        ' The Integer status becomes a Boolean on return: 0 gives False, and any nonzero code, -3
        ' included, gives True.
        PollPanelTypeStatus = tmpneedtosend

        Exit Function

    End Function

    ''' <summary>
    ''' Follows the same send, receive and verify flow as PollPanelTypeStatus and passes the
    ''' verified reply through unchanged. It returns the send status as a Boolean.
    ''' </summary>
    Public Function PollEpromStatus(tmpsvrpackageserial As String, tmpsvrpackage As String, tmpsvrpackagememlocation As Long, tmpsvrpackagememamount As Long, tmpsvrpackagemembank As Integer, tmpconnectonnumber As Integer, ByRef tmpsvranswer As String) As Boolean

        Dim tmppanelloadnumber As Long
        Dim tmpwaitcount As Integer
        Dim tmpneedtosend As Integer
        Dim tmpdobreak As Integer

        CreateDownloadPackage(tmpsvrpackageserial, tmpsvrpackage, tmpsvrpackagememlocation, tmpsvrpackagememamount, tmpsvrpackagemembank)
        tmpwaitcount = 0
        tmpneedtosend = 0
        Do While tmpwaitcount < 3 And tmpneedtosend = 0
            Senddata(tmpsvrpackage, tmpneedtosend)
            tmpwaitcount = tmpwaitcount + 1
        Loop
        tmpsvrpackage = Nothing

        If tmpneedtosend <> -3 Then
            ReceiveDataPkg(tmpsvrpackage, tmppanelloadnumber, tmpdobreak, False)
            If tmpdobreak = -3 Then
                tmpsvrpackage = Nothing
            Else
                tmpdobreak = 0
                VerifyData(tmpsvrpackage, tmppanelloadnumber, 0, tmpdobreak)
            End If
        End If

        If ((Len(tmpsvrpackage) = 0) Or (tmpdobreak)) Then
            CancelPackage()
        Else
            tmpsvranswer = tmpsvrpackage
        End If

        PollEpromStatus = tmpneedtosend

        Exit Function

    End Function

    ''' <summary>
    ''' Decodes the first READERDIAG_ENTRY reply bytes into one letter each and returns the raw send
    ''' status as an Integer.
    ''' </summary>
    Public Function PollIOCBOutputStatus(tmpsvrpackageserial As String, tmpsvrpackage As String, tmpsvrpackagememlocation As Long, tmpsvrpackagememamount As Long, tmpsvrpackagemembank As Integer, tmpconnectonnumber As Integer, ByRef tmpsvranswer As String, tmpsvrpackageaculisttype As String) As Integer
        Dim tmppanelloadnumber As Long
        Dim tmpwaitcount As Integer
        Dim tmpneedtosend As Integer
        Dim tmpdobreak As Integer
        Dim tmpcd As Integer

        CreateDownloadPackage(tmpsvrpackageserial, tmpsvrpackage, tmpsvrpackagememlocation, tmpsvrpackagememamount, tmpsvrpackagemembank)
        tmpwaitcount = 0
        tmpneedtosend = 0
        Do While tmpwaitcount < 3 And tmpneedtosend = 0
            Senddata(tmpsvrpackage, tmpneedtosend)
            tmpwaitcount = tmpwaitcount + 1
        Loop
        tmpsvrpackage = Nothing

        If tmpneedtosend <> -3 Then
            ReceiveDataPkg(tmpsvrpackage, tmppanelloadnumber, tmpdobreak, False)
            If tmpdobreak = -3 Then
                tmpsvrpackage = Nothing
            Else
                tmpdobreak = 0
                VerifyData(tmpsvrpackage, tmppanelloadnumber, 0, tmpdobreak)
            End If
        End If

        If ((Len(tmpsvrpackage) = 0) Or (tmpdobreak)) Then
            CancelPackage()
        Else
            ' Pre-fills every position with "A". Byte values that match no case below keep that
            ' letter.
            tmpsvranswer = New String("A", READERDIAG_ENTRY)
            For tmpcd = 1 To READERDIAG_ENTRY
                ' Hex gives uppercase digits without leading zeros, which is why a zero byte
                ' matches "0". Listed values with neither 0x80 nor 0x40 set map to "T", those with
                ' 0x40 but not 0x80 map to "F", and those with 0x80 map to "O". For example, byte
                ' 0x54 gives "54", which maps to "F". An unlisted value such as 0x01 stays "A".
                Select Case Hex(AscB(Mid(tmpsvrpackage, tmpcd, 1)))
                    Case "0" 'Inactive
                        Mid(tmpsvranswer, tmpcd, 1) = "A"
                    Case "20", "30", "10", "28", "38", "18", "14", "34" 'Active
                        Mid(tmpsvranswer, tmpcd, 1) = "T"
                    Case "40", "60", "50", "70", "54", "74", "68" 'Warn
                        Mid(tmpsvranswer, tmpcd, 1) = "F"
                    Case "80", "A0", "90", "B0", "94", "B4", "A8" 'Trigger
                        Mid(tmpsvranswer, tmpcd, 1) = "O"
                End Select
            Next tmpcd
        End If

        PollIOCBOutputStatus = tmpneedtosend

        Exit Function

    End Function

    ''' <summary>
    ''' Builds the request with gsAssembleDataPackageIOCB, passing it the serial and memamount; the
    ''' memory location and bank are not used. Sends the request and waits briefly before reading
    ''' the acknowledgement. No reply data is decoded and tmpsvranswer is not written back.
    ''' </summary>
    Public Function PulseIOCBOutput(tmpsvrpackageserial As String, tmpsvrpackage As String, tmpsvrpackagememlocation As Long, tmpsvrpackagememamount As Long, tmpsvrpackagemembank As Integer, tmpconnectonnumber As Integer, tmpsvranswer As String, tmpsvrpackageaculisttype As String) As Integer
        Dim tmpwaitcount As Integer
        Dim tmpneedtosend As Integer
        Dim tmpstart As Single

        tmpsvrpackage = gsAssembleDataPackageIOCB(&H96, tmpsvrpackageserial, tmpsvrpackagememamount)
        tmpwaitcount = 0
        tmpneedtosend = 0
        Do While tmpwaitcount < 3 And tmpneedtosend = 0
            Senddata(tmpsvrpackage, tmpneedtosend)
            tmpwaitcount = tmpwaitcount + 1
        Loop
        ' Busy-waits up to about five seconds of Timer time while commloc() returns 0. It stops
        ' early once commloc() turns nonzero.
        tmpstart = Timer
        Do While (Timer <= tmpstart + 5 And commloc() = 0)
            ' Timer counts seconds since midnight and wraps to 0. When the start time is suddenly
            ' far ahead of Timer, it is rebased. For example, if the wait starts at 86399.5 and
            ' Timer wraps to 0.2, tmpstart becomes -2.8 and the wait ends once Timer passes 2.2.
            If tmpstart > (Timer + 5) Then
                tmpstart = Timer - 3
            End If
        Loop
        ' If tmpwaitcount is nonzero, CheckAck decides the result; if it is zero, the function
        ' returns 0.
        If tmpwaitcount Then
            PulseIOCBOutput = CheckAck()
        Else
            PulseIOCBOutput = 0
        End If

        Exit Function

    End Function

    ''' <summary>
    ''' Expands the first eight reply bytes into a bit string, eight characters per byte. It returns
    ''' the raw send status as an Integer.
    ''' </summary>
    Public Function PollIOCBInputStatus(tmpsvrpackageserial As String, tmpsvrpackage As String, tmpsvrpackagememlocation As Long, tmpsvrpackagememamount As Long, tmpsvrpackagemembank As Integer, tmpconnectonnumber As Integer, ByRef tmpsvranswer As String, tmpsvrpackageaculisttype As String) As Integer

        Dim tmppanelloadnumber As Long
        Dim tmpcd As Integer
        Dim tmpwaitcount As Integer
        Dim tmpneedtosend As Integer
        Dim tmpdobreak As Integer
        Dim tmpdigit1string As String
        Dim tmpdigit2string As String
        Dim tmpdigit3string As String
        Dim tmpdigit4string As String
        Dim tmpdigit5string As String
        Dim tmpdigit6string As String
        Dim tmpdigit7string As String
        Dim tmpdigit8string As String
        Dim tmpsvrpackagetemp As String

        CreateDownloadPackage(tmpsvrpackageserial, tmpsvrpackage, tmpsvrpackagememlocation, tmpsvrpackagememamount, tmpsvrpackagemembank)
        tmpwaitcount = 0
        tmpneedtosend = 0
        Do While tmpwaitcount < 3 And tmpneedtosend = 0
            Senddata(tmpsvrpackage, tmpneedtosend)
            tmpwaitcount = tmpwaitcount + 1
        Loop
        tmpsvrpackage = Nothing

        If tmpneedtosend <> -3 Then
            ReceiveDataPkg(tmpsvrpackage, tmppanelloadnumber, tmpdobreak, False)
            If tmpdobreak = -3 Then
                tmpsvrpackage = Nothing
            Else
                tmpdobreak = 0
                VerifyData(tmpsvrpackage, tmppanelloadnumber, 0, tmpdobreak)
            End If
        End If

        If ((Len(tmpsvrpackage) = 0) Or (tmpdobreak)) Then
            CancelPackage()
        Else
            ' Takes characters 8 down to 1 of each byte's calcdec2bin string, reversing their
            ' order. For example, if calcdec2bin(6) gives "00000110", the byte contributes
            ' "01100000". The same step repeats for bytes 2 to 8.
            tmpdigit1string = calcdec2bin(AscB(Mid(tmpsvrpackage, 1, 1)))
            tmpsvrpackagetemp = ""
            For tmpcd = 8 To 1 Step -1
                tmpsvrpackagetemp = tmpsvrpackagetemp + Mid(tmpdigit1string, tmpcd, 1)
            Next tmpcd
            tmpdigit1string = tmpsvrpackagetemp
            tmpdigit2string = calcdec2bin(AscB(Mid(tmpsvrpackage, 2, 1)))
            tmpsvrpackagetemp = ""
            For tmpcd = 8 To 1 Step -1
                tmpsvrpackagetemp = tmpsvrpackagetemp + Mid(tmpdigit2string, tmpcd, 1)
            Next tmpcd
            tmpdigit2string = tmpsvrpackagetemp
            tmpdigit3string = calcdec2bin(AscB(Mid(tmpsvrpackage, 3, 1)))
            tmpsvrpackagetemp = ""
            For tmpcd = 8 To 1 Step -1
                tmpsvrpackagetemp = tmpsvrpackagetemp + Mid(tmpdigit3string, tmpcd, 1)
            Next tmpcd
            tmpdigit3string = tmpsvrpackagetemp
            tmpdigit4string = calcdec2bin(AscB(Mid(tmpsvrpackage, 4, 1)))
            tmpsvrpackagetemp = ""
            For tmpcd = 8 To 1 Step -1
                tmpsvrpackagetemp = tmpsvrpackagetemp + Mid(tmpdigit4string, tmpcd, 1)
            Next tmpcd
            tmpdigit4string = tmpsvrpackagetemp
            tmpdigit5string = calcdec2bin(AscB(Mid(tmpsvrpackage, 5, 1)))
            tmpsvrpackagetemp = ""
            For tmpcd = 8 To 1 Step -1
                tmpsvrpackagetemp = tmpsvrpackagetemp + Mid(tmpdigit5string, tmpcd, 1)
            Next tmpcd
            tmpdigit5string = tmpsvrpackagetemp
            tmpdigit6string = calcdec2bin(AscB(Mid(tmpsvrpackage, 6, 1)))
            tmpsvrpackagetemp = ""
            For tmpcd = 8 To 1 Step -1
                tmpsvrpackagetemp = tmpsvrpackagetemp + Mid(tmpdigit6string, tmpcd, 1)
            Next tmpcd
            tmpdigit6string = tmpsvrpackagetemp
            tmpdigit7string = calcdec2bin(AscB(Mid(tmpsvrpackage, 7, 1)))
            tmpsvrpackagetemp = ""
            For tmpcd = 8 To 1 Step -1
                tmpsvrpackagetemp = tmpsvrpackagetemp + Mid(tmpdigit7string, tmpcd, 1)
            Next tmpcd
            tmpdigit7string = tmpsvrpackagetemp
            tmpdigit8string = calcdec2bin(AscB(Mid(tmpsvrpackage, 8, 1)))
            tmpsvrpackagetemp = ""
            For tmpcd = 8 To 1 Step -1
                tmpsvrpackagetemp = tmpsvrpackagetemp + Mid(tmpdigit8string, tmpcd, 1)
            Next tmpcd
            tmpdigit8string = tmpsvrpackagetemp

            ' Joins the eight reversed strings in byte order. Each byte whose calcdec2bin string
            ' has eight or more characters adds eight characters, giving 64 in total.
            tmpsvranswer = tmpdigit1string + tmpdigit2string + tmpdigit3string + tmpdigit4string + _
              tmpdigit5string + tmpdigit6string + tmpdigit7string + tmpdigit8string
        End If

        PollIOCBInputStatus = tmpneedtosend

        Exit Function

    End Function

    ''' <summary>
    ''' Decodes the reply in one of two layouts, chosen by lockerstatus. lockerstatus is only read
    ''' here, never changed.
    ''' </summary>
    Public Function PollSIStatus(tmpsvrpackageserial As String, tmpsvrpackage As String, tmpsvrpackagememlocation As Long, tmpsvrpackagememamount As Long, tmpsvrpackagemembank As Integer, tmpconnectonnumber As Integer, ByRef tmpsvranswer As String, tmpsvrpackageaculisttype As String, ByRef lockerstatus As Boolean) As Integer

        Dim tmppanelloadnumber As Long
        Dim tmpcd As Integer
        Dim tmpwaitcount As Integer
        Dim tmpneedtosend As Integer
        Dim tmpdobreak As Integer

        CreateDownloadPackage(tmpsvrpackageserial, tmpsvrpackage, tmpsvrpackagememlocation, tmpsvrpackagememamount, tmpsvrpackagemembank)
        tmpwaitcount = 0
        tmpneedtosend = 0
        Do While tmpwaitcount < 3 And tmpneedtosend = 0
            Senddata(tmpsvrpackage, tmpneedtosend)
            tmpwaitcount = tmpwaitcount + 1
        Loop
        tmpsvrpackage = Nothing

        If tmpneedtosend <> -3 Then
            ReceiveDataPkg(tmpsvrpackage, tmppanelloadnumber, tmpdobreak, False)
            If tmpdobreak = -3 Then
                tmpsvrpackage = Nothing
            Else
                tmpdobreak = 0
                VerifyData(tmpsvrpackage, tmppanelloadnumber, 0, tmpdobreak)
            End If
        End If

        If ((Len(tmpsvrpackage) = 0) Or (tmpdobreak)) Then
            CancelPackage()
        Else
            If lockerstatus = False Then
                tmpsvranswer = New String("A", READERDIAG_ENTRY)
                For tmpcd = 1 To READERDIAG_ENTRY
                    ' READERDIAG_ENTRY serves here both as the output length and as a bit mask.
                    ' Bit 128 together with any mask bit gives "B", mask bits alone give "X", bit
                    ' 128 alone gives "D", and neither keeps "A".
                    If ((AscB(Mid(tmpsvrpackage, tmpcd, 1))) And 128) Or ((AscB(Mid(tmpsvrpackage, tmpcd, 1))) And READERDIAG_ENTRY) Then
                        If ((AscB(Mid(tmpsvrpackage, tmpcd, 1))) And READERDIAG_ENTRY) Then
                            If ((AscB(Mid(tmpsvrpackage, tmpcd, 1))) And 128) Then
                                Mid(tmpsvranswer, tmpcd, 1) = "B"
                            Else
                                Mid(tmpsvranswer, tmpcd, 1) = "X"
                            End If
                        Else
                            Mid(tmpsvranswer, tmpcd, 1) = "D"
                        End If
                    End If
                Next tmpcd
            Else
                ' The locker layout always covers 255 positions. Only a byte of exactly 255
                ' becomes "S"; 0 and every other value leave "N".
                tmpsvranswer = New String("N", 255)
                For tmpcd = 1 To 255
                    Select Case AscB(Mid(tmpsvrpackage, tmpcd, 1))
                        Case 0
                            'Reader may be locked
                            Mid(tmpsvranswer, tmpcd, 1) = "N"
                        Case 255
                            Mid(tmpsvranswer, tmpcd, 1) = "S"
                    End Select
                Next
            End If
        End If

        PollSIStatus = tmpneedtosend

        Exit Function

    End Function

    ''' <summary>
    ''' Turns up to eight reply bytes into digit characters and returns the raw send status as an
    ''' Integer.
    ''' </summary>
    Public Function PollreaderaccessStatus(tmpsvrpackageserial As String, tmpsvrpackage As String, tmpsvrpackagememlocation As Long, tmpsvrpackagememamount As Long, tmpsvrpackagemembank As Integer, tmpconnectonnumber As Integer, ByRef tmpsvranswer As String) As Integer

        Dim tmppanelloadnumber As Long
        Dim tmpcd2 As Integer
        Dim tmpwaitcount As Integer
        Dim tmpneedtosend As Integer
        Dim tmpdobreak As Integer

        CreateDownloadPackage(tmpsvrpackageserial, tmpsvrpackage, tmpsvrpackagememlocation, tmpsvrpackagememamount, tmpsvrpackagemembank)
        tmpwaitcount = 0
        tmpneedtosend = 0
        Do While tmpwaitcount < 3 And tmpneedtosend = 0
            Senddata(tmpsvrpackage, tmpneedtosend)
            tmpwaitcount = tmpwaitcount + 1
        Loop
        tmpsvrpackage = Nothing

        If tmpneedtosend <> -3 Then
            ReceiveDataPkg(tmpsvrpackage, tmppanelloadnumber, tmpdobreak, False)
            If tmpdobreak = -3 Then
                tmpsvrpackage = Nothing
            Else
                tmpdobreak = 0
                VerifyData(tmpsvrpackage, tmppanelloadnumber, 0, tmpdobreak)
            End If
        End If

        If ((Len(tmpsvrpackage) = 0) Or (tmpdobreak)) Then
            CancelPackage()
        Else
            ' Stops after index 7, so a longer reply contributes at most eight bytes. A shorter
            ' reply is simply read to its end.
            For tmpcd2 = 0 To Len(tmpsvrpackage) - 1
                If tmpcd2 > 7 Then Exit For
                ' Digits are appended to whatever tmpsvranswer already held on entry. Both 0 and 1
                ' give "0", 2 gives "1", 3 gives "2", and any other byte adds nothing. For
                ' example, bytes 00 02 03 05 give "012".
                Select Case AscB(Mid(tmpsvrpackage, tmpcd2 + 1, 1))
                    Case 0 'OFF
                        tmpsvranswer = tmpsvranswer + "0"
                    Case 1 'ON
                        tmpsvranswer = tmpsvranswer + "0"
                    Case 2 'Relay Locked out
                        tmpsvranswer = tmpsvranswer + "1"
                    Case 3 'Reader defective
                        tmpsvranswer = tmpsvranswer + "2"
                End Select
            Next tmpcd2

            ' Hands the collected digits to Padblank with a length of 8, so the answer is not
            ' limited to only as many characters as the bytes that matched.
            tmpsvranswer = Padblank(8, tmpsvranswer)

        End If

        PollreaderaccessStatus = tmpneedtosend

        Exit Function

    End Function

    ''' <summary>
    ''' Writes one row into ServerPackage through InsertServerPackage. Answer is overwritten with a
    ''' status token derived from the action. On any error the error is raised again to the caller,
    ''' so callers can tell whether the row was written.
    ''' </summary>
    Sub CreatePackage(ByVal requestedaction As Integer, _
                      ByRef memlocation As String, _
                      ByRef MemBank As Long, _
                      ByRef memamount As Long, _
                      ByRef Answer As String, _
                      ByRef rpackage As String, _
                      ByRef Panel_ID As Guid, _
                      ByVal Site_ID As Guid)

        On Error GoTo L0

        Dim selectstring_item_use As String

        ' For the three SETPANEL actions, any non-empty incoming Answer becomes "WAIT". Because
        ' Nothing compares equal to "", a Nothing Answer becomes "NULL".
        Select Case requestedaction
            Case SETPANEL_TZ, SETPANEL_UPLOADALLCARDS, SETPANEL_UPLOADCHANGEDCARDS
                If Answer <> "" Then
                    Answer = "WAIT"
                Else
                    Answer = "NULL"
                End If
            Case Else
                Select Case requestedaction
                    ' Every other action gets "-P" if it is listed here and "+P" otherwise.
                    ' Because this check sits in the Case Else, a value matched by the outer
                    ' SETPANEL case never reaches it.
                    Case GETPANEL_ENTRY, 1, 2, 3, 4, 6, 7, CLIENTTEST_PANELS, DOOR_TIMEDUNLOCK
                        Answer = "-P"
                    Case Else
                        Answer = "+P"
                End Select
        End Select

        If rpackage = Nothing Then
            rpackage = Nothing
        Else
            rpackage = rpackage
        End If

        selectstring_item_use = "EXEC [InsertServerPackage] @ID = @NewID, @Site_ID = @Site_ID, @Panel_ID = @Panel_ID, @Package = @Package, @RequestedAction = @Action, @MemoryLocation = @Location, @MemoryBank = @Bank, @Answer = @Answer, @MemoryAmount = @Amount;"


        ' For changed-card uploads, the insert is wrapped in a guard. It runs only while fewer
        ' than two ServerPackage rows exist for the same panel and memory location, so repeated
        ' requests stop adding rows after the second.
        If requestedaction = SETPANEL_UPLOADCHANGEDCARDS Then
            selectstring_item_use = String.Format("IF (SELECT COUNT(*) FROM ServerPackage WHERE Panel_ID = @Panel_ID AND MemoryLocation = @Location ) < 2 BEGIN {0} END ", selectstring_item_use, memlocation)
        End If

        Using cnt_item_use As System.Data.Common.DbConnection = GetNewConnection()
            Using cmd_item_use As System.Data.Common.DbCommand = GetNewCommand(selectstring_item_use, cnt_item_use)
                cmd_item_use.Parameters.Add(CreateParameterWithValue("@NewID", DbDataType.UniqueIdentifier, 16, Guid.NewGuid))
                cmd_item_use.Parameters.Add(CreateParameterWithValue("@Site_ID", DbDataType.UniqueIdentifier, 16, Site_ID))
                cmd_item_use.Parameters.Add(CreateParameterWithValue("@Panel_ID", DbDataType.UniqueIdentifier, 16, Panel_ID))
                ' An empty or Nothing package compares equal to Nothing, so both are stored as
                ' DBNull rather than as an empty value.
                cmd_item_use.Parameters.Add(CreateParameterWithValue("@Package", DbDataType.Image, 4000, IIf(rpackage <> Nothing, rpackage, DBNull.Value)))

                cmd_item_use.Parameters.Add(CreateParameterWithValue("@Action", DbDataType.Int, 4, requestedaction))
                cmd_item_use.Parameters.Add(CreateParameterWithValue("@Location", DbDataType.NVarChar, 40, memlocation))
                cmd_item_use.Parameters.Add(CreateParameterWithValue("@Bank", DbDataType.Int, 4, MemBank))
                cmd_item_use.Parameters.Add(CreateParameterWithValue("@Amount", DbDataType.Int, 4, memamount))
                cmd_item_use.Parameters.Add(CreateParameterWithValue("@Answer", DbDataType.NVarChar, 500, IIf(Answer <> Nothing, Answer, DBNull.Value)))

                cnt_item_use.Open()
                cmd_item_use.ExecuteNonQuery()
                cnt_item_use.Close()
            End Using
        End Using

L0:
        ' L0 is also reached on normal completion, when Err.Number is 0 and nothing is raised.
        ' Only a real error is re-raised with its number, source and description.
        If Err.Number <> 0 Then
            Err.Raise(Err.Number, Err.Source, Err.Description)
        End If

        Exit Sub

    End Sub

#End Region

End Class
