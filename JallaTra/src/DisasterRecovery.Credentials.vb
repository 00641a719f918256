' Rebuilds the database's credential records for one site by scanning a panel's EEPROM record by
' record. The EEPROM is walked in 84-byte records: Jumper2 is the offset and Jumper1 the page. The
' page limit depends on the panel's ExtendedMemory flag, and the scan stops at the first record
' whose first eight bytes are all FF. Each record is decoded into a credential ID, card number,
' PIN, flag bits, validity dates, use count and group numbers. A card already known by ID or by
' hex number has its rows updated; otherwise a new Person, Credential, PersonCredentials and
' CredentialSettingsBySite set is inserted. All group numbers seen across the scan are collected
' in SiteGroups and marked active at the end.
Imports System.Data.Common

Partial Friend Class DisasterRecovery

#Region "Shared Methods"

    ''' <summary>
    ''' Recover credential data.
    ''' </summary>
    Private Shared Sub DRCredentials(ByVal Panel_ID As Guid, ByVal Site_ID As Guid, ByVal SerialNumber As String)
        ' EpromData is refilled by each poll, and Credential_ID is rebuilt per record, but both
        ' are declared here so they can be reused across loop passes.
        Dim EpromData As String = Nothing, CommandData As String = Nothing, Credential_ID As String = Nothing
        Dim CardName As String
        Dim ValidFrom As DateTime, ValidTo As DateTime
        Dim PanelJumperSettings As String, Jumper1 As Integer, Jumper2 As Integer
        Dim TempExpiry As Boolean
        Dim TemporaryGroup As Integer, TempGroupList As List(Of Integer)
        Dim SiteGroups As New List(Of Integer)

        ' Upper page bound for Jumper1: 121 by default, raised to 238 when the panel row has
        ' ExtendedMemory set. If no Panel row matches, the default stays.
        Dim cName As Integer = 121

        ' The connection is opened only long enough to read the ExtendedMemory flag, before the
        ' scan opens its own connection.
        Using DB As DbConnection = DAL.Common.GetNewConnection
            Using CMD As DbCommand = DAL.Common.GetNewCommand("SELECT ExtendedMemory FROM Panel WHERE ID = @Panel_ID ", DB)
                CMD.Parameters.Add(DAL.Common.CreateParameterWithValue("@Panel_ID", DbDataType.UniqueIdentifier, 16, Panel_ID))

                DB.Open()
                Using RDR As DbDataReader = CMD.ExecuteReader
                    If RDR.HasRows Then
                        RDR.Read()

                        ' ExtendedMemory is read through CBool, so a DBNull value in that column
                        ' would throw here rather than fall back to 121.
                        If CBool(RDR("ExtendedMemory")) Then
                            cName = 238
                        End If
                    End If
                End Using
                DB.Close()
            End Using
        End Using

        'get jumper settings
        PanelJumperSettings = Commands.GetReaderJumperSettings(Panel_ID)

        ' Scan start: page 4 at offset &H200 (512). Each pass reads one 84-byte record, which
        ' matches the 84L length passed to PollEpromStatus.
        Jumper1 = &H4
        Jumper2 = &H200

        ' The Attempt entry is written before any reads; the matching Finished entry is written
        ' only if the loop exits without an exception.
        Commands.WriteSystemLog(Site_ID.ToString, SystemTransactionType.Attempt, "Disaster Recovery: Retrieve Credentials")

        Using DB As DbConnection = DAL.Common.GetNewConnection()
            DB.Open()

            ' Jumper2 is always reset below &H8000, so in practice only Jumper1 ends the scan
            ' unless an empty record exits early. Offsets 512 + 84*n stay below 32768 for n =
            ' 0..383, giving 384 records per page, over pages 4 to 121 (118 pages) or 4 to 238
            ' (235 pages).
            While Jumper1 <= cName And Jumper2 < &H8000
                'get credential details from the eprom
                EpromData = Nothing
                ' A failed poll or an empty result skips decoding, but the offset still advances,
                ' so one unreadable record does not stop the scan.
                If Status.PollEpromStatus(SerialNumber, CommandData, Jumper2, 84L, Jumper1, EpromData) Then
                    If EpromData <> Nothing Then
                        'get the card details from the eprom data

                        'check for empty card - stop if empty
                        If Right("00" & Hex(Utils.AscB(Mid(EpromData, 1, 1))), 2) & Right("00" & Hex(Utils.AscB(Mid(EpromData, 2, 1))), 2) & Right("00" & Hex(Utils.AscB(Mid(EpromData, 3, 1))), 2) & Right("00" & Hex(Utils.AscB(Mid(EpromData, 4, 1))), 2) & Right("00" & Hex(Utils.AscB(Mid(EpromData, 5, 1))), 2) & Right("00" & Hex(Utils.AscB(Mid(EpromData, 6, 1))), 2) & Right("00" & Hex(Utils.AscB(Mid(EpromData, 7, 1))), 2) & Right("00" & Hex(Utils.AscB(Mid(EpromData, 8, 1))), 2) = "FFFFFFFFFFFFFFFF" Then Exit While

                        ' ExistingCred, CardNumber, tmpHexNumber and CardType are declared inside
                        ' the loop, so they start fresh for every record.
                        Dim ExistingCred As Boolean = False, CardNumber As String = Nothing, tmpHexNumber As String = Nothing, CardType As Integer = 0

                        'populate the credential id
                        Credential_ID = Nothing
                        ' Bytes 67 to 82 (16 bytes) become a GUID-shaped string in 8-4-4-4-12 hex
                        ' digit groups. This is matched against Credential.ID to find a card
                        ' restored earlier.
                        Credential_ID &= Utils.ZPad(Hex(Utils.AscB(Mid(EpromData, 67, 1))), 2)
                        Credential_ID &= Utils.ZPad(Hex(Utils.AscB(Mid(EpromData, 68, 1))), 2)
                        Credential_ID &= Utils.ZPad(Hex(Utils.AscB(Mid(EpromData, 69, 1))), 2)
                        Credential_ID &= Utils.ZPad(Hex(Utils.AscB(Mid(EpromData, 70, 1))), 2)
                        Credential_ID &= "-"
                        Credential_ID &= Utils.ZPad(Hex(Utils.AscB(Mid(EpromData, 71, 1))), 2)
                        Credential_ID &= Utils.ZPad(Hex(Utils.AscB(Mid(EpromData, 72, 1))), 2)
                        Credential_ID &= "-"
                        Credential_ID &= Utils.ZPad(Hex(Utils.AscB(Mid(EpromData, 73, 1))), 2)
                        Credential_ID &= Utils.ZPad(Hex(Utils.AscB(Mid(EpromData, 74, 1))), 2)
                        Credential_ID &= "-"
                        Credential_ID &= Utils.ZPad(Hex(Utils.AscB(Mid(EpromData, 75, 1))), 2)
                        Credential_ID &= Utils.ZPad(Hex(Utils.AscB(Mid(EpromData, 76, 1))), 2)
                        Credential_ID &= "-"
                        Credential_ID &= Utils.ZPad(Hex(Utils.AscB(Mid(EpromData, 77, 1))), 2)
                        Credential_ID &= Utils.ZPad(Hex(Utils.AscB(Mid(EpromData, 78, 1))), 2)
                        Credential_ID &= Utils.ZPad(Hex(Utils.AscB(Mid(EpromData, 79, 1))), 2)
                        Credential_ID &= Utils.ZPad(Hex(Utils.AscB(Mid(EpromData, 80, 1))), 2)
                        Credential_ID &= Utils.ZPad(Hex(Utils.AscB(Mid(EpromData, 81, 1))), 2)
                        Credential_ID &= Utils.ZPad(Hex(Utils.AscB(Mid(EpromData, 82, 1))), 2)

                        'get card pin
                        Dim PinNumber As Integer = "&H" & Right("00" & Hex(Utils.AscB(Mid(EpromData, 10, 1))), 2) & Right("00" & Hex(Utils.AscB(Mid(EpromData, 11, 1))), 2)

                        'get cards Lockdown access
                        Dim LockdownPrivilege As Boolean = Utils.AscB(Mid(EpromData, 18, 1)) And &H4

                        'get access bits
                        Dim GlobalAntiPassbackExempt As Boolean = Utils.AscB(Mid(EpromData, 18, 1)) And &H8
                        ' Byte 18 is a flag byte: &H4, &H8 and &H20 are read as set-means-true,
                        ' while &H1 is inverted, so a set bit gives CardEnable = False.
                        Dim CardPrivilege As Boolean = Utils.AscB(Mid(EpromData, 18, 1)) And &H20
                        Dim CardEnable As Boolean = Not CBool(Utils.AscB(Mid(EpromData, 18, 1)) And &H1)

                        ' Records whose byte 18 has bit &H10 set are skipped entirely; only
                        ' clear-bit records are decoded and written. The PIN above is bytes 10 and
                        ' 11 read as a big-endian hex value, for example &H12 and &H34 give &H1234
                        ' = 4660.
                        If Not CBool(Utils.AscB(Mid(EpromData, 18, 1)) And &H10) Then
                            'get expiry and count for temp card
                            Dim CardCount As String = Utils.AscB(Mid(EpromData, 19, 1))
                            ' Dates are reset per record so an undated card does not inherit the
                            ' previous record's ValidFrom/ValidTo. Later these default values are
                            ' written as NULL.
                            ValidFrom = Nothing
                            ValidTo = Nothing
                            TempExpiry = False

                            'get the from-to dates from the epromdata
                            Dim HexDigit As String = Right(Hex(Utils.AscB(Mid(EpromData, 12, 1))), 1)

                            ' The low nibble of byte 12 is the start month; a zero month means the
                            ' card has no date window. For example, &H0C gives "C", which is month
                            ' 12.
                            If Utils.HexToDecimal(HexDigit) <> 0 Then
                                TempExpiry = True

                                ' The high nibble of byte 12 holds the low four bits of the start
                                ' day.
                                HexDigit = Mid(Right("00" & Hex(Utils.AscB(Mid(EpromData, 12, 1))), 2), 1, 1)
                                Dim StartDay As Integer = CInt(Utils.HexToDecimal(HexDigit))
                                Dim StartYear As Integer = Utils.AscB(Mid(EpromData, 13, 1))

                                ' Years above 99 carry the day's fifth bit in their &H80 bit. For
                                ' example, year byte &H8A (138) becomes 138 Xor 128 = 10, and a
                                ' day nibble of 5 becomes 5 Xor 16 = 21.
                                If StartYear > 99 Then
                                    StartDay = StartDay Xor &H10
                                    StartYear = StartYear Xor &H80
                                End If

                                ' Only a two-digit year is stored, so years are always placed from
                                ' 2000 upward.
                                Dim FullStartYear As Integer = StartYear + 2000

                                HexDigit = Right(Hex(Utils.AscB(Mid(EpromData, 12, 1))), 1)
                                ' The hour byte is read as BCD by taking its hex text as decimal,
                                ' so &H17 gives 17. An invalid month/day combination or a hex
                                ' digit A–F in the hour makes the Date constructor or CInt throw,
                                ' ending the whole scan.
                                ValidFrom = New Date(FullStartYear, CInt(Utils.HexToDecimal(HexDigit)), StartDay, CInt(Hex(Utils.AscB(Mid(EpromData, 14, 1)))), 0, 0)

                                ' The end date in bytes 15 to 17 uses the same layout as the start
                                ' date in bytes 12 to 14.
                                HexDigit = Mid(Right("00" & Hex(Utils.AscB(Mid(EpromData, 15, 1))), 2), 1, 1)
                                Dim EndDay As Integer = CInt(Utils.HexToDecimal(HexDigit))
                                Dim EndYear As Integer = Utils.AscB(Mid(EpromData, 16, 1))

                                If EndYear > 99 Then
                                    EndDay = EndDay Xor &H10
                                    EndYear = EndYear Xor &H80
                                End If

                                Dim FullEndYear As Integer = EndYear + 2000

                                HexDigit = Right(Hex(Utils.AscB(Mid(EpromData, 15, 1))), 1)
                                ' The same rules apply as for ValidFrom: month from the low nibble
                                ' of byte 15, and hour from byte 17 read as BCD.
                                ValidTo = New Date(FullEndYear, CInt(Utils.HexToDecimal(HexDigit)), EndDay, CInt(Hex(Utils.AscB(Mid(EpromData, 17, 1)))), 0, 0)
                            End If
                            ' A card counts as temporary if it has a date window or a nonzero use
                            ' count in byte 19. The lift-group check below can also set this.
                            If TempExpiry = False And CardCount <> "0" Then TempExpiry = True

                            'check for temporary group
                            TempGroupList = New List(Of Integer)
                            TemporaryGroup = 0
                            ' Byte 21 is the number of group entries; it is capped at 40 because
                            ' only 40 group bytes (27 to 66) and five bitmap bytes (22 to 26)
                            ' exist.
                            Dim NumTempGroup As Integer = Utils.AscB(Mid(EpromData, 21, 1))

                            If NumTempGroup > 40 Then NumTempGroup = 40

                            ' Each group number is a 9-bit value: the low eight bits come from
                            ' byte 26+x, and the ninth bit comes from bit (x-1) mod 8 of the
                            ' bitmap byte for its block of eight. For example, x = 10 with byte 36
                            ' = 5 and bit 1 of byte 23 set gives 5 Xor 256 = 261.
                            For x As Integer = 1 To NumTempGroup
                                Dim TempGroup As Integer = Utils.AscB(Mid(EpromData, x + 26, 1))

                                'get the group if present
                                Select Case x
                                    Case 1 To 8
                                        If Utils.AscB(Mid(EpromData, 22, 1)) And 2 ^ (x - 1) Then TempGroup = TempGroup Xor &H100
                                    Case 9 To 16
                                        If Utils.AscB(Mid(EpromData, 23, 1)) And 2 ^ (x - 9) Then TempGroup = TempGroup Xor &H100
                                    Case 17 To 24
                                        If Utils.AscB(Mid(EpromData, 24, 1)) And 2 ^ (x - 17) Then TempGroup = TempGroup Xor &H100
                                    Case 25 To 32
                                        If Utils.AscB(Mid(EpromData, 25, 1)) And 2 ^ (x - 25) Then TempGroup = TempGroup Xor &H100
                                    Case Else
                                        If Utils.AscB(Mid(EpromData, 26, 1)) And 2 ^ (x - 33) Then TempGroup = TempGroup Xor &H100
                                End Select

                                ' Group number 0 marks an unused slot and is dropped. Duplicates
                                ' are removed both per card and in SiteGroups, which collects
                                ' groups across all records for activation after the scan.
                                If TempGroup <> 0 Then
                                    ' add a new temp group 
                                    If Not TempGroupList.Contains(TempGroup) Then TempGroupList.Add(TempGroup)
                                    If Not SiteGroups.Contains(TempGroup) Then SiteGroups.Add(TempGroup)
                                End If
                            Next

                            'check for lift access group
                            If Utils.AscB(Mid(EpromData, 20, 1)) And &H80 Then
                                ' When byte 20 has bit &H80 set, the first listed group becomes
                                ' the temporary group and the card is marked temporary. With no
                                ' groups listed, the bit has no effect.
                                If TempGroupList.Count > 0 Then
                                    TemporaryGroup = TempGroupList(0)
                                    TempExpiry = True
                                End If
                            End If

                            'check if card already exists...
                            Using ExistingCard As DbCommand = DAL.Common.GetNewCommand($"SELECT ID FROM Credential WITH (NOLOCK) WHERE ID = '{Credential_ID}' AND Deleted = 0 ", DB)
                                Using CardReader As DbDataReader = ExistingCard.ExecuteReader
                                    If CardReader.HasRows Then
                                        'card has been added before, so update it...
                                        ExistingCred = True
                                    End If
                                End Using
                            End Using

                            ' If the EEPROM's ID is not found, the card number is decoded from
                            ' bytes 1 to 8 as a 64-bit value, formatted according to the panel's
                            ' reader jumper settings.
                            If ExistingCred = False Then
                                'add new card
                                'get the card number
                                Dim HexNumber_Format As String = Nothing

                                Select Case PanelJumperSettings
                                    ' CardType 0: bits 16 to 23 become a 3-digit decimal prefix,
                                    ' and the low 16 bits a 5-digit decimal. For example,
                                    ' 0x...A1B2C3 gives 161 and 45763, producing ".161-45763".
                                    Case "000000", "000001", "001001", "001000"
                                        Dim CardNumberDec As ULong

                                        CardType = 0

                                        HexNumber_Format = Right("00" & Hex(Utils.AscB(Mid(EpromData, 1, 1))), 2) & Right("00" & Hex(Utils.AscB(Mid(EpromData, 2, 1))), 2) & Right("00" & Hex(Utils.AscB(Mid(EpromData, 3, 1))), 2) & Right("00" & Hex(Utils.AscB(Mid(EpromData, 4, 1))), 2) & Right("00" & Hex(Utils.AscB(Mid(EpromData, 5, 1))), 2) & Right("00" & Hex(Utils.AscB(Mid(EpromData, 6, 1))), 2) & Right("00" & Hex(Utils.AscB(Mid(EpromData, 7, 1))), 2) & Right("00" & Hex(Utils.AscB(Mid(EpromData, 8, 1))), 2)

                                        If HexNumber_Format Is Nothing Then Exit Select

                                        'pad the hex value to 16 characters
                                        HexNumber_Format = HexNumber_Format.PadLeft(16, "0")

                                        'convert the card hex value to long number for formatting
                                        CardNumberDec = CULng(String.Format("&H{0}", HexNumber_Format))

                                        'get card and floor number from card hex number
                                        CardNumber = String.Format(".{0:D3}-{1:D5}", (CardNumberDec >> 16) And &HFF, CardNumberDec And &HFFFF)

                                    ' CardType 1: bits 20 to 35 are shown as 4 hex digits, and the
                                    ' low 20 bits as a 7-digit decimal.
                                    Case "100001"
                                        Dim CardNumberDec As ULong

                                        CardType = 1

                                        HexNumber_Format = Right("00" & Hex(Utils.AscB(Mid(EpromData, 1, 1))), 2) & Right("00" & Hex(Utils.AscB(Mid(EpromData, 2, 1))), 2) & Right("00" & Hex(Utils.AscB(Mid(EpromData, 3, 1))), 2) & Right("00" & Hex(Utils.AscB(Mid(EpromData, 4, 1))), 2) & Right("00" & Hex(Utils.AscB(Mid(EpromData, 5, 1))), 2) & Right("00" & Hex(Utils.AscB(Mid(EpromData, 6, 1))), 2) & Right("00" & Hex(Utils.AscB(Mid(EpromData, 7, 1))), 2) & Right("00" & Hex(Utils.AscB(Mid(EpromData, 8, 1))), 2)

                                        If HexNumber_Format Is Nothing Then Exit Select

                                        'pad the hex value to 16 characters
                                        HexNumber_Format = HexNumber_Format.PadLeft(16, "0")

                                        'convert the card hex value to long number for formatting
                                        CardNumberDec = CULng(String.Format("&H{0}", HexNumber_Format))

                                        'get card and floor number from card hex number
                                        CardNumber = String.Format(".{0:X4}-{1:D7}", (CardNumberDec >> 20) And &HFFFF, CardNumberDec And &HFFFFF)

                                    ' CardType 5: bits 19 to 34 are shown as a 5-digit decimal,
                                    ' and the low 19 bits as a 6-digit decimal.
                                    Case "101011"
                                        Dim CardNumberDec As ULong
                                        CardType = 5

                                        HexNumber_Format = Right("00" & Hex(Utils.AscB(Mid(EpromData, 1, 1))), 2) & Right("00" & Hex(Utils.AscB(Mid(EpromData, 2, 1))), 2) & Right("00" & Hex(Utils.AscB(Mid(EpromData, 3, 1))), 2) & Right("00" & Hex(Utils.AscB(Mid(EpromData, 4, 1))), 2) & Right("00" & Hex(Utils.AscB(Mid(EpromData, 5, 1))), 2) & Right("00" & Hex(Utils.AscB(Mid(EpromData, 6, 1))), 2) & Right("00" & Hex(Utils.AscB(Mid(EpromData, 7, 1))), 2) & Right("00" & Hex(Utils.AscB(Mid(EpromData, 8, 1))), 2)

                                        'pad the hex value to 16 characters
                                        HexNumber_Format = HexNumber_Format.PadLeft(16, "0")

                                        'convert the card hex value to long number for formatting
                                        CardNumberDec = CULng(String.Format("&H{0}", HexNumber_Format))

                                        'get card and floor number from card hex number
                                        CardNumber = String.Format(".{0:D5}-{1:D6}", (CardNumberDec >> 19) And &HFFFF, CardNumberDec And &H7FFFF)
                                    ' Any other jumper setting stores the raw 16 hex digits of
                                    ' bytes 1 to 8 as the card number, with CardType 3.
                                    Case Else
                                        CardType = 3

                                        HexNumber_Format = Right("00" & Hex(Utils.AscB(Mid(EpromData, 1, 1))), 2) & Right("00" & Hex(Utils.AscB(Mid(EpromData, 2, 1))), 2) & Right("00" & Hex(Utils.AscB(Mid(EpromData, 3, 1))), 2) & Right("00" & Hex(Utils.AscB(Mid(EpromData, 4, 1))), 2) & Right("00" & Hex(Utils.AscB(Mid(EpromData, 5, 1))), 2) & Right("00" & Hex(Utils.AscB(Mid(EpromData, 6, 1))), 2) & Right("00" & Hex(Utils.AscB(Mid(EpromData, 7, 1))), 2) & Right("00" & Hex(Utils.AscB(Mid(EpromData, 8, 1))), 2)

                                        If HexNumber_Format IsNot Nothing Then CardNumber = HexNumber_Format
                                End Select

                                'gets the card hex number
                                tmpHexNumber = Right("00" & Hex(Utils.AscB(Mid(EpromData, 1, 1))), 2) & Right("00" & Hex(Utils.AscB(Mid(EpromData, 2, 1))), 2) & Right("00" & Hex(Utils.AscB(Mid(EpromData, 3, 1))), 2) & Right("00" & Hex(Utils.AscB(Mid(EpromData, 4, 1))), 2) & Right("00" & Hex(Utils.AscB(Mid(EpromData, 5, 1))), 2) & Right("00" & Hex(Utils.AscB(Mid(EpromData, 6, 1))), 2) & Right("00" & Hex(Utils.AscB(Mid(EpromData, 7, 1))), 2) & Right("00" & Hex(Utils.AscB(Mid(EpromData, 8, 1))), 2)

                                ' This is a second lookup by raw hex number. On a match,
                                ' Credential_ID is replaced by the database's ID, so the update
                                ' branch below edits that row rather than using the EEPROM's ID.
                                If tmpHexNumber IsNot Nothing Then
                                    Using ExistingCard As DbCommand = DAL.Common.GetNewCommand($"SELECT ID FROM Credential WITH (NOLOCK) WHERE HexNumber = '{tmpHexNumber}' AND Deleted = 0 ", DB)
                                        Using CardReader As DbDataReader = ExistingCard.ExecuteReader
                                            If CardReader.HasRows Then
                                                'card has been added before, so update it...
                                                CardReader.Read()
                                                Credential_ID = CardReader("ID").ToString
                                                ExistingCred = True
                                            End If
                                        End Using
                                    End Using
                                End If
                            End If

                            ' Guid defaults to Guid.Empty, so the test below skips the person
                            ' update when the credential has no PersonCredentials row.
                            Dim Person_ID As Guid = Nothing

                            If ExistingCred Then
                                Using ExistingCard As DbCommand = DAL.Common.GetNewCommand($"SELECT Person_ID FROM PersonCredentials WITH (NOLOCK) WHERE Credential_ID = '{Credential_ID}'", DB)
                                    Using CardReader As DbDataReader = ExistingCard.ExecuteReader
                                        If CardReader.HasRows Then
                                            CardReader.Read()
                                            Person_ID = CardReader("Person_ID")
                                        End If
                                    End Using
                                End Using

                                ' Only the first PersonCredentials row read is used. The person's
                                ' flags are refreshed from byte 18, and a PersonSettingsBySite row
                                ' is added for this site if missing.
                                If Person_ID <> Nothing Then
                                    DAL.Common.GetNewCommand($"UPDATE Person SET Accessibility = {If(CardPrivilege, 1, 0)}, IsActive = {If(GlobalAntiPassbackExempt, 1, 0)} WHERE ID = '{Person_ID}' ", DB).ExecuteNonQuery()

                                    'make sure that the person is in the allocated site
                                    DAL.Common.GetNewCommand($"IF Not Exists (SELECT Person_ID FROM PersonSettingsBySite WITH (NOLOCK) WHERE Person_ID = '{Person_ID}' AND Site_ID = '{Site_ID}' ) BEGIN INSERT INTO PersonSettingsBySite (Person_ID, Site_ID) VALUES ('{Person_ID}', '{Site_ID}') END ", DB).ExecuteNonQuery()
                                End If

                                'update the card pin
                                If PinNumber <> 0 Then
                                    'check that the pin does not exist already...
                                    Using PinStatus As DbCommand = DAL.Common.GetNewCommand($"SELECT Credential.PIN FROM Credential WITH (NOLOCK) INNER JOIN CredentialSettingsBySite WITH (NOLOCK) ON CredentialSettingsBySite.Credential_ID = Credential.ID WHERE Credential.PIN = '{PinNumber}' AND Credential.Deleted = 0 AND CredentialSettingsBySite.Site_ID = '{Site_ID}' AND Credential.ID <> '{Credential_ID}' ", DB)
                                        Using PinReader As DbDataReader = PinStatus.ExecuteReader
                                            ' A PIN already used by another non-deleted credential
                                            ' at this site is dropped to 0, so the restored card
                                            ' keeps no PIN rather than a duplicate one.
                                            If PinReader.HasRows Then PinNumber = 0
                                        End Using
                                    End Using
                                End If

                                ' PIN and flags are overwritten from the EEPROM; any PIN cleared
                                ' above is written as 0.
                                DAL.Common.GetNewCommand($"UPDATE Credential SET PIN = {PinNumber}, IsActive = {If(LockdownPrivilege, 1, 0)}, HasLockdownAccess = {If(CardEnable, 1, 0)} WHERE ID = '{Credential_ID}' ", DB).ExecuteNonQuery()

                                ' A temporary card with a zero count keeps LimitedUses NULL when
                                ' its site row never had an original limit. Otherwise the literal
                                ' 0 is written.
                                If CardCount = "0" And TempExpiry Then
                                    Using OriginalLimit As DbCommand = DAL.Common.GetNewCommand($"SELECT OriginalLimitedUses FROM CredentialSettingsBySite WITH (NOLOCK) WHERE Credential_ID = '{Credential_ID}' AND Site_ID = '{Site_ID}' AND Deleted = 0 ", DB)
                                        Using LimitReader As DbDataReader = OriginalLimit.ExecuteReader
                                            If LimitReader.HasRows Then
                                                LimitReader.Read()

                                                If IsDBNull(LimitReader("OriginalLimitedUses")) Then CardCount = "NULL"
                                            End If
                                        End Using
                                    End Using
                                End If

                                ' Site group links are deleted and re-inserted, so the database
                                ' ends up with exactly the groups decoded from this record for
                                ' this site.
                                DAL.Common.GetNewCommand($"DELETE FROM CredentialSiteGroups WHERE Credential_ID = '{Credential_ID}' AND Site_ID = '{Site_ID}' ", DB).ExecuteNonQuery()

                                For Each item As Integer In TempGroupList
                                    ' The group number is resolved to a Group ID through
                                    ' SiteGroups for this site. If the number has no group here,
                                    ' the subquery yields NULL for Group_ID.
                                    DAL.Common.GetNewCommand($"INSERT INTO CredentialSiteGroups (Credential_ID, Site_ID, Group_ID) VALUES ('{Credential_ID}', '{Site_ID}', (SELECT [Group].ID FROM [Group] WITH (NOLOCK) INNER JOIN SiteGroups WITH (NOLOCK) ON SiteGroups.Group_ID = [Group].ID WHERE [Group].Number = {item} AND SiteGroups.Site_ID = '{Site_ID}'))", DB).ExecuteNonQuery()
                                Next

                                ' This updates only an existing CredentialSettingsBySite row; if
                                ' the card has none for this site, nothing is written here.
                                DAL.Common.GetNewCommand($"UPDATE CredentialSettingsBySite SET IsTemporary = {If(TempExpiry, 1, 0)}, LimitedUses = {CardCount}, ValidFrom = {If(ValidFrom = Nothing, "NULL", "'" & Format(ValidFrom, "yyyy-MM-dd HH:mm:ss") & "'")}, ValidTo = {If(ValidTo = Nothing, "NULL", "'" & Format(ValidTo, "yyyy-MM-dd HH:mm:ss") & "'")}, TemporaryGroup_ID = {If(TemporaryGroup = 0, "NULL", $"(SELECT [Group].ID FROM [Group] WITH (NOLOCK) INNER JOIN SiteGroups WITH (NOLOCK) ON SiteGroups.Group_ID = [Group].ID WHERE [Group].Number = {TemporaryGroup} AND SiteGroups.Site_ID = '{Site_ID}')")} WHERE Credential_ID = '{Credential_ID}' AND Site_ID = '{Site_ID}' ", DB).ExecuteNonQuery()
                            Else
                                'add a new person for the card
                                CardName = Mid(EpromData, 83, 1)
                                ' New cards get a person whose given name and surname are built
                                ' from single characters at bytes 83 and 84.
                                Dim CardSurname As String = Mid(EpromData, 84, 1)

                                Person_ID = Guid.NewGuid

                                ' The names are bound as parameters. The person type and
                                ' LastUpdateBy values are fixed GUIDs, and LastUpdate is the
                                ' current UTC time.
                                Using PersonInsert As DbCommand = DAL.Common.GetNewCommand($"INSERT INTO Person (ID, GivenName, SurName, PersonType_ID, Accessibility, IsActive, LastUpdate, LastUpdateBy) VALUES ('{Person_ID}', @GivenName, @SurName, '{New Guid("7E750688-7E00-EEEE-0000-007E7506887E")}', {If(CardPrivilege, 1, 0)}, {If(GlobalAntiPassbackExempt, 1, 0)}, '{Format(Date.UtcNow, "yyyy-MM-dd HH:mm:ss")}', '{New Guid("afcba8ca-6327-4e6b-b7a5-dc04c7df884b")}') ", DB)
                                    Dim GivenNameParameter As DbParameter = PersonInsert.CreateParameter()
                                    GivenNameParameter.ParameterName = "@GivenName"
                                    GivenNameParameter.Value = CardName
                                    PersonInsert.Parameters.Add(GivenNameParameter)

                                    Dim SurNameParameter As DbParameter = PersonInsert.CreateParameter()
                                    SurNameParameter.ParameterName = "@SurName"
                                    SurNameParameter.Value = CardSurname
                                    PersonInsert.Parameters.Add(SurNameParameter)

                                    PersonInsert.ExecuteNonQuery()
                                End Using

                                'make sure that the person is in the allocated site
                                DAL.Common.GetNewCommand($"IF Not Exists (SELECT Person_ID FROM PersonSettingsBySite WITH (NOLOCK) WHERE Person_ID = '{Person_ID}' AND Site_ID = '{Site_ID}' ) BEGIN INSERT INTO PersonSettingsBySite (Person_ID, Site_ID) VALUES ('{Person_ID}', '{Site_ID}') END ", DB).ExecuteNonQuery()

                                'update the card pin
                                If PinNumber <> 0 Then
                                    'check that the pin does not exist already...
                                    Using PinStatus As DbCommand = DAL.Common.GetNewCommand($"SELECT Credential.PIN FROM Credential WITH (NOLOCK) INNER JOIN CredentialSettingsBySite WITH (NOLOCK) ON CredentialSettingsBySite.Credential_ID = Credential.ID WHERE Credential.PIN = '{PinNumber}' AND Credential.Deleted = 0 AND CredentialSettingsBySite.Site_ID = '{Site_ID}' ", DB)
                                        Using PinReader As DbDataReader = PinStatus.ExecuteReader
                                            ' Unlike the update branch, no ID is excluded here,
                                            ' since the new credential does not exist yet; any
                                            ' matching PIN at this site clears it.
                                            If PinReader.HasRows Then PinNumber = 0
                                        End Using
                                    End Using
                                End If

                                ' A new random ID replaces the ID decoded from the EEPROM, so
                                ' later scans will find this card only by its HexNumber.
                                Credential_ID = Guid.NewGuid.ToString

                                ' The CardNumber and CardType from the jumper-setting decode are
                                ' stored together with the raw hex number, which the second lookup
                                ' above uses.
                                DAL.Common.GetNewCommand($"INSERT INTO Credential (ID, Number, PIN, Type, IsActive, HasLockdownAccess, LastUpdate, LastUpdateBy, HexNumber) VALUES ('{Credential_ID}', '{CardNumber}', {PinNumber}, {CardType}, {If(LockdownPrivilege, 1, 0)}, {If(CardEnable, 1, 0)}, '{Format(Date.UtcNow, "yyyy-MM-dd HH:mm:ss")}', '{New Guid("afcba8ca-6327-4e6b-b7a5-dc04c7df884b")}', '{tmpHexNumber}') ", DB).ExecuteNonQuery()

                                ' The person link and its history row are inserted in one batch,
                                ' with the assignment stamped as the current UTC date.
                                DAL.Common.GetNewCommand($"INSERT INTO PersonCredentials values ('{Person_ID}', '{Credential_ID}'); INSERT INTO PersonCredentialsHistory (Person_ID, Credential_ID, Assigned) VALUES ('{Person_ID}', '{Credential_ID}', '{Format(Date.UtcNow, "yyyy-MM-dd")}')", DB).ExecuteNonQuery()

                                ' A zero use count is stored as NULL in both LimitedUses and
                                ' OriginalLimitedUses; the update branch checks
                                ' OriginalLimitedUses for NULL to keep that state.
                                DAL.Common.GetNewCommand($"INSERT INTO CredentialSettingsBySite (Credential_ID, Site_ID, IsTemporary, LimitedUses, OriginalLimitedUses, ValidFrom, ValidTo, TemporaryGroup_ID) VALUES ('{Credential_ID}', '{Site_ID}', {If(TempExpiry, 1, 0)}, {If(CardCount = "0", "NULL", CardCount)}, {If(CardCount = "0", "NULL", CardCount)}, {If(ValidFrom = Nothing, "NULL", "'" & Format(ValidFrom, "yyyy-MM-dd HH:mm:ss") & "'")}, {If(ValidTo = Nothing, "NULL", "'" & Format(ValidTo, "yyyy-MM-dd HH:mm:ss") & "'")}, {If(TemporaryGroup = 0, "NULL", $"(SELECT [Group].ID FROM [Group] WITH (NOLOCK) INNER JOIN SiteGroups WITH (NOLOCK) ON SiteGroups.Group_ID = [Group].ID WHERE [Group].Number = {TemporaryGroup} AND SiteGroups.Site_ID = '{Site_ID}')")}) ", DB).ExecuteNonQuery()

                                For Each item As Integer In TempGroupList
                                    DAL.Common.GetNewCommand($"INSERT INTO CredentialSiteGroups (Credential_ID, Site_ID, Group_ID) VALUES ('{Credential_ID}', '{Site_ID}', (SELECT [Group].ID FROM [Group] WITH (NOLOCK) INNER JOIN SiteGroups WITH (NOLOCK) ON SiteGroups.Group_ID = [Group].ID WHERE [Group].Number = {item} AND SiteGroups.Site_ID = '{Site_ID}'))", DB).ExecuteNonQuery()
                                Next
                            End If
                        End If
                    End If
                End If

                ' Advance by one 84-byte record. On reaching &H8000, return to offset &H200 and
                ' move to the next page.
                Jumper2 += &H54

                If Jumper2 >= &H8000 Then
                    Jumper2 = &H200

                    Jumper1 += 1
                End If
            End While

            ' This is reached only after the last page or the first empty (all-FF) record; groups
            ' are activated after this entry is logged.
            Commands.WriteSystemLog(Site_ID.ToString, SystemTransactionType.Finished, "Disaster Recovery: Retrieve Credentials")

            ' Every group number seen in any decoded record is marked active for this site through
            ' SiteGroups. Numbers with no group at this site update nothing.
            For Each item As Integer In SiteGroups
                DAL.Common.GetNewCommand($"UPDATE [Group] SET Active = 1 FROM [Group] INNER JOIN SiteGroups ON SiteGroups.Group_ID = [Group].ID WHERE [Group].Number = {item} AND SiteGroups.Site_ID = '{Site_ID}' ", DB).ExecuteNonQuery()
            Next

            DB.Close()
        End Using
    End Sub

#End Region

End Class
