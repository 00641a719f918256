' Builds the fixed-layout string that describes one credential row for a panel, with one character
' per byte value. It reads the card number, status flags, temporary validity dates, PIN,
' credential number and row ID from the DataRow. It queries the database for the temporary group's
' number and for up to 30 of the credential's groups at the given site. The group byte values come
' from those query results. When deleting, only the card-number characters are kept before the
' final padding, and a row with a null HexNumber returns Nothing.
Imports System.IO.Ports
Imports System.ServiceProcess
Imports System.Data.SqlClient
Imports System.Configuration.Install
Imports System.Text.RegularExpressions
Imports System.Collections.Concurrent
Imports System.Net.Sockets
Imports System.Threading.Thread
Imports System.Math
Imports System.Data.Common
Imports GalriVex.DAL
Imports GalriVex.DAL.Common

Partial Friend Class Credential

    Friend Shared Function Create17ByteCardFormatString(ByVal r As DataRow, ByVal Site_ID As Guid, ByVal SerialNumber As String, ByVal Deleteing As Boolean, ByVal CardCountDownEnabled As Boolean, ByVal Panel_TimeZone As String) As String
        ' The adapter is created up front but is only used for the site-group query in the
        ' non-deleting branch.
        Dim command As DbCommand, adapter As DbDataAdapter = GetNewDataAdapter()
        Dim CreatedString As String = Nothing
        Dim i As Integer
        Dim AccessLevel1 As Byte = 0
        Dim AccessLevel2 As Byte = 0
        If Not IsDBNull(r("HexNumber")) Then
            Dim ActivationDate As Integer
            Dim ActivationYear As Integer
            Dim ActivationHour As Integer
            Dim DeactivationDate As Integer
            Dim DeactivationYear As Integer
            Dim DeactivationHour As Integer
            Dim DateFine As Boolean = False

            Dim d_d As Integer
            Dim d_m As Integer
            Dim d_y As Integer
            Dim d_h As Integer

            'write Fields that don't change here

            Dim HexNumber As String = r("HexNumber").PadLeft(SETPANEL_NEWPASSWORD, "0")
            ' The padded card number is read as consecutive two-digit hex pairs, starting at
            ' positions 1, 3, 5, 7 and 9 and continuing at the positions held by the constants
            ' below. Each pair becomes one character, and the 17 characters form the header of the
            ' string.
            Dim temp As String = Mid(HexNumber, 1, 2)
            Dim ByteOne As Long = HexToDecimal(temp)

            temp = Mid(HexNumber, 3, 2)
            Dim ByteTwo As Long = HexToDecimal(temp)

            temp = Mid(HexNumber, 5, 2)
            Dim ByteThree As Long = HexToDecimal(temp)


            temp = Mid(HexNumber, 7, 2)
            Dim ByteFour As Long = HexToDecimal(temp)

            temp = Mid(HexNumber, 9, 2)
            Dim ByteFive As Long = HexToDecimal(temp)

            temp = Mid(HexNumber, SETPANEL_MASTERPIN, 2)
            Dim ByteSix As Long = HexToDecimal(temp)


            temp = Mid(HexNumber, SETPANEL_AUXINPUTNAMES, 2)
            Dim ByteSeven As Long = HexToDecimal(temp)

            temp = Mid(HexNumber, SETPANEL_READERNAMES, 2)
            Dim ByteEight As Long = HexToDecimal(temp)


            temp = Mid(HexNumber, DOOR_UNLOCK_ALL_PANELS, 2)
            Dim ByteNine As Long = HexToDecimal(temp)

            temp = Mid(HexNumber, SETPANEL_DOORTIMER1, 2)
            Dim ByteTen As Long = HexToDecimal(temp)

            temp = Mid(HexNumber, SETPANEL_DOORTIMER3, 2)
            Dim ByteEleven As Long = HexToDecimal(temp)

            temp = Mid(HexNumber, SETPANEL_AUXOUTPUTAUXINPUT, 2)
            Dim ByteTwelve As Long = HexToDecimal(temp)

            temp = Mid(HexNumber, SETPANEL_AUXOUTPUTDOORALARMS, 2)
            Dim ByteThirteen As Long = HexToDecimal(temp)


            temp = Mid(HexNumber, SETPANEL_DAYLIGHT, 2)
            Dim ByteFourteen As Long = HexToDecimal(temp)

            temp = Mid(HexNumber, SETPANEL_AUTOCOLLECTACTIVITIES, 2)
            Dim ByteFifteen As Long = HexToDecimal(temp)

            temp = Mid(HexNumber, SETPANEL_AUXOUTPUTPOWERFAILURE, 2)
            Dim ByteSixteen As Long = HexToDecimal(temp)

            temp = Mid(HexNumber, SETPANEL_SETREADERACCESSMODES, 2)
            Dim ByteSeventeen As Long = HexToDecimal(temp)

            CreatedString = ChrW(ByteOne) & ChrW(ByteTwo) & ChrW(ByteThree) & ChrW(ByteFour) & ChrW(ByteFive) & ChrW(ByteSix) & ChrW(ByteSeven) & ChrW(ByteEight) & ChrW(ByteNine) & ChrW(ByteTen) & ChrW(ByteEleven) & ChrW(ByteTwelve) & ChrW(ByteThirteen) & ChrW(ByteFourteen) & ChrW(ByteFifteen) & ChrW(ByteSixteen) & ChrW(ByteSeventeen)

            'access level 1

            If Not Deleteing Then
                AccessLevel1 = 0
                AccessLevel2 = 0
                ' Bits 0x8 and 0x4 are set together only when both the person and the credential
                ' are active, so an inactive record starts from zero.
                If r("PActive") And r("IsActive") Then
                    AccessLevel1 = AccessLevel1 Xor &H8
                    AccessLevel1 = AccessLevel1 Xor &H4
                Else
                    AccessLevel1 = 0
                End If

                If Not IsDBNull(r("Accessibility")) Then
                    If r("Accessibility") Then
                        AccessLevel1 = AccessLevel1 Xor &H20
                    End If
                End If
                If Not IsDBNull(r("HasLockdownAccess")) Then
                    If Not r("HasLockdownAccess") Then
                        ' The 0x1 bit is set when lockdown access is explicitly False, and a null
                        ' value leaves it clear.
                        AccessLevel1 = AccessLevel1 Xor &H1
                    End If
                End If

                If Not IsDBNull(r("ValidFrom")) And r("IsTemporary") Then
                    DateDiff("d", r("ValidFrom"), Now)
                    Dim d As Date = r("ValidFrom")
                    d_d = d.Day
                    d_m = d.Month
                    d_y = d.Year
                    d_h = d.Hour
                    ' The year is reduced to two digits, so 2023 gives 23 and 1998 gives 98.
                    If d_y > 1999 Then d_y -= 2000 Else d_y -= 1900
                    ' The day needs five bits, so its low four bits go into the date byte and bit
                    ' 4 moves to the year's top bit. For example, 20 March 2023 gives day 4, month
                    ' 3 and year 23 Or 0x80 = 151. The hex text "43" then becomes 0x43 = 67.
                    If d_d > 15 Then
                        d_d = d_d And 15
                        d_y = d_y Or &H80
                    End If
                    ' Day and month are both below 16 at this point, so each Hex gives one digit
                    ' and the pair is exactly two hex digits: day high, month low.
                    temp = Hex(d_d) + Hex(d_m)
                    ActivationDate = CType(HexToDecimal(temp), Integer)
                    ActivationYear = d_y
                    ActivationHour = CType(HexToDec(d_h), Integer)
                    DateFine = True
                Else
                    ActivationDate = 0
                    ActivationYear = 0
                    ActivationHour = 0
                    DateFine = False
                End If

                If Not IsDBNull(r("ValidTo")) And r("IsTemporary") Then
                    DateDiff("d", r("ValidTo"), Now)
                    Dim d As Date = r("ValidTo")
                    d_d = d.Day
                    d_m = d.Month
                    d_y = d.Year
                    d_h = d.Hour
                    If d_y > 1999 Then d_y -= 2000 Else d_y -= 1900
                    If d_d > 15 Then
                        d_d = d_d And 15
                        d_y = d_y Or &H80
                    End If
                    temp = Hex(d_d) + Hex(d_m)
                    DeactivationDate = CType(HexToDecimal(temp), Integer)
                    DeactivationYear = d_y
                    DeactivationHour = CType(HexToDec(d_h), Integer)
                    DateFine = True
                Else
                    DeactivationDate = 0
                    DeactivationYear = 0
                    DeactivationHour = 0
                    ' DateFine is overwritten here, so after both blocks it reflects only whether
                    ' ValidTo was encoded.
                    DateFine = False
                End If

                If DateFine AndAlso IsDBNull(r("TemporaryGroup_ID")) AndAlso r("IsTemporary") Then
                    ' Toggling 0x4 again clears the bit that was set above for an active record,
                    ' so an active dated temporary card ends with 0x8 and 0x2 set and 0x4 clear.
                    AccessLevel1 = AccessLevel1 Xor &H2
                    If r("PActive") And r("IsActive") Then
                        AccessLevel1 = AccessLevel1 Xor &H4
                    End If
                    Dim AdjustedDateTime As DateTime = DateTime.Now()
                    If Panel_TimeZone <> TimeZoneInfo.Local.Id Then
                        Dim cardTimeZone As TimeZoneInfo = Nothing
                        Try
                            cardTimeZone = TimeZoneInfo.FindSystemTimeZoneById(Panel_TimeZone)
                        Catch ex As TimeZoneNotFoundException
                        Catch ex As InvalidTimeZoneException
                        End Try
                        If Not cardTimeZone Is Nothing Then
                            ' The difference between the panel-zone time and local time shifts Now
                            ' into the panel's zone. For example, local UTC+1 with a panel at
                            ' UTC-5 moves it back six hours. An unknown or invalid zone ID leaves
                            ' the local time in use.
                            Dim cardTime As DateTime = TimeZoneInfo.ConvertTime(Now, cardTimeZone)
                            AdjustedDateTime = AdjustedDateTime.Add(cardTime.Subtract(Now))
                        End If
                    End If
                    If r("ValidTo") < AdjustedDateTime Then
                        ' An expired ValidTo, judged against the panel's clock, removes only the
                        ' 0x8 bit and keeps the other flags.
                        If AccessLevel1 And &H8 Then AccessLevel1 -= &H8
                    End If
                End If

                ' With count-down enabled, a temporary card with zero remaining uses has all
                ' access flags cleared.
                If Not IsDBNull(r("LimitedUses")) AndAlso r("IsTemporary") AndAlso r("LimitedUses") = 0 AndAlso CardCountDownEnabled Then
                    AccessLevel1 = 0
                End If

                CreatedString &= ChrW(AccessLevel1)

                ' The remaining-use count is written as one character, and 0 is written when it is
                ' null or the card is not temporary.
                If Not IsDBNull(r("LimitedUses")) And r("IsTemporary") Then
                    CreatedString &= ChrW(r("LimitedUses"))
                Else
                    CreatedString &= ChrW(0)
                End If

                Dim GroupNumber As Integer = 0
                If Not IsDBNull(r("TemporaryGroup_ID")) And r("IsTemporary") Then
                    Using connGN = GetNewConnection()
                        ' The temporary group's Number is looked up by ID. If no row is found,
                        ' GroupNumber stays 0 and both the 0x80 flag and the temporary slot are
                        ' left out.
                        Using cmGN = GetNewCommand("SELECT [Group].Number FROM [Group] WITH (NOLOCK) WHERE [Group].ID = @Group_ID ", connGN)
                            cmGN.Parameters.Add(CreateParameterWithValue("@Group_ID", DbDataType.UniqueIdentifier, 16, r("TemporaryGroup_ID")))
                            connGN.Open()
                            Using reader As DbDataReader = cmGN.ExecuteReader
                                If reader.HasRows Then
                                    reader.Read()
                                    GroupNumber = reader("Number")
                                    AccessLevel2 = AccessLevel2 Xor &H80
                                    ' The 0x40 flag marks the temporary group as currently in
                                    ' force. That is the case either when today's date falls
                                    ' within ValidFrom..ValidTo, comparing dates only, or when
                                    ' there are no dates and uses remain.
                                    If Not IsDBNull(r("ValidFrom")) AndAlso CDate(r("ValidFrom")).Date <= Date.Now.Date AndAlso Not IsDBNull(r("ValidTo")) AndAlso CDate(r("ValidTo")).Date >= Date.Now.Date Then
                                        AccessLevel2 = AccessLevel2 Xor &H40
                                    ElseIf IsDBNull(r("ValidFrom")) AndAlso IsDBNull(r("ValidTo")) AndAlso Not IsDBNull(r("LimitedUses")) AndAlso r("LimitedUses") > 0 Then
                                        AccessLevel2 = AccessLevel2 Xor &H40
                                    End If
                                End If
                            End Using
                            connGN.Close()
                        End Using
                    End Using
                End If
                CreatedString &= ChrW(AccessLevel2)

                ' At most 30 site groups are read, ordered by Number, so the slot order and the
                ' bit positions below follow ascending group numbers.
                command = GetNewCommand("SELECT TOP 30 [Group].Number " + _
                    "FROM [Group] WITH (NOLOCK) " + _
                    "INNER JOIN CredentialSiteGroups WITH (NOLOCK) ON CredentialSiteGroups.Group_ID = [Group].ID " + _
                    "WHERE CredentialSiteGroups.Credential_ID = @Credential_ID AND CredentialSiteGroups.Site_ID = @Site_ID " + _
                    "ORDER BY [Group].Number ", _
                    GetNewConnection)

                command.Parameters.Add(CreateParameterWithValue("@Credential_ID", DbDataType.UniqueIdentifier, 16, r("ID")))
                command.Parameters.Add(CreateParameterWithValue("@Site_ID", DbDataType.UniqueIdentifier, 16, Site_ID))

                adapter.SelectCommand = command
                Dim resultsTable As New DataTable
                ' Fill opens and closes the command's connection itself. For the count character,
                ' 30 site groups plus a temporary group that is not among them gives 31, which is
                ' capped at 30.
                adapter.Fill(resultsTable)

                ' Number of groups including the temporary group, 0 to 30 like the slots below.
                CreatedString &= ChrW(Math.Min(30, resultsTable.Rows.Count + If(GroupNumber <> 0 AndAlso resultsTable.Select("Number = " & GroupNumber).Length = 0, 1, 0)))

                ' The PIN becomes three big-endian bytes. For example, 1234 is "4D2", padded to
                ' "0004D2", giving 0x00, 0x04 and 0xD2. A value above 0xFFFFFF gives more than six
                ' digits, and only the leading six are used.
                Dim PinString As String = Hex(r("Pin")).PadLeft(6, "0")
                temp = Mid(PinString, 1, 2)
                Dim PinByteOne As Long = HexToDecimal(temp)

                temp = Mid(PinString, 3, 2)
                Dim PinByteTwo As Long = HexToDecimal(temp)

                temp = Mid(PinString, 5, 2)
                Dim PinByteThree As Long = HexToDecimal(temp)

                CreatedString &= ChrW(PinByteOne) & ChrW(PinByteTwo) & ChrW(PinByteThree)

                ' The credential number is split into three bytes the same way as the PIN.
                Dim CredentialNumberString As String = Hex(r("CredentialNumber")).PadLeft(6, "0")
                temp = Mid(CredentialNumberString, 1, 2)
                CreatedString &= ChrW(CType(HexToDecimal(temp), Integer))
                temp = Mid(CredentialNumberString, 3, 2)
                CreatedString &= ChrW(CType(HexToDecimal(temp), Integer))
                temp = Mid(CredentialNumberString, 5, 2)
                CreatedString &= ChrW(CType(HexToDecimal(temp), Integer))

                ' One zero byte separates the credential number from the six activation and
                ' deactivation bytes.
                CreatedString &= ChrW(0)

                CreatedString &= ChrW(ActivationDate) & ChrW(ActivationYear) & ChrW(ActivationHour)

                CreatedString &= ChrW(DeactivationDate) & ChrW(DeactivationYear) & ChrW(DeactivationHour)

                ' Each of the four bytes holds eight bits, one per group slot in slot order. A bit
                ' is set when that group's Number is 256 or more, because the slot itself keeps
                ' only Number Mod 256.
                Dim AccessGroup1 As Long = 0
                Dim AccessGroup2 As Long = 0
                Dim AccessGroup3 As Long = 0
                Dim AccessGroup4 As Long = 0
                Dim j = 0

                If GroupNumber <> 0 Then
                    ' The temporary group takes slot position 0 and bit 0 of the first byte. Site
                    ' groups then start at position 1.
                    If (GroupNumber \ 256) Mod 256 > 0 Then AccessGroup1 = AccessGroup1 Xor 2 ^ j
                    j = j + 1

                End If

                For Each dr As DataRow In resultsTable.Rows
                    ' A site group equal to the temporary group is skipped so it is not counted
                    ' twice. For example, with a temporary group followed by groups 5 and 300,
                    ' group 300 gets j=2, which sets bit 1 (value 2) of AccessGroup1.
                    If dr("Number") <> GroupNumber Then
                        j = j + 1
                        Dim AccessGroupTemp As Long = (dr("Number") \ 256) Mod 256
                        Select Case j
                            Case 1 To 8
                                If AccessGroupTemp >= 1 Then
                                    AccessGroup1 = AccessGroup1 Xor 2 ^ (j - 1)
                                End If
                            Case 9 To 16
                                If AccessGroupTemp >= 1 Then
                                    AccessGroup2 = AccessGroup2 Xor 2 ^ (j - 9)
                                End If
                            Case 17 To 24
                                If AccessGroupTemp >= 1 Then
                                    AccessGroup3 = AccessGroup3 Xor 2 ^ (j - 17)
                                End If
                            Case 25 To 32
                                If AccessGroupTemp >= 1 Then
                                    AccessGroup4 = AccessGroup4 Xor 2 ^ (j - 25)
                                End If
                        End Select
                    End If
                Next
                CreatedString &= ChrW(AccessGroup1) & ChrW(AccessGroup2) & ChrW(AccessGroup3) & ChrW(AccessGroup4)
                ' Every part above is a single character per byte: 17 header, 4 flag and count, 3
                ' PIN, 3 credential, 1 separator, 6 date and 4 group bytes. SlotStart is therefore
                ' 38, and the slot block ends at 68.
                Dim SlotStart As Integer = CreatedString.Length

                If GroupNumber <> 0 Then
                    ' Slots store only the low byte of each group number. For example, group 300
                    ' is stored as 44, and its high part is carried by the bits set above.
                    CreatedString &= ChrW(GroupNumber Mod 256)
                End If

                For Each dr As DataRow In resultsTable.Rows
                    If GroupNumber <> dr("Number") Then
                        CreatedString &= ChrW(dr("Number") Mod 256)
                    End If
                Next

                ' Pads or trims the slots to exactly 30. A temporary group outside the site list
                ' leaves room for only 29 site slots, so the last site slot is dropped.
                Do While CreatedString.Length < SlotStart + 30
                    CreatedString &= ChrW(0)
                Loop
                CreatedString = CreatedString.Substring(0, SlotStart + 30)

                If Not IsDBNull(r("ID")) Then
                    ' The 16 ID bytes follow the slots in the order the hex pairs appear in the
                    ' GUID's text form, which brings the string to 84 characters. If the ID is
                    ' null, Pad fills that section instead.
                    Dim TempS As String = r("ID").ToString()

                    TempS = TempS.Replace("-", "") 'Remove hyphens added by MS SQL - weve stored it as 16 bytes, not 36chars 
                    temp = Mid(TempS, 1, 2)
                    CreatedString &= ChrW(CType(HexToDecimal(temp), Integer))
                    temp = Mid(TempS, 3, 2)
                    CreatedString &= ChrW(CType(HexToDecimal(temp), Integer))
                    temp = Mid(TempS, 5, 2)
                    CreatedString &= ChrW(CType(HexToDecimal(temp), Integer))
                    temp = Mid(TempS, 7, 2)
                    CreatedString &= ChrW(CType(HexToDecimal(temp), Integer))
                    temp = Mid(TempS, 9, 2)
                    CreatedString &= ChrW(CType(HexToDecimal(temp), Integer))
                    temp = Mid(TempS, SETPANEL_MASTERPIN, 2)
                    CreatedString &= ChrW(CType(HexToDecimal(temp), Integer))

                    temp = Mid(TempS, SETPANEL_AUXINPUTNAMES, 2)
                    CreatedString &= ChrW(CType(HexToDecimal(temp), Integer))

                    temp = Mid(TempS, SETPANEL_READERNAMES, 2)
                    CreatedString &= ChrW(CType(HexToDecimal(temp), Integer))

                    temp = Mid(TempS, DOOR_UNLOCK_ALL_PANELS, 2)
                    CreatedString &= ChrW(CType(HexToDecimal(temp), Integer))
                    temp = Mid(TempS, SETPANEL_DOORTIMER1, 2)
                    CreatedString &= ChrW(CType(HexToDecimal(temp), Integer))
                    temp = Mid(TempS, SETPANEL_DOORTIMER3, 2)
                    CreatedString &= ChrW(CType(HexToDecimal(temp), Integer))

                    temp = Mid(TempS, SETPANEL_AUXOUTPUTAUXINPUT, 2)
                    CreatedString &= ChrW(CType(HexToDecimal(temp), Integer))
                    temp = Mid(TempS, SETPANEL_AUXOUTPUTDOORALARMS, 2)
                    CreatedString &= ChrW(CType(HexToDecimal(temp), Integer))

                    temp = Mid(TempS, SETPANEL_DAYLIGHT, 2)
                    CreatedString &= ChrW(CType(HexToDecimal(temp), Integer))

                    temp = Mid(TempS, SETPANEL_AUTOCOLLECTACTIVITIES, 2)
                    CreatedString &= ChrW(CType(HexToDecimal(temp), Integer))

                    temp = Mid(TempS, SETPANEL_AUXOUTPUTPOWERFAILURE, 2)
                    CreatedString &= ChrW(CType(HexToDecimal(temp), Integer))
                Else
                    CreatedString &= Pad(" ", 16)
                End If
            End If
            ' When deleting, the string is only the 17 header characters at this point. It is
            ' zero-filled up to ELV_FLOOR_SECURE and then passed through Pad with 84.
            Do While CreatedString.Length < ELV_FLOOR_SECURE
                CreatedString &= ChrW(0)
            Loop
            CreatedString = Pad(CreatedString, 84)
        End If
        Return CreatedString
    End Function

End Class
