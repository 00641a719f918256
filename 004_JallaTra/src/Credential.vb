Imports System.Data.Common

''' <summary>
''' The credential uploads of the older panels: the card records of a site (CreateUpdateCardArray)
''' and the packages that carry them. Records are 84 bytes (8 for a void); DLE (16) is doubled in a
''' package; PackageLength counts records, DataLength bytes.
''' </summary>
Partial Friend Class Credential

    Private Const RecordLength As Integer = 84

    ' Byte positions of the 17-byte card record, named as the other communication services name them.
    Private Const SETPANEL_MASTERPIN As Integer = 11, SETPANEL_AUXINPUTNAMES As Integer = 13, SETPANEL_READERNAMES As Integer = 15,
                  DOOR_UNLOCK_ALL_PANELS As Integer = 17, SETPANEL_DOORTIMER1 As Integer = 19, SETPANEL_DOORTIMER3 As Integer = 21,
                  SETPANEL_AUXOUTPUTAUXINPUT As Integer = 23, SETPANEL_AUXOUTPUTDOORALARMS As Integer = 25, SETPANEL_DAYLIGHT As Integer = 27,
                  SETPANEL_AUTOCOLLECTACTIVITIES As Integer = 29, SETPANEL_AUXOUTPUTPOWERFAILURE As Integer = 31,
                  SETPANEL_SETREADERACCESSMODES As Integer = 33, SETPANEL_NEWPASSWORD As Integer = 34, ELV_FLOOR_SECURE As Integer = 84

    ''' <summary>
    ''' The card records to upload to panel p: the site's active credentials, or the deleted ones
    ''' (only their 8-byte numbers) when VoidCards is set; only the credential Credential_ID when it
    ''' is given. Every 10000 records the panel is polled so it keeps the session open.
    ''' </summary>
    Friend Shared Function CreateUpdateCardArray(ByVal p As Panel, ByVal VoidCards As Boolean, ByVal CommsObj As Comms, ByVal Credential_ID As String) As List(Of String)
        Dim cards As New List(Of String)
        Dim countDown As Boolean = CheckIfCardCountDownEnabled(p.Serial, p.Type)
        Dim credID As Guid = Guid.Empty
        Guid.TryParse(Credential_ID, credID)
        Dim sql As String
        If VoidCards Then
            sql = "SELECT Credential.ID, Credential.HexNumber, Credential.Type FROM Credential WITH (NOLOCK) " &
                  If(credID <> Guid.Empty, "WHERE Credential.ID = @Credential_ID ", "WHERE Credential.Deleted = 1 ")
        Else
            sql = "SELECT TOP (@Amount) Credential.ID, Person.GivenName, Person.Surname, Person.IsActive AS PActive, CredentialSettingsBySite.ValidTo, " &
                  "CredentialSettingsBySite.ValidFrom, Credential.IsActive, Credential.HasLockdownAccess, Credential.HexNumber, Person.Accessibility, " &
                  "CredentialSettingsBySite.LimitedUses, Credential.Type, CredentialSettingsBySite.IsTemporary, CredentialSettingsBySite.TemporaryGroup_ID, " &
                  "CredentialSettingsBySite.CredentialNumber, [Credential].PIN FROM Credential WITH (NOLOCK) " &
                  "INNER JOIN PersonCredentials WITH (NOLOCK) ON PersonCredentials.Credential_ID = Credential.ID " &
                  "INNER JOIN Person WITH (NOLOCK) ON Person.ID = PersonCredentials.Person_ID " &
                  "INNER JOIN CredentialSettingsBySite WITH (NOLOCK) ON CredentialSettingsBySite.Credential_ID = Credential.ID " &
                  "LEFT JOIN CardFormat WITH (NOLOCK) ON CardFormat.ID = Credential.CardFormat_ID " &
                  "WHERE CredentialSettingsBySite.Site_ID = @Site_ID AND Credential.Deleted = 0 AND (CardFormat.Type = 1 OR Credential.CardFormat_ID IS NULL) " &
                  If(credID <> Guid.Empty, "AND Credential.ID = @Credential_ID ", "") & "ORDER BY Credential.Number "
        End If
        Dim rows As New DataTable
        Using cmd As DbCommand = GetNewCommand(sql)
            cmd.Parameters.Add(CreateParameterWithValue("@Site_ID", DbDataType.UniqueIdentifier, 16, p.Site_ID))
            cmd.Parameters.Add(CreateParameterWithValue("@Credential_ID", DbDataType.UniqueIdentifier, 16, credID))
            cmd.Parameters.Add(CreateParameterWithValue("@Amount", DbDataType.Int, 4, If(p.ExtendedMemory, 90000, 45000)))
            FillDataTable(cmd, rows)
        End Using
        For Each row As DataRow In rows.Rows
            Try
                Dim record As String = If(CommsObj.In17ByteMode,
                    Create17ByteCardFormatString(row, p.Site_ID, p.Serial, VoidCards, countDown, p.TimeZone),
                    CreateCardFormatString(row, p.Site_ID, p.Serial, VoidCards, countDown, p.TimeZone))
                If record IsNot Nothing Then cards.Add(record)
                If cards.Count Mod 10000 = 0 Then
                    If usingnic AndAlso (Socket Is Nothing OrElse Not Socket.Connected) Then Continue For
                    If Not PackagesComm.Senddata(PackagesComm.GsAssembleDataPackage(If(CommsObj.IsCYVORIA, Enums.OptCodes.CYVORIA_Module_Status, Enums.OptCodes.Panel_Status), p.Serial, "")) Then Exit For
                    Dim reply As String = Nothing, checksum As Integer
                    PackagesComm.ReceiveDataPkg(reply, checksum)
                End If
            Catch ex As Exception
                WriteSystemLog(p.Site_ID.ToString, 7, "Error gathering Credential Info " & Environment.NewLine & ex.ToString & Environment.NewLine & ex.Message)
            End Try
        Next
        Return cards
    End Function

    ''' <summary>
    ''' Whether the panel counts down limited-use cards: a flag bit in its configuration, read at
    ''' 32848 (types 3, 10, 12 to 14, and boards older than version 6), or at &amp;HF6.
    ''' </summary>
    Private Shared Function CheckIfCardCountDownEnabled(ByVal SerialNumber As String, ByVal ACUType As Integer) As Boolean
        Dim data As String = Nothing
        Select Case ACUType
            Case 3, 10, 12 To 14
                Return Status.PollPanelTypeStatus(SerialNumber, Nothing, 32848, 1, 0, data) AndAlso FlagBit(data, 2)
            Case Else
                If Status.PollPanelTypeStatus(SerialNumber, Nothing, &H80F0, 6, 0, data) AndAlso
                   Val(Mid(String.Concat(Enumerable.Range(1, 6).Select(Function(i) Utils.calcden2hex(AscB(Mid(data, i, 1))))), 3, 2)) >= 6 Then
                    Return Status.PollPanelTypeStatus(SerialNumber, Nothing, &HF6, 1, 0, data) AndAlso FlagBit(data, 2)
                End If
                ' The older boards report this flag in the opposite bit order.
                Return Status.PollPanelTypeStatus(SerialNumber, Nothing, 32848, 1, 0, data) AndAlso FlagBit(data, 7, True)
        End Select
    End Function

    Private Shared Function FlagBit(ByVal data As String, ByVal position As Integer, Optional reversed As Boolean = False) As Boolean
        Dim bits As String = Utils.LongToBinary(AscB(Mid(data, 1, 1)), True)
        If Len(bits) < 8 Then Return False
        bits = Right(bits, 8)
        If reversed Then bits = StrReverse(bits)
        Return Mid(bits, position, 1) = "1"
    End Function

#Region "Packages"

    ''' <summary>
    ''' Records from Index on until about 1260 bytes; Index -1 gives the empty record that starts a
    ''' full upload, and a full upload ends with the blank terminating record.
    ''' </summary>
    Friend Shared Sub CreateUpdateCardPackage(ByVal cards As List(Of String), ByRef Index As Integer, ByRef Package As String, ByRef PackageLength As Long, ByRef Checksum As Long, ByRef DataLength As Integer, ByVal UpdateAllCards As Boolean, ByVal In17ByteMode As Boolean)
        Package = Nothing : PackageLength = 0 : Checksum = 0
        If Index = -1 Then
            For i = 1 To RecordLength
                Commands.AddByte(If(i = 16 OrElse i = 18, 16, 0), Package, Checksum, DataLength)
            Next
            PackageLength += 1
            Return
        End If
        Dim src As Integer = Index
        While src < cards.Count
            For i = 1 To RecordLength
                Commands.AddByte(AscB(Mid(cards(src), i, 1)), Package, Checksum, DataLength)
            Next
            PackageLength += 1
            If DataLength + RecordLength > 1260 Then Exit While
            src += 1
        End While
        If UpdateAllCards AndAlso src >= cards.Count - 1 Then
            For i = 1 To RecordLength
                Commands.AddByte(If(i = 16 OrElse i = 18, 32, If(In17ByteMode AndAlso i >= 22 AndAlso i <= 24, 255, 0)), Package, Checksum, DataLength)
            Next
            PackageLength += 1
        End If
        Index = src + 1
    End Sub

    ''' <summary>
    ''' The 8-byte numbers of the cards to void, from Index on, until about 61 bytes.
    ''' </summary>
    Friend Shared Sub CreateDelCardPackage(ByVal cards As List(Of String), ByRef Index As Integer, ByRef Package As String, ByRef PackageLength As Long, ByRef Checksum As Long, ByRef DataLength As Integer, ByVal CommsObj As Comms)
        Package = Nothing : PackageLength = 0 : Checksum = 0
        Dim src As Integer = Index
        While src < cards.Count
            For i = 1 To 8
                Commands.AddByte(AscB(Mid(cards(src), i, 1)), Package, Checksum, DataLength)
            Next
            PackageLength += 1
            If DataLength + 3 >= 61 Then Exit While
            src += 1
        End While
        Index = src + 1
    End Sub

    ''' <summary>
    ''' A blank record: Index -1 marks the start of the full upload (DLE in bytes 16 and 18), any
    ''' other its end (spaces there).
    ''' </summary>
    Friend Shared Sub CreateDeleteAllCardPackage(ByVal Index As Integer, ByRef Package As String, ByRef PackageLength As Long, ByRef Checksum As Long, ByRef DataLength As Integer)
        Package = Nothing : PackageLength = 0 : Checksum = 0
        For i = 1 To RecordLength
            Commands.AddByte(If(i = 16 OrElse i = 18, If(Index = -1, 16, 32), 0), Package, Checksum, DataLength)
        Next
        PackageLength += 1
    End Sub

    ''' <summary>
    ''' Frames the records: DLE STX, serial, opcode (71 full upload, 37 void, 56 update), 255 and
    ''' the record count; DLE ETX, the length and the checksum, low byte first, DLE doubled.
    ''' </summary>
    Friend Shared Sub MakeCardPackage(ByVal VoidCard As Integer, ByRef Package As String, ByRef PackageLength As Long, ByRef Checksum As Long, ByRef DataLength As Integer, ByVal Serial As String, ByVal UpdateAllCards As Boolean)
        Dim opCode As Integer = If(UpdateAllCards, 71, If(VoidCard <> 0, 37, 56))
        Dim head As String = Chr(16) & Chr(2) & Serial & ChrW(opCode) & ChrW(255) & ChrW(CInt(PackageLength))
        Checksum += 16 + 2 + opCode + 255 + PackageLength
        DataLength += 5
        If PackageLength = 16 Then
            head &= Chr(16)
            Checksum += 16
            DataLength += 1
        End If
        For i = 1 To 7
            Checksum += AscB(Mid(Serial, i, 1))
        Next
        DataLength += 9
        Checksum += 16 + 3
        Dim tail As String = Chr(16) & Chr(3)
        Dim lenLow As Integer = DataLength Mod 256, lenHigh As Integer = (DataLength \ 256) Mod 256
        Checksum += lenLow + lenHigh
        For Each b In {lenLow, lenHigh}
            tail &= ChrW(b) & If(b = 16, Chr(16), "")
        Next
        For Each b In {CInt(Checksum Mod 256), CInt((Checksum \ 256) Mod 256)}
            tail &= ChrW(b) & If(b = 16, Chr(16), "")
        Next
        Package = head & Package & tail
    End Sub

#End Region

End Class
