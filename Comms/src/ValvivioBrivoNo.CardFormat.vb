' Builds the 84-character (&H54) record that describes one card credential, where each character's
' code is a number rather than text. Fields from the credential DataRow are appended in a fixed
' order: card number, PIN, validity dates, option flags, use count, group count, high-byte flags,
' group numbers, a key taken from the credential ID, and initials. Two database lookups feed the
' group fields: the active-days group number, and the credential's groups at the given site, which
' go through the class's shared command and adapter. A delete record keeps only the card number
' and is zero-filled. A row with no HexNumber, or with Type 8, yields Nothing.
Imports System.Data.Common

Partial Class ValvivioBrivoNo
    Inherits System.ServiceProcess.ServiceBase





    ''' <summary>
    ''' Returns Nothing when HexNumber is null or Type is 8, because TempOutput is only set inside
    ''' those checks.
    ''' </summary>
    Public Function CreateCardFormatString(ByVal r As DataRow, ByVal Site_ID As Guid, ByVal SerialNumber As String, ByVal Deleteing As Boolean, ByVal CardCountDownEnabled As Boolean, ByVal Panel_TimeZone As String) As String
        Dim TempOutput As String = Nothing
        Dim CardOptions As Byte = Nothing
        Dim CardOptions1 As Byte = Nothing


        ' Normal-path layout by position: card 1-8, PIN 9-11, ValidFrom 12-14, ValidTo 15-17,
        ' CardOptions 18, LimitedUses 19, CardOptions1 20, group count 21, high-byte flags 22-26,
        ' group slots 27-66, key 67-82, initials 83-84, totalling 84.
        If Not IsDBNull(r("HexNumber")) Then
            If r("Type") <> 8 Then
                ' PadLeft adds zeros but never trims, so only the first 16 hex digits are used.
                ' For example, "1A2B" becomes "0000000000001A2B" and yields bytes
                ' 0,0,0,0,0,0,&H1A,&H2B.
                Dim hexinputstring As String = r("HexNumber").ToString.PadLeft(16, "0")
                Dim hexinputsubstring As String
                Dim hexinputsubstringdec As Long

                hexinputsubstring = Mid(hexinputstring, 1, 2)
                hexinputsubstringdec = Convert.ToInt64(HexToDecimal(hexinputsubstring))
                Dim strByte1 As Long = hexinputsubstringdec
                hexinputsubstring = Mid(hexinputstring, 3, 2)
                hexinputsubstringdec = Convert.ToInt64(HexToDecimal(hexinputsubstring))
                Dim strByte2 As Long = hexinputsubstringdec
                hexinputsubstring = Mid(hexinputstring, 5, 2)
                hexinputsubstringdec = Convert.ToInt64(HexToDecimal(hexinputsubstring))
                Dim strByte3 As Long = hexinputsubstringdec
                hexinputsubstring = Mid(hexinputstring, 7, 2)
                hexinputsubstringdec = Convert.ToInt64(HexToDecimal(hexinputsubstring))
                Dim strByte4 As Long = hexinputsubstringdec
                hexinputsubstring = Mid(hexinputstring, 9, 2)
                hexinputsubstringdec = Convert.ToInt64(HexToDecimal(hexinputsubstring))
                Dim strByte5 As Long = hexinputsubstringdec

                hexinputsubstring = Mid(hexinputstring, 11, 2)
                hexinputsubstringdec = Convert.ToInt64(HexToDecimal(hexinputsubstring))
                Dim strByte6 As Long = hexinputsubstringdec

                hexinputsubstring = Mid(hexinputstring, 13, 2)
                hexinputsubstringdec = Convert.ToInt64(HexToDecimal(hexinputsubstring))
                Dim strByte7 As Long = hexinputsubstringdec

                hexinputsubstring = Mid(hexinputstring, 15, 2)
                hexinputsubstringdec = Convert.ToInt64(HexToDecimal(hexinputsubstring))
                Dim strByte8 As Long = hexinputsubstringdec

                TempOutput = ChrW(strByte1) & ChrW(strByte2) & ChrW(strByte3) & ChrW(strByte4) & ChrW(strByte5) & ChrW(strByte6) & ChrW(strByte7) & ChrW(strByte8)
                ' A delete record skips every other field, so it becomes the 8 card bytes followed
                ' by 76 zero characters added at Remainder_Data.
                If Deleteing = True Then GoTo Remainder_Data

                ' Bit meanings follow the inline comments. An active card starts at &H0C. Each Xor
                ' below toggles a bit that is still clear at that point, so each one in effect
                ' sets its bit.
                CardOptions = 0
                CardOptions1 = 0
                If r("PActive") And r("IsActive") Then
                    'not lockdown bypass
                    CardOptions = CardOptions Xor &H8
                    'active code is active
                    CardOptions = CardOptions Xor &H4
                Else
                    CardOptions = 0
                End If

                If Not IsDBNull(r("Accessibility")) AndAlso r("Accessibility") Then
                    'disabled access rights
                    CardOptions = CardOptions Xor &H20
                End If
                ' The bit is raised when HasLockdownAccess is False, not when it is True. A null
                ' value leaves the bit unchanged.
                If Not IsDBNull(r("HasLockdownAccess")) AndAlso Not (r("HasLockdownAccess")) Then
                    'is has lockdown access
                    CardOptions = CardOptions Xor &H1
                End If
                ' Takes the PIN as a six-digit hex number and splits it into three bytes. For
                ' example, 1234 gives "0004D2", which yields 0, 4 and &HD2. A PIN with more than
                ' six hex digits keeps only its leading six.
                Dim newPin As String = Hex(r("Pin")).PadLeft(6, "0")

                hexinputsubstring = Mid(newPin, 1, 2)
                hexinputsubstringdec = Convert.ToInt64(HexToDecimal(hexinputsubstring))
                Dim strByte9 As Long = hexinputsubstringdec
                hexinputsubstring = Mid(newPin, 3, 2)
                hexinputsubstringdec = Convert.ToInt64(HexToDecimal(hexinputsubstring))
                Dim strByte10 As Long = hexinputsubstringdec
                hexinputsubstring = Mid(newPin, 5, 2)
                hexinputsubstringdec = Convert.ToInt64(HexToDecimal(hexinputsubstring))
                Dim strByte11 As Long = hexinputsubstringdec

                Dim validDate As Boolean = False
                Dim strByte12 As Integer
                Dim strByte13 As Integer
                Dim strByte14 As Integer
                ' Dates are only encoded for temporary credentials. Otherwise all three date bytes
                ' are zero.
                If Not IsDBNull(r("ValidFrom")) And r("IsTemporary") Then
                    Dim diff As Integer = DateDiff("d", r("ValidFrom"), Now)
                    Dim myDateTimeVal As DateTime
                    myDateTimeVal = r("ValidFrom")
                    'this will show date day
                    Dim DayVal As Integer = myDateTimeVal.Day
                    'this will show date month   
                    Dim MonthVal As Integer = myDateTimeVal.Month
                    'this will show year
                    Dim YearVal As Integer = myDateTimeVal.Year
                    Dim HourVal As Integer = myDateTimeVal.Hour

                    ' Stores the year as an offset within its century, so 2024 gives 24 and 1998
                    ' gives 98.
                    If YearVal > 1999 Then
                        YearVal = YearVal - 2000
                    Else
                        YearVal = YearVal - 1900
                    End If
                    ' A day only fits in four bits up to 15, so the 16 is moved into bit 7 of the
                    ' year byte. For 25 March 2024, the day becomes 9 and the year becomes 24 Or
                    ' &H80 = 152.
                    If DayVal > &HF Then
                        DayVal = DayVal And &HF
                        YearVal = YearVal Or &H80
                    End If
                    ' Hex of a day from 0 to 15 and of a month from 1 to 12 is one digit each, so
                    ' the result is day * 16 + month. For 25 March, "9" & "3" gives &H93 = 147.
                    Dim tempMonthDay As String
                    tempMonthDay = Hex(DayVal) & Hex(MonthVal)
                    strByte12 = Convert.ToInt32(HexToDecimal(tempMonthDay))
                    strByte13 = YearVal
                    strByte14 = HexToDec(HourVal)

                    validDate = True
                Else
                    strByte12 = 0
                    strByte13 = 0
                    strByte14 = 0
                    validDate = False
                End If
                Dim strByte15 As Integer
                Dim strByte16 As Integer
                Dim strByte17 As Integer
                If Not IsDBNull(r("ValidTo")) And r("IsTemporary") Then
                    Dim diff As Integer = DateDiff("d", r("ValidTo"), Now)
                    Dim myDateTimeVal As DateTime
                    myDateTimeVal = r("ValidTo")
                    'this will show date day
                    Dim DayVal As Integer = myDateTimeVal.Day
                    'this will show date month   
                    Dim MonthVal As Integer = myDateTimeVal.Month
                    'this will show year
                    Dim YearVal As Integer = myDateTimeVal.Year
                    Dim HourVal As Integer = myDateTimeVal.Hour
                    If YearVal > 1999 Then
                        YearVal = YearVal - 2000
                    Else
                        YearVal = YearVal - 1900
                    End If
                    If DayVal > &HF Then
                        DayVal = DayVal And &HF
                        YearVal = YearVal Or &H80
                    End If
                    Dim tempMonthDay As String
                    tempMonthDay = Hex(DayVal) & Hex(MonthVal)
                    strByte15 = Convert.ToInt32(HexToDecimal(tempMonthDay))
                    strByte16 = YearVal
                    strByte17 = HexToDec(HourVal)
                    ' This block overwrites validDate, so the flag ends up true only when ValidTo
                    ' is set on a temporary credential, whatever ValidFrom holds.
                    validDate = True
                Else
                    strByte15 = 0
                    strByte16 = 0
                    strByte17 = 0
                    validDate = False
                End If

                'If a credential doesn't have a 'active days of week' group and it has valid from and to times, then lock it as long as it's not a site card
                If validDate AndAlso IsDBNull(r("TemporaryGroup_ID")) AndAlso r("IsTemporary") Then
                    ' Toggles &H2 on. For an active card it also clears &H4, which was set above,
                    ' so an active card with base &H0C becomes &H0A.
                    CardOptions = CardOptions Xor &H2
                    If r("PActive") And r("IsActive") Then
                        CardOptions = CardOptions Xor &H4
                    End If

                    Dim LocalDateTime As DateTime = DateTime.Now

                    ' The panel's wall-clock time is Now shifted by the difference between Now
                    ' converted to Panel_TimeZone and Now. For a panel one hour behind the server,
                    ' one hour is subtracted. A time zone id not registered on this machine leaves
                    ' Now unshifted.
                    If Not Panel_TimeZone = TimeZoneInfo.Local.Id Then
                        Dim centralTimeZone As TimeZoneInfo = Nothing
                        Try
                            centralTimeZone = TimeZoneInfo.FindSystemTimeZoneById(Panel_TimeZone)
                        Catch ex As TimeZoneNotFoundException
                        Catch ex As InvalidTimeZoneException
                        End Try
                        If Not centralTimeZone Is Nothing Then
                            Dim LocalDateTimeCentral As DateTime = TimeZoneInfo.ConvertTime(Now, centralTimeZone)
                            LocalDateTime = LocalDateTime.Add(LocalDateTimeCentral.Subtract(Now))
                        End If
                    End If
                    Dim prodValidDate As DateTime = LocalDateTime

                    ' Compares the full ValidTo date and time with the panel-local time. Once
                    ' ValidTo has passed, &H8 is cleared, so &H0A becomes &H02.
                    If r("ValidTo") < prodValidDate AndAlso (CardOptions And &H8) <> 0 Then
                        ' card is outside of active days/times so lock it
                        CardOptions = CardOptions Xor &H8
                    End If
                End If

                ' Appends the PIN bytes and then the two date triples, bringing the record to 17
                ' characters.
                TempOutput = TempOutput & ChrW(strByte9) & ChrW(strByte10) & ChrW(strByte11) & ChrW(strByte12) & ChrW(strByte13) & ChrW(strByte14) & ChrW(strByte15) & ChrW(strByte16) & ChrW(strByte17)

                ' The empty Then branch keeps the options. Options are zeroed only when a
                ' temporary credential has LimitedUses exactly 0 and countdown is enabled.
                If IsDBNull(r("LimitedUses")) OrElse Not r("IsTemporary") OrElse Not r("LimitedUses") = 0 OrElse Not CardCountDownEnabled Then
                Else
                    CardOptions = 0
                End If
                TempOutput = TempOutput & ChrW(CardOptions)

                'ADD LIMITED USES
                If Not IsDBNull(r("LimitedUses")) And r("IsTemporary") Then
                    ' Writes the remaining use count. A temporary credential with no count, and
                    ' any non-temporary one, writes 0.
                    TempOutput = TempOutput & ChrW(CInt(r("LimitedUses")))
                Else
                    TempOutput = TempOutput & ChrW(0)
                End If


                ' Stays 0 when there is no active-days group. Every later group step uses 0 to
                ' mean "no such group".
                Dim ActiveDaysGroupNumber As Integer = 0

                If Not IsDBNull(r("TemporaryGroup_ID")) And r("IsTemporary") Then
                    Using connection As DbConnection = DAL.Common.GetNewConnection()
                        Using command As DbCommand = DAL.Common.GetNewCommand("SELECT [Group].Number FROM [Group] WITH (NOLOCK) WHERE [Group].ID = @Group_ID ", connection)
                            command.Parameters.Add(DAL.Common.CreateParameterWithValue("@Group_ID", DbDataType.UniqueIdentifier, 16, r("TemporaryGroup_ID")))
                            connection.Open()
                            Using reader As DbDataReader = command.ExecuteReader()

                                ' If the group ID matches no row, the number stays 0 and
                                ' CardOptions1 is left unchanged.
                                If reader.HasRows Then
                                    reader.Read()
                                    ActiveDaysGroupNumber = reader("Number")
                                    ' Bit &H80 marks that an active-days group is attached.
                                    CardOptions1 = CardOptions1 Xor &H80


                                    ' Bit &H40 is raised when today's date lies within ValidFrom
                                    ' to ValidTo, inclusive by date only. The jump leaves the
                                    ' reader's Using block, which disposes the reader, so the
                                    ' undated check below is skipped.
                                    If (Not IsDBNull(r("ValidFrom"))) Then
                                        Dim tempDate As DateTime = CDate(r("ValidFrom"))
                                        If (tempDate.Date <= Now.Date) Then
                                            If (Not IsDBNull(r("ValidTo"))) Then
                                                tempDate = CDate(r("ValidTo"))
                                                If (tempDate.Date >= Now.Date) Then
                                                    CardOptions1 = CardOptions1 Xor &H40
                                                    GoTo Close_Connection
                                                End If
                                            End If
                                        End If
                                    End If

                                    ' A credential with no dates but with uses remaining is also
                                    ' given &H40.
                                    If (IsDBNull(r("ValidFrom")) AndAlso IsDBNull(r("ValidTo")) AndAlso Not IsDBNull(r("LimitedUses")) AndAlso r("LimitedUses") > 0) Then
                                        CardOptions1 = CardOptions1 Xor &H40
                                    End If
                                End If
                            End Using
Close_Connection:
                            connection.Close()

                        End Using
                    End Using

                End If


                TempOutput = TempOutput & ChrW(CardOptions1)

                ' command and adapter belong to the class, so this call replaces whatever they
                ' held before. Fill opens and closes the new connection itself.
                command = DAL.Common.GetNewCommand("SELECT [Group].Number FROM [Group]  WITH (NOLOCK) INNER JOIN CredentialSiteGroups WITH (NOLOCK) ON CredentialSiteGroups.Group_ID = [Group].ID WHERE CredentialSiteGroups.Credential_ID = @Credential_ID AND CredentialSiteGroups.Site_ID = @Site_ID ORDER BY [Group].Number ", DAL.Common.GetNewConnection())

                command.Parameters.Add(DAL.Common.CreateParameterWithValue("@Credential_ID", DbDataType.UniqueIdentifier, 16, r("ID")))
                command.Parameters.Add(DAL.Common.CreateParameterWithValue("@Site_ID", DbDataType.UniqueIdentifier, 16, Site_ID))
                adapter.SelectCommand = command

                Dim ret As New DataTable
                adapter.Fill(ret)

                ' Counts the site-group rows. The active-days group is added when it is not among
                ' them.
                TempOutput = TempOutput & ChrW(ret.Rows.Count + If(ActiveDaysGroupNumber <> 0 AndAlso ret.Select("Number = " & ActiveDaysGroupNumber).Length = 0, 1, 0))

                ' These are five 8-bit masks, covering up to 40 group slots in total. Bit n-1 of
                ' the masks is set when the group in slot n has a number of 256 or more.
                Dim strByteA0 As Long = 0
                Dim strByteA1 As Long = 0
                Dim strByteA2 As Long = 0
                Dim strByteA3 As Long = 0
                Dim strByteA4 As Long = 0
                Dim pinCount As Integer = 0
                ' The active-days group always takes slot 1, so it can only affect bit 0 of the
                ' first mask.
                If ActiveDaysGroupNumber <> 0 Then
                    pinCount = pinCount + 1
                    ' For example, group 300 gives (300 \ 256) Mod 256 = 1, so the bit is set.
                    ' Group 45 gives 0, so it is not.
                    If (ActiveDaysGroupNumber \ &H100) Mod &H100 > 0 Then
                        strByteA0 = strByteA0 Xor 2 ^ (pinCount - 1)
                    End If
                End If

                For Each pg As DataRow In ret.Rows
                    ' The active-days group is skipped here so that it is not counted twice when
                    ' it is also a site group.
                    If pg("Number") <> ActiveDaysGroupNumber Then
                        pinCount = pinCount + 1
                        Dim BAdd As Long = (pg("Number") \ &H100) Mod &H100
                        Select Case (pinCount)
                            ' Slot 1 to 8 maps to the first mask, slot 9 to 16 to the second, and
                            ' so on. For example, slot 10 sets bit 1 of strByteA1, giving 2.
                            Case 1 To 8 : If BAdd >= 1 Then strByteA0 = strByteA0 Xor 2 ^ (pinCount - 1)
                            Case 9 To 16 : If BAdd >= 1 Then strByteA1 = strByteA1 Xor 2 ^ (pinCount - 9)
                            Case 17 To 24 : If BAdd >= 1 Then strByteA2 = strByteA2 Xor 2 ^ (pinCount - 17)
                            Case 25 To 32 : If BAdd >= 1 Then strByteA3 = strByteA3 Xor 2 ^ (pinCount - 25)
                            Case Else : If BAdd >= 1 Then strByteA4 = strByteA4 Xor 2 ^ (pinCount - 33)
                        End Select
                    End If
                Next pg
                ' With the five masks appended, the record is 26 characters long.
                TempOutput = TempOutput & ChrW(strByteA0) & ChrW(strByteA1) & ChrW(strByteA2) & ChrW(strByteA3) & ChrW(strByteA4)

                'GROUPS

                If ActiveDaysGroupNumber <> 0 Then
                    ' Only the low byte of each group number is written. The high part is carried
                    ' by the masks above, so group 300 is written as 44.
                    TempOutput = TempOutput & ChrW(ActiveDaysGroupNumber Mod &H100)
                End If

                For Each pg As DataRow In ret.Rows
                    If ActiveDaysGroupNumber <> pg("Number") Then
                        TempOutput = TempOutput & ChrW(pg("Number") Mod &H100)
                    End If
                Next
                'Now make record to be the correct length
                For pinCount = pinCount To 39
                    ' The enclosing loop adds 40 - pinCount zero characters, so the group slots
                    ' always fill 40 positions. With no groups, 40 zeros are written.
                    TempOutput = TempOutput & ChrW(&H0)
                Next
                ' Takes the 32 hex digits of the ID's text form, with the dashes removed, and
                ' turns each pair into one character, giving 16 in all.
                If Not IsDBNull(r("ID")) Then
                    'CARD KEY
                    Dim substring As String = CStr(r("ID").ToString.Replace("-", ""))

                    TempOutput = TempOutput & ChrW(Convert.ToInt32(HexToDecimal(Mid(substring, 1, 2))))
                    TempOutput = TempOutput & ChrW(Convert.ToInt32(HexToDecimal(Mid(substring, 3, 2))))
                    TempOutput = TempOutput & ChrW(Convert.ToInt32(HexToDecimal(Mid(substring, 5, 2))))
                    TempOutput = TempOutput & ChrW(Convert.ToInt32(HexToDecimal(Mid(substring, 7, 2))))
                    TempOutput = TempOutput & ChrW(Convert.ToInt32(HexToDecimal(Mid(substring, 9, 2))))
                    TempOutput = TempOutput & ChrW(Convert.ToInt32(HexToDecimal(Mid(substring, 11, 2))))
                    TempOutput = TempOutput & ChrW(Convert.ToInt32(HexToDecimal(Mid(substring, 13, 2))))
                    TempOutput = TempOutput & ChrW(Convert.ToInt32(HexToDecimal(Mid(substring, 15, 2))))
                    TempOutput = TempOutput & ChrW(Convert.ToInt32(HexToDecimal(Mid(substring, 17, 2))))
                    TempOutput = TempOutput & ChrW(Convert.ToInt32(HexToDecimal(Mid(substring, 19, 2))))
                    TempOutput = TempOutput & ChrW(Convert.ToInt32(HexToDecimal(Mid(substring, 21, 2))))
                    TempOutput = TempOutput & ChrW(Convert.ToInt32(HexToDecimal(Mid(substring, 23, 2))))
                    TempOutput = TempOutput & ChrW(Convert.ToInt32(HexToDecimal(Mid(substring, 25, 2))))
                    TempOutput = TempOutput & ChrW(Convert.ToInt32(HexToDecimal(Mid(substring, 27, 2))))
                    TempOutput = TempOutput & ChrW(Convert.ToInt32(HexToDecimal(Mid(substring, 29, 2))))
                    TempOutput = TempOutput & ChrW(Convert.ToInt32(HexToDecimal(Mid(substring, 31, 2))))

                Else
                    ' Pad is used here to supply 16 characters when there is no ID.
                    TempOutput = TempOutput & Pad(" ", 16)
                End If

                ' Each initial is the first character of the name, with "?" when the name is null.
                ' An empty string adds nothing, and the zero-fill below makes up the length.
                If Not IsDBNull(r("GivenName")) Then
                    TempOutput = TempOutput & Left(r("GivenName"), 1)
                Else
                    TempOutput = TempOutput & "?"
                End If

                If Not IsDBNull(r("Surname")) Then
                    TempOutput = TempOutput & Left(r("Surname"), 1)
                    ' Both branches jump past Pin_Deleted. That label is reached only through the
                    ' loop at Remainder_Data.
                    GoTo Remainder_Data
                Else

                    TempOutput = TempOutput & Pad("?", 1)
                    GoTo Remainder_Data
                End If
Pin_Deleted:
                TempOutput = TempOutput & Chr(0)
Remainder_Data:
                ' Together with Pin_Deleted, this forms a loop that appends Chr(0) until the
                ' record reaches 84 characters. The normal path is already at 84, so only the
                ' delete path and short initials are filled here.
                If TempOutput.Length < &H54 Then
                    GoTo Pin_Deleted
                End If
                ' Pad receives a record of at least 84 characters and is asked for length &H54.
                TempOutput = Pad(TempOutput, &H54)
            End If


        End If
        Return TempOutput

    End Function

    
End Class
