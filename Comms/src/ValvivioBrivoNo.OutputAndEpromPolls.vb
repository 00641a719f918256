' Polling routines for a service class that query a connected panel and turn its binary replies
' into per-output status strings. Most routines follow the same exchange: CreateDownloadPackage
' builds a request, Senddata is tried up to three times, and ReceiveDataPkg reads the reply, which
' VerifyData then checks against its checksum. If the reply is empty or fails verification,
' CancelPackage is called and the caller's answer string is left as it was. On success the decoded
' text is handed back through the ByRef answer parameter, and the function returns the result of
' the last send attempt. PulseIOCBOutput differs: it assembles its package with
' gsAssembleDataPackageIOCB, waits on commloc, and reports CheckAck instead of reading a reply.
Imports System.ServiceProcess
Imports System.Threading
Imports System.Text
Imports System.Data.SqlClient
Imports System.IO.File
Imports System.Text.Encoding
Imports System.Math

Partial Friend Class ValvivioBrivoNo
    Inherits System.ServiceProcess.ServiceBase

    ''' <summary>
    ''' Used as a Select Case label in PollAuxOutputStatus, so a list type equal to 100 is decoded
    ''' the same way as "3".
    ''' </summary>
    Public Const SETPANEL_Version As Integer = 100

    ''' <summary>
    ''' Decodes auxiliary output bits into one character per output, "O" when the bit is set and "F"
    ''' when it is clear. The layout depends on the memory location (1716 gets its own layout) or
    ''' else on the panel list type. Every branch except the "1000" group appends to whatever
    ''' tmpsvranswer already holds. A list type that matches no case leaves the answer unchanged.
    ''' </summary>
    Public Function PollAuxOutputStatus(ByVal tmpsvrpackageserial As String, ByVal tmpsvrpackage As String, ByVal tmpsvrpackagememlocation As Long, ByVal tmpsvrpackagememamount As Long, ByVal tmpsvrpackagemembank As Integer, ByVal tmpconnectonnumber As Integer, ByRef tmpsvranswer As String, ByVal tmpsvrpackageaculisttype As String) As Integer

        Dim tmpreturnedcheck As Integer
        Dim tmpsvrpackagechecksum As Long
        Dim tmpscratchcounter As Integer
        Dim tmpscratchcheck As Integer

        Dim tmpcounter As Integer

        Dim tmpdooroutputstatusbank1 As String
        Dim tmpdooroutputstatusbank2 As String

        Dim tmpaux_var_1 As Integer
        Dim tmpaux_var_2 As Integer
        Dim tmpaux_var_3 As Integer
        Dim tmpaux_var_4 As Integer
        Dim tmpaux_var_5 As Integer

        ' Builds the request frame from the serial, memory location, byte count and bank.
        CreateDownloadPackage(tmpsvrpackageserial, tmpsvrpackage, tmpsvrpackagememlocation, tmpsvrpackagememamount, tmpsvrpackagemembank)

        tmpscratchcounter = 0
        ' tmpreturnedcheck starts at the Integer default of 0, so the loop stops at the first send
        ' that reports a nonzero result. If all three attempts leave it at 0, the loop ends after
        ' the third try and 0 is the value eventually returned.
        While (tmpscratchcounter < 3 And tmpreturnedcheck = 0)
            Senddata(tmpsvrpackage, tmpreturnedcheck)
            tmpscratchcounter = tmpscratchcounter + 1
        End While
        ' Cleared so that the length test below sees an empty package whenever no reply was read.
        tmpsvrpackage = Nothing
        ' A send result of -3 skips the receive entirely, so the package stays Nothing, Len gives
        ' 0 and the exchange is cancelled.
        If (tmpreturnedcheck <> -3) Then
            ReceiveDataPkg(tmpsvrpackage, tmpsvrpackagechecksum, tmpscratchcheck, False)
            If (tmpscratchcheck = -3) Then
                tmpsvrpackage = Nothing
            Else
                ' Reset so that only VerifyData's outcome decides success; any nonzero value it
                ' leaves causes the cancel below.
                tmpscratchcheck = 0
                VerifyData(tmpsvrpackage, tmpsvrpackagechecksum, 0, tmpscratchcheck)
            End If
        End If


        ' Or evaluates both sides, and the Integer check converts to True when it is nonzero, so
        ' either an empty reply or a failed check cancels the exchange.
        If ((Len(tmpsvrpackage) = 0) Or (tmpscratchcheck)) Then
            CancelPackage()
        Else

            ' At this location all eight bits of the first reply byte are read, lowest bit first;
            ' for example, 0x05 gives "OFOFFFFF".
            If tmpsvrpackagememlocation = 1716 Then
                For tmpcounter = 0 To 7
                    ' A bit counts as set when masking with 2^n gives back the mask itself.
                    If (((AscB(Mid(tmpsvrpackage, 1, 1)) And 2 ^ (tmpcounter))) = (2 ^ (tmpcounter))) Then
                        tmpsvranswer = tmpsvranswer & "O"
                    Else
                        tmpsvranswer = tmpsvranswer & "F"
                    End If
                Next
            Else
                Select Case tmpsvrpackageaculisttype
                    ' These types use the second byte, bits 0 to 7, lowest bit first.
                    Case "8000", "0"
                        For tmpcounter = 0 To 7
                            If (((AscB(Mid(tmpsvrpackage, 2, 1)) And 2 ^ (tmpcounter))) = (2 ^ (tmpcounter))) Then
                                tmpsvranswer = tmpsvranswer & "O"
                            Else
                                tmpsvranswer = tmpsvranswer & "F"
                            End If
                        Next


                    ' Combines the high four bits of the first byte with the low four bits of the
                    ' second. For example, bytes 0x30 and 0x01 give "OOFF" followed by "OFFF",
                    ' making "OOFFOFFF".
                    Case "4000", "1"    'ascii E4b

                        For tmpcounter = 0 To 7
                            If tmpcounter < 4 Then
                                If (((AscB(Mid(tmpsvrpackage, 1, 1)) And 2 ^ (tmpcounter + 4))) = (2 ^ (tmpcounter + 4))) Then
                                    tmpsvranswer = tmpsvranswer & "O"
                                Else
                                    tmpsvranswer = tmpsvranswer & "F"
                                End If
                            Else
                                If (((AscB(Mid(tmpsvrpackage, 2, 1)) And 2 ^ (tmpcounter - 4))) = (2 ^ (tmpcounter - 4))) Then
                                    tmpsvranswer = tmpsvranswer & "O"
                                Else
                                    tmpsvranswer = tmpsvranswer & "F"
                                End If
                            End If
                        Next

                    ' Only bits 2 to 7 of the first byte are reported, so the result is six
                    ' characters; for example, 0x84 gives "OFFFFO".
                    Case "200", "2"    'Ascii E2
                        For tmpcounter = 2 To 7
                            If (((AscB(Mid(tmpsvrpackage, 1, 1)) And 2 ^ (tmpcounter))) = (2 ^ (tmpcounter))) Then
                                tmpsvranswer = tmpsvranswer & "O"
                            Else
                                tmpsvranswer = tmpsvranswer & "F"
                            End If
                        Next

                    ' Produces the same six-character decode as the "200" case.
                    Case SETPANEL_Version, "3"  'v2-v5
                        For tmpcounter = 2 To 7
                            If (((AscB(Mid(tmpsvrpackage, 1, 1)) And 2 ^ (tmpcounter))) = (2 ^ (tmpcounter))) Then
                                tmpsvranswer = tmpsvranswer & "O"
                            Else
                                tmpsvranswer = tmpsvranswer & "F"
                            End If
                        Next

                    ' Spreads five reply bytes over two buffers, which are then joined into a
                    ' single answer string.
                    Case "1000", "2000", "4", "5"
                        ' The buffers start as all "F". Mid assignment replaces characters in
                        ' place and never lengthens a string, so SETPANEL_DOORTIMER2 must cover
                        ' the highest position written into each buffer.
                        tmpdooroutputstatusbank1 = New String("F", SETPANEL_DOORTIMER2)
                        tmpdooroutputstatusbank2 = New String("F", SETPANEL_DOORTIMER2)

                        tmpaux_var_1 = AscB(Mid(tmpsvrpackage, 1, 1))
                        tmpaux_var_2 = AscB(Mid(tmpsvrpackage, 2, 1))
                        tmpaux_var_3 = AscB(Mid(tmpsvrpackage, 3, 1))
                        tmpaux_var_4 = AscB(Mid(tmpsvrpackage, 4, 1))
                        tmpaux_var_5 = AscB(Mid(tmpsvrpackage, 5, 1))

                        For tmpcounter = 0 To 7
                            ' The first byte fills positions 1 to 8 of bank 1.
                            If ((tmpaux_var_1 And 2 ^ (tmpcounter))) = (2 ^ (tmpcounter)) Then
                                Mid(tmpdooroutputstatusbank1, tmpcounter + 1, 1) = "O"
                            Else
                                Mid(tmpdooroutputstatusbank1, tmpcounter + 1, 1) = "F"
                            End If
                            ' The second byte fills positions 9 to 16 of bank 1.
                            If ((tmpaux_var_2 And 2 ^ (tmpcounter))) = (2 ^ (tmpcounter)) Then
                                Mid(tmpdooroutputstatusbank1, tmpcounter + 8 + 1, 1) = "O"
                            Else
                                Mid(tmpdooroutputstatusbank1, tmpcounter + 8 + 1, 1) = "F"
                            End If

                            ' The low nibble of the third byte is written to positions 17 to 20,
                            ' and the high nibble to positions 1 to 4 of bank 2.
                            If tmpcounter < 4 Then
                                If ((tmpaux_var_3 And 2 ^ (tmpcounter))) = (2 ^ (tmpcounter)) Then
                                    Mid(tmpdooroutputstatusbank1, tmpcounter + 16 + 1, 1) = "O"
                                Else
                                    Mid(tmpdooroutputstatusbank2, tmpcounter + 16 + 1, 1) = "F"
                                End If
                            Else
                                If ((tmpaux_var_3 And 2 ^ (tmpcounter))) = (2 ^ (tmpcounter)) Then
                                    Mid(tmpdooroutputstatusbank2, tmpcounter - 4 + 1, 1) = "O"
                                Else
                                    Mid(tmpdooroutputstatusbank2, tmpcounter - 4 + 1, 1) = "F"
                                End If
                            End If

                            ' The fourth byte fills positions 5 to 12 of bank 2.
                            If ((tmpaux_var_4 And 2 ^ (tmpcounter))) = (2 ^ (tmpcounter)) Then
                                Mid(tmpdooroutputstatusbank2, tmpcounter + 4 + 1, 1) = "O"
                            Else
                                Mid(tmpdooroutputstatusbank2, tmpcounter + 4 + 1, 1) = "F"
                            End If

                            ' The fifth byte is placed in bank 2 starting just after
                            ' SETPANEL_DOORNAMES characters.
                            If ((tmpaux_var_5 And 2 ^ (tmpcounter))) = (2 ^ (tmpcounter)) Then
                                Mid(tmpdooroutputstatusbank2, tmpcounter + SETPANEL_DOORNAMES + 1, 1) = "O"
                            Else
                                Mid(tmpdooroutputstatusbank2, tmpcounter + SETPANEL_DOORNAMES + 1, 1) = "F"
                            End If
                        Next
                        ' Unlike the other cases, this one replaces the answer instead of
                        ' appending to it.
                        tmpsvranswer = tmpdooroutputstatusbank1 & tmpdooroutputstatusbank2

                End Select
            End If

        End If

        ' Returns the last send result, not the verification outcome, so a nonzero value can come
        ' back even when the exchange was cancelled.
        PollAuxOutputStatus = tmpreturnedcheck
    End Function

    ''' <summary>
    ''' Runs the standard exchange and passes back the verified reply unchanged.
    ''' </summary>
    Public Function PollPanelTypeStatus(ByVal tmpsvrpackageserial As String, ByVal tmpsvrpackage As String, ByVal tmpsvrpackagememlocation As Long, ByVal tmpsvrpackagememamount As Long, ByVal tmpsvrpackagemembank As Integer, ByVal tmpconnectonnumber As Integer, ByRef tmpsvranswer As String) As Boolean

        Dim tmpreturnedcheck As Integer
        Dim tmpsvrpackagechecksum As Long
        Dim tmpscratchcounter As Integer
        Dim tmpscratchcheck As Integer

        CreateDownloadPackage(tmpsvrpackageserial, tmpsvrpackage, tmpsvrpackagememlocation, tmpsvrpackagememamount, tmpsvrpackagemembank)

        tmpscratchcounter = 0
        While (tmpscratchcounter < 3 And tmpreturnedcheck = 0)
            Senddata(tmpsvrpackage, tmpreturnedcheck)
            tmpscratchcounter = tmpscratchcounter + 1
        End While
        tmpsvrpackage = Nothing
        If (tmpreturnedcheck <> -3) Then
            ReceiveDataPkg(tmpsvrpackage, tmpsvrpackagechecksum, tmpscratchcheck, False)
            If (tmpscratchcheck = -3) Then
                tmpsvrpackage = Nothing
            Else
                tmpscratchcheck = 0
                VerifyData(tmpsvrpackage, tmpsvrpackagechecksum, 0, tmpscratchcheck)
            End If
        End If


        If ((Len(tmpsvrpackage) = 0) Or (tmpscratchcheck)) Then
            CancelPackage()
        Else

            ' The reply bytes are copied through without decoding.
            tmpsvranswer = tmpsvrpackage


        End If

        ' The Integer send result is converted to Boolean, so any nonzero value, -3 included,
        ' becomes True.
        PollPanelTypeStatus = (tmpreturnedcheck)


    End Function


    ''' <summary>
    ''' Performs the same exchange as PollPanelTypeStatus and returns the raw reply for the
    ''' requested memory range.
    ''' </summary>
    Public Function PollEpromStatus(ByVal tmpsvrpackageserial As String, ByVal tmpsvrpackage As String, ByVal tmpsvrpackagememlocation As Long, ByVal tmpsvrpackagememamount As Long, ByVal tmpsvrpackagemembank As Integer, ByVal tmpconnectonnumber As Integer, ByRef tmpsvranswer As String) As Boolean

        Dim tmpreturnedcheck As Integer
        Dim tmpsvrpackagechecksum As Long
        Dim tmpscratchcounter As Integer
        Dim tmpscratchcheck As Integer

        CreateDownloadPackage(tmpsvrpackageserial, tmpsvrpackage, tmpsvrpackagememlocation, tmpsvrpackagememamount, tmpsvrpackagemembank)

        tmpscratchcounter = 0
        While (tmpscratchcounter < 3 And tmpreturnedcheck = 0)
            Senddata(tmpsvrpackage, tmpreturnedcheck)
            tmpscratchcounter = tmpscratchcounter + 1
        End While
        tmpsvrpackage = Nothing
        If (tmpreturnedcheck <> -3) Then
            ReceiveDataPkg(tmpsvrpackage, tmpsvrpackagechecksum, tmpscratchcheck, False)
            If (tmpscratchcheck = -3) Then
                tmpsvrpackage = Nothing
            Else
                tmpscratchcheck = 0
                VerifyData(tmpsvrpackage, tmpsvrpackagechecksum, 0, tmpscratchcheck)
            End If
        End If


        If ((Len(tmpsvrpackage) = 0) Or (tmpscratchcheck)) Then
            CancelPackage()
        Else
            ' Replaces the caller's answer with the reply.
            tmpsvranswer = tmpsvrpackage
        End If
        PollEpromStatus = (tmpreturnedcheck)

    End Function

    ''' <summary>
    ''' Produces one status letter per board output by looking up each reply byte in a fixed table
    ''' of values.
    ''' </summary>
    Public Function PollIOCBOutputStatus(ByVal tmpsvrpackageserial As String, ByVal tmpsvrpackage As String, ByVal tmpsvrpackagememlocation As Long, ByVal tmpsvrpackagememamount As Long, ByVal tmpsvrpackagemembank As Integer, ByVal tmpconnectonnumber As Integer, ByRef tmpsvranswer As String, ByVal tmpsvrpackageaculisttype As String) As Integer

        Dim tmpreturnedcheck As Integer
        Dim tmpsvrpackagechecksum As Long
        Dim tmpscratchcounter As Integer
        Dim tmpscratchcheck As Integer

        Dim tmpcounter As Integer

        CreateDownloadPackage(tmpsvrpackageserial, tmpsvrpackage, tmpsvrpackagememlocation, tmpsvrpackagememamount, tmpsvrpackagemembank)

        tmpscratchcounter = 0
        While (tmpscratchcounter < 3 And tmpreturnedcheck = 0)
            Senddata(tmpsvrpackage, tmpreturnedcheck)
            tmpscratchcounter = tmpscratchcounter + 1
        End While
        tmpsvrpackage = Nothing
        If (tmpreturnedcheck <> -3) Then
            ReceiveDataPkg(tmpsvrpackage, tmpsvrpackagechecksum, tmpscratchcheck, False)
            If (tmpscratchcheck = -3) Then
                tmpsvrpackage = Nothing
            Else
                tmpscratchcheck = 0
                VerifyData(tmpsvrpackage, tmpsvrpackagechecksum, 0, tmpscratchcheck)
            End If
        End If


        If ((Len(tmpsvrpackage) = 0) Or (tmpscratchcheck)) Then
            CancelPackage()
        Else
            ' Prefilled with "A", so any byte value not listed below leaves that position as "A".
            tmpsvranswer = New String("A", READERDIAG_ENTRY)

            For tmpcounter = 1 To READERDIAG_ENTRY
                ' Hex gives uppercase digits with no leading zero, so a zero byte matches "0".
                ' Every listed "T" value has bit 4 or bit 5 set with bits 6 and 7 clear. Every "F"
                ' value has bit 6 set and bit 7 clear, and every "O" value has bit 7 set. For
                ' example, 0x30 gives "T" and 0xA8 gives "O".
                Select Case Hex(AscB(Mid(tmpsvrpackage, tmpcounter, 1)))
                    Case "0"
                        Mid(tmpsvranswer, tmpcounter, 1) = "A"
                    Case "20", "30", "10", "28", "38", "18", "14", "34"
                        Mid(tmpsvranswer, tmpcounter, 1) = "T"
                    Case "40", "60", "50", "70", "54", "74", "68"
                        Mid(tmpsvranswer, tmpcounter, 1) = "F"
                    Case "80", "A0", "90", "B0", "94", "B4", "A8"
                        Mid(tmpsvranswer, tmpcounter, 1) = "O"
                End Select
            Next
        End If
        PollIOCBOutputStatus = tmpreturnedcheck


    End Function

    ''' <summary>
    ''' Sends a single pulse command and reports the acknowledgement; no reply data is decoded.
    ''' </summary>
    Public Function PulseIOCBOutput(ByVal tmpsvrpackageserial As String, ByVal tmpsvrpackage As String, ByVal tmpsvrpackagememlocation As Long, ByVal tmpsvrpackagememamount As Long, ByVal tmpsvrpackagemembank As Integer, ByVal tmpconnectonnumber As Integer, ByVal tmpsvranswer As String, ByVal tmpsvrpackageaculisttype As String) As Integer

        Dim tmpreturnedcheck As Integer
        Dim tmpscratchcounter As Integer
        Dim tmptimer As Single

        ' The package is built by gsAssembleDataPackageIOCB from the serial and the amount
        ' argument, not by CreateDownloadPackage.
        tmpsvrpackage = gsAssembleDataPackageIOCB(150, tmpsvrpackageserial, tmpsvrpackagememamount)

        tmpscratchcounter = 0
        While (tmpscratchcounter < 3 And tmpreturnedcheck = 0)
            Senddata(tmpsvrpackage, tmpreturnedcheck)
            tmpscratchcounter = tmpscratchcounter + 1
        End While

        ' Busy-waits for up to about five seconds, ending early once commloc returns a nonzero
        ' value.
        tmptimer = DateAndTime.Timer
        While (((DateAndTime.Timer) <= (tmptimer + 5)) And (commloc() = 0))
            ' DateAndTime.Timer counts seconds since midnight and wraps to 0. If the start time
            ' was 86399.0 and Timer now reads 0.5, then 86399.0 is greater than 5.5, so the start
            ' is reset to -2.5 and the wait continues until Timer passes 2.5.
            If (tmptimer > DateAndTime.Timer + 5) Then
                tmptimer = DateAndTime.Timer - 3
            End If
        End While

        ' CheckAck is consulted only when a send reported a nonzero result; otherwise False is
        ' returned, which becomes 0 in this Integer function.
        If (tmpreturnedcheck) Then
            PulseIOCBOutput = CheckAck()
        Else
            PulseIOCBOutput = False
        End If
    End Function

    ''' <summary>
    ''' Turns eight reply bytes into a bit string, each byte written lowest bit first, by reversing
    ''' the output of calcdec2bin.
    ''' </summary>
    Public Function PollIOCBInputStatus(ByVal tmpsvrpackageserial As String, ByVal tmpsvrpackage As String, ByVal tmpsvrpackagememlocation As Long, ByVal tmpsvrpackagememamount As Long, ByVal tmpsvrpackagemembank As Integer, ByVal tmpconnectonnumber As Integer, ByRef tmpsvranswer As String, ByVal tmpsvrpackageaculisttype As String) As Integer

        Dim tmpreturnedcheck As Integer
        Dim tmpsvrpackagechecksum As Long
        Dim tmpscratchcounter As Integer
        Dim tmpscratchcheck As Integer

        Dim tmpdigit As Integer

        Dim tmpconversionint As Long

        Dim tmpbits1 As String
        Dim tmpbits2 As String
        Dim tmpbits3 As String
        Dim tmpbits4 As String
        Dim tmpbits5 As String
        Dim tmpbits6 As String
        Dim tmpbits7 As String
        Dim tmpbits8 As String

        Dim tmpbitreverser As String

        CreateDownloadPackage(tmpsvrpackageserial, tmpsvrpackage, tmpsvrpackagememlocation, tmpsvrpackagememamount, tmpsvrpackagemembank)

        tmpscratchcounter = 0
        While (tmpscratchcounter < 3 And tmpreturnedcheck = 0)
            Senddata(tmpsvrpackage, tmpreturnedcheck)
            tmpscratchcounter = tmpscratchcounter + 1
        End While
        tmpsvrpackage = Nothing
        If (tmpreturnedcheck <> -3) Then
            ReceiveDataPkg(tmpsvrpackage, tmpsvrpackagechecksum, tmpscratchcheck, False)
            If (tmpscratchcheck = -3) Then
                tmpsvrpackage = Nothing
            Else
                tmpscratchcheck = 0
                VerifyData(tmpsvrpackage, tmpsvrpackagechecksum, 0, tmpscratchcheck)
            End If
        End If


        If ((Len(tmpsvrpackage) = 0) Or (tmpscratchcheck)) Then
            CancelPackage()
        Else

            ' Each byte goes through the same steps: read it with AscB, convert it with
            ' calcdec2bin, then reverse the result.
            tmpconversionint = AscB(Mid(tmpsvrpackage, 1, 1))
            tmpbits1 = calcdec2bin(tmpconversionint)
            tmpbitreverser = ""
            ' Reads characters 8 down to 1. If the string from calcdec2bin is shorter than eight
            ' characters, Mid returns "" for the missing positions and the piece comes out
            ' shorter.
            For tmpdigit = 8 To 1 Step -1
                tmpbitreverser = tmpbitreverser & Mid(tmpbits1, tmpdigit, 1)
            Next
            tmpbits1 = tmpbitreverser

            tmpconversionint = AscB(Mid(tmpsvrpackage, 2, 1))
            tmpbits2 = calcdec2bin(tmpconversionint)
            tmpbitreverser = ""
            For tmpdigit = 8 To 1 Step -1
                tmpbitreverser = tmpbitreverser & Mid(tmpbits2, tmpdigit, 1)
            Next
            tmpbits2 = tmpbitreverser

            tmpconversionint = AscB(Mid(tmpsvrpackage, 3, 1))
            tmpbits3 = calcdec2bin(tmpconversionint)
            tmpbitreverser = ""
            For tmpdigit = 8 To 1 Step -1
                tmpbitreverser = tmpbitreverser & Mid(tmpbits3, tmpdigit, 1)
            Next
            tmpbits3 = tmpbitreverser

            tmpconversionint = AscB(Mid(tmpsvrpackage, 4, 1))
            tmpbits4 = calcdec2bin(tmpconversionint)
            tmpbitreverser = ""
            For tmpdigit = 8 To 1 Step -1
                tmpbitreverser = tmpbitreverser & Mid(tmpbits4, tmpdigit, 1)
            Next
            tmpbits4 = tmpbitreverser

            tmpconversionint = AscB(Mid(tmpsvrpackage, 5, 1))
            tmpbits5 = calcdec2bin(tmpconversionint)
            tmpbitreverser = ""
            For tmpdigit = 8 To 1 Step -1
                tmpbitreverser = tmpbitreverser & Mid(tmpbits5, tmpdigit, 1)
            Next
            tmpbits5 = tmpbitreverser

            tmpconversionint = AscB(Mid(tmpsvrpackage, 6, 1))
            tmpbits6 = calcdec2bin(tmpconversionint)
            tmpbitreverser = ""
            For tmpdigit = 8 To 1 Step -1
                tmpbitreverser = tmpbitreverser & Mid(tmpbits6, tmpdigit, 1)
            Next
            tmpbits6 = tmpbitreverser

            tmpconversionint = AscB(Mid(tmpsvrpackage, 7, 1))
            tmpbits7 = calcdec2bin(tmpconversionint)
            tmpbitreverser = ""
            For tmpdigit = 8 To 1 Step -1
                tmpbitreverser = tmpbitreverser & Mid(tmpbits7, tmpdigit, 1)
            Next
            tmpbits7 = tmpbitreverser

            tmpconversionint = AscB(Mid(tmpsvrpackage, 8, 1))
            tmpbits8 = calcdec2bin(tmpconversionint)
            tmpbitreverser = ""
            For tmpdigit = 8 To 1 Step -1
                tmpbitreverser = tmpbitreverser & Mid(tmpbits8, tmpdigit, 1)
            Next
            tmpbits8 = tmpbitreverser

            ' With eight characters per byte the answer is 64 characters, which replaces anything
            ' the caller passed in.
            tmpsvranswer = tmpbits1 & tmpbits2 & tmpbits3 & tmpbits4 & tmpbits5 & tmpbits6 & tmpbits7 & tmpbits8

        End If
        ' As in the other polls, the return value is the last send result rather than the decode
        ' outcome.
        PollIOCBInputStatus = tmpreturnedcheck


    End Function

End Class
