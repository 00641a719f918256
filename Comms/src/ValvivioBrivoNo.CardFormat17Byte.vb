' Builds the fixed 84-character record a panel receives for one card credential, where every
' character's code is one byte value. The method reads a single credential row and lays out, in
' order: the card number, flag bytes, the remaining-uses count, the group count, the PIN, the
' credential number, temporary start and end dates, high-byte bitmaps for the group list, thirty
' group low bytes, and the credential's ID. Two database reads feed it: one finds the number of a
' temporary group, the other lists up to thirty of the credential's groups for the site. A
' deletion request keeps only the card number and zero-fills the rest.
Imports System.Data.Common
Imports System.Data.SqlClient
Imports Comms.DAL
Imports Comms.DAL.Common

Partial Friend Class ValvivioBrivoNo
    Inherits System.ServiceProcess.ServiceBase

    ''' <summary>
    ''' Returns Nothing when HexNumber is DBNull. Otherwise the result is appended byte by byte, so
    ''' the order of appends is the record layout. A normal record reaches 84 characters exactly: 17
    ''' + 4 flag/count bytes + 3 PIN + 3 card + 1 reserved + 6 date + 4 bitmap + 30 group + 16 ID.
    ''' </summary>
    Public Function Create17ByteCardFormatString(r As DataRow, Site_ID As Guid, SerialNumber As String, Deleteing As Boolean, CardCountDownEnabled As Boolean, Panel_TimeZone As String) As String 'Called by threads and therefore MUST have Access Types - Shared/ReadOnly
        Dim szTemp_string As String = Nothing
        Dim i As Integer
        Dim CardDetails1 As Byte = 0
        Dim CardDetails2 As Byte = 0
        If (IsDBNull(r("HexNumber")) = False) Then
            Dim b500_1 As Long
            Dim b500_2 As Long
            Dim b500_3 As Long
            Dim b500_4 As Long
            Dim b500_5 As Long
            Dim b500_M_PIN As Long
            Dim b500_AUX_INPUTS As Long
            Dim b500_Reader_OUTPUTS As Long
            Dim b500_Door_Unlock_All_panels As Long
            Dim b500_DoorTimer1 As Long
            Dim b500_DoorTimer3 As Long
            Dim b500_AUX_AUXOUTPUTS As Long
            Dim b500_ALARM_OUTPUTS As Long
            Dim b500_DayLight_Savings As Long
            Dim b500_Auto_collect As Long
            Dim b500_PowerFail As Long
            Dim b500_Access_modes As Long
            Dim b500_Group_16_31 As Long
            Dim b500_Group_32_47 As Long
            Dim b500_Group_48_63 As Long
            Dim b500_Group_LSB As Long
            ' Left-padding to 34 hex digits gives exactly 17 byte pairs, and digits past the 34th
            ' are never read. For example "1A2B" becomes 30 zeros then 1A2B, giving fifteen 0
            ' bytes, then 26 and 43.
            Dim SBAPassword As String = r("HexNumber").PadLeft(34, "0")
            b500_1 = Convert.ToInt64(HexToDecimal(Mid(SBAPassword, 1, 2)))
            b500_2 = Convert.ToInt64(HexToDecimal(Mid(SBAPassword, 3, 2)))
            b500_3 = Convert.ToInt64(HexToDecimal(Mid(SBAPassword, 5, 2)))
            b500_4 = Convert.ToInt64(HexToDecimal(Mid(SBAPassword, 7, 2)))
            b500_5 = Convert.ToInt64(HexToDecimal(Mid(SBAPassword, 9, 2)))
            b500_M_PIN = Convert.ToInt64(HexToDecimal(Mid(SBAPassword, 11, 2)))
            b500_AUX_INPUTS = Convert.ToInt64(HexToDecimal(Mid(SBAPassword, 13, 2)))
            b500_Reader_OUTPUTS = Convert.ToInt64(HexToDecimal(Mid(SBAPassword, 15, 2)))
            b500_Door_Unlock_All_panels = Convert.ToInt64(HexToDecimal(Mid(SBAPassword, 17, 2)))
            b500_DoorTimer1 = Convert.ToInt64(HexToDecimal(Mid(SBAPassword, 19, 2)))
            b500_DoorTimer3 = Convert.ToInt64(HexToDecimal(Mid(SBAPassword, 21, 2)))
            b500_AUX_AUXOUTPUTS = Convert.ToInt64(HexToDecimal(Mid(SBAPassword, 23, 2)))
            b500_ALARM_OUTPUTS = Convert.ToInt64(HexToDecimal(Mid(SBAPassword, 25, 2)))
            b500_DayLight_Savings = Convert.ToInt64(HexToDecimal(Mid(SBAPassword, 27, 2)))
            b500_Auto_collect = Convert.ToInt64(HexToDecimal(Mid(SBAPassword, 29, 2)))
            b500_PowerFail = Convert.ToInt64(HexToDecimal(Mid(SBAPassword, 31, 2)))
            b500_Access_modes = Convert.ToInt64(HexToDecimal(Mid(SBAPassword, 33, 2)))

            szTemp_string = ChrW(b500_1) & ChrW(b500_2) & ChrW(b500_3) & ChrW(b500_4) & ChrW(b500_5) & ChrW(b500_M_PIN) & ChrW(b500_AUX_INPUTS) & ChrW(b500_Reader_OUTPUTS) & ChrW(b500_Door_Unlock_All_panels) & ChrW(b500_DoorTimer1) & ChrW(b500_DoorTimer3) & ChrW(b500_AUX_AUXOUTPUTS) & ChrW(b500_ALARM_OUTPUTS) & ChrW(b500_DayLight_Savings) & ChrW(b500_Auto_collect) & ChrW(b500_PowerFail) & ChrW(b500_Access_modes)
            ' A deletion record is the 17 card-number bytes followed by zero fill up to 84.
            If Deleteing = True Then GoTo Skip_data
            CardDetails1 = 0
            CardDetails2 = 0
            ' For an active card, bits 8 and 4 are both set, so CardDetails1 starts at 12. Any
            ' other card starts at 0.
            If r("PActive") And r("IsActive") Then
                'prox active not set by default
                CardDetails1 = CardDetails1 Xor 8
                'prox set
                CardDetails1 = CardDetails1 Xor 4
            Else
                CardDetails1 = 0
            End If
            If IsDBNull(r("Accessibility")) = False AndAlso r("Accessibility") Then
                CardDetails1 = CardDetails1 Xor 32
            End If
            ' Bit 1 is set only when HasLockdownAccess is present and false.
            If IsDBNull(r("HasLockdownAccess")) = False AndAlso Not r("HasLockdownAccess") Then CardDetails1 = CardDetails1 Xor 1
            Dim FoundDates As Boolean = False
            Dim b500_StartDay_Hex As Integer
            Dim b500_StartMonth_Year As Integer
            Dim b500_StartHour_time As Integer
            If IsDBNull(r("ValidFrom")) = False And r("IsTemporary") Then
                '----------------------------------------------------------------------------------------------
                'Start date time
                DateDiff("d", r("ValidFrom"), System.DateTime.Now)
                Dim dt As Date = r("ValidFrom")
                Dim Day As Integer = dt.Day
                Dim Month As Integer = dt.Month
                Dim Year As Integer = dt.Year
                Dim Hour As Integer = dt.Hour
                If Year > 1999 Then
                    Year = Year - 2000
                Else
                    Year = Year - 1900
                End If
                ' The day field only has four bits, so for days 16 to 31 the day's 16 bit moves
                ' into the top bit of the year byte. For example, the 23rd of 2024 gives day 7 and
                ' year 24 Or 128 = 152.
                If Day > 15 Then
                    Day = Day And 15
                    Year = Year Or 128
                End If
                ' The day nibble is placed above the month nibble. Day 7 in December gives "7" &
                ' "C" = 0x7C = 124, and day 16 in March gives "0" & "3" = 3.
                b500_StartDay_Hex = Convert.ToInt32(HexToDecimal(Hex(Day) & Hex(Month)))
                b500_StartMonth_Year = Year
                b500_StartHour_time = HexToDec(Hour)
                FoundDates = True
            Else
                b500_StartDay_Hex = 0
                b500_StartMonth_Year = 0
                b500_StartHour_time = 0
                FoundDates = False
            End If

            'end date time
            Dim b500_EndDay_Hex As Integer
            Dim b500_EndMonth_Year As Integer
            Dim b500_EndHour_time As Integer
            ' FoundDates is assigned again in both branches here, so from this point on it depends
            ' only on whether ValidTo is set on a temporary card.
            If IsDBNull(r("ValidTo")) = False And r("IsTemporary") Then
                '----------------------------------------------------------------------------------------------
                DateDiff("d", r("ValidTo"), System.DateTime.Now)
                Dim dt As Date = r("ValidTo")
                Dim Day As Integer = dt.Day
                Dim Month As Integer = dt.Month
                Dim Year As Integer = dt.Year
                Dim Hour As Integer = dt.Hour
                If Year > 1999 Then
                    Year = Year - 2000
                Else
                    Year = Year - 1900
                End If
                If Day > 15 Then
                    Day = Day And 15
                    Year = Year Or 128
                End If
                b500_EndDay_Hex = Convert.ToInt32(HexToDecimal(Hex(Day) & Hex(Month)))
                b500_EndMonth_Year = Year
                b500_EndHour_time = HexToDec(Hour)
                FoundDates = True
            Else
                b500_EndDay_Hex = 0
                b500_EndMonth_Year = 0
                b500_EndHour_time = 0
                FoundDates = False
            End If

            ' Bit 2 is set only when a temporary card has an end date but no temporary group.
            If FoundDates = True AndAlso IsDBNull(r("TemporaryGroup_ID")) AndAlso r("IsTemporary") Then
                'set temp group
                CardDetails1 = CardDetails1 Xor 2
                'if temporary group and within dates then set active
                'active 
                If r("PActive") And r("IsActive") Then
                    CardDetails1 = CardDetails1 Xor 4
                End If
                'check dates
                Dim dtNow As Date = System.DateTime.Now
                Dim TimeZonePanel As TimeZoneInfo
                ' Shifts the local clock by the offset between the panel's zone and this machine's
                ' zone, so expiry is judged in panel time. An id unknown to this machine leaves the
                ' local clock unshifted.
                If Panel_TimeZone <> TimeZoneInfo.Local.Id Then
                    Try
                        TimeZonePanel = TimeZoneInfo.FindSystemTimeZoneById(Panel_TimeZone)
                    Catch ex As TimeZoneNotFoundException
                    Catch ex As InvalidTimeZoneException
                    End Try
                    If TimeZonePanel IsNot Nothing Then
                        Dim dtsys As DateTime = TimeZoneInfo.ConvertTime(Now, TimeZonePanel)
                        dtNow = dtNow.Add(dtsys.Subtract(Now))
                    End If
                End If
                ' This block only runs when FoundDates is true, which needs a non-null ValidTo, so
                ' the comparison never sees DBNull. Bit 8 is cleared once the end time has passed
                ' in panel time.
                If r("ValidTo") < dtNow Then
                    If (CardDetails1 And 8) Then
                        'is active reverse
                        CardDetails1 = CardDetails1 Xor 8
                    End If
                End If
            End If

            ' When a countdown card has no uses left, every flag bit is cleared.
            If IsDBNull(r("LimitedUses")) = False AndAlso r("IsTemporary") AndAlso r("LimitedUses") = 0 AndAlso CardCountDownEnabled Then
                CardDetails1 = 0
            End If

            szTemp_string &= ChrW(CardDetails1)
            ' Byte 19 is the remaining-uses count for temporary cards, and 0 for any other card.
            If IsDBNull(r("LimitedUses")) = False And r("IsTemporary") Then
                szTemp_string &= ChrW(r("LimitedUses"))
            Else
                szTemp_string &= Chr(0)
            End If

            Dim Group_number As Integer = 0
            If IsDBNull(r("TemporaryGroup_ID")) = False And r("IsTemporary") Then
                ' When the group row is not found, Group_number stays 0. Everything below reads 0
                ' as "no temporary group".
                Using cn As DbConnection = GetNewConnection
                    Using pcmd As DbCommand = GetNewCommand("SELECT [Group].Number FROM [Group] WITH (NOLOCK) WHERE [Group].ID = @Group_ID ", cn)
                        pcmd.Parameters.Add(CreateParameterWithValue("@Group_ID", DbDataType.UniqueIdentifier, 16, r("TemporaryGroup_ID")))
                        cn.Open()
                        Using Reader = pcmd.ExecuteReader()
                            If Reader.HasRows = True Then
                                Reader.Read()
                                Group_number = Reader("Number")
                                CardDetails2 = CardDetails2 Xor 128
                                'if temp group and within days valid then set card group temp youn next card read attain
                                If IsDBNull(r("ValidFrom")) = False Then
                                    ' This comparison uses dates only, on this machine's clock,
                                    ' not the panel-shifted dtNow computed above. Bit 64 is set
                                    ' when today falls between the two dates, inclusive.
                                    If CDate(r("ValidFrom")).Date <= Now.Date Then
                                        If IsDBNull(r("ValidTo")) = False AndAlso CDate(r("ValidTo")).Date >= Now.Date Then
                                            CardDetails2 = CardDetails2 Xor 64
                                            ' The jump leaves the reader's Using block, so the
                                            ' reader is still disposed, and the second bit-64 test
                                            ' is skipped.
                                            GoTo End_dates
                                        End If
                                    End If
                                End If
                                ' A temporary group with no dates at all still gets bit 64 while
                                ' uses remain.
                                If IsDBNull(r("ValidFrom")) AndAlso IsDBNull(r("ValidTo")) AndAlso IsDBNull(r("LimitedUses")) = False AndAlso r("LimitedUses") > 0 Then
                                    'dates not set but has limited use check
                                    CardDetails2 = CardDetails2 Xor 64
                                End If
                            End If
                        End Using
End_dates:
                        cn.Close()
                    End Using
                End Using
            End If
            szTemp_string &= ChrW(CardDetails2)
            'get card groups
            command = GetNewCommand("SELECT TOP 30 [Group].Number FROM [Group] WITH (NOLOCK) INNER JOIN CredentialSiteGroups WITH (NOLOCK) ON CredentialSiteGroups.Group_ID = [Group].ID WHERE CredentialSiteGroups.Credential_ID = @Credential_ID AND CredentialSiteGroups.Site_ID = @Site_ID ORDER BY [Group].Number ", GetNewConnection)
            command.Parameters.Add(CreateParameterWithValue("@Credential_ID", DbDataType.UniqueIdentifier, 16, r("ID")))
            command.Parameters.Add(CreateParameterWithValue("@Site_ID", DbDataType.UniqueIdentifier, 16, Site_ID))
            adapter.SelectCommand = command
            Dim Groups_table As New DataTable
            adapter.Fill(Groups_table)
            ' This count includes the temporary group, and stops at the thirty slots.
            Dim GroupCount As Integer = 0
            ' A nonzero Group_number counts as true. For example, temporary group 5 with site
            ' groups 3, 5 and 9 gives 1 + 2 = 3, because the duplicate 5 is skipped.
            If Group_number Then GroupCount = 1
            For Each r_Group As DataRow In Groups_table.Rows
                If r_Group("Number") <> Group_number AndAlso GroupCount < 30 Then GroupCount += 1
            Next
            szTemp_string &= ChrW(GroupCount) 'number of groups
            ' The PIN becomes three big-endian bytes. Pin 1234 is 0x4D2, giving "0004D2", which
            ' yields bytes 0, 4 and 210.
            Dim PinNum As String = Hex(r("Pin")).PadLeft(6, "0")
            b500_1 = Convert.ToInt64(HexToDecimal(Mid(PinNum, 1, 2)))
            b500_2 = Convert.ToInt64(HexToDecimal(Mid(PinNum, 3, 2)))
            b500_3 = Convert.ToInt64(HexToDecimal(Mid(PinNum, 5, 2)))
            szTemp_string &= ChrW(b500_1) & ChrW(b500_2) & ChrW(b500_3)
            ' The credential number is split into three big-endian bytes in the same way as the
            ' PIN.
            Dim CardNumber As String = Hex(r("CredentialNumber")).PadLeft(6, "0")
            szTemp_string &= ChrW(Convert.ToInt32(HexToDecimal(Mid(CardNumber, 1, 2))))
            szTemp_string &= ChrW(Convert.ToInt32(HexToDecimal(Mid(CardNumber, 3, 2))))
            szTemp_string &= ChrW(Convert.ToInt32(HexToDecimal(Mid(CardNumber, 5, 2))))
            szTemp_string &= Chr(0) ' reserved
            ' All six date bytes are 0 unless the card is temporary and has the matching date.
            szTemp_string &= ChrW(b500_StartDay_Hex) & ChrW(b500_StartMonth_Year) & ChrW(b500_StartHour_time) & ChrW(b500_EndDay_Hex) & ChrW(b500_EndMonth_Year) & ChrW(b500_EndHour_time)
            b500_Group_16_31 = 0
            b500_Group_32_47 = 0
            b500_Group_48_63 = 0
            b500_Group_LSB = 0
            Dim GroupSlot As Integer = 0
            ' The temporary group always takes slot 0, which is bit 0 of the first bitmap. That
            ' bit is set when its number is 256 or more. For example, 300 \ 256 = 1, so bit 0 is
            ' set.
            If Group_number Then
                If (Group_number \ 256) Mod 256 > 0 Then
                    b500_Group_16_31 = b500_Group_16_31 Xor 2 ^ GroupSlot
                End If
                GroupSlot += 1
            End If
            For Each r_Group As DataRow In Groups_table.Rows
                If r_Group("Number") <> Group_number Then
                    ' Because the counter is raised before use, the k-th written group (counting
                    ' the temporary one) maps to bit k-1 of its bitmap, with eight slots per
                    ' bitmap byte.
                    GroupSlot += 1 'this count goes up at the end - so if user number is in group 0 the count is already setup
                    ' Only whether the number's second byte is nonzero is recorded. Bits above
                    ' 65535 are ignored.
                    Dim HighByte As Long = (r_Group("Number") \ 256) Mod 256
                    Select Case GroupSlot
                        Case 1 To 8
                            If HighByte >= 1 Then
                                b500_Group_16_31 = b500_Group_16_31 Xor 2 ^ (GroupSlot - 1)
                            End If
                        Case 9 To 16
                            If HighByte >= 1 Then
                                b500_Group_32_47 = b500_Group_32_47 Xor 2 ^ (GroupSlot - 9)
                            End If
                        Case 17 To 24
                            If HighByte >= 1 Then
                                b500_Group_48_63 = b500_Group_48_63 Xor 2 ^ (GroupSlot - 17)
                            End If
                        Case 25 To 32
                            If HighByte >= 1 Then
                                b500_Group_LSB = b500_Group_LSB Xor 2 ^ (GroupSlot - 25)
                            End If
                    End Select
                End If
            Next
            szTemp_string &= ChrW(b500_Group_16_31) & ChrW(b500_Group_32_47) & ChrW(b500_Group_48_63) & ChrW(b500_Group_LSB)
            ' In a normal record this is 38, the offset where the thirty group bytes start.
            Dim SlotStart As Integer = szTemp_string.Length
            ' Only the low byte goes into the slot, so group 300 is written as 44 and its high
            ' part lives in the bitmap.
            If Group_number Then szTemp_string &= ChrW(Group_number Mod 256)
            For Each r_Group As DataRow In Groups_table.Rows
                ' The order of groups here matches the bitmap loop above, so slot positions and
                ' bitmap bits refer to the same group.
                If Group_number <> r_Group("Number") Then szTemp_string &= ChrW(r_Group("Number") Mod 256)
            Next
            ' Zero bytes fill the group list out to thirty entries. A temporary group outside
            ' thirty site groups leaves room for only 29 site slots, so the last one is dropped.
            For i = GroupCount To 29
                szTemp_string &= Chr(0)
            Next
            szTemp_string = szTemp_string.Substring(0, SlotStart + 30)
            'end of card group data
            If (IsDBNull(r("ID")) = False) Then
                '----------------------------------------------------------------------------------
                Dim Unique_id As String = r("ID").ToString
                Unique_id = Unique_id.Replace("-", "")
                szTemp_string &= ChrW(Convert.ToInt32(HexToDecimal(Mid(Unique_id, 1, 2))))
                szTemp_string &= ChrW(Convert.ToInt32(HexToDecimal(Mid(Unique_id, 3, 2))))
                szTemp_string &= ChrW(Convert.ToInt32(HexToDecimal(Mid(Unique_id, 5, 2))))
                szTemp_string &= ChrW(Convert.ToInt32(HexToDecimal(Mid(Unique_id, 7, 2))))
                szTemp_string &= ChrW(Convert.ToInt32(HexToDecimal(Mid(Unique_id, 9, 2))))
                szTemp_string &= ChrW(Convert.ToInt32(HexToDecimal(Mid(Unique_id, 11, 2))))
                szTemp_string &= ChrW(Convert.ToInt32(HexToDecimal(Mid(Unique_id, 13, 2))))
                szTemp_string &= ChrW(Convert.ToInt32(HexToDecimal(Mid(Unique_id, 15, 2))))
                szTemp_string &= ChrW(Convert.ToInt32(HexToDecimal(Mid(Unique_id, 17, 2))))
                szTemp_string &= ChrW(Convert.ToInt32(HexToDecimal(Mid(Unique_id, 19, 2))))
                szTemp_string &= ChrW(Convert.ToInt32(HexToDecimal(Mid(Unique_id, 21, 2))))
                szTemp_string &= ChrW(Convert.ToInt32(HexToDecimal(Mid(Unique_id, 23, 2))))
                szTemp_string &= ChrW(Convert.ToInt32(HexToDecimal(Mid(Unique_id, 25, 2))))
                szTemp_string &= ChrW(Convert.ToInt32(HexToDecimal(Mid(Unique_id, 27, 2))))
                szTemp_string &= ChrW(Convert.ToInt32(HexToDecimal(Mid(Unique_id, 29, 2))))
                szTemp_string &= ChrW(Convert.ToInt32(HexToDecimal(Mid(Unique_id, 31, 2))))
            Else
                szTemp_string &= Pad(" ", 16)
            End If
Skip_data:
            ' A normal record is already 84 long. This loop only pads the 17-byte deletion record
            ' with zeros.
            While szTemp_string.Length < 84
                szTemp_string &= Chr(0)
            End While
            szTemp_string = Pad(szTemp_string, 84)
        End If
        Return szTemp_string
    End Function
End Class
