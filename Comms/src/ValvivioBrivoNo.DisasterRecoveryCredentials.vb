' Rebuilds credential and person records in the database from the memory of one door controller.
' The panel's ExtendedMemory flag sets how many groups of memory to scan (121 or 238), and the
' reader jumper code sets how each card number is formatted. PollEpromStatus reads one record at a
' time. Each record is decoded into a card number, a PIN, flag bits, optional validity dates and a
' list of group numbers. The record is then matched to an existing Credential by ID or HexNumber
' and updated, or a new Person and Credential are inserted with their links. One open connection
' is shared by every statement in the loop, and the group numbers seen in all records are
' collected so that those groups can be marked active after the scan.
Imports System.Data.Common
Imports System.Data.SqlClient
Imports System.Net.Sockets
Imports System.Configuration.Install
Imports System.ServiceProcess
Imports Chilkat
Imports Comms.CommsGlobals
Imports Comms.Global_Constants
Imports Comms.SharedFunctions
Imports Comms.DAL
Imports Comms.DAL.Common
Imports System.Net.Mail


Partial Friend Class ValvivioBrivoNo
    Inherits System.ServiceProcess.ServiceBase

    ''' <summary>
    ''' Panel_ID selects the panel row and its jumper settings, SerialNumber addresses the
    ''' controller for each poll, and Site_ID scopes every site table that is written and the system
    ''' log entries.
    ''' </summary>
    Public Sub DRCredentials(ByVal Panel_ID As Guid, ByVal Site_ID As Guid, ByVal SerialNumber As String)
        Dim Response As String = Nothing
        Dim LastCredentialCode As String = Nothing
        Dim CredentialCommand As String = Nothing
        Dim PersonID_ToDelete As Guid
        ' Collects the distinct group numbers found across all records. The loop at the end uses
        ' this list to activate those groups, unlike GroupsToAllocateTemp, which only covers one
        ' record.
        Dim GroupsToAllocate As New List(Of Integer)
        Dim GroupNumber As Integer
        Dim Description As String = Nothing
        ' Highest GroupNumber the scan reaches. It is set from the panel's ExtendedMemory flag
        ' before the scan starts.
        Dim EndOfMemory As Integer
        ' Offset within the current group that is passed to PollEpromStatus. It starts at 512,
        ' grows by ELV_FLOOR_SECURE per poll, and wraps back to 512 when it reaches 32768.
        Dim PreviousSetting As Integer

        ' Default upper bound. It stays at 121 if the panel row is missing or ExtendedMemory is
        ' false, and becomes 238 only when the flag is true.
        EndOfMemory = 121
        Using CN As DbConnection = GetNewConnection()
            ' This lookup uses its own short-lived connection, closed before the scan opens the
            ' connection it shares across all records.
            Using CMD As DbCommand = GetNewCommand("SELECT ExtendedMemory FROM Panel WHERE ID = @Panel_ID ", CN)
                CMD.Parameters.Add(CreateParameterWithValue("@Panel_ID", DbDataType.UniqueIdentifier, 16, Panel_ID))
                CN.Open()

                Using DR As DbDataReader = CMD.ExecuteReader()
                    If DR.HasRows Then
                        DR.Read()
                        If CBool(DR("ExtendedMemory")) = True Then
                            EndOfMemory = 238
                        End If
                    End If
                End Using
                CN.Close()
            End Using
        End Using

        ' The jumper code is compared against six-character strings further down to choose the
        ' credential Type and the format of the Number column.
        Description = GetReaderJumperSettings(Panel_ID)
        GroupNumber = 4
        PreviousSetting = 512

        ' An Attempt entry is logged before polling. The matching Finished entry is logged only if
        ' the loop completes without an exception.
        WriteSystemLog(Site_ID.ToString(), SystemTransactionType.Attempt, "Disaster Recovery: Retrieve Credentials")

        Using CN As DbConnection = GetNewConnection()

            ' This single connection stays open for the whole scan. Every command below, including
            ' the final group activation, runs on it.
            CN.Open()

            ' GroupNumber runs from 4 to EndOfMemory. Within each group, PreviousSetting steps
            ' from 512 toward 32768. Because the wrap at the bottom resets PreviousSetting before
            ' each test, the loop ends when GroupNumber passes EndOfMemory or when an all-FF
            ' record exits early.
            While GroupNumber <= EndOfMemory AndAlso PreviousSetting < 32768

                ' Cleared so that a poll which fills nothing cannot reprocess the previous
                ' record's bytes.
                Response = Nothing

                ' A failed poll or an empty Response skips all database work for this offset, but
                ' the offset still advances below.
                If PollEpromStatus(SerialNumber, CredentialCommand, PreviousSetting, &H54, GroupNumber, 0, Response) Then

                    If Not Response = Nothing Then

                        ' The first eight bytes, each written as two hex digits, form the 16-digit
                        ' card value. All FF there ends the whole scan, not just the current
                        ' group. The exit also skips the offset step and goes straight to the
                        ' Finished log and group activation.
                        If String.Concat(Right(String.Concat("00", Hex(AscB(Mid(Response, 1, 1)))), 2), Right(String.Concat("00", Hex(AscB(Mid(Response, 2, 1)))), 2), Right(String.Concat("00", Hex(AscB(Mid(Response, 3, 1)))), 2), Right(String.Concat("00", Hex(AscB(Mid(Response, 4, 1)))), 2), Right(String.Concat("00", Hex(AscB(Mid(Response, 5, 1)))), 2), Right(String.Concat("00", Hex(AscB(Mid(Response, 6, 1)))), 2), Right(String.Concat("00", Hex(AscB(Mid(Response, 7, 1)))), 2), Right(String.Concat("00", Hex(AscB(Mid(Response, 8, 1)))), 2)) = "FFFFFFFFFFFFFFFF" Then
                            Exit While
                        End If

                        Dim ComparingNewCredential As Boolean = False
                        Dim ComparingNewExtNumber As String = Nothing
                        Dim ComparingNewCredential_HexNumber As String = Nothing
                        Dim CredentialType As Integer = 0
                        Dim GroupReadBit As Integer
                        Dim GroupDataBit As Integer
                        LastCredentialCode = Nothing

                        ' Sixteen bytes, each written as two hex digits and grouped 4-2-2-2-6 with
                        ' hyphens, give the 8-4-4-4-12 layout of a GUID string. This string is
                        ' used as the Credential.ID in the first lookup and in later updates.
                        LastCredentialCode &= ZPad(Hex(AscB(Mid(Response, LOCKER_SHUNTSTATUS, 1))), 2)
                        LastCredentialCode &= ZPad(Hex(AscB(Mid(Response, IOCBOUTPUT_STATUS, 1))), 2)
                        LastCredentialCode &= ZPad(Hex(AscB(Mid(Response, IOCBINPUT_STATUS, 1))), 2)
                        LastCredentialCode &= ZPad(Hex(AscB(Mid(Response, SDIM_STATUS, 1))), 2)
                        LastCredentialCode &= "-"
                        LastCredentialCode &= ZPad(Hex(AscB(Mid(Response, VIEWMEMORY, 1))), 2)
                        LastCredentialCode &= ZPad(Hex(AscB(Mid(Response, VIEWMEMORYLOOPBACK, 1))), 2)
                        LastCredentialCode &= "-"
                        LastCredentialCode &= ZPad(Hex(AscB(Mid(Response, 73, 1))), 2)
                        LastCredentialCode &= ZPad(Hex(AscB(Mid(Response, SETPANEL_TZALLDELETE, 1))), 2)
                        LastCredentialCode &= "-"
                        LastCredentialCode &= ZPad(Hex(AscB(Mid(Response, SETPANEL_ELVTZALLDELETE, 1))), 2)
                        LastCredentialCode &= ZPad(Hex(AscB(Mid(Response, DOORALARM_STATUSR11, 1))), 2)
                        LastCredentialCode &= "-"
                        LastCredentialCode &= ZPad(Hex(AscB(Mid(Response, SETPANEL_ELVTZFLOORSMANUAL, 1))), 2)
                        LastCredentialCode &= ZPad(Hex(AscB(Mid(Response, TOGGLE_TZON, 1))), 2)
                        LastCredentialCode &= ZPad(Hex(AscB(Mid(Response, TOGGLE_TZOFF, 1))), 2)
                        LastCredentialCode &= ZPad(Hex(AscB(Mid(Response, 80, 1))), 2)
                        LastCredentialCode &= ZPad(Hex(AscB(Mid(Response, 81, 1))), 2)
                        LastCredentialCode &= ZPad(Hex(AscB(Mid(Response, PULSE_BRKS, 1))), 2)

                        ' Two bytes are joined high byte first and read as hex. For example, &H12
                        ' and &H34 give "1234", which is 4660. Zero means no PIN, and it also
                        ' means the duplicate checks below are skipped.
                        Dim PIN As Integer = CInt("&H" & String.Concat(Right(String.Concat("00", Hex(AscB(Mid(Response, SETPANEL_ACUNAME, 1)))), 2), Right(String.Concat("00", Hex(AscB(Mid(Response, SETPANEL_MASTERPIN, 1)))), 2)))
                        ' Flag bits of one byte: &H4 sets IsTemporary, &H8 sets Inactive, &H20
                        ' sets IsADM, and HasLockdownAccess is true when &H1 is clear. For
                        ' example, &H05 gives IsTemporary true and HasLockdownAccess false.
                        Dim IsTemporary As Boolean = (AscB(Mid(Response, SETPANEL_AUXOUTPUTNAMES, 1)) And &H4) > 0
                        Dim Inactive As Boolean = (AscB(Mid(Response, SETPANEL_AUXOUTPUTNAMES, 1)) And &H8) > 0
                        Dim IsADM As Boolean = (AscB(Mid(Response, SETPANEL_AUXOUTPUTNAMES, 1)) And &H20) > 0
                        Dim HasLockdownAccess As Boolean = (AscB(Mid(Response, SETPANEL_AUXOUTPUTNAMES, 1)) And &H1) <= 0

                        ' A record with bit &H10 set is skipped entirely, with no lookups or
                        ' writes, but its offset still advances.
                        If (AscB(Mid(Response, SETPANEL_AUXOUTPUTNAMES, 1)) And &H10) <= 0 Then

                            ' Holds the byte's decimal value as text because it is later spliced
                            ' into SQL as the LimitedUses value. "0" stands for no value and can
                            ' be replaced with the literal "NULL" further down.
                            Dim StartMonth As String = AscB(Mid(Response, SETPANEL_DOORTIMER1, 1))
                            Dim FromDate As Date = Nothing
                            Dim ToDate As Date = Nothing
                            Dim HasTimeSpecific As Boolean = False

                            Dim MonthPart As String
                            Dim DayPart As Integer
                            Dim YearByte As Integer

                            ' Dates are decoded only when the low nibble of this byte is nonzero.
                            ' The low nibble is the month and the high nibble is the day. The
                            ' day's bit 4 and the year's bit 7 share the year byte, which is split
                            ' apart below.
                            If CDec(HexToDecimal(Right(Hex(AscB(Mid(Response, SETPANEL_DOORNAMES, 1))), 1))) <> 0 Then
                                HasTimeSpecific = True

                                ' Despite its name, MonthPart here holds the high nibble, which
                                ' becomes the day. ZPad makes bytes below &H10 yield a leading "0"
                                ' instead of their only digit.
                                MonthPart = (Mid(ZPad(Hex(AscB(Mid(Response, SETPANEL_DOORNAMES, 1))), 2), 1, 1))
                                DayPart = CInt(HexToDecimal(MonthPart))

                                YearByte = AscB(Mid(Response, SETPANEL_AUXINPUTNAMES, 1))

                                ' When the year byte is above ENTER_COMMAND, its bit 7 is moved
                                ' into the day as bit 4 by the two Xors. For example, a year byte
                                ' of &H92 becomes 18 before 2000 is added, and a day of 3 becomes
                                ' 19.
                                If YearByte > ENTER_COMMAND Then
                                    DayPart = DayPart Xor 16
                                    YearByte = YearByte Xor 128
                                End If

                                Dim YearPart As Integer = YearByte + 2000
                                MonthPart = Right(Hex(AscB(Mid(Response, SETPANEL_DOORNAMES, 1))), 1)

                                ' The hour byte is read as binary-coded decimal: Hex gives its
                                ' digits and CInt reads them as decimal, so &H14 gives hour 14.
                                ' Minutes and seconds are always zero.
                                FromDate = New Date(YearPart, CInt(HexToDecimal(MonthPart)), DayPart, CInt(Hex(AscB(Mid(Response, SETPANEL_SUPINPUTNAMES, 1)))), 0, 0)

                                ' ToDate is decoded the same way from a second month/day byte, the
                                ' year byte at position 16 and the hour byte at
                                ' DOOR_UNLOCK_ALL_PANELS.
                                MonthPart = (Mid(ZPad(Hex(AscB(Mid(Response, SETPANEL_READERNAMES, 1))), 2), 1, 1))
                                DayPart = CInt(HexToDecimal(MonthPart))
                                YearByte = AscB(Mid(Response, 16, 1))

                                If YearByte > ENTER_COMMAND Then
                                    DayPart = DayPart Xor 16
                                    YearByte = YearByte Xor 128
                                End If

                                YearPart = YearByte + 2000
                                MonthPart = Right(Hex(AscB(Mid(Response, SETPANEL_READERNAMES, 1))), 1)

                                ToDate = New Date(YearPart, CInt(HexToDecimal(MonthPart)), DayPart, CInt(Hex(AscB(Mid(Response, DOOR_UNLOCK_ALL_PANELS, 1)))), 0, 0)
                            End If

                            ' A nonzero StartMonth also marks the credential as time specific,
                            ' even when no dates were decoded.
                            If Not HasTimeSpecific And StartMonth <> "0" Then
                                HasTimeSpecific = True
                            End If

                            Dim GroupsToAllocateTemp As New List(Of Integer)
                            Dim TemporaryGroupNumber As Integer = 0
                            ' The slot count comes from the record itself and is capped at
                            ' SETPANEL_TZ, so a large count cannot read past the group slots.
                            Dim MaxGroupReadBit As Integer = AscB(Mid(Response, SETPANEL_DOORTIMER3, 1))
                            If MaxGroupReadBit > SETPANEL_TZ Then
                                MaxGroupReadBit = SETPANEL_TZ
                            End If
                            For GroupReadBit = 1 To MaxGroupReadBit

                                ' Each slot byte holds the low eight bits of a group number. A
                                ' ninth bit comes from a bitmask byte that covers eight slots.
                                ' Because the slot byte is below 256, Xor 256 sets that bit. For
                                ' example, a slot value of 5 with its mask bit set gives group
                                ' 261.
                                GroupDataBit = AscB(Mid(Response, GroupReadBit + SETPANEL_READERINFO, 1))

                                Select Case GroupReadBit
                                    Case 1 To 8
                                        ' Slots 1 to 8 use byte 22. Bit n-1 of that byte belongs
                                        ' to slot n.
                                        If AscB(Mid(Response, 22, 1)) And (2 ^ (GroupReadBit - 1)) Then
                                            GroupDataBit = GroupDataBit Xor 256
                                        End If

                                    Case 9 To 16
                                        If AscB(Mid(Response, SETPANEL_AUXOUTPUTAUXINPUT, 1)) And (2 ^ (GroupReadBit - 9)) Then
                                            GroupDataBit = GroupDataBit Xor 256
                                        End If

                                    ' Each later range takes its mask from a different byte. The
                                    ' bit index is the slot number minus the first slot of the
                                    ' range.
                                    Case DOOR_UNLOCK_ALL_PANELS To 24
                                        If AscB(Mid(Response, 24, 1)) And (2 ^ (GroupReadBit - DOOR_UNLOCK_ALL_PANELS)) Then
                                            GroupDataBit = GroupDataBit Xor 256
                                        End If

                                    Case SETPANEL_AUXOUTPUTDOORALARMS To SETPANEL_ASSIGNOUTPUTREADERKEYPAD
                                        If AscB(Mid(Response, SETPANEL_AUXOUTPUTDOORALARMS, 1)) And (2 ^ (GroupReadBit - SETPANEL_AUXOUTPUTDOORALARMS)) Then
                                            GroupDataBit = GroupDataBit Xor 256
                                        End If

                                    ' The remaining slots take their mask bits from the byte at
                                    ' SETPANEL_READERINFO, starting one slot after
                                    ' SETPANEL_ASSIGNOUTPUTREADERKEYPAD.
                                    Case Else

                                        If AscB(Mid(Response, SETPANEL_READERINFO, 1)) And (2 ^ (GroupReadBit - SETPANEL_ASSIGNOUTPUTREADERKEYPAD - 1)) Then
                                            GroupDataBit = GroupDataBit Xor 256
                                        End If
                                End Select

                                ' A zero slot is empty. Duplicates are dropped from both lists:
                                ' the per-record list drives this credential's group links, and
                                ' the overall list drives the final activation.
                                If GroupDataBit <> 0 Then
                                    If Not GroupsToAllocateTemp.Contains(GroupDataBit) Then
                                        GroupsToAllocateTemp.Add(GroupDataBit)
                                    End If

                                    If Not GroupsToAllocate.Contains(GroupDataBit) Then
                                        GroupsToAllocate.Add(GroupDataBit)
                                    End If
                                End If
                            Next

                            ' When the high bit of this byte is set, the first group in the record
                            ' becomes the temporary group and the credential counts as time
                            ' specific. With no groups, the bit has no effect.
                            If (AscB(Mid(Response, SETPANEL_DOORTIMER2, 1)) And &H80) > 0 Then
                                If GroupsToAllocateTemp.Count > 0 Then
                                    TemporaryGroupNumber = GroupsToAllocateTemp(0)

                                    HasTimeSpecific = True
                                End If
                            End If

                            ' The first match is by the GUID-shaped code against non-deleted
                            ' credentials.
                            Using CMDx As DbCommand = GetNewCommand("SELECT ID FROM Credential WITH (NOLOCK) WHERE ID = '" & LastCredentialCode & "' AND Deleted = 0 ", CN)
                                Using DRx As DbDataReader = CMDx.ExecuteReader()
                                    If DRx.HasRows Then
                                        ComparingNewCredential = True
                                    End If
                                End Using
                            End Using

                            ' Only when the ID finds nothing are the display number and hex number
                            ' built. A HexNumber match then swaps LastCredentialCode for the
                            ' stored ID, so every later statement targets that row.
                            If Not ComparingNewCredential Then
                                Dim LastKeyUsedCode As String = Nothing
                                ' The jumper code picks the Type and number format: the four
                                ' listed codes give Type 0, "100001" gives Type 1, "101011" gives
                                ' Type 5, and any other code gives Type 3.
                                If Description <> "000000" AndAlso Description <> "000001" AndAlso Description <> "001001" AndAlso Description <> "001000" Then
                                    If Description = "100001" Then
                                        CredentialType = 1
                                        ' The 16 hex digits are read as one ULong. PadLeft leaves
                                        ' them unchanged, since eight two-digit bytes already make
                                        ' 16 characters.
                                        LastKeyUsedCode = String.Concat(Right(String.Concat("00", Hex(AscB(Mid(Response, 1, 1)))), 2), Right(String.Concat("00", Hex(AscB(Mid(Response, 2, 1)))), 2), Right(String.Concat("00", Hex(AscB(Mid(Response, 3, 1)))), 2), Right(String.Concat("00", Hex(AscB(Mid(Response, 4, 1)))), 2), Right(String.Concat("00", Hex(AscB(Mid(Response, 5, 1)))), 2), Right(String.Concat("00", Hex(AscB(Mid(Response, 6, 1)))), 2), Right(String.Concat("00", Hex(AscB(Mid(Response, 7, 1)))), 2), Right(String.Concat("00", Hex(AscB(Mid(Response, 8, 1)))), 2))
                                        If LastKeyUsedCode IsNot Nothing Then
                                            LastKeyUsedCode = LastKeyUsedCode.PadLeft(16, CChar("0"))
                                            Dim LDL As ULong = CType(String.Format("&H{0}", LastKeyUsedCode), ULong)
                                            ' Type 1: sixteen bits taken above a shift of
                                            ' SETPANEL_DOORTIMER2 are shown as four hex digits,
                                            ' and the low 20 bits as seven decimal digits.
                                            ComparingNewExtNumber = String.Format(".{0:X4}-{1:D7}", CInt((LDL >> SETPANEL_DOORTIMER2) And &HFFFFUL), CInt((LDL) And &HFFFFFUL))
                                        End If
                                    ElseIf Description = "101011" Then
                                        CredentialType = 5
                                        LastKeyUsedCode = String.Concat(Right(String.Concat("00", Hex(AscB(Mid(Response, 1, 1)))), 2), Right(String.Concat("00", Hex(AscB(Mid(Response, 2, 1)))), 2), Right(String.Concat("00", Hex(AscB(Mid(Response, 3, 1)))), 2), Right(String.Concat("00", Hex(AscB(Mid(Response, 4, 1)))), 2), Right(String.Concat("00", Hex(AscB(Mid(Response, 5, 1)))), 2), Right(String.Concat("00", Hex(AscB(Mid(Response, 6, 1)))), 2), Right(String.Concat("00", Hex(AscB(Mid(Response, 7, 1)))), 2), Right(String.Concat("00", Hex(AscB(Mid(Response, 8, 1)))), 2))
                                        LastKeyUsedCode = LastKeyUsedCode.PadLeft(16, CChar("0"))
                                        Dim LDL As ULong = CType(String.Format("&H{0}", LastKeyUsedCode), ULong)
                                        ' Type 5: sixteen bits above a shift of
                                        ' SETPANEL_DOORTIMER1 are shown as five decimal digits,
                                        ' and the low 19 bits as six decimal digits.
                                        ComparingNewExtNumber = String.Format(".{0:D5}-{1:D6}", CInt((LDL >> SETPANEL_DOORTIMER1) And &HFFFFUL), CInt((LDL) And &H7FFFFUL))
                                    Else
                                        ' Type 3 stores the raw 16-digit hex string as the Number.
                                        CredentialType = 3
                                        LastKeyUsedCode = String.Concat(Right(String.Concat("00", Hex(AscB(Mid(Response, 1, 1)))), 2), Right(String.Concat("00", Hex(AscB(Mid(Response, 2, 1)))), 2), Right(String.Concat("00", Hex(AscB(Mid(Response, 3, 1)))), 2), Right(String.Concat("00", Hex(AscB(Mid(Response, 4, 1)))), 2), Right(String.Concat("00", Hex(AscB(Mid(Response, 5, 1)))), 2), Right(String.Concat("00", Hex(AscB(Mid(Response, 6, 1)))), 2), Right(String.Concat("00", Hex(AscB(Mid(Response, 7, 1)))), 2), Right(String.Concat("00", Hex(AscB(Mid(Response, 8, 1)))), 2))

                                        If LastKeyUsedCode IsNot Nothing Then
                                            ComparingNewExtNumber = LastKeyUsedCode
                                        End If
                                    End If
                                Else
                                    CredentialType = 0
                                    LastKeyUsedCode = String.Concat(Right(String.Concat("00", Hex(AscB(Mid(Response, 1, 1)))), 2), Right(String.Concat("00", Hex(AscB(Mid(Response, 2, 1)))), 2), Right(String.Concat("00", Hex(AscB(Mid(Response, 3, 1)))), 2), Right(String.Concat("00", Hex(AscB(Mid(Response, 4, 1)))), 2), Right(String.Concat("00", Hex(AscB(Mid(Response, 5, 1)))), 2), Right(String.Concat("00", Hex(AscB(Mid(Response, 6, 1)))), 2), Right(String.Concat("00", Hex(AscB(Mid(Response, 7, 1)))), 2), Right(String.Concat("00", Hex(AscB(Mid(Response, 8, 1)))), 2))
                                    If LastKeyUsedCode IsNot Nothing Then
                                        LastKeyUsedCode = LastKeyUsedCode.PadLeft(16, CChar("0"))
                                        Dim LDL As ULong = CType(String.Format("&H{0}", LastKeyUsedCode), ULong)
                                        ' Type 0 uses bits 16 to 23 and the low 16 bits. For
                                        ' example, low bytes &H0A1234 give ".010-04660".
                                        ComparingNewExtNumber = String.Format(".{0:D3}-{1:D5}", CInt((LDL >> 16) And &HFFUL), CInt((LDL) And &HFFFFUL))
                                    End If
                                End If

                                ' The same 16-digit hex string is stored as HexNumber on insert,
                                ' so a later scan of the same card matches it here.
                                ComparingNewCredential_HexNumber = String.Concat(Right(String.Concat("00", Hex(AscB(Mid(Response, 1, 1)))), 2), Right(String.Concat("00", Hex(AscB(Mid(Response, 2, 1)))), 2), Right(String.Concat("00", Hex(AscB(Mid(Response, 3, 1)))), 2), Right(String.Concat("00", Hex(AscB(Mid(Response, 4, 1)))), 2), Right(String.Concat("00", Hex(AscB(Mid(Response, 5, 1)))), 2), Right(String.Concat("00", Hex(AscB(Mid(Response, 6, 1)))), 2), Right(String.Concat("00", Hex(AscB(Mid(Response, 7, 1)))), 2), Right(String.Concat("00", Hex(AscB(Mid(Response, 8, 1)))), 2))
                                If ComparingNewCredential_HexNumber IsNot Nothing Then
                                    Using CMDx As DbCommand = GetNewCommand("SELECT ID FROM Credential WITH (NOLOCK) WHERE HexNumber = '" & ComparingNewCredential_HexNumber & "' AND Deleted = 0 ", CN)
                                        Using DRx As DbDataReader = CMDx.ExecuteReader()
                                            If DRx.HasRows Then
                                                DRx.Read()
                                                LastCredentialCode = DRx("ID").ToString()
                                                ComparingNewCredential = True
                                            End If
                                        End Using
                                    End Using
                                End If
                            End If

                            If ComparingNewCredential Then
                                ' User Already exists with that Smart Card

                                ' update the user matched with this card with all the latest settings shared from this door controller
                                Dim PersonID_AssociatedToCredential As Guid = Guid.Empty

                                ' If no person is linked, the person updates are skipped but the
                                ' credential and site settings are still updated.
                                Using CMDx As DbCommand = GetNewCommand("SELECT Person_ID FROM PersonCredentials WITH (NOLOCK) WHERE Credential_ID = '" & LastCredentialCode & "'", CN)
                                    Using DRx As DbDataReader = CMDx.ExecuteReader()
                                        If DRx.HasRows Then
                                            DRx.Read()
                                            PersonID_AssociatedToCredential = CType(DRx("Person_ID"), Guid)
                                        End If
                                    End Using
                                End Using

                                If PersonID_AssociatedToCredential <> Guid.Empty Then
                                    ' Accessibility receives IsADM and IsActive receives Inactive.
                                    ' The following statement adds a PersonSettingsBySite row for
                                    ' this site only if none exists, so reruns do not duplicate
                                    ' it.
                                    GetNewCommand("UPDATE Person SET Accessibility = " & If(IsADM, 1, 0) & ", IsActive = " & If(Inactive, 1, 0) & " WHERE ID = '" & PersonID_AssociatedToCredential.ToString & "' ", CN).ExecuteNonQuery()
                                    GetNewCommand("IF Not Exists (SELECT Person_ID FROM PersonSettingsBySite WITH (NOLOCK) WHERE Person_ID = '" & PersonID_AssociatedToCredential.ToString() & "' AND Site_ID = '" & Site_ID.ToString() & "' ) " & _
                                               "BEGIN " & _
                                               "    INSERT INTO PersonSettingsBySite (Person_ID, Site_ID) " & _
                                               "    VALUES ('" & PersonID_AssociatedToCredential.ToString() & "', '" & Site_ID.ToString() & "') " & _
                                               "END ", CN).ExecuteNonQuery()
                                End If

                                ' The PIN must be unique among this site's non-deleted
                                ' credentials, excluding the credential being updated. On a clash,
                                ' the PIN is stored as 0.
                                If PIN <> 0 Then
                                    Using CMDx As DbCommand = GetNewCommand("SELECT Credential.PIN " & _
                                                                        "FROM Credential WITH (NOLOCK) " & _
                                                                        "INNER JOIN CredentialSettingsBySite WITH (NOLOCK) ON CredentialSettingsBySite.Credential_ID = Credential.ID " & _
                                                                        "WHERE Credential.PIN = '" & PIN & "' AND Credential.Deleted = 0 AND CredentialSettingsBySite.Site_ID = '" & Site_ID.ToString() & "' AND Credential.ID <> '" & LastCredentialCode & "' ", CN)
                                        Using DRx As DbDataReader = CMDx.ExecuteReader()
                                            If DRx.HasRows Then
                                                'A matching PIN with the same digits already exists...
                                                PIN = 0
                                            End If
                                        End Using
                                    End Using
                                End If
                                GetNewCommand("UPDATE Credential SET PIN = " & PIN & ", IsActive = " & If(IsTemporary, 1, 0) & ", HasLockdownAccess = " & If(HasLockdownAccess, 1, 0) & " WHERE ID = '" & LastCredentialCode & "' ", CN).ExecuteNonQuery()

                                ' With no limited-use value and a time-specific credential,
                                ' LimitedUses becomes NULL when the site row's OriginalLimitedUses
                                ' is NULL. Otherwise the literal 0, or the byte's value, is
                                ' written.
                                If StartMonth = "0" And HasTimeSpecific Then
                                    Using CMDx As DbCommand = GetNewCommand("SELECT OriginalLimitedUses FROM CredentialSettingsBySite WITH (NOLOCK) WHERE Credential_ID = '" & LastCredentialCode & "' AND Site_ID = '" & Site_ID.ToString() & "' AND Deleted = 0 ", CN)
                                        Using DRx As DbDataReader = CMDx.ExecuteReader()
                                            If DRx.HasRows Then
                                                DRx.Read()
                                                If IsDBNull(DRx("OriginalLimitedUses")) = True Then
                                                    StartMonth = "NULL"
                                                End If
                                            End If
                                        End Using
                                    End Using
                                End If

                                ' Existing links for this site are deleted before the record's
                                ' groups are inserted, so the site's links match the record rather
                                ' than accumulating.
                                GetNewCommand("DELETE FROM CredentialSiteGroups WHERE Credential_ID = '" & LastCredentialCode & "' AND Site_ID = '" & Site_ID.ToString() & "' ", CN).ExecuteNonQuery()

                                For Each GroupID As Integer In GroupsToAllocateTemp

                                    GetNewCommand("INSERT INTO CredentialSiteGroups (Credential_ID, Site_ID, Group_ID) " & _
                                               "VALUES ('" & LastCredentialCode & "', '" & Site_ID.ToString() & "', (" & _
                                               "SELECT [Group].ID FROM [Group] WITH (NOLOCK) " & _
                                               "INNER JOIN SiteGroups WITH (NOLOCK) ON SiteGroups.Group_ID = [Group].ID " & _
                                               "WHERE [Group].Number = " & GroupID & " AND SiteGroups.Site_ID = '" & Site_ID.ToString() & "'))", CN).ExecuteNonQuery()
                                Next

                                ' A Date left at Nothing equals the default Date, so credentials
                                ' without decoded dates get NULL for ValidFrom and ValidTo.
                                GetNewCommand("UPDATE CredentialSettingsBySite SET " & _
                                           "IsTemporary = " & If(HasTimeSpecific, 1, 0) & ", " & _
                                           "LimitedUses = " & StartMonth & ", " & _
                                           "ValidFrom = " & If(FromDate = Nothing, "NULL", "'" & Format(FromDate, "yyyy-MM-dd HH:mm:ss") & "'") & ", " & _
                                           "ValidTo = " & If(ToDate = Nothing, "NULL", "'" & Format(ToDate, "yyyy-MM-dd HH:mm:ss") & "'") & ", " & _
                                           "TemporaryGroup_ID = " & If(TemporaryGroupNumber = 0, "NULL", "(" & _
                                                "SELECT [Group].ID FROM [Group] WITH (NOLOCK) " & _
                                                    "INNER JOIN SiteGroups WITH (NOLOCK) ON SiteGroups.Group_ID = [Group].ID " & _
                                                    "WHERE [Group].Number = " & TemporaryGroupNumber & " AND SiteGroups.Site_ID = '" & Site_ID.ToString() & "')") & " " & _
                                           "WHERE Credential_ID = '" & LastCredentialCode & "' AND Site_ID = '" & Site_ID.ToString() & "' ", CN).ExecuteNonQuery()

                            Else
                                ' User Is new and not hooked as yet onto this door entry terminal smart card.
                                Dim CName As String = Mid(Response, PULSE_BRKSDENIED, 1)
                                ' GivenName and SurName each receive one character taken from a
                                ' fixed position in the record. They are the only values in this
                                ' insert passed as parameters.
                                Dim CSurname As String = Mid(Response, ELV_FLOOR_SECURE, 1)

                                ' Holds the new person's ID. Later statements use it to link the
                                ' credential, write history and add the site settings row.
                                PersonID_ToDelete = Guid.NewGuid()

                                ' PersonType_ID and LastUpdateBy are fixed GUIDs. LastUpdate is
                                ' the current UTC time.
                                Using CMDx As DbCommand = GetNewCommand("INSERT INTO Person " & _
                                             "(ID, GivenName, SurName, PersonType_ID, Accessibility, IsActive, LastUpdate, LastUpdateBy) " & _
                                           "VALUES " & _
                                             "('" & PersonID_ToDelete.ToString() & "', " & _
                                             "@GivenName, " & _
                                             "@SurName, " & _
                                             "'" & New Guid("7E750688-7E00-EEEE-0000-007E7506887E").ToString() & "', " & _
                                             If(IsADM, 1, 0) & ", " & _
                                             If(Inactive, 1, 0) & ", " & _
                                             "'" & Format(Date.UtcNow, "yyyy-MM-dd HH:mm:ss") & "', " & _
                                             "'" & New Guid("afcba8ca-6327-4e6b-b7a5-dc04c7df884b").ToString() & "') ", CN)
                                    Dim GivenNameParameter As DbParameter = CMDx.CreateParameter()
                                    GivenNameParameter.ParameterName = "@GivenName"
                                    GivenNameParameter.Value = CName
                                    CMDx.Parameters.Add(GivenNameParameter)
                                    Dim SurNameParameter As DbParameter = CMDx.CreateParameter()
                                    SurNameParameter.ParameterName = "@SurName"
                                    SurNameParameter.Value = CSurname
                                    CMDx.Parameters.Add(SurNameParameter)
                                    CMDx.ExecuteNonQuery()
                                End Using

                                GetNewCommand("IF Not Exists (SELECT Person_ID FROM PersonSettingsBySite WITH (NOLOCK) WHERE Person_ID = '" & PersonID_ToDelete.ToString() & "' AND Site_ID = '" & Site_ID.ToString() & "' ) " & _
                                           "BEGIN " & _
                                           "    INSERT INTO PersonSettingsBySite (Person_ID, Site_ID) " & _
                                           "    VALUES ('" & PersonID_ToDelete.ToString() & "', '" & Site_ID.ToString() & "') " & _
                                           "END ", CN).ExecuteNonQuery()

                                ' Unlike the update path, this duplicate check excludes no
                                ' credential, because the new credential does not exist yet.
                                If PIN <> 0 Then
                                    Using CMDx As DbCommand = GetNewCommand("SELECT Credential.PIN " & _
                                                                        "FROM Credential WITH (NOLOCK) " & _
                                                                        "INNER JOIN CredentialSettingsBySite WITH (NOLOCK) ON CredentialSettingsBySite.Credential_ID = Credential.ID " & _
                                                                       "WHERE Credential.PIN = '" & PIN & "' AND Credential.Deleted = 0 AND CredentialSettingsBySite.Site_ID = '" & Site_ID.ToString() & "' ", CN)
                                        Using DRx As DbDataReader = CMDx.ExecuteReader()
                                            If DRx.HasRows Then
                                                'A matching PIN with the same digits already exists...
                                                PIN = 0
                                            End If
                                        End Using
                                    End Using
                                End If

                                ' A fresh ID is used for the new credential. LastCredentialCode is
                                ' not used on this path.
                                Dim ComparingNewCredential_ID As Guid = Guid.NewGuid()
                                Dim ComparingNewCredential_GUID As String = ComparingNewCredential_ID.ToString()

                                ' Number holds the formatted display value and HexNumber the raw
                                ' card value. The HexNumber lookup above relies on the latter.
                                GetNewCommand("INSERT INTO Credential " & _
                                           "(ID, Number, PIN, Type, IsActive, HasLockdownAccess, LastUpdate, LastUpdateBy, HexNumber) " & _
                                           "VALUES " & _
                                           "('" & ComparingNewCredential_GUID & "', " & _
                                           "'" & ComparingNewExtNumber & "', " & _
                                           PIN & ", " & _
                                           CredentialType & ", " & _
                                           If(IsTemporary, 1, 0) & ", " & _
                                           If(HasLockdownAccess, 1, 0) & ", " & _
                                           "'" & Format(Date.UtcNow, "yyyy-MM-dd HH:mm:ss") & "', " & _
                                           "'" & New Guid("afcba8ca-6327-4e6b-b7a5-dc04c7df884b").ToString() & "', " & _
                                           "'" & ComparingNewCredential_HexNumber & "') ", CN).ExecuteNonQuery()

                                ' The link row and a history row dated with the current UTC day
                                ' are written in one batch.
                                GetNewCommand("INSERT INTO PersonCredentials values ('" & PersonID_ToDelete.ToString() & "', '" & ComparingNewCredential_GUID & "'); " & _
                                           "INSERT INTO PersonCredentialsHistory (Person_ID, Credential_ID, Assigned) " & _
                                           "VALUES ('" & PersonID_ToDelete.ToString() & "', '" & ComparingNewCredential_GUID & "', '" & Format(Date.UtcNow, "yyyy-MM-dd") & "')", CN).ExecuteNonQuery()

                                ' A StartMonth of "0" stores NULL in both LimitedUses and
                                ' OriginalLimitedUses. That NULL is what the update path checks on
                                ' a later scan.
                                GetNewCommand("INSERT INTO CredentialSettingsBySite (Credential_ID, Site_ID, IsTemporary, LimitedUses, OriginalLimitedUses, ValidFrom, ValidTo, TemporaryGroup_ID) " & _
                                           "VALUES " & _
                                           "('" & ComparingNewCredential_GUID & "', " & _
                                           "'" & Site_ID.ToString() & "', " & _
                                           If(HasTimeSpecific, 1, 0) & ", " & _
                                           If(StartMonth = "0", "NULL", StartMonth) & ", " & _
                                           If(StartMonth = "0", "NULL", StartMonth) & ", " & _
                                           If(FromDate = Nothing, "NULL", "'" & Format(FromDate, "yyyy-MM-dd HH:mm:ss") & "'") & ", " & _
                                           If(ToDate = Nothing, "NULL", "'" & Format(ToDate, "yyyy-MM-dd HH:mm:ss") & "'") & ", " & _
                                           If(TemporaryGroupNumber = 0, "NULL", "(" & _
                                                "SELECT [Group].ID FROM [Group] WITH (NOLOCK) " & _
                                                    "INNER JOIN SiteGroups WITH (NOLOCK) ON SiteGroups.Group_ID = [Group].ID " & _
                                                    "WHERE [Group].Number = " & TemporaryGroupNumber & " AND SiteGroups.Site_ID = '" & Site_ID.ToString() & "')") & ") ", CN).ExecuteNonQuery()

                                ' The new credential is linked to each group from this record,
                                ' resolved by group number within the site.
                                For Each GroupID As Integer In GroupsToAllocateTemp

                                    GetNewCommand("INSERT INTO CredentialSiteGroups (Credential_ID, Site_ID, Group_ID) " & _
                                               "VALUES ('" & ComparingNewCredential_GUID & "', '" & Site_ID.ToString() & "', (" & _
                                               "SELECT [Group].ID FROM [Group] WITH (NOLOCK) " & _
                                               "INNER JOIN SiteGroups WITH (NOLOCK) ON SiteGroups.Group_ID = [Group].ID " & _
                                               "WHERE [Group].Number = " & GroupID & " AND SiteGroups.Site_ID = '" & Site_ID.ToString() & "'))", CN).ExecuteNonQuery()
                                Next
                            End If
                        End If

                    End If
                End If

                ' The offset advances after every poll, whether or not the record was used.
                ' Reaching 32768 restarts at 512 in the next group.
                PreviousSetting = PreviousSetting + ELV_FLOOR_SECURE
                If PreviousSetting >= 32768 Then
                    PreviousSetting = 512
                    GroupNumber = GroupNumber + 1
                End If
            End While

            ' Logged only when the loop ends normally, either by exhausting the groups or by
            ' reaching an all-FF record.
            WriteSystemLog(Site_ID.ToString(), SystemTransactionType.Finished, "Disaster Recovery: Retrieve Credentials")

            ' Every group number seen in any record during the scan is set active, resolved
            ' through SiteGroups for this site.
            For Each AllocatedGroup As Integer In GroupsToAllocate
                ' Set the group to active if it's used...
                GetNewCommand("UPDATE [Group] SET Active = 1 FROM [Group] " & _
                           "INNER JOIN SiteGroups ON SiteGroups.Group_ID = [Group].ID " & _
                           "WHERE [Group].Number = " & AllocatedGroup & " AND SiteGroups.Site_ID = '" & Site_ID.ToString() & "' ", CN).ExecuteNonQuery()
            Next

            ' Closed explicitly after the activation loop. The enclosing Using also disposes the
            ' connection.
            CN.Close()

        End Using

    End Sub


End Class
