' Handles credential-related database upkeep and panel queries for the service. UpdateLastSeen and
' DeleteExpired write person and credential records. AllowDuplicatePINS and CheckIfExtendedMemory
' look up a panel's serial number, poll the panel with PollPanelTypeStatus only when a stored flag
' is still off, and then set that flag from the reply. SetCallbackTime reads a panel's stored
' callback value and hands it to CreatePackage. CreateUpdateCardArray loads matching credentials
' into the shared UpldCardArray and sends a status-check packet every 10000 stored cards.
Imports System.Data.Common
Imports System.Data.SqlClient
Imports System.ServiceProcess
Imports Chilkat


Partial Friend Class ValvivioBrivoNo
    Inherits ServiceBase

    ''' <summary>
    ''' Status-check commands sent while a long card list is being built; the CYVORIA code replaces
    ''' the standard one when IsCYVORIA is set.
    ''' </summary>
    Public Const CHECK_STATUS As Integer = 144
    Public Const CYVORIA_CHECK_STATUS As Integer = 159
    ''' <summary>
    ''' SetCallbackTime also uses this as the callback value when the panel row is missing or its
    ''' CallbackTime is null.
    ''' </summary>
    Public Const SETPANEL_AUXOUTPUTDOORALARMS2 As Integer = 60

    ''' <summary>
    ''' Reads the person's current last-seen row, then updates or inserts it on a second connection;
    ''' the read and the write are separate round trips.
    ''' </summary>
    Public Sub UpdateLastSeen(ByVal Person_ID As Guid, ByVal Credential_ID As Guid, ByVal Reader_ID As Guid, ByVal TransDate As DateTime, ByVal Site_ID As Guid)

        Dim LastSeen As DateTime
        Dim PersonFound As Boolean = False
        Dim sSQL As String = Nothing

        Using DBConn As DbConnection = DAL.Common.GetNewConnection
            Using DBComm As DbCommand = DAL.Common.GetNewCommand("SELECT TOP 1 LastSeen FROM PersonLastSeen WITH (NOLOCK) WHERE Person_ID = @Person_ID ", DBConn)
                DBComm.Parameters.Add(DAL.Common.CreateParameterWithValue("@Person_ID", DbDataType.UniqueIdentifier, 16, Person_ID))
                DBConn.Open()
                Using DBDr As DbDataReader = DBComm.ExecuteReader
                    If DBDr.HasRows Then
                        DBDr.Read()
                        PersonFound = True
                        ' The column value is turned into text and parsed back, so LastSeen holds
                        ' whatever DateTime.Parse makes of that text.
                        LastSeen = DateTime.Parse(DBDr("LastSeen"))
                    End If
                End Using
                DBConn.Close()
            End Using
        End Using
        If PersonFound Then
            ' Both times are formatted to whole seconds before comparing, so fractions are
            ' ignored. For example, TransDate 10:00:00.700 against LastSeen 10:00:00.200 gives
            ' equal values, and no update is made. Older or equal transactions leave the row
            ' unchanged.
            If CDate(Format(TransDate, "yyyy-MM-dd HH:mm:ss")) > CDate(Format(LastSeen, "yyyy-MM-dd HH:mm:ss")) Then
                sSQL = "UPDATE PersonLastSeen SET Credential_ID = @Credential_ID, LastSeen = @LastSeen, Reader_ID = @Reader_ID, Site_ID = @Site_ID WHERE Person_ID = @Person_ID "
            End If
        Else
            sSQL = "INSERT INTO PersonLastSeen (Person_ID, Credential_ID, LastSeen, Reader_ID, Site_ID) VALUES (@Person_ID, @Credential_ID, @LastSeen, @Reader_ID, @Site_ID) "
        End If

        ' sSQL stays Nothing only when a row exists and the new time is not later, so no write
        ' happens in that case.
        If sSQL <> Nothing Then
            Using DBConn2 As DbConnection = DAL.Common.GetNewConnection
                Using DBComm2 As DbCommand = DAL.Common.GetNewCommand(sSQL, DBConn2)
                    DBComm2.Parameters.Add(DAL.Common.CreateParameterWithValue("@Person_ID", DbDataType.UniqueIdentifier, 16, Person_ID))
                    DBComm2.Parameters.Add(DAL.Common.CreateParameterWithValue("@Credential_ID", DbDataType.UniqueIdentifier, 16, Credential_ID))
                    DBComm2.Parameters.Add(DAL.Common.CreateParameterWithValue("@Reader_ID", DbDataType.UniqueIdentifier, 16, Reader_ID))
                    DBComm2.Parameters.Add(DAL.Common.CreateParameterWithValue("@Site_ID", DbDataType.UniqueIdentifier, 16, Site_ID))
                    ' The same whole-second text used in the comparison is stored, so fractions of
                    ' a second are never saved.
                    DBComm2.Parameters.Add(DAL.Common.CreateParameterWithValue("@LastSeen", DbDataType.DateTime, 8, Format(TransDate, "yyyy-MM-dd HH:mm:ss")))
                    DBConn2.Open()
                    DBComm2.ExecuteNonQuery()
                    DBConn2.Close()
                End Using
            End Using
        End If
    End Sub

    ''' <summary>
    ''' Polls the panel only while the global DuplicatePINS setting is off. A matching reply turns
    ''' the setting on for every panel, so later calls skip the poll.
    ''' </summary>
    Public Sub AllowDuplicatePINS(ByVal Panel_ID As Guid)
        Dim packet, scode As String
        packet = Nothing
        scode = Nothing
        Dim DuplicatePINS As Boolean = False

        Using DBConn As DbConnection = DAL.Common.GetNewConnection
            ' The subquery reads DuplicatePINS from ApplicationSettings, the same global value the
            ' update below sets.
            Using DBComm As DbCommand = DAL.Common.GetNewCommand("SELECT SerialNumber, (SELECT DuplicatePINS FROM ApplicationSettings) AS DuplicatePINS FROM Panel WHERE ID = @Panel_ID", DBConn)
                DBComm.Parameters.Add(DAL.Common.CreateParameterWithValue("@Panel_ID", DbDataType.UniqueIdentifier, 16, Panel_ID))
                DBConn.Open()
                Using DBDr As DbDataReader = DBComm.ExecuteReader
                    If DBDr.HasRows Then
                        DBDr.Read()
                        scode = DBDr("SerialNumber")
                        DuplicatePINS = DBDr("DuplicatePINS")
                    End If
                End Using
                DBConn.Close()
            End Using
        End Using
        ' If the panel ID is not found, scode stays Nothing and no poll is sent.
        If scode IsNot Nothing And Not DuplicatePINS Then
            If PollPanelTypeStatus(scode, Nothing, &HFFED, 1, 0, 0, packet) Then
                ' AscB gives the numeric code of the first reply character. Because the string "1"
                ' is compared against a number, it is treated as the number 1, so only a first
                ' byte of value 1 sets the flag.
                If AscB(packet) = "1" Then
                    Using DBConn As DbConnection = DAL.Common.GetNewConnection
                        Using DBComm As DbCommand = DAL.Common.GetNewCommand("UPDATE ApplicationSettings SET DuplicatePINS = 1", DBConn)
                            DBConn.Open()
                            DBComm.ExecuteNonQuery()
                            DBConn.Close()
                        End Using
                    End Using
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' ExtendedMemory starts as True, so a missing panel row also skips the poll.
    ''' </summary>
    Public Sub CheckIfExtendedMemory(ByVal Panel_ID As Guid)
        Dim packet, scode As String
        packet = Nothing
        scode = Nothing
        Dim ExtendedMemory As Boolean = True

        Using DBConn As DbConnection = DAL.Common.GetNewConnection
            Using DBComm As DbCommand = DAL.Common.GetNewCommand("SELECT SerialNumber, ExtendedMemory FROM Panel WITH (NOLOCK) WHERE ID = @Panel_ID ", DBConn)
                DBComm.Parameters.Add(DAL.Common.CreateParameterWithValue("@Panel_ID", DbDataType.UniqueIdentifier, 16, Panel_ID))
                DBConn.Open()
                Using DBDr As DbDataReader = DBComm.ExecuteReader
                    If DBDr.HasRows Then
                        DBDr.Read()
                        scode = DBDr("SerialNumber")
                        ExtendedMemory = DBDr("ExtendedMemory")
                    End If
                End Using
                DBConn.Close()
            End Using
        End Using
        If scode IsNot Nothing AndAlso Not ExtendedMemory Then
            If PollPanelTypeStatus(scode, Nothing, &H80B0, 6, 0, 0, packet) Then
                ' Turns the six reply characters into one hex text by joining the calcden2hex
                ' result of each character code.
                packet = calcden2hex(AscB(Mid(packet, 1, 1))) + calcden2hex(AscB(Mid(packet, 2, 1))) + calcden2hex(AscB(Mid(packet, 3, 1))) + calcden2hex(AscB(Mid(packet, 4, 1))) + calcden2hex(AscB(Mid(packet, 5, 1))) + calcden2hex(AscB(Mid(packet, 6, 1)))
                Dim memStr As String
                Dim memValue As Decimal
                ' Only the last two characters of that hex text decide the result. For example,
                ' text ending in "0A" gives 10, which is inside the 7 to 12 range.
                memStr = UCase(Right(packet, 2))
                memValue = HexToDecimal(memStr)
                If memValue >= 7 AndAlso memValue <= 12 Then
                    Using DBConn As DbConnection = DAL.Common.GetNewConnection
                        ' The panel and its parent site are both flagged in one batch, so sites
                        ' follow their panels.
                        Using DBComm As DbCommand = DAL.Common.GetNewCommand("UPDATE Panel SET ExtendedMemory = 1 WHERE ID = @Panel_ID; UPDATE Site SET ExtendedMemory = 1 FROM Site INNER JOIN Panel ON Panel.Site_ID = Site.ID WHERE Panel.ID = @Panel_ID; ", DBConn)
                            DBComm.Parameters.Add(DAL.Common.CreateParameterWithValue("@Panel_ID", DbDataType.UniqueIdentifier, 16, Panel_ID))
                            DBConn.Open()
                            DBComm.ExecuteNonQuery()
                            DBConn.Close()
                        End Using
                    End Using
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Failures of the stored procedure are written to the event log and swallowed, so the caller
    ''' never sees them.
    ''' </summary>
    Public Sub DeleteExpired(ByVal Person_ID As Guid, ByVal Credential_ID As Guid, ByVal Site_ID As Guid)
        Try
            Using DBConn As DbConnection = DAL.Common.GetNewConnection
                Using DBComm As DbCommand = DAL.Common.GetNewCommand("sp_singleAutoDeleteOnExpiry", DBConn)
                    DBComm.CommandType = CommandType.StoredProcedure
                    DBComm.Parameters.Add(DAL.Common.CreateParameterWithValue("@Person_ID", DbDataType.UniqueIdentifier, 16, Person_ID))
                    DBComm.Parameters.Add(DAL.Common.CreateParameterWithValue("@Credential_ID", DbDataType.UniqueIdentifier, 16, Credential_ID))
                    DBComm.Parameters.Add(DAL.Common.CreateParameterWithValue("@Site_ID", DbDataType.UniqueIdentifier, 16, Site_ID))
                    ' A fixed principal ID, the class-level AutoDeleteOnExpiryType and this
                    ' machine's name are sent along with the person, credential and site IDs.
                    DBComm.Parameters.Add(DAL.Common.CreateParameterWithValue("@Principal_ID", DbDataType.UniqueIdentifier, 16, New Guid("afcba8ca-6327-4e6b-b7a5-dc04c7df884b")))
                    DBComm.Parameters.Add(DAL.Common.CreateParameterWithValue("@AutoDeleteType", DbDataType.Int, 4, AutoDeleteOnExpiryType))
                    DBComm.Parameters.Add(DAL.Common.CreateParameterWithValue("@Workstation", DbDataType.NVarChar, -1, System.Environment.MachineName))
                    DBConn.Open()
                    DBComm.ExecuteNonQuery()
                    DBConn.Close()
                End Using
            End Using
        Catch ex As Exception
            EventLog1.WriteEntry("Failed to Auto Delete On Expiry")
        End Try
    End Sub

    Public Sub SetCallbackTime(ByVal Panel_ID As Guid, ByVal Site_ID As Guid)

        ' CYVORIA panels never get a callback time sent from here.
        If IsCYVORIA Then
            Exit Sub
        End If

        Const cmd As Integer = 150
        ' The default is used when the panel row is missing or CallbackTime is null.
        Dim ReturnCallBackTime As Integer = SETPANEL_AUXOUTPUTDOORALARMS2
        Using DBConn As DbConnection = DAL.Common.GetNewConnection(), dbComm As DbCommand = DAL.Common.GetNewCommand("SELECT CallbackTime FROM [Panel] WHERE ID = @Panel_ID", DBConn)
            dbComm.Parameters.Add(DAL.Common.CreateParameterWithValue("@Panel_ID", DbDataType.UniqueIdentifier, 16, Panel_ID))
            dbComm.Connection.Open()

            Using DBDR As DbDataReader = dbComm.ExecuteReader()
                If DBDR.HasRows Then
                    DBDR.Read()
                    If Not IsDBNull(DBDR("CallbackTime")) Then
                        ReturnCallBackTime = DBDR("CallbackTime")
                    End If
                End If
            End Using
        End Using

        ' The class-level CallbackTime is passed as the first argument to CreatePackage. The
        ' per-panel value read above goes in a later argument.
        Dim mcallback As Integer = CallbackTime

        CreatePackage(mcallback, cmd, 0, 1, String.Empty, ReturnCallBackTime, Panel_ID, Site_ID)

    End Sub

    ''' <summary>
    ''' Fills UpldCardArray and returns True once any row is processed, even if every formatter
    ''' returned Nothing.
    ''' </summary>
    Public Function CreateUpdateCardArray(ByVal Site_ID As Guid, ByVal VoidCards As Boolean, ByVal SerialNumber As String, ByVal Panel_TimeZone As String, ByVal ExtendedMemory As Boolean, ByVal ACUType As Integer, Optional ByVal thisserverpackagecardid As String = Nothing) As Boolean

        Dim CountDownEnabled As Boolean = False
        CountDownEnabled = CheckIfCardCountDownEnabled(SerialNumber, ACUType)
        Dim HasCards As Boolean = False
        Dim sSQL As String
        Dim credID As Guid = Guid.Empty
        ' If thisserverpackagecardid is missing or not a GUID, credID stays Guid.Empty and no
        ' single-credential filter is applied.
        Guid.TryParse(thisserverpackagecardid, credID)

        Dim CardCount As Long = 0
        If ExtendedMemory = False Then
            ' The array has upper bound 45000, or 90000 with extended memory, which is one slot
            ' more than the TOP limit passed as @Amount.
            UpldCardArray = New String(45000) {}
        Else
            UpldCardArray = New String(90000) {}
        End If

        ' The void path selects either one given credential or all deleted ones, with no site
        ' filter and no row limit.
        If VoidCards Then
            sSQL = "SELECT Credential.ID, Credential.HexNumber, Credential.Type FROM Credential WITH (NOLOCK) "
            If Equals(credID, Guid.Empty) = False Then
                sSQL = sSQL & "WHERE Credential.ID = @Credential_ID "
            Else
                sSQL = sSQL & "WHERE Credential.Deleted = 1 "
            End If
        Else
            sSQL = "SELECT TOP (@Amount) Credential.ID, Person.GivenName, Person.Surname, Person.IsActive AS PActive, CredentialSettingsBySite.ValidTo, CredentialSettingsBySite.ValidFrom, Credential.IsActive, Credential.HasLockdownAccess, Credential.HexNumber, Person.Accessibility, CredentialSettingsBySite.LimitedUses, Credential.Type, CredentialSettingsBySite.IsTemporary, CredentialSettingsBySite.TemporaryGroup_ID, CredentialSettingsBySite.CredentialNumber, [Credential].PIN "
            sSQL = sSQL & "FROM Credential WITH (NOLOCK) "
            sSQL = sSQL & "INNER JOIN PersonCredentials WITH (NOLOCK) ON PersonCredentials.Credential_ID = Credential.ID "
            sSQL = sSQL & "INNER JOIN Person WITH (NOLOCK) ON Person.ID = PersonCredentials.Person_ID "
            sSQL = sSQL & "INNER JOIN CredentialSettingsBySite WITH (NOLOCK) ON CredentialSettingsBySite.Credential_ID = Credential.ID "
            sSQL = sSQL & "LEFT JOIN CardFormat WITH (NOLOCK) ON CardFormat.ID = Credential.CardFormat_ID "
            sSQL = sSQL & "WHERE CredentialSettingsBySite.Site_ID = @Site_ID AND Credential.Deleted = 0 AND (CardFormat.Type = 1 OR Credential.CardFormat_ID IS NULL) "
            ' For a Guid, Nothing equals Guid.Empty, so this is the same test as the void branch
            ' uses.
            If credID <> Nothing Then
                sSQL = sSQL & "AND Credential.ID = @Credential_ID "
            End If
            sSQL = sSQL & "ORDER BY Credential.Number "
        End If
        Dim newDt As New DataTable
        Using DBConn As DbConnection = DAL.Common.GetNewConnection, DBComm As DbCommand = DAL.Common.GetNewCommand(sSQL, DBConn)
            ' All three parameters are always added, even when the chosen query does not reference
            ' every one.
            DBComm.Parameters.Add(DAL.Common.CreateParameterWithValue("@Site_ID", DbDataType.UniqueIdentifier, 16, Site_ID))
            DBComm.Parameters.Add(DAL.Common.CreateParameterWithValue("@Credential_ID", DbDataType.UniqueIdentifier, 16, credID))
            DBComm.Parameters.Add(DAL.Common.CreateParameterWithValue("@Amount", DbDataType.Int, 4, If(ExtendedMemory, 90000, 45000)))
            DBComm.Connection.Open()
            Using DBDR As DbDataReader = DBComm.ExecuteReader
                newDt.Load(DBDR)
            End Using
        End Using
        ' Voided cards have no TOP limit, so the array grows to hold every row.
        If newDt.Rows.Count > UBound(UpldCardArray) Then ReDim UpldCardArray(newDt.Rows.Count)

        For Each CardDr As DataRow In newDt.Rows
            Try
                Dim cardstring As String
                HasCards = True
                If In17ByteMode Then
                    cardstring = Create17ByteCardFormatString(CardDr, Site_ID, SerialNumber, VoidCards, CountDownEnabled, Panel_TimeZone)
                Else
                    cardstring = CreateCardFormatString(CardDr, Site_ID, SerialNumber, VoidCards, CountDownEnabled, Panel_TimeZone)
                End If
                ' Rows whose formatter returns Nothing take no slot, so stored cards stay packed
                ' from index 0.
                If cardstring IsNot Nothing Then
                    UpldCardArray(CardCount) = cardstring
                    CardCount += 1
                End If
                ' The check runs whenever CardCount is a multiple of 10000. That includes 0, so
                ' rows skipped before the first stored card also trigger it.
                If CardCount Mod 10000 = 0 Then
                    Dim packet As String
                    Dim timeouts As Integer = 0
                    packet = GsAssembleDataPackage(If(IsCYVORIA, CYVORIA_CHECK_STATUS, CHECK_STATUS), SerialNumber, "")
                    ' With a network connection that has dropped, timeouts is set to -1 so the
                    ' send is skipped.
                    If usingnic AndAlso Not Socket.IsConnected Then
                        timeouts = -1
                    End If
                    ' Not on an Integer is bitwise, so this branch runs for any timeouts other
                    ' than -1. For example, Not 0 is -1, which counts as true, while Not -1 is 0.
                    If Not timeouts Then
                        Senddata(packet, timeouts)
                        ' When Senddata reports -3, the loop stops. Rows not yet processed stay
                        ' out of the array, but HasCards is already True.
                        If timeouts = -3 Then
                            Exit For
                        End If

                        Dim timeoutsLong As Long

                        ' The reply is read into packet and then discarded; this round trip only
                        ' serves as the periodic check.
                        ReceiveDataPkg(packet, timeoutsLong, timeouts, False)

                    End If
                End If
            Catch ex As Exception
                ' A failure on one row is logged against the site and the loop moves on to the
                ' next row.
                WriteSystemLog(Site_ID.ToString, SystemTransactionType.Error, "Error gathering Credential Info " & Environment.NewLine & ex.ToString & Environment.NewLine & ex.Message)
            End Try
        Next
        Return HasCards
    End Function

End Class
