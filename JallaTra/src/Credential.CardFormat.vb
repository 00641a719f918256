Option Explicit On
Imports System.Data.Common

Partial Friend Class Credential

    ''' <summary>
    ''' Builds the 84-character card record, one character per byte. For a card with no temporary
    ''' group the layout is: serial 0-7, PIN 8-10, start date 11-13, end date 14-16, Action 17, uses
    ''' 18, Action2 19, group count 20, high-bit flags 21-25, group low bytes 26-65, credential ID
    ''' 66-81, initials 82-83. If HexNumber is null or Type is 8, the result stays vbNullString.
    ''' </summary>
    Friend Shared Function CreateCardFormatString(ByVal r As DataRow, Site_ID As Guid, SerialNumber As String, Deleteing As Boolean,
                                           CardCountDownEnabled As Boolean, Panel_TimeZone As String) As String
        Dim command As DbCommand, adapter As DbDataAdapter = GetNewDataAdapter()

        Dim data As String = vbNullString
        Dim i As Integer
        'Actions:
        'Bit 7 - card is assigned to a temporary group: 128
        'Bit 6 - Allow passage if card is currently valid: 64
        'Bit 5 - access by accessibility groups: 32
        'Bit 4 - standard code: 16
        'Bit 3 - panel access state (needed for bit 1): 8
        'Bit 2 - activation control: 4
        'Bit 1 - burnt: 2
        'Bit 0 - has access: 1

        Dim Action As Byte = 0
        Dim Action2 As Byte = 0

        If Not IsDBNull(r("HexNumber")) Then

            If r("Type") <> 8 Then

                'DETERMINE SERIAL NUMBER
                Dim HexNumber As String = r("HexNumber").ToString.PadLeft(16, "0"c)

                Dim Serial0 As Long = CLng(HexToDecimal(Mid(HexNumber, 1, 2)))
                Dim Serial1 As Long = CLng(HexToDecimal(Mid(HexNumber, 3, 2)))
                Dim Serial2 As Long = CLng(HexToDecimal(Mid(HexNumber, 5, 2)))
                Dim Serial3 As Long = CLng(HexToDecimal(Mid(HexNumber, 7, 2)))
                Dim Serial4 As Long = CLng(HexToDecimal(Mid(HexNumber, 9, 2)))
                Dim Serial5 As Long = CLng(HexToDecimal(Mid(HexNumber, 11, 2)))

                Dim Serial6 As Long = CLng(HexToDecimal(Mid(HexNumber, 13, 2)))
                Dim Serial7 As Long = CLng(HexToDecimal(Mid(HexNumber, 15, 2)))

                data = ChrW(Serial0) & ChrW(Serial1) & ChrW(Serial2) & ChrW(Serial3) & ChrW(Serial4) & ChrW(Serial5) & ChrW(Serial6) & ChrW(Serial7)

                ' A delete record holds only the serial. Lengthcheck fills the other 76 bytes with
                ' zeros.
                If Deleteing = True Then GoTo lengthcheck

                Action = 0
                Action2 = 0

                ' Action is 0 at this point, so Xor sets bits 3 and 2 (values 8 and 4).
                If (r("PActive") And r("IsActive")) Then
                    Action = Action Xor 8
                    Action = Action Xor 4
                Else
                    Action = 0
                End If

                If Not IsDBNull(r("Accessibility")) Then
                    If r("Accessibility") Then
                        Action = Action Xor 32
                    End If
                End If

                If Not IsDBNull(r("HasLockdownAccess")) Then
                    ' Bit 0 is set when HasLockdownAccess is False. A null leaves it clear.
                    If Not r("HasLockdownAccess") Then Action = Action Xor 1
                End If


                'START DATE
                Dim HexPin As String = Hex(r("Pin")).PadLeft(6, "0"c)

                Dim Pin0 As Long = CLng(HexToDecimal(Mid(HexPin, 1, 2)))
                Dim Pin1 As Long = CLng(HexToDecimal(Mid(HexPin, 3, 2)))
                Dim Pin2 As Long = CLng(HexToDecimal(Mid(HexPin, 5, 2)))
                Dim ShortFrom As Integer
                Dim TempFrom As Integer
                Dim TempFrom2 As Integer

                Dim ACRED As Boolean = False
                If (Not IsDBNull(r("ValidFrom"))) And (r("IsTemporary")) Then
                    Dim DaysFrom As Integer = DateDiff("d", r("ValidFrom"), Now)
                    Dim YearFrom As Integer
                    Dim MonthFrom As Integer
                    Dim DayFrom As Integer
                    Dim HourFrom As Integer

                    With CType(r("ValidFrom"), DateTime)

                        DayFrom = .Day
                        MonthFrom = .Month
                        YearFrom = .Year
                        HourFrom = .Hour

                        If YearFrom > 1999 Then
                            YearFrom -= 2000
                        Else
                            YearFrom -= 1900
                        End If

                        ' Days 16-31 keep their low four bits here and move bit 4 into bit 7 of
                        ' the year byte. For 25 March 2024 this gives day 9 and year 24 Or 128 =
                        ' 152.
                        If DayFrom > &HF Then
                            DayFrom = DayFrom And &HF
                            YearFrom = YearFrom Or &H80
                        End If

                    End With


                    ' The day goes in the upper hex digit and the month in the lower: day 9, month
                    ' 3 gives hex 93, and December is C.
                    ShortFrom = CInt(HexToDecimal(Hex(DayFrom) & Hex(MonthFrom)))
                    TempFrom = YearFrom
                    TempFrom2 = CInt(HexToDec(HourFrom))

                    ACRED = True
                Else
                    ShortFrom = 0
                    TempFrom = 0
                    TempFrom2 = 0
                    ACRED = False
                End If

                'END DATE
                Dim ShortTo As Integer
                Dim TempTo As Integer
                Dim TempTo2 As Integer
                If (Not IsDBNull(r("ValidTo"))) And (r("IsTemporary")) Then
                    Dim DaysTo As Integer = DateDiff("d", r("ValidTo"), Now)
                    Dim YearTo As Integer
                    Dim MonthTo As Integer
                    Dim DayTo As Integer
                    Dim HourTo As Integer

                    With CType(r("ValidTo"), DateTime)

                        DayTo = .Day
                        MonthTo = .Month
                        YearTo = .Year
                        HourTo = .Hour

                        If YearTo > 1999 Then
                            YearTo -= 2000
                        Else
                            YearTo -= 1900
                        End If

                        ' Uses the same packing as the start date.
                        If DayTo > &HF Then
                            DayTo = DayTo And &HF
                            YearTo = YearTo Or &H80
                        End If

                    End With


                    ShortTo = CInt(HexToDecimal(Hex(DayTo) & Hex(MonthTo)))
                    TempTo = YearTo
                    TempTo2 = CInt(HexToDec(HourTo))

                    ' ACRED is decided by this block alone, so it ends True only when ValidTo is
                    ' set on a temporary card. A ValidFrom on its own does not count.
                    ACRED = True
                Else
                    ShortTo = 0
                    TempTo = 0
                    TempTo2 = 0
                    ACRED = False
                End If

                If ACRED = True AndAlso IsDBNull(r("TemporaryGroup_ID")) AndAlso r("IsTemporary") Then
                    Action = Action Xor 2

                    If (r("PActive") And r("IsActive")) Then
                        ' Bit 2 (value 4) was set under this same condition above, so this Xor
                        ' clears it again.
                        Action = Action Xor 4
                    End If

                    ' Panel_Time is the local time shifted by the panel zone's offset. With the
                    ' panel two hours ahead, it is now plus two hours.
                    Dim Panel_Time As Date = Date.Now
                    If Not Panel_TimeZone = TimeZoneInfo.Local.Id Then
                        Dim Panel_TimeZone_Info As TimeZoneInfo = Nothing
                        Try
                            Panel_TimeZone_Info = TimeZoneInfo.FindSystemTimeZoneById(Panel_TimeZone)
                        Catch ex As TimeZoneNotFoundException
                        Catch ex As InvalidTimeZoneException
                        End Try
                        If Not (Panel_TimeZone_Info Is Nothing) Then
                            Dim TZ_Time As Date = TimeZoneInfo.ConvertTime(Now, Panel_TimeZone_Info)
                            Panel_Time += TZ_Time.Subtract(Now)
                        End If
                    End If
                    ' Expiry is checked to the minute against the panel clock, unlike the
                    ' whole-day checks for the temporary group below.
                    If r("ValidTo") < Panel_Time Then
                        ' The guard is needed because Xor would set bit 3 if it were clear.
                        If Action And 8 Then
                            Action = Action Xor 8
                        End If

                    End If

                End If

                data += ChrW(Pin0) & ChrW(Pin1) & ChrW(Pin2) & ChrW(ShortFrom) & ChrW(TempFrom) & ChrW(TempFrom2) & ChrW(ShortTo) & ChrW(TempTo) & ChrW(TempTo2)
                If Not IsDBNull(r("LimitedUses")) AndAlso r("IsTemporary") Then
                    ' With countdown enabled, a card with no uses left loses every Action flag,
                    ' including those set above.
                    If r("LimitedUses") = &H0 Then
                        If CardCountDownEnabled Then
                            Action = 0
                        End If
                    End If
                End If
                data += ChrW(Action)
                If (Not IsDBNull(r("LimitedUses"))) And (r("IsTemporary")) Then
                    data += ChrW(r("LimitedUses"))
                Else
                    data += ChrW(0)
                End If


                'ASSIGN GROUPS
                Dim TempGroup As Integer = 0
                If (Not IsDBNull(r("TemporaryGroup_ID"))) And (r("IsTemporary")) Then
                    Using GroupConnection As DbConnection = GetNewConnection()
                        Using GroupCommand As DbCommand = GetNewCommand("SELECT [Group].Number FROM [Group] WITH (NOLOCK) WHERE [Group].ID = @Group_ID ", GroupConnection)
                            GroupCommand.Parameters.Add(CreateParameterWithValue("@Group_ID", DbDataType.UniqueIdentifier, 16, r("TemporaryGroup_ID")))
                            GroupConnection.Open()
                            Using GroupReader As DbDataReader = GroupCommand.ExecuteReader()
                                If GroupReader.HasRows Then
                                    GroupReader.Read()
                                    TempGroup = GroupReader("Number")
                                    ' Bit 7 of Action2 is set only when the group row exists. An
                                    ' ID with no matching row leaves TempGroup at 0 and takes no
                                    ' slot.
                                    Action2 = Action2 Xor 128
                                    If Not IsDBNull(r("ValidFrom")) Then
                                        ' Bit 6 is set when today lies between ValidFrom and
                                        ' ValidTo, compared by date only.
                                        If CType(r("ValidFrom"), DateTime).Date <= Now.Date Then
                                            If Not IsDBNull(r("ValidTo")) Then
                                                If CType(r("ValidTo"), DateTime).Date >= Now.Date Then
                                                    Action2 = Action2 Xor 64
                                                    ' Leaving the Using blocks by GoTo still disposes
                                                    ' the reader, and it skips the undated check below.
                                                    GoTo ClearGroupArray
                                                End If
                                            End If
                                        End If
                                    End If

                                    ' Without either date, bit 6 depends only on uses remaining.
                                    If IsDBNull(r("ValidFrom")) AndAlso IsDBNull(r("ValidTo")) Then
                                        If Not IsDBNull(r("LimitedUses")) Then
                                            If r("LimitedUses") > 0 Then
                                                Action2 = Action2 Xor 64
                                            End If
                                        End If
                                    End If
                                End If
                            End Using
ClearGroupArray:
                            GroupConnection.Close()
                        End Using
                    End Using
                End If

                data += ChrW(Action2)

                ' Command and adapter are ThreadStatic, so adapter must already exist on the
                ' calling thread. The ORDER BY fixes which slot and flag bit each group gets.
                command = GetNewCommand("SELECT [Group].Number FROM [Group]  WITH (NOLOCK) INNER JOIN CredentialSiteGroups WITH (NOLOCK) ON CredentialSiteGroups.Group_ID = [Group].ID WHERE CredentialSiteGroups.Credential_ID = @Credential_ID AND CredentialSiteGroups.Site_ID = @Site_ID ORDER BY [Group].Number ", GetNewConnection)
                command.Parameters.Add(CreateParameterWithValue("@Credential_ID", DbDataType.UniqueIdentifier, 16, r("ID")))
                command.Parameters.Add(CreateParameterWithValue("@Site_ID", DbDataType.UniqueIdentifier, 16, Site_ID))
                adapter.SelectCommand = command
                Dim Value As New DataTable
                adapter.Fill(Value)

                'get a counter for how many groups
                data += ChrW(Value.Rows.Count + If(TempGroup <> 0 AndAlso Value.Select("Number = " & TempGroup).Length = 0, 1, 0))

                'Work out the bytes for the groups
                Dim Group0 As Long = 0
                Dim Group1 As Long = 0
                Dim Group2 As Long = 0
                Dim Group3 As Long = 0
                Dim Group4 As Long = 0
                Dim GroupCounter As Integer = 0
                ' The temporary group takes slot 1. Each flag bit marks a slot whose group number
                ' is 256 or more: group 300 sets the bit, and 300 Mod 256 = 44 is written later.
                If TempGroup <> 0 Then
                    GroupCounter += 1
                    If TempGroup \ 256 Mod 256 > 0 Then
                        Group0 = Group0 Xor (CLng(2 ^ (GroupCounter - 1)))
                    End If
                End If

                For Each dr As DataRow In Value.Rows
                    ' A site group equal to the temporary group is skipped so it does not take a
                    ' second slot.
                    If dr("Number") <> TempGroup Then
                        GroupCounter += 1
                        Dim GroupHigh As Long = dr("Number") \ 256 Mod 256
                        ' Five flag bytes of eight bits cover slots 1 to 40.
                        Select Case GroupCounter
                            Case 1 To 8
                                If GroupHigh >= 1 Then
                                    Group0 = Group0 Xor (CLng(2 ^ (GroupCounter - 1)))
                                End If
                            Case 9 To 16
                                If GroupHigh >= 1 Then
                                    Group1 = Group1 Xor (CLng(2 ^ (GroupCounter - 9)))
                                End If
                            Case 17 To 24
                                If GroupHigh >= 1 Then
                                    Group2 = Group2 Xor (CLng(2 ^ (GroupCounter - 17)))
                                End If
                            Case 25 To 32
                                If GroupHigh >= 1 Then
                                    Group3 = Group3 Xor (CLng(2 ^ (GroupCounter - 25)))
                                End If
                            Case Else
                                If GroupHigh >= 1 Then
                                    Group4 = Group4 Xor (CLng(2 ^ (GroupCounter - 33)))
                                End If
                        End Select
                    End If
                Next

                data += ChrW(Group0) & ChrW(Group1) & ChrW(Group2) & ChrW(Group3) & ChrW(Group4)

                If TempGroup <> 0 Then
                    data += ChrW(TempGroup Mod 256)
                End If

                For Each dr As DataRow In Value.Rows
                    If TempGroup <> dr("Number") Then
                        data += ChrW(dr("Number") Mod 256)
                    End If
                Next

                'THE PIC WAS FILLING EVERY CARD WITH GROUPS, EVEN IF THEY HAD NO GROUPS ASSIGNED.
                'HAD TO FILL UP TO 40 GROUPS, OTHERWISE LOADER TOOK GROUP NUMBERS FROM PREVIOUS
                'CARDS (EVEN IF DELETED) AND USED IN CURRENT CARD. THEREFORE HANGING AROUND WITH
                'UNKNOWN GROUP. PIC MARK CODE DOES NOT WORK LIKE THIS NOW.

                For i = GroupCounter To 39
                    data += ChrW(0)
                Next

                ' The bytes follow the printed Guid text, which for the first three groups differs
                ' from the Guid.ToByteArray order.
                If Not IsDBNull(r("ID")) Then
                    Dim Serial As String = r("ID").ToString.Replace("-", "")

                    data += ChrW(HexToDecimal(Mid(Serial, 1, 2)))
                    data += ChrW(HexToDecimal(Mid(Serial, 3, 2)))
                    data += ChrW(HexToDecimal(Mid(Serial, 5, 2)))
                    data += ChrW(HexToDecimal(Mid(Serial, 7, 2)))

                    data += ChrW(HexToDecimal(Mid(Serial, 9, 2)))
                    data += ChrW(HexToDecimal(Mid(Serial, 11, 2)))
                    data += ChrW(HexToDecimal(Mid(Serial, 13, 2)))
                    data += ChrW(HexToDecimal(Mid(Serial, 15, 2)))

                    data += ChrW(HexToDecimal(Mid(Serial, 17, 2)))
                    data += ChrW(HexToDecimal(Mid(Serial, 19, 2)))
                    data += ChrW(HexToDecimal(Mid(Serial, 21, 2)))
                    data += ChrW(HexToDecimal(Mid(Serial, 23, 2)))

                    data += ChrW(HexToDecimal(Mid(Serial, 25, 2)))
                    data += ChrW(HexToDecimal(Mid(Serial, 27, 2)))
                    data += ChrW(HexToDecimal(Mid(Serial, 29, 2)))
                    data += ChrW(HexToDecimal(Mid(Serial, 31, 2)))

                Else
                    ' Fills the ID field so the initials come after it.
                    data += Pad(" ", 16)
                End If

                If Not IsDBNull(r("GivenName")) Then
                    ' One character per name. An empty name adds nothing, and the zero fill below
                    ' makes up the length.
                    data += Left(r("GivenName"), 1)
                Else : data += "?"
                End If
                If Not IsDBNull(r("Surname")) Then
                    data += Left(r("Surname"), 1)
                Else : data += Pad("?", 1)
                End If

lengthcheck:
                ' Also reached from the delete path. Zeros are appended until the record is 84
                ' characters.
                If data.Length < 84 Then
                    data &= ChrW(0)
                    GoTo lengthcheck
                End If
                data = Pad(data, 84)
            End If

        End If

        Return data
    End Function


End Class
