Imports System.Data.Common

''' <summary>
''' The card records of a site for the older panels (CreateUpdateCardArray) on this library's
''' port; the packages that carry them are built in Credential.CardPackages.
''' </summary>
Partial Friend Class Credential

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
    Friend Shared Function CreateUpdateCardArray(ByVal p As Panel, ByVal VoidCards As Boolean, ByVal CommsObj As Comms, ByVal Credential_ID As String) As String()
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
                WriteSystemLog(p.Site_ID.ToString, SystemTransactionType.Error, "Error gathering Credential Info " & Environment.NewLine & ex.ToString & Environment.NewLine & ex.Message)
            End Try
        Next
        Return cards.ToArray()
    End Function

End Class
