Imports System.Data.Common

Partial Friend Class Credential

    Friend Shared Sub CreateUpdateCardPackage(ByVal UpldCardArray() As String, ByRef Index As Integer, _
                                  ByRef CPkg As String, _
                                  ByRef PKgLen As Integer, _
                                  ByRef PkgChkSum As Long, _
                                  ByRef datalen As Integer, _
                                  ByVal UpdateAllCards As Boolean, ByVal In17ByteMode As Boolean)

        'receiving, or verifying received data
        Dim src As Integer, srcrx As Integer
        Dim datastart As Integer
        Dim counter As Integer
        Dim CardEnd As Long
        Dim tmpField As String
        Dim CardNumber As String

        ' datalen is not reset here, so the caller sets its starting value. CPkg, PKgLen and
        ' PkgChkSum always restart from empty and zero. Empty entries in the array are skipped.
        CardEnd = UBound(UpldCardArray)
        CardNumber = ""
        datastart = 84
        CPkg = Nothing
        PKgLen = 0
        PkgChkSum = 0
        ' Index -1 asks for a single blank record with bytes 16 and 18 set to 16 (each escaped to
        ' two bytes). It returns before Index is moved, so Index stays -1.
        If Index = -1 Then
            For src = 1 To datastart
                If src = 18 Or src = 16 Then
                    tmpField = Chr(16)
                Else
                    tmpField = Chr(0)
                End If

                CPkg = CPkg & tmpField
                datalen = datalen + 1
                ' Any byte equal to 16 is sent twice. The duplicate is counted in datalen and
                ' added to the checksum again, so one such byte adds 32.
                PkgChkSum = PkgChkSum + AscB(tmpField)
                If AscB(tmpField) = 16 Then
                    CPkg = CPkg & tmpField
                    datalen = datalen + 1
                    PkgChkSum = PkgChkSum + 16
                End If
            Next
            PKgLen = PKgLen + 1
            Exit Sub
        ElseIf Index <= CardEnd Then
            For src = Index To CardEnd
                If UpldCardArray(src) <> CardNumber Then
                    For srcrx = 1 To datastart
                        tmpField = ChrW(AscB(Mid(UpldCardArray(src), srcrx, 1)))
                        CPkg = CPkg & tmpField
                        datalen = datalen + 1
                        PkgChkSum = PkgChkSum + AscB(tmpField)
                        If AscB(tmpField) = 16 Then
                            CPkg = CPkg & tmpField
                            datalen = datalen + 1
                            PkgChkSum = PkgChkSum + 16
                        End If
                    Next srcrx
                    PKgLen = PKgLen + 1
                    ' The check runs after a record is added. It stops once another unescaped
                    ' 84-byte record would pass 1260. Index then resumes at the card after the
                    ' last one added.
                    If datalen + datastart > 1260 Then Exit For
                End If
            Next src

            ' src passes CardEnd when the loop ran out of cards, and equals CardEnd when the last
            ' card hit the size limit. In either case, a full upload gets the end record below.
            ' This can happen even when the size limit was just reached.
            If UpdateAllCards And src >= CardEnd Then
                For counter = 1 To datastart
                    If counter = 18 Or counter = 16 Then
                        tmpField = Chr(32)
                    Else
                        ' In 17-byte mode the end record carries 255 in bytes 22 to 24. All other
                        ' bytes except 16 and 18 are zero.
                        If In17ByteMode Then
                            If counter = 22 OrElse counter = 23 OrElse counter = 24 Then
                                tmpField = ChrW(255)
                                GoTo jmpContinue
                            End If
                        End If
                        tmpField = Chr(0)
                    End If

jmpContinue:
                    CPkg = CPkg & tmpField
                    datalen = datalen + 1
                    PkgChkSum = PkgChkSum + AscB(tmpField)
                    If AscB(tmpField) = 16 Then
                        CPkg = CPkg & tmpField
                        datalen = datalen + 1
                        PkgChkSum = PkgChkSum + 16
                    End If
                Next counter
                PKgLen = PKgLen + 1
            End If
        End If

        Index = src + 1

    End Sub

    Friend Shared Sub CreateDelCardPackage(ByVal UpldCardArray() As String, ByRef Index As Integer, _
                                  ByRef CPkg As String, _
                                  ByRef PKgLen As Integer, _
                                  ByRef PkgChkSum As Long, _
                                  ByRef datalen As Integer)
        'removing, or verifying removed data
        Dim src As Integer, srcrx As Integer
        Dim CardEnd As Long
        Dim CardNumber As String

        CardEnd = UBound(UpldCardArray)
        CardNumber = ""
        CPkg = Nothing
        PKgLen = 0
        PkgChkSum = 0
        If Index <= CardEnd Then
            For src = Index To CardEnd
                If UpldCardArray(src) <> CardNumber Then
                    ' Only the first 8 characters of each entry form a delete record.
                    For srcrx = 1 To 8
                        CPkg = CPkg & ChrW(AscB(Mid(UpldCardArray(src), srcrx, 1)))
                        datalen = datalen + 1
                        PkgChkSum = PkgChkSum + AscB(Mid(UpldCardArray(src), srcrx, 1))
                        If AscB(Mid(UpldCardArray(src), srcrx, 1)) = 16 Then
                            CPkg = CPkg & ChrW(AscB(Mid(UpldCardArray(src), srcrx, 1)))
                            PkgChkSum = PkgChkSum + 16
                            datalen = datalen + 1
                        End If
                    Next srcrx
                    PKgLen = PKgLen + 1
                    'removed table and where entries can be up to 6 enties each taking up 7-8 chars so put limit
                    '61 works across all panels both those with tables and those without
                    If datalen + 3 >= 61 Then Exit For
                End If
            Next src
            ' Index only moves when there was a card left to send. Otherwise the caller's Index is
            ' unchanged.
            Index = src + 1
        End If

    End Sub

    Friend Shared Sub MakeCardPackage(VoidCard As Integer, ByRef pkg As String, ByRef PKgLen As Integer, ByRef PkgChkSum As Long, ByRef datalen As Integer, ByRef SNum As String, ByVal UpdateAllCards As Boolean)

        'making a card upload package
        Dim s1 As String
        Dim s2 As String
        If UpdateAllCards Then
            ' Frame header: 16,2, the 7-character serial, the command byte, 255, then the record
            ' count. The +5 below covers every header byte except the serial.
            s1 = Chr(16) & Chr(2) & SNum & Chr(71) & ChrW(255) & ChrW(PKgLen)
            PkgChkSum = PkgChkSum + 16 + 2 + 71 + 255 + PKgLen
        Else
            s1 = Chr(16) & Chr(2) & SNum & ChrW(IIf(VoidCard, 37, 56)) & ChrW(255) & ChrW(PKgLen)
            PkgChkSum = PkgChkSum + 16 + 2 + IIf(VoidCard, 37, 56) + 255 + PKgLen
        End If

        datalen = datalen + 5
        ' A record count of 16 is escaped like data. The extra byte is counted in both datalen and
        ' the checksum.
        If PKgLen = 16 Then
            datalen = datalen + 1
            s1 = s1 & Chr(16)
            PkgChkSum = PkgChkSum + 16
        End If
        Dim i As Integer
        ' SNum must be exactly 7 characters. Its bytes are summed here and counted as 7 below, but
        ' they are not escaped.
        For i = 1 To 7
            PkgChkSum = PkgChkSum + AscB(Mid(SNum, i, 1))
        Next i
        datalen = datalen + 7
        PkgChkSum = PkgChkSum + 16 + 3
        datalen = datalen + 2
        Dim l As Integer = datalen Mod 256
        Dim h As Integer = (datalen \ 256) Mod 256
        PkgChkSum = PkgChkSum + l + h
        s2 = Chr(16) & Chr(3) & ChrW(l)
        If l = 16 Then
            s2 = s2 & Chr(16)
            PkgChkSum = PkgChkSum + 16
        End If
        s2 = s2 & ChrW(h)
        If h = 16 Then
            s2 = s2 & Chr(16)
            PkgChkSum = PkgChkSum + 16
        End If
        ' Only the low 16 bits of the running sum are sent, low byte first. The escape byte added
        ' after a checksum byte is not part of the sum.
        Dim l2 As Integer = PkgChkSum Mod 256
        Dim h2 As Integer = (PkgChkSum \ 256) Mod 256
        s2 = s2 & ChrW(l2)
        If l2 = 16 Then s2 = s2 & Chr(16)
        s2 = s2 & ChrW(h2)
        If h2 = 16 Then s2 = s2 & Chr(16)
        ' Bytes 16 and 3 close the frame. The two length bytes count everything from the leading
        ' 16,2 up to this 16,3, including escape bytes. The length bytes' own escapes are not
        ' counted. Example: datalen 300 gives l = 44 and h = 1.
        pkg = s1 & pkg & s2
    End Sub

    Friend Shared Sub CreateDeleteAllCardPackage(ByRef Index As Integer, _
                                          ByRef CPkg As String, _
                                          ByRef PKgLen As Integer, _
                                          ByRef PkgChkSum As Long, _
                                          ByRef datalen As Integer)

        Dim counter As Integer
        CPkg = Nothing
        PKgLen = 0
        PkgChkSum = 0
        ' A single 84-byte record. With Index -1, bytes 16 and 18 are 16; otherwise they are
        ' spaces, as in the full-upload end record. Index itself is never changed here.
        For counter = 1 To 84
            Dim tmpField As String
            If counter = 18 Or counter = 16 Then
                If Index = -1 Then
                    tmpField = Chr(16)
                Else
                    tmpField = Chr(32)
                End If
            Else
                tmpField = Chr(0)
            End If
            CPkg = CPkg & tmpField
            datalen = datalen + 1
            PkgChkSum = PkgChkSum + AscB(tmpField)
            If AscB(tmpField) = 16 Then
                CPkg = CPkg & tmpField
                datalen = datalen + 1
                PkgChkSum = PkgChkSum + 16
            End If
        Next
        PKgLen = PKgLen + 1

    End Sub

    Friend Shared Function CheckIfCardCountDownEnabled(SerialNumber As String, ACUType As Integer, Optional ByVal PollPanelTypeStatus As DisasterRecovery.PanelPoll = Nothing) As Boolean
        If PollPanelTypeStatus Is Nothing Then PollPanelTypeStatus = AddressOf Commands.PollPanelType
        Dim MSite As String = String.Empty
        Dim DataOut As String = String.Empty

        'Checking RTESupv DataField(2.8) to see if the control bit(7) within is enabled.  Simmies within include
        'disable capability, not necessary here, but useful feature for the future, maybe.

        Select Case ACUType
            ' Any failed read, or data shorter than 8 binary digits, falls through to False.
            Case 3, 10, 12 To 14
                Dim DesiredPollType As Long = 32848
                Dim desiredDescriptor As Long = 1
                Dim successfulRead As Boolean = PollPanelTypeStatus(SerialNumber, MSite, DesiredPollType, desiredDescriptor, 0, 0, DataOut)
                If successfulRead Then
                    Dim tmpData As String = LongToBinary(AscB(DataOut), True)
                    If Len(tmpData) > 7 Then
                        tmpData = Right(tmpData, 8)
                        If Mid(tmpData, 2, 1) = "1" Then Return True
                    End If
                End If
            Case Else
                Dim proceed As Boolean = False
                Dim DesiredPollType As Long = &H80F0
                Dim desiredDescriptor As Long = 6
                Dim successfulRead As Boolean = PollPanelTypeStatus(SerialNumber, MSite, DesiredPollType, desiredDescriptor, 0, 0, DataOut)
                Dim LC As String

                If successfulRead Then
                    LC = calcden2hex(AscB(Mid(DataOut, 1, 1))) &
                             calcden2hex(AscB(Mid(DataOut, 2, 1))) &
                             calcden2hex(AscB(Mid(DataOut, 3, 1))) &
                             calcden2hex(AscB(Mid(DataOut, 4, 1))) &
                             calcden2hex(AscB(Mid(DataOut, 5, 1))) &
                             calcden2hex(AscB(Mid(DataOut, 6, 1)))
                    ' Characters 3 and 4 of LC come from the second byte read. Val reads them as
                    ' decimal text, and 6 or more selects the &HF6 poll.
                    If Val(Mid(LC, 3, 2)) >= 6 Then proceed = True
                End If
                If proceed Then
                    DesiredPollType = &HF6
                    desiredDescriptor = 1
                    successfulRead = PollPanelTypeStatus(SerialNumber, MSite, DesiredPollType, desiredDescriptor, 0, 0, DataOut)
                    If successfulRead Then
                        DataOut = AscB(DataOut)
                        If Not IsNumeric(DataOut) Then GoTo jmpQuit

                        Dim tmpData As String = LongToBinary(CLng(DataOut))
                        If Len(tmpData) > 7 Then
                            tmpData = Right(tmpData, 8)
                            If Mid(tmpData, 2, 1) = "1" Then Return True
                        End If
                    End If
                Else

                    DesiredPollType = 32848
                    successfulRead = PollPanelTypeStatus(SerialNumber, MSite, DesiredPollType, 1, 0, 0, DataOut)
                    If successfulRead Then
                        Dim tmpData As String = LongToBinary(AscB(DataOut), True)


                        Dim TmpReverseDataCopy As String = ""
                        If Len(tmpData) > 7 Then
                            tmpData = Right(tmpData, 8)
                            For x As Integer = 8 To 1 Step -1
                                TmpReverseDataCopy = TmpReverseDataCopy & Mid(tmpData, x, 1)
                            Next
                            ' Reversing the eight characters makes the 7th character of the copy
                            ' the 2nd of the original. Example: "01000000" becomes "00000010",
                            ' which returns True. This tests the same position as the other
                            ' branches.
                            If Mid(TmpReverseDataCopy, 7, 1) = "1" Then Return True
                        End If

                    End If
                End If
        End Select
jmpQuit:

        Return False
    End Function

End Class
