' Rebuilds a site's credential, person and access-group records from the credential records stored
' in a panel's memory. DRCredentials first reads the panel's memory-size flag and its reader
' format code. It then walks the panel memory one record at a time, decoding flags, PIN, validity
' dates and group numbers from fixed byte positions. Each record either updates the credential it
' matches, by the GUID-shaped ID held in memory or by its raw hex number, or creates a new person
' and credential. One database connection stays open for the whole walk, and every group number
' seen on any record is collected so those site groups can be activated once the walk ends.
Imports System.ServiceProcess
Imports System.Runtime.Serialization.Json
Imports Chilkat
Imports System.Math
Imports System.Data.SqlClient
Imports System.Data.Common
Imports GalriVex.DAL
Imports GalriVex.DAL.Common


Partial Friend Class Service1
    Inherits System.ServiceProcess.ServiceBase
    ''' <summary>
    ''' Walks panel memory from block 4, address 512, until a record whose first eight bytes are all
    ''' 0xFF is read or the last block is passed. Each record goes to the update path when
    ''' DefaultCredential ends up True, and to the insert path otherwise. SerialNumber is only
    ''' passed through to PollEpromStatus. Panel_ID is used only for the two setup lookups, and
    ''' Site_ID scopes every site-level row that is written.
    ''' </summary>
    Public Sub DRCredentials(ByVal Panel_ID As Guid, ByVal Site_ID As Guid, ByVal SerialNumber As String)
        Dim EepromString As String = Nothing
        Dim NewEvent As String = Nothing
        Dim jEvent As String = Nothing
        Dim readerString As String = Nothing
        Dim NewCredentialID As String = Nothing
        Dim NewPersonID As Guid
        Dim DRGroups As List(Of Integer) = New List(Of Integer)
        ' Last block to scan. It stays 121 unless the panel row exists and has ExtendedMemory set,
        ' which raises it to 238.
        Dim locMemory As Integer = 121
        Dim TempGroupNumber As Integer
        Dim MemorySortOrderLock As String
        Using cn As DbConnection = GetNewConnection()
            Using cm As DbCommand = GetNewCommand("SELECT ExtendedMemory FROM Panel WHERE ID = @Panel_ID ", cn)
                cm.Parameters.Add(CreateParameterWithValue("@Panel_ID", DbDataType.UniqueIdentifier, 16, Panel_ID))
                cn.Open()
                Using dr As DbDataReader = cm.ExecuteReader
                    If dr.HasRows Then
                        dr.Read()
                        If CBool(dr("ExtendedMemory")) = True Then
                            locMemory = 238
                        End If
                    End If
                End Using
                cn.Close()
            End Using
        End Using

        ' The returned six-character code picks how the raw eight-byte card number is formatted
        ' into TrueNumber and which credential type is stored for new credentials.
        MemorySortOrderLock = GetReaderJumperSettings(Panel_ID, AddressOf PollPanelTypeStatus)


        Dim LocBlock As Integer = 4
        Dim LocAddress As Integer = 512
        ' The Attempt entry is written before the scan, and the Finished entry only after the loop
        ' exits normally.
        WriteSystemLog(Site_ID, SystemTransactionType.Attempt, "Disaster Recovery: Retrieve Credentials")
        Using cn As DbConnection = GetNewConnection()
            cn.Open()
            'Walk the blocks and addresses
            'Get whole memory, load into a local variable and process or do the processing page by page?
            'Processing it page by page would be easiest but also slowest because we would need to connect to a panel for every page
            'Getirng the whole memory at once would require that we have enough space in a local variable to store it. And enough time to process it all before we need to free the memory
            'I don't want to rule out option one straight away to limit the chances of a stack overflow.
            Do While LocBlock <= locMemory AndAlso LocAddress < 32768
                ' Cleared on each pass so that a failed or empty poll cannot leave the previous
                ' record's bytes to be decoded again.
                EepromString = Nothing
                ' When the poll fails or returns no data, the record is skipped, but the address
                ' still advances at the bottom of the loop.
                If PollEpromStatus(SerialNumber, Nothing, LocAddress, 84, LocBlock, 0, EepromString) = True Then
                    ' The first eight bytes, all 0xFF, mark the end of the stored records. Exit Do
                    ' ends the whole scan, not just the current block, and the finish log and
                    ' group activation still run.
                    If EepromString <> Nothing Then
                        'Extract the data from the string
                        If Right("00" & Hex(AscB(Mid(EepromString, 1, 1))), 2) &
                                Right("00" & Hex(AscB(Mid(EepromString, 2, 1))), 2) &
                                Right("00" & Hex(AscB(Mid(EepromString, 3, 1))), 2) &
                                Right("00" & Hex(AscB(Mid(EepromString, 4, 1))), 2) &
                                Right("00" & Hex(AscB(Mid(EepromString, 5, 1))), 2) &
                                Right("00" & Hex(AscB(Mid(EepromString, 6, 1))), 2) &
                                Right("00" & Hex(AscB(Mid(EepromString, 7, 1))), 2) &
                                Right("00" & Hex(AscB(Mid(EepromString, 8, 1))), 2) = "FFFFFFFFFFFFFFFF" Then
                            'Record of nothing so stop working
                            Exit Do
                        End If
                        ' DefaultCredential is True for a record that should update an existing
                        ' credential rather than create one. Bit 16 of the flag byte and the two
                        ' later lookups can each set it.
                        Dim DefaultCredential As Boolean = False
                        Dim HexNumber As String = Nothing
                        Dim TrueNumber As String = Nothing
                        Dim TempCredentialType As Integer = 0
                        ' Sixteen memory bytes are assembled into groups of 4, 2, 2, 2 and 6 bytes
                        ' with hyphens between them, giving the layout of a GUID string. The
                        ' result is then looked up as an existing Credential ID.
                        NewCredentialID = Nothing
                        NewCredentialID += ZPad(Hex(AscB(Mid(EepromString, LOCKER_SHUNTSTATUS, 1))), 2)
                        NewCredentialID += ZPad(Hex(AscB(Mid(EepromString, IOCBOUTPUT_STATUS, 1))), 2)
                        NewCredentialID += ZPad(Hex(AscB(Mid(EepromString, IOCBINPUT_STATUS, 1))), 2)
                        NewCredentialID += ZPad(Hex(AscB(Mid(EepromString, SDIM_STATUS, 1))), 2)
                        NewCredentialID += "-"
                        NewCredentialID += ZPad(Hex(AscB(Mid(EepromString, VIEWMEMORY, 1))), 2)
                        NewCredentialID += ZPad(Hex(AscB(Mid(EepromString, VIEWMEMORYLOOPBACK, 1))), 2)
                        NewCredentialID += "-"
                        NewCredentialID += ZPad(Hex(AscB(Mid(EepromString, 73, 1))), 2)
                        NewCredentialID += ZPad(Hex(AscB(Mid(EepromString, SETPANEL_TZALLDELETE, 1))), 2)
                        NewCredentialID += "-"
                        NewCredentialID += ZPad(Hex(AscB(Mid(EepromString, SETPANEL_ELVTZALLDELETE, 1))), 2)
                        NewCredentialID += ZPad(Hex(AscB(Mid(EepromString, DOORALARM_STATUSR11, 1))), 2)
                        NewCredentialID += "-"
                        NewCredentialID += ZPad(Hex(AscB(Mid(EepromString, SETPANEL_ELVTZFLOORSMANUAL, 1))), 2)
                        NewCredentialID += ZPad(Hex(AscB(Mid(EepromString, TOGGLE_TZON, 1))), 2)
                        NewCredentialID += ZPad(Hex(AscB(Mid(EepromString, TOGGLE_TZOFF, 1))), 2)
                        NewCredentialID += ZPad(Hex(AscB(Mid(EepromString, 80, 1))), 2)
                        NewCredentialID += ZPad(Hex(AscB(Mid(EepromString, 81, 1))), 2)
                        NewCredentialID += ZPad(Hex(AscB(Mid(EepromString, PULSE_BRKS, 1))), 2)

                        ' The PIN is two bytes read high byte first. For example, bytes 0x04 and
                        ' 0xD2 give "04D2", which is 1234. A result of 0 is treated as no PIN by
                        ' the later checks.
                        Dim Pin = CInt("&H" & Right("00" & Hex(AscB(Mid(EepromString, SETPANEL_ACUNAME, 1))), 2) & Right("00" & Hex(AscB(Mid(EepromString, SETPANEL_MASTERPIN, 1))), 2))

                        ' One flag byte holds several bits: 4 means the credential is active, 8
                        ' means the owner is active, 32 means the owner is privileged, and 16
                        ' means the record is defaulted. Lockdown access is granted when bit 1 is
                        ' clear. For example, 0x1C gives active, owner active, not privileged,
                        ' lockdown enabled and defaulted.
                        Dim IsActive As Boolean = (AscB(Mid(EepromString, SETPANEL_AUXOUTPUTNAMES, 1)) And 4) > 0
                        Dim OwnerActive As Boolean = (AscB(Mid(EepromString, SETPANEL_AUXOUTPUTNAMES, 1)) And 8) > 0
                        Dim OwnerIsPriv As Boolean = (AscB(Mid(EepromString, SETPANEL_AUXOUTPUTNAMES, 1)) And 32) > 0
                        Dim EnableLockdown As Boolean = (AscB(Mid(EepromString, SETPANEL_AUXOUTPUTNAMES, 1)) And 1) <= 0

                        If (AscB(Mid(EepromString, SETPANEL_AUXOUTPUTNAMES, 1)) And 16) > 0 Then
                            'it's defaulted
                            DefaultCredential = True
                        End If

                        Dim IsTemporary As Boolean = False

                        'TimeSpan here
                        Dim LimitedUses As String = AscB(Mid(EepromString, SETPANEL_DOORTIMER1, 1))
                        Dim TempValidFromTime As Integer
                        Dim TempValidToTime As Integer
                        Dim ValidFromInt As Integer
                        Dim ValidFromDate As New DateTime
                        Dim ValidToInt As Integer
                        Dim ValidToDate As New DateTime
                        Dim TimeZoneGroupNumbers As List(Of Integer)
                        Dim TimeZoneGroupCount As Integer
                        Dim TimeZoneGroupNumber As Integer
                        Dim TimeZoneGroupID As Guid
                        ' A non-zero low nibble in the valid-from byte marks a dated credential.
                        ' When the nibble is zero, both dates stay at DateTime's default value and
                        ' are later written as NULL.
                        Dim LocDate As String = Right(Hex(AscB(Mid(EepromString, SETPANEL_DOORNAMES, 1))), 1)
                        If HexToDecimal(LocDate) <> 0 Then
                            IsTemporary = True

                            'Type 1 display says that even if valid from or valid to is specified but limited uses isn't specified by default to 1 on the panel. Probably would only have limited uses default to 1 if they also specified one or the other of valid from or valid to though

                            LocDate = Mid(Right("00" & Hex(AscB(Mid(EepromString, SETPANEL_DOORNAMES, 1))), 2), 1, 1)
                            ValidFromInt = Convert.ToInt32(HexToDecimal(LocDate))
                            TempValidFromTime = AscB(Mid(EepromString, SETPANEL_AUXINPUTNAMES, 1))

                            ' A year byte above 99 carries the day's fifth bit in its top bit. For
                            ' example, with a date byte of 0x93 and a year byte of 0x98 (152), the
                            ' day becomes 9 Xor 16 = 25 and the year becomes 152 Xor 128 = 24,
                            ' giving 2024-03-25.
                            If TempValidFromTime > 99 Then
                                ValidFromInt = ValidFromInt Xor 16
                                TempValidFromTime = TempValidFromTime Xor 128
                            End If

                            LocDate = Right(Hex(AscB(Mid(EepromString, SETPANEL_DOORNAMES, 1))), 1)
                            ' The hour byte is read as binary-coded decimal: its hex digits are
                            ' parsed as a decimal number, so 0x17 gives hour 17.
                            ValidFromDate = New DateTime(CInt(TempValidFromTime) + 2000, Convert.ToInt32(HexToDecimal(LocDate)), ValidFromInt, CInt(Hex(AscB(Mid(EepromString, SETPANEL_SUPINPUTNAMES, 1)))), 0, 0)

                            ' The valid-to date is decoded the same way from its own nibble byte,
                            ' a year byte at position 16 and an hour byte. It is only decoded when
                            ' the valid-from month nibble was non-zero.
                            LocDate = Mid(Right("00" & Hex(AscB(Mid(EepromString, SETPANEL_READERNAMES, 1))), 2), 1, 1)
                            ValidToInt = Convert.ToInt32(HexToDecimal(LocDate))
                            TempValidToTime = AscB(Mid(EepromString, 16, 1))

                            If TempValidToTime > 99 Then
                                ValidToInt = ValidToInt Xor 16
                                TempValidToTime = TempValidToTime Xor 128
                            End If

                            LocDate = Right(Hex(AscB(Mid(EepromString, SETPANEL_READERNAMES, 1))), 1)
                            ValidToDate = New DateTime(CInt(TempValidToTime) + 2000, Convert.ToInt32(HexToDecimal(LocDate)), ValidToInt, CInt(Hex(AscB(Mid(EepromString, DOOR_UNLOCK_ALL_PANELS, 1)))), 0, 0)

                        End If
                        ' A non-zero use limit alone also makes the credential temporary.
                        If IsTemporary = False And LimitedUses <> "0" Then IsTemporary = True

                        TimeZoneGroupNumbers = New List(Of Integer)
                        ' The stored group count is capped at SETPANEL_TZ, so the loop never reads
                        ' past the group slots.
                        TimeZoneGroupCount = AscB(Mid(EepromString, SETPANEL_DOORTIMER3, 1))
                        If TimeZoneGroupCount > SETPANEL_TZ Then
                            TimeZoneGroupCount = SETPANEL_TZ
                        End If
                        For TempBlock As Integer = 1 To TimeZoneGroupCount
                            ' Each slot holds the low eight bits of a group number. The matching
                            ' bit in one of the mask bytes supplies bit 8, and Xor 256 sets that
                            ' bit because the slot value is at most 255. For example, a slot 3
                            ' value of 10, with bit 2 of byte 22 set, gives group 266.
                            TimeZoneGroupNumber = AscB(Mid(EepromString, TempBlock + SETPANEL_READERINFO, 1))
                            Select Case TempBlock
                                Case 1 To 8
                                    If (AscB(Mid(EepromString, 22, 1)) And 2 ^ (TempBlock - 1)) > 0 Then
                                        'add 256 to each of them for the colour time zone
                                        TimeZoneGroupNumber = TimeZoneGroupNumber Xor 256
                                    End If
                                Case 9 To 16
                                    If (AscB(Mid(EepromString, SETPANEL_AUXOUTPUTAUXINPUT, 1)) And 2 ^ (TempBlock - 9)) > 0 Then
                                        'add 256 to each of them for the colour time zone
                                        TimeZoneGroupNumber = TimeZoneGroupNumber Xor 256
                                    End If
                                Case DOOR_UNLOCK_ALL_PANELS To 24
                                    If (AscB(Mid(EepromString, 24, 1)) And 2 ^ (TempBlock - DOOR_UNLOCK_ALL_PANELS)) > 0 Then
                                        'add 256 to each of them for the colour time zone
                                        TimeZoneGroupNumber = TimeZoneGroupNumber Xor 256
                                    End If
                                Case SETPANEL_AUXOUTPUTDOORALARMS To SETPANEL_ASSIGNOUTPUTREADERKEYPAD
                                    If (AscB(Mid(EepromString, SETPANEL_AUXOUTPUTDOORALARMS, 1)) And 2 ^ (TempBlock - SETPANEL_AUXOUTPUTDOORALARMS)) > 0 Then
                                        'add 256 to each of them for the colour time zone
                                        TimeZoneGroupNumber = TimeZoneGroupNumber Xor 256
                                    End If
                                Case Else
                                    If (AscB(Mid(EepromString, SETPANEL_READERINFO, 1)) And 2 ^ (TempBlock - 33)) > 0 Then
                                        'add 256 to each of them for the colour time zone
                                        TimeZoneGroupNumber = TimeZoneGroupNumber Xor 256
                                    End If
                            End Select

                            ' A group number of 0 means an empty slot and is skipped. Duplicates
                            ' are dropped both within this credential and across the whole scan.
                            If TimeZoneGroupNumber <> Nothing Then
                                If Not TimeZoneGroupNumbers.Contains(TimeZoneGroupNumber) Then TimeZoneGroupNumbers.Add(TimeZoneGroupNumber)
                                If Not DRGroups.Contains(TimeZoneGroupNumber) Then DRGroups.Add(TimeZoneGroupNumber)
                            End If

                        Next

                        ' Reset for every record because the variable is declared outside the
                        ' loop. Otherwise a previous record's temporary group would carry over.
                        TempGroupNumber = 0
                        ' When the top bit of this byte is set, the first listed group becomes the
                        ' credential's temporary group and the credential is marked temporary. If
                        ' no groups are listed, nothing changes.
                        If (AscB(Mid(EepromString, SETPANEL_DOORTIMER2, 1)) And 128) > 0 Then
                            If TimeZoneGroupNumbers.Count > 0 Then
                                TempGroupNumber = TimeZoneGroupNumbers(0)
                                IsTemporary = True
                            End If
                        End If

                        'See if there is already a credential assigned to that column, if there is there is no need to go look for a record
                        Using cmdCredentials As DbCommand = GetNewCommand($"SELECT ID FROM Credential WITH (NOLOCK) WHERE ID = '{NewCredentialID}' AND Deleted = 0 ", cn)
                            Using drCredentials As DbDataReader = cmdCredentials.ExecuteReader
                                If drCredentials.HasRows Then
                                    DefaultCredential = True
                                End If
                            End Using
                        End Using

                        ' Only records not matched yet have their card number decoded. A second
                        ' lookup by raw hex number follows.
                        If DefaultCredential = False Then


                            'convert the memory into a credential number

                            If MemorySortOrderLock = "000000" OrElse MemorySortOrderLock = "000001" OrElse MemorySortOrderLock = "001001" OrElse MemorySortOrderLock = "001000" Then
                                TempCredentialType = 0
                                jEvent = Right("00" & Hex(AscB(Mid(EepromString, 1, 1))), 2) & Right("00" & Hex(AscB(Mid(EepromString, 2, 1))), 2) & Right("00" & Hex(AscB(Mid(EepromString, 3, 1))), 2) & Right("00" & Hex(AscB(Mid(EepromString, 4, 1))), 2) &
                                Right("00" & Hex(AscB(Mid(EepromString, 5, 1))), 2) & Right("00" & Hex(AscB(Mid(EepromString, 6, 1))), 2) & Right("00" & Hex(AscB(Mid(EepromString, 7, 1))), 2) & Right("00" & Hex(AscB(Mid(EepromString, 8, 1))), 2)

                                If Not jEvent Is Nothing Then
                                    jEvent = jEvent.PadLeft(16, "0")
                                    ' The 16 hex digits are converted to ULong through VB's "&H"
                                    ' string conversion, so all eight bytes fit without sign
                                    ' issues.
                                    Dim pinwithcodeULong As ULong = CType(String.Format("&H{0}", jEvent), ULong)

                                    TrueNumber = String.Format(".{0:D3}-{1:D5}", ((pinwithcodeULong >> 16) And 255), pinwithcodeULong And 65535)
                                End If

                            ElseIf MemorySortOrderLock = "100001" Then
                                TempCredentialType = 1
                                jEvent = Right("00" & Hex(AscB(Mid(EepromString, 1, 1))), 2) & Right("00" & Hex(AscB(Mid(EepromString, 2, 1))), 2) & Right("00" & Hex(AscB(Mid(EepromString, 3, 1))), 2) & Right("00" & Hex(AscB(Mid(EepromString, 4, 1))), 2) &
                                Right("00" & Hex(AscB(Mid(EepromString, 5, 1))), 2) & Right("00" & Hex(AscB(Mid(EepromString, 6, 1))), 2) & Right("00" & Hex(AscB(Mid(EepromString, 7, 1))), 2) & Right("00" & Hex(AscB(Mid(EepromString, 8, 1))), 2)
                                If Not jEvent Is Nothing Then
                                    jEvent = jEvent.PadLeft(16, "0")

                                    Dim pinwithcodeULong As ULong = CType(String.Format("&H{0}", jEvent), ULong)


                                    ' Type 1 uses a 16-bit field above the SETPANEL_DOORTIMER2
                                    ' shift, printed as four hex digits, and the low 20 bits,
                                    ' printed as seven decimal digits.
                                    TrueNumber = String.Format(".{0:X4}-{1:D7}", ((pinwithcodeULong >> SETPANEL_DOORTIMER2) And 65535), pinwithcodeULong And 1048575)

                                End If
                            ElseIf MemorySortOrderLock = "101011" Then 'This was the setting causing an overflow, the number to text of 000b7320 was too big
                                TempCredentialType = 5
                                jEvent = Right("00" & Hex(AscB(Mid(EepromString, 1, 1))), 2) & Right("00" & Hex(AscB(Mid(EepromString, 2, 1))), 2) & Right("00" & Hex(AscB(Mid(EepromString, 3, 1))), 2) & Right("00" & Hex(AscB(Mid(EepromString, 4, 1))), 2) &
                                Right("00" & Hex(AscB(Mid(EepromString, 5, 1))), 2) & Right("00" & Hex(AscB(Mid(EepromString, 6, 1))), 2) & Right("00" & Hex(AscB(Mid(EepromString, 7, 1))), 2) & Right("00" & Hex(AscB(Mid(EepromString, 8, 1))), 2)
                                jEvent = jEvent.PadLeft(16, "0")

                                Dim pinwithcodeULong As ULong = CType(String.Format("&H{0}", jEvent), ULong)


                                ' Type 5 uses a 16-bit field above the SETPANEL_DOORTIMER1 shift,
                                ' printed as five decimal digits, and the low 19 bits, printed as
                                ' six decimal digits.
                                TrueNumber = String.Format(".{0:D5}-{1:D6}", ((pinwithcodeULong >> SETPANEL_DOORTIMER1) And 65535), pinwithcodeULong And 524287)

                            Else
                                ' Any other format code gives type 3, and the raw 16 hex digits
                                ' are stored as the number unchanged.
                                TempCredentialType = 3
                                jEvent = Right("00" & Hex(AscB(Mid(EepromString, 1, 1))), 2) & Right("00" & Hex(AscB(Mid(EepromString, 2, 1))), 2) & Right("00" & Hex(AscB(Mid(EepromString, 3, 1))), 2) & Right("00" & Hex(AscB(Mid(EepromString, 4, 1))), 2) &
                                Right("00" & Hex(AscB(Mid(EepromString, 5, 1))), 2) & Right("00" & Hex(AscB(Mid(EepromString, 6, 1))), 2) & Right("00" & Hex(AscB(Mid(EepromString, 7, 1))), 2) & Right("00" & Hex(AscB(Mid(EepromString, 8, 1))), 2)
                                If Not jEvent Is Nothing Then TrueNumber = jEvent
                            End If

                            ' HexNumber is the raw card number. It is both the lookup key for an
                            ' existing credential and the value stored on a newly inserted one.
                            HexNumber = Right("00" & Hex(AscB(Mid(EepromString, 1, 1))), 2) & Right("00" & Hex(AscB(Mid(EepromString, 2, 1))), 2) & Right("00" & Hex(AscB(Mid(EepromString, 3, 1))), 2) & Right("00" & Hex(AscB(Mid(EepromString, 4, 1))), 2) &
                                Right("00" & Hex(AscB(Mid(EepromString, 5, 1))), 2) & Right("00" & Hex(AscB(Mid(EepromString, 6, 1))), 2) & Right("00" & Hex(AscB(Mid(EepromString, 7, 1))), 2) & Right("00" & Hex(AscB(Mid(EepromString, 8, 1))), 2)


                            If HexNumber IsNot Nothing Then
                                ' A credential already holding this raw number takes over
                                ' NewCredentialID, so the record updates that credential instead
                                ' of creating a duplicate.
                                Using cXred As DbCommand = GetNewCommand($"SELECT ID FROM Credential WITH (NOLOCK) WHERE HexNumber = '{HexNumber}' AND Deleted = 0 ", cn)
                                    Using drX As DbDataReader = cXred.ExecuteReader
                                        If drX.HasRows Then
                                            drX.Read()
                                            NewCredentialID = drX("ID").ToString
                                            DefaultCredential = True
                                        End If
                                    End Using
                                End Using


                            End If

                        End If


                        ' Every write below runs as its own statement on the shared connection. A
                        ' failure partway leaves the earlier rows of this record in place.
                        Dim DRCredentialRecords As String
                        If DefaultCredential = True Then

                            'update the user with the same name with these latest settings 
                            NewPersonID = Nothing
                            Using cmdCredentials As DbCommand = GetNewCommand($"SELECT Person_ID FROM PersonCredentials WITH (NOLOCK) WHERE Credential_ID = '{NewCredentialID.ToString}'", cn)
                                Using drCredentials As DbDataReader = cmdCredentials.ExecuteReader
                                    If drCredentials.HasRows Then
                                        drCredentials.Read()
                                        ' Only the first linked person is used.
                                        NewPersonID = drCredentials("Person_ID")
                                    End If
                                End Using
                            End Using
                            ' The person's privilege and active flags come from the owner bits,
                            ' and a PersonSettingsBySite row is added only if the person has none
                            ' for this site.
                            If NewPersonID <> Nothing Then
                                DRCredentialRecords = $"UPDATE Person SET Accessibility = {If(OwnerIsPriv, 1, 0)}, IsActive = {If(OwnerActive, 1, 0)} WHERE ID = '{NewPersonID}' "
                                GetNewCommand(DRCredentialRecords, cn).ExecuteNonQuery()
                                DRCredentialRecords = $"IF Not Exists (SELECT Person_ID FROM PersonSettingsBySite WITH (NOLOCK) WHERE Person_ID = '{NewPersonID}' AND Site_ID = '{Site_ID}' ) BEGIN INSERT INTO PersonSettingsBySite (Person_ID, Site_ID) VALUES ('{NewPersonID}', '{Site_ID}') END "

                                GetNewCommand(DRCredentialRecords, cn).ExecuteNonQuery()
                            End If

                            'What if the PIN on the site already belongs to someone else?   Only if there is an actual PIN, otherwise we'll have a whole lot of setting ignored as it's a duplicate PIN
                            If Pin <> Nothing Then
                                ' The credential's own row is excluded, so keeping its current PIN
                                ' is not reported as a clash. When another live credential on the
                                ' site has the PIN, Pin is set to 0.
                                Using cmdPin As DbCommand = GetNewCommand($"SELECT Credential.PIN FROM Credential WITH (NOLOCK) INNER JOIN CredentialSettingsBySite WITH (NOLOCK) ON CredentialSettingsBySite.Credential_ID = Credential.ID WHERE Credential.PIN = '{Pin}' AND Credential.Deleted = 0 AND CredentialSettingsBySite.Site_ID = '{Site_ID}' AND Credential.ID <> '{NewCredentialID}' ", cn)
                                    Using drPin As DbDataReader = cmdPin.ExecuteReader
                                        If drPin.HasRows = True Then
                                            Pin = Nothing
                                        End If
                                    End Using
                                End Using
                            End If

                            ' Pin is an Integer, so a PIN cleared by the clash check is written as
                            ' 0, not NULL.
                            DRCredentialRecords = $"UPDATE Credential SET PIN = {Pin}, IsActive = {If(IsActive, 1, 0)}, HasLockdownAccess = {If(EnableLockdown, 1, 0)} WHERE ID = '{NewCredentialID}' "

                            GetNewCommand(DRCredentialRecords, cn).ExecuteNonQuery()

                            ' When there is no use limit but the credential is temporary, an
                            ' OriginalLimitedUses that is NULL makes LimitedUses NULL. Otherwise
                            ' the limit stays at 0. A missing settings row also leaves it at 0.
                            If LimitedUses = "0" And IsTemporary Then
                                Using cmdLimit As DbCommand = GetNewCommand($"SELECT OriginalLimitedUses FROM CredentialSettingsBySite WITH (NOLOCK) WHERE Credential_ID = '{NewCredentialID}' AND Site_ID = '{Site_ID}' AND Deleted = 0 ", cn)
                                    Using drLimit As DbDataReader = cmdLimit.ExecuteReader
                                        If drLimit.HasRows Then
                                            drLimit.Read()
                                            'If the account was creeated as limited uses make sure the card remains limited uses
                                            If IsDBNull(drLimit("OriginalLimitedUses")) Then LimitedUses = "NULL"
                                        End If
                                    End Using
                                End Using
                            End If


                            ' Group membership for this site is replaced, not merged: old rows are
                            ' deleted before the decoded groups are inserted.
                            DRCredentialRecords = $"DELETE FROM CredentialSiteGroups WHERE Credential_ID = '{NewCredentialID}' AND Site_ID = '{Site_ID}' "
                            GetNewCommand(DRCredentialRecords, cn).ExecuteNonQuery()
                            For Each jRec As Integer In TimeZoneGroupNumbers
                                ' The subquery maps the panel group number to the Group ID linked
                                ' to this site. A number with no such group inserts a NULL
                                ' Group_ID.
                                DRCredentialRecords = $"INSERT INTO CredentialSiteGroups (Credential_ID, Site_ID, Group_ID) VALUES ('{NewCredentialID}', '{Site_ID}', (SELECT [Group].ID FROM [Group] WITH (NOLOCK) INNER JOIN SiteGroups WITH (NOLOCK) ON SiteGroups.Group_ID = [Group].ID WHERE [Group].Number = {jRec} AND SiteGroups.Site_ID = '{Site_ID}'))"
                                GetNewCommand(DRCredentialRecords, cn).ExecuteNonQuery()
                            Next

                            ' Dates still at DateTime's default and a temporary group number of 0
                            ' are written as NULL. The row is only updated, so a credential with
                            ' no settings row for this site gets none.
                            DRCredentialRecords = $"UPDATE CredentialSettingsBySite SET IsTemporary = {If(IsTemporary, 1, 0)}, LimitedUses = {LimitedUses}, ValidFrom = {If(ValidFromDate = Nothing, "NULL", "'" & Format(ValidFromDate, "yyyy-MM-dd HH:mm:ss") & "'")}, ValidTo = {If(ValidToDate = Nothing, "NULL", "'" & Format(ValidToDate, "yyyy-MM-dd HH:mm:ss") & "'")}, TemporaryGroup_ID = {If(TempGroupNumber = Nothing, "NULL", $"(SELECT [Group].ID FROM [Group] WITH (NOLOCK) INNER JOIN SiteGroups WITH (NOLOCK) ON SiteGroups.Group_ID = [Group].ID WHERE [Group].Number = {TempGroupNumber} AND SiteGroups.Site_ID = '{Site_ID}')")} WHERE Credential_ID = '{NewCredentialID}' AND Site_ID = '{Site_ID}' "
                            GetNewCommand(DRCredentialRecords, cn).ExecuteNonQuery()
                        Else
                            'Reload the default credential
                            Dim LocBegin As String = Mid(EepromString, PULSE_BRKSDENIED, 1)
                            Dim LocEnd As String = Mid(EepromString, ELV_FLOOR_SECURE, 1)

                            'insert the new user
                            NewPersonID = System.Guid.NewGuid
                            ' The person type and LastUpdateBy come from fixed GUID values. The
                            ' timestamp is taken in UTC.
                            DRCredentialRecords = $"INSERT INTO Person (ID, GivenName, SurName, PersonType_ID, Accessibility, IsActive, LastUpdate, LastUpdateBy) VALUES ('{NewPersonID}', @GivenName, @SurName, '{New Guid("7E750688-7E00-EEEE-0000-007E7506887E")}', {If(OwnerIsPriv, 1, 0)}, {If(OwnerActive, 1, 0)}, '{Format(DateTime.UtcNow, "yyyy-MM-dd HH:mm:ss")}', '{New Guid("afcba8ca-6327-4e6b-b7a5-dc04c7df884b")}') "

                            Using cmdPerson As DbCommand = GetNewCommand(DRCredentialRecords, cn)
                                Dim GivenNameParameter As DbParameter = cmdPerson.CreateParameter()
                                GivenNameParameter.ParameterName = "@GivenName"
                                GivenNameParameter.Value = LocBegin
                                cmdPerson.Parameters.Add(GivenNameParameter)
                                Dim SurNameParameter As DbParameter = cmdPerson.CreateParameter()
                                SurNameParameter.ParameterName = "@SurName"
                                SurNameParameter.Value = LocEnd
                                cmdPerson.Parameters.Add(SurNameParameter)
                                cmdPerson.ExecuteNonQuery()
                            End Using
                            DRCredentialRecords = $"IF Not Exists (SELECT Person_ID FROM PersonSettingsBySite WITH (NOLOCK) WHERE Person_ID = '{NewPersonID}' AND Site_ID = '{Site_ID}' ) BEGIN INSERT INTO PersonSettingsBySite (Person_ID, Site_ID) VALUES ('{NewPersonID}', '{Site_ID}') END "
                            GetNewCommand(DRCredentialRecords, cn).ExecuteNonQuery()

                            'What if the PIN on the site already belongs to someone else?   Only if there is an actual PIN, otherwise we'll have a whole lot of setting ignored as it's a duplicate PIN
                            If Pin <> Nothing Then
                                ' The new credential does not exist yet, so any live credential on
                                ' the site with this PIN counts as a clash.
                                Using cmdPin As DbCommand = GetNewCommand($"SELECT Credential.PIN FROM Credential WITH (NOLOCK) INNER JOIN CredentialSettingsBySite WITH (NOLOCK) ON CredentialSettingsBySite.Credential_ID = Credential.ID WHERE Credential.PIN = '{Pin}' AND Credential.Deleted = 0 AND CredentialSettingsBySite.Site_ID = '{Site_ID}' ", cn)
                                    Using drPin As DbDataReader = cmdPin.ExecuteReader
                                        If drPin.HasRows = True Then
                                            Pin = Nothing
                                        End If
                                    End Using
                                End Using
                            End If

                            ' The new credential gets a fresh GUID, not the ID read from memory. A
                            ' later recovery of the same record therefore matches through
                            ' HexNumber, not through that ID.
                            NewCredentialID = System.Guid.NewGuid.ToString

                            DRCredentialRecords = $"INSERT INTO Credential (ID, Number, PIN, Type, IsActive, HasLockdownAccess, LastUpdate, LastUpdateBy, HexNumber) VALUES ('{NewCredentialID}', '{TrueNumber}', {Pin}, {TempCredentialType}, {If(IsActive, 1, 0)}, {If(EnableLockdown, 1, 0)}, '{Format(DateTime.UtcNow, "yyyy-MM-dd HH:mm:ss")}', '{New Guid("afcba8ca-6327-4e6b-b7a5-dc04c7df884b")}', '{HexNumber}') "
                            GetNewCommand(DRCredentialRecords, cn).ExecuteNonQuery()

                            ' The person is linked to the credential and the assignment is
                            ' recorded in the history with the date only.
                            DRCredentialRecords = $"INSERT INTO PersonCredentials values ('{NewPersonID}', '{NewCredentialID}'); INSERT INTO PersonCredentialsHistory (Person_ID, Credential_ID, Assigned) VALUES ('{NewPersonID}', '{NewCredentialID}', '{Format(DateTime.UtcNow, "yyyy-MM-dd")}')"
                            GetNewCommand(DRCredentialRecords, cn).ExecuteNonQuery()

                            ' A use limit of "0" is stored as NULL in both LimitedUses and
                            ' OriginalLimitedUses. The update path reads this to tell that the
                            ' credential was not created with limited uses.
                            DRCredentialRecords = $"INSERT INTO CredentialSettingsBySite (Credential_ID, Site_ID, IsTemporary, LimitedUses, OriginalLimitedUses, ValidFrom, ValidTo, TemporaryGroup_ID) VALUES ('{NewCredentialID}', '{Site_ID}', {If(IsTemporary, 1, 0)}, {If(LimitedUses = "0", "NULL", LimitedUses)}, {If(LimitedUses = "0", "NULL", LimitedUses)}, {If(ValidFromDate = Nothing, "NULL", "'" & Format(ValidFromDate, "yyyy-MM-dd HH:mm:ss") & "'")}, {If(ValidToDate = Nothing, "NULL", "'" & Format(ValidToDate, "yyyy-MM-dd HH:mm:ss") & "'")}, {If(TempGroupNumber = Nothing, "NULL", $"(SELECT [Group].ID FROM [Group] WITH (NOLOCK) INNER JOIN SiteGroups WITH (NOLOCK) ON SiteGroups.Group_ID = [Group].ID WHERE [Group].Number = {TempGroupNumber} AND SiteGroups.Site_ID = '{Site_ID}')")}) "
                            GetNewCommand(DRCredentialRecords, cn).ExecuteNonQuery()

                            ' The new credential gets one CredentialSiteGroups row per decoded
                            ' group number. As in the update path, a number with no site group
                            ' inserts a NULL Group_ID.
                            For Each jRec As Integer In TimeZoneGroupNumbers
                                DRCredentialRecords = $"INSERT INTO CredentialSiteGroups (Credential_ID, Site_ID, Group_ID) VALUES ('{NewCredentialID}', '{Site_ID}', (SELECT [Group].ID FROM [Group] WITH (NOLOCK) INNER JOIN SiteGroups WITH (NOLOCK) ON SiteGroups.Group_ID = [Group].ID WHERE [Group].Number = {jRec} AND SiteGroups.Site_ID = '{Site_ID}'))"
                                GetNewCommand(DRCredentialRecords, cn).ExecuteNonQuery()
                            Next

                        End If
                    End If
                End If
                ' Each pass steps by ELV_FLOOR_SECURE. Reaching 32768 wraps the address back to
                ' 512 in the next block, so the scan ends mainly through the block limit or the
                ' 0xFF end marker.
                LocAddress += ELV_FLOOR_SECURE
                If LocAddress >= 32768 Then
                    LocAddress = 512
                    LocBlock += 1
                End If
            Loop
            WriteSystemLog(Site_ID, SystemTransactionType.Finished, "Disaster Recovery: Retrieve Credentials")
            ' Every group referenced by any recovered credential is switched to active for this
            ' site, including groups that already existed.
            For Each jRec In DRGroups
                GetNewCommand($"UPDATE [Group] SET Active = 1 FROM [Group] INNER JOIN SiteGroups ON SiteGroups.Group_ID = [Group].ID WHERE [Group].Number = {jRec} AND SiteGroups.Site_ID = '{Site_ID}' ", cn).ExecuteNonQuery()
            Next
            cn.Close()
        End Using
    End Sub
End Class
