' Keeps the service's database and its panels in step. It records each person's latest sighting
' and probes a panel for duplicate-PIN support and extended memory, storing what it finds. It also
' runs per-credential expiry deletion, sends a panel its callback setting and builds the card
' records to upload. Database work goes through the DAL.Common helpers, and panel traffic goes
' through PollPanelTypeStatus, CreatePackage and the send and receive routines. The shared fields
' are thread-static, so each thread keeps its own command, adapter, socket, NIC flag and card
' array, and CreateUpdateCardArray fills UpldCardArray for the calling thread only.
Imports System.Data.SqlClient
Imports System.ServiceProcess
Imports Microsoft.Win32
Imports Chilkat

Partial Class Service1
    Inherits System.ServiceProcess.ServiceBase

    ''' <summary>
    ''' Thread-static, so a thread that has not assigned it sees Nothing; AllowDuplicatePINS and
    ''' CheckIfExtendedMemory overwrite it with each new command.
    ''' </summary>
    <ThreadStatic()>
    Private Shared command As Data.Common.DbCommand

    Friend WithEvents EventLog1 As System.Diagnostics.EventLog
    ''' <summary>
    ''' Per-thread buffer of formatted card strings that CreateUpdateCardArray fills from index 0
    ''' upward; its size is reset on every call.
    ''' </summary>
    <ThreadStatic()>
    Private Shared UpldCardArray() As String
    ''' <summary>
    ''' Per-thread flag; when True, CreateUpdateCardArray checks Socket.IsConnected before each
    ''' status exchange and skips the exchange if the socket is down.
    ''' </summary>
    <ThreadStatic()>
    Private Shared usingnic As Boolean

    ''' <summary>
    ''' Chooses Create17ByteCardFormatString over CreateCardFormatString for every card row in
    ''' CreateUpdateCardArray.
    ''' </summary>
    Public In17ByteMode As Boolean
    ''' <summary>
    ''' Switches the status command sent during card building, and makes SetCallbackTime do nothing.
    ''' </summary>
    Public IsCYVORIA As Boolean
    Public AutoDeleteOnExpiryType As Integer

    ''' <summary>
    ''' CreateUpdateCardArray sends CYVORIA_CHECK_STATUS instead of CHECK_STATUS when IsCYVORIA is set.
    ''' </summary>
    Public Const SETPANEL_AUXOUTPUTDOORALARMS2 As Integer = &H3C
    ''' <summary>
    ''' Per-thread socket whose IsConnected state is read only when usingnic is True.
    ''' </summary>
    <ThreadStatic()>
    Private Shared Socket As Chilkat.Socket
    ''' <summary>
    ''' Per-thread adapter that AllowDuplicatePINS uses to fill its table; it must already be set on
    ''' the calling thread.
    ''' </summary>
    <ThreadStatic()>
    Private Shared adapter As Data.Common.DbDataAdapter

    ''' <summary>
    ''' Reads the stored LastSeen first, then inserts a row when none exists or updates it only when
    ''' the new transaction is later, so the table keeps the newest sighting per person.
    ''' </summary>
    Sub UpdateLastSeen(ByVal Person_ID As Guid, ByVal Credential_ID As Guid, ByVal Reader_ID As Guid, ByVal TransDate As Date, ByVal Site_ID As Guid)

        Dim LastSeen As Date
        Dim LastSeenFound As Boolean = False
        Dim SQL As String

        Using Connection As Data.Common.DbConnection = DAL.Common.GetNewConnection, _
         Command As Data.Common.DbCommand = DAL.Common.GetNewCommand("SELECT LastSeen FROM PersonLastSeen WITH (NOLOCK) WHERE Person_ID = @Person_ID ", Connection)

            Command.Parameters.Add(DAL.Common.CreateParameterWithValue("@Person_ID", DbDataType.UniqueIdentifier, 16, Person_ID))

            Connection.Open()

            Using Reader As Data.Common.DbDataReader = Command.ExecuteReader

                If Reader.HasRows Then
                    Reader.Read()
                    LastSeenFound = True
                    ' The value is round-tripped through a string, so it is read back as a Date
                    ' using the current culture's parsing rules.
                    LastSeen = Date.Parse(CStr(Reader("LastSeen")))
                End If

            End Using

            Connection.Close()

        End Using

        SQL = Nothing

        If LastSeenFound Then
            ' Both times are cut to whole seconds before comparing. For example, TransDate
            ' 10:00:00.700 against LastSeen 10:00:00.200 gives equal values, so there is no update
            ' and SQL stays Nothing.
            If CDate(Format(TransDate, "yyyy-MM-dd HH:mm:ss")) > CDate(Format(LastSeen, "yyyy-MM-dd HH:mm:ss")) Then
                SQL = "UPDATE PersonLastSeen SET Credential_ID = @Credential_ID, LastSeen = @LastSeen, Reader_ID = @Reader_ID, Site_ID = @Site_ID WHERE Person_ID = @Person_ID "
            End If
        Else
            SQL = "INSERT INTO PersonLastSeen (Person_ID, Credential_ID, LastSeen, Reader_ID, Site_ID) VALUES (@Person_ID, @Credential_ID, @LastSeen, @Reader_ID, @Site_ID) "
        End If

        ' Nothing compares as an empty string here, so this runs only when the insert or the
        ' update text was chosen.
        If SQL <> Nothing Then

            Using Connection As Data.Common.DbConnection = DAL.Common.GetNewConnection, _
                Command As Data.Common.DbCommand = DAL.Common.GetNewCommand(SQL, Connection)

                Command.Parameters.Add(DAL.Common.CreateParameterWithValue("@Person_ID", DbDataType.UniqueIdentifier, 16, Person_ID))
                Command.Parameters.Add(DAL.Common.CreateParameterWithValue("@Credential_ID", DbDataType.UniqueIdentifier, 16, Credential_ID))
                Command.Parameters.Add(DAL.Common.CreateParameterWithValue("@Reader_ID", DbDataType.UniqueIdentifier, 16, Reader_ID))
                Command.Parameters.Add(DAL.Common.CreateParameterWithValue("@Site_ID", DbDataType.UniqueIdentifier, 16, Site_ID))
                ' Stored at one-second precision, matching the comparison above.
                Command.Parameters.Add(DAL.Common.CreateParameterWithValue("@LastSeen", DbDataType.DateTime, 8, Format(TransDate, "yyyy-MM-dd HH:mm:ss")))

                Connection.Open()
                Command.ExecuteNonQuery()
                Connection.Close()

            End Using

        End If

    End Sub

    ''' <summary>
    ''' Marks duplicate PINs as allowed system-wide when the setting is still off and the panel's
    ''' reply permits it. Nothing runs if the panel row is missing.
    ''' </summary>
    Sub AllowDuplicatePINS(ByVal Panel_ID As Guid)

        Dim ASCII_Response As String = Nothing, SerialNumber As String = Nothing, DuplicatePINS As Boolean = Nothing

        command = DAL.Common.GetNewCommand("SELECT SerialNumber, (SELECT DuplicatePINS FROM ApplicationSettings) AS DuplicatePINS FROM Panel WHERE ID = @Panel_ID ", DAL.Common.GetNewConnection)
        command.Parameters.Add(DAL.Common.CreateParameterWithValue("@Panel_ID", DbDataType.UniqueIdentifier, 16, Panel_ID))
        adapter.SelectCommand = command
        Dim dt As New DataTable
        adapter.Fill(dt)
        If dt.Rows.Count > 0 Then
            SerialNumber = dt.Rows(0)("SerialNumber")
            DuplicatePINS = dt.Rows(0)("DuplicatePINS")
        End If

        ' Both sides are evaluated because And does not short-circuit. A missing panel leaves
        ' DuplicatePINS False and SerialNumber Nothing, so the poll is skipped.
        If Not SerialNumber Is Nothing And Not DuplicatePINS Then

            ' Polls status type 65517 with a length of 1; only the first character of
            ' ASCII_Response is inspected.
            If PollPanelTypeStatus(SerialNumber, Nothing, 65517, 1, 0, 0, ASCII_Response) Then

                If AscB(CChar(ASCII_Response)) = "1" Then

                    ' The update touches every ApplicationSettings row and is never reversed here,
                    ' so once set the check above skips later panels.
                    command = DAL.Common.GetNewCommand("UPDATE ApplicationSettings SET DuplicatePINS = 1", DAL.Common.GetNewConnection)
                    command.Connection.Open()
                    command.ExecuteNonQuery()
                    command.Connection.Close()

                End If

            End If

        End If

    End Sub
    ''' <summary>
    ''' Asks a panel that is not yet flagged for extended memory for a 6-byte status, and flags both
    ''' the panel and its site when the decoded value falls between 7 and 12.
    ''' </summary>
    Sub CheckIfExtendedMemory(ByVal Panel_ID As Guid)

        ' Defaults to True, so the probe runs only when the row explicitly stores False.
        Dim ASCII_Response As String = Nothing, SerialNumber As String = Nothing, ExtendedMemory As Boolean = True

        Using Connection As Data.Common.DbConnection = DAL.Common.GetNewConnection, _
            Command As Data.Common.DbCommand = DAL.Common.GetNewCommand("SELECT SerialNumber, ExtendedMemory FROM Panel WITH (NOLOCK) WHERE ID = @Panel_ID ", Connection)

            Command.Parameters.Add(DAL.Common.CreateParameterWithValue("@Panel_ID", DbDataType.UniqueIdentifier, 16, Panel_ID))

            Connection.Open()

            Using Reader As Data.Common.DbDataReader = Command.ExecuteReader

                If Reader.HasRows Then
                    Reader.Read()
                    SerialNumber = Reader("SerialNumber")
                    ExtendedMemory = Reader("ExtendedMemory")
                End If

            End Using

            Connection.Close()

        End Using

        If Not SerialNumber Is Nothing Then
            If Not ExtendedMemory Then
                ' Status type 33008 with length 6; each of the six response characters is used
                ' below, so a shorter reply would not give six bytes to encode.
                If PollPanelTypeStatus(SerialNumber, Nothing, 33008, 6, 0, 0, ASCII_Response) Then

                    ' Each byte's code is passed through calcden2hex, and the six results are
                    ' joined in response order, so the last two characters come from the sixth
                    ' byte.
                    ASCII_Response = calcden2hex(CStr(AscB(CChar(Mid(ASCII_Response, 1, 1))))) & calcden2hex(CStr(AscB(CChar(Mid(ASCII_Response, 2, 1))))) & calcden2hex(CStr(AscB(CChar(Mid(ASCII_Response, 3, 1))))) & calcden2hex(CStr(AscB(CChar(Mid(ASCII_Response, 4, 1))))) & calcden2hex(CStr(AscB(CChar(Mid(ASCII_Response, 5, 1))))) & calcden2hex(CStr(AscB(CChar(Mid(ASCII_Response, 6, 1)))))

                    ' Only the last two characters decide the case. For example, a value of 9
                    ' falls in 7 To 12 and sets the flags; 6 or 13 leaves them unchanged.
                    Select Case HexToDecimal(UCase(Right(ASCII_Response, 2)))
                        Case 7 To 12

                            ' Two statements share the one @Panel_ID parameter: the first flags
                            ' the panel, and the second flags the site that owns it through the
                            ' Panel.Site_ID join.
                            command = DAL.Common.GetNewCommand("UPDATE Panel SET ExtendedMemory = 1 WHERE ID = @Panel_ID; " & _
                                                               "UPDATE Site SET ExtendedMemory = 1 " & _
                                                               "FROM Site " & _
                                                               "INNER JOIN Panel ON Panel.Site_ID = Site.ID " & _
                                                               "WHERE Panel.ID = @Panel_ID; ", DAL.Common.GetNewConnection)
                            command.Parameters.Add(DAL.Common.CreateParameterWithValue("@Panel_ID", DbDataType.UniqueIdentifier, 16, Panel_ID))
                            command.Connection.Open()
                            command.ExecuteNonQuery()
                            command.Connection.Close()

                    End Select

                End If
            End If
        End If

    End Sub
    ''' <summary>
    ''' Calls sp_singleAutoDeleteOnExpiry for one credential on one site, tagged with a fixed
    ''' principal GUID, the configured delete type and this machine's name.
    ''' </summary>
    Sub DeleteExpired(ByVal Person_ID As Guid, ByVal Credential_ID As Guid, ByVal Site_ID As Guid)
        Try
            Using Connection As Data.Common.DbConnection = DAL.Common.GetNewConnection, _
            Command As Data.Common.DbCommand = DAL.Common.GetNewCommand("sp_singleAutoDeleteOnExpiry", Connection)

                Command.CommandType = CommandType.StoredProcedure

                Command.Parameters.Add(DAL.Common.CreateParameterWithValue("@Person_ID", DbDataType.UniqueIdentifier, 16, Person_ID))
                Command.Parameters.Add(DAL.Common.CreateParameterWithValue("@Credential_ID", DbDataType.UniqueIdentifier, 16, Credential_ID))
                Command.Parameters.Add(DAL.Common.CreateParameterWithValue("@Site_ID", DbDataType.UniqueIdentifier, 16, Site_ID))
                Command.Parameters.Add(DAL.Common.CreateParameterWithValue("@Principal_ID", DbDataType.UniqueIdentifier, 16, New Guid("AFCBA8CA-6327-4e6b-B7A5-DC04C7DF884B")))
                Command.Parameters.Add(DAL.Common.CreateParameterWithValue("@AutoDeleteType", DbDataType.Int, 4, AutoDeleteOnExpiryType))
                Command.Parameters.Add(DAL.Common.CreateParameterWithValue("@Workstation", DbDataType.NVarChar, -1, System.Environment.MachineName))
                Connection.Open()
                Command.ExecuteNonQuery()
                Connection.Close()

            End Using
        Catch ex As Exception
            ' Any failure is logged without its details and not rethrown, so callers continue as
            ' if the delete had run.
            EventLog1.WriteEntry("Failed to Auto Delete On Expiry")
        End Try

    End Sub
    ''' <summary>
    ''' Does nothing when IsCYVORIA is set.
    ''' </summary>
    Sub SetCallbackTime(ByVal Panel_ID As Guid, ByVal Site_ID As Guid)
        ' Reads the panel's CallbackTime, falling back to SETPANEL_AUXOUTPUTDOORALARMS2 (&H3C,
        ' 60), and hands it to CreatePackage as ACK1 along with a data value of "150".
        If IsCYVORIA = False Then
            Dim Command As Integer, Data As String
            Dim PktNo As Long, Length As Long
            Dim ReceiveData As String, ACK1 As String
            Command = SETPANEL_AUXOUTPUTDOORALARMS2
            Using CallbackCommand As System.Data.Common.DbCommand = DAL.Common.GetNewCommand("SELECT CallbackTime FROM [Panel] WHERE ID = @Panel_ID", DAL.Common.GetNewConnection)
                CallbackCommand.Parameters.Add(DAL.Common.CreateParameterWithValue("@Panel_ID", DbDataType.UniqueIdentifier, 16, Panel_ID))
                CallbackCommand.Connection.Open()
                Using Reader As System.Data.Common.DbDataReader = CallbackCommand.ExecuteReader
                    If Reader.HasRows Then
                        Reader.Read()
                        ' A missing panel row or a null CallbackTime keeps the fallback, so ACK1
                        ' becomes "60".
                        If Not IsDBNull(Reader("CallbackTime")) Then
                            Command = CInt(Reader("CallbackTime"))
                        End If
                    End If
                End Using
            End Using
            Data = CStr(150)
            PktNo = 0
            Length = 1
            ReceiveData = String.Empty
            ACK1 = CStr(Command)
            CreatePackage(CallbackTime, Data, PktNo, Length, ReceiveData, ACK1, Panel_ID, Site_ID)
            ' Reads ACK1 back into Command after CreatePackage returns.
            Command = CInt(ACK1)
        End If
    End Sub

    ''' <summary>
    ''' Loads credential rows for a site (or voided ones), formats each into UpldCardArray, and
    ''' returns True once at least one row has been processed, even if formatting failed; it returns
    ''' False only when the query returns no rows.
    ''' </summary>
    Function CreateUpdateCardArray(ByVal Site_ID As Guid, ByVal VoidCards As Boolean, ByVal SerialNumber As String, ByVal Panel_TimeZone As String, ByVal ExtendedMemory As Boolean, ByVal ACUType As Integer, Optional thisserverpackagecardid As String = Nothing) As Boolean
        Dim CardFormatString As String
        CardFormatString = Nothing
        Dim CardCountDownEnabled As Boolean = False
        ' Determined once per call by polling the panel, then passed to every card formatter.
        CardCountDownEnabled = CheckIfCardCountDownEnabled(SerialNumber, ACUType, AddressOf PollPanelTypeStatus)
        CreateUpdateCardArray = False
        Dim Credential_id As Guid = Guid.Empty

        ' A missing or unparsable ID leaves Credential_id as Guid.Empty; it is bound only when the
        ' text is non-blank.
        Guid.TryParse(thisserverpackagecardid, Credential_id)

        Dim Counter As Long = 0
        ' ReDim with an upper bound gives 45001 or 90001 slots, one more than the row limit used
        ' in @Amount.
        If ExtendedMemory = False Then
            ReDim UpldCardArray(0 To 45000)
        Else
            ReDim UpldCardArray(0 To 90000)
        End If

        Dim SQL As String

        ' With VoidCards set, the query returns either the one requested credential or every
        ' credential flagged Deleted = 1, without the site filter or row cap.
        If VoidCards Then
            SQL = "SELECT Credential.ID, Credential.HexNumber, Credential.Type FROM Credential WITH (NOLOCK) "

            If Not String.IsNullOrWhiteSpace(thisserverpackagecardid) Then
                SQL += "WHERE Credential.ID = @Credential_ID "
            Else
                SQL += "WHERE Credential.Deleted = 1 "
            End If
        Else
            ' TOP (@Amount) caps normal uploads at the panel's capacity. Ordering by
            ' Credential.Number fixes which credentials survive the cap, and only card formats of
            ' type 1 or none are included.
            SQL = "SELECT TOP (@Amount) Credential.ID, Person.GivenName, Person.Surname, Person.IsActive AS PActive, CredentialSettingsBySite.ValidTo, " & _
                    "CredentialSettingsBySite.ValidFrom, Credential.IsActive, Credential.HasLockdownAccess, Credential.HexNumber, Person.Accessibility, " & _
                    "CredentialSettingsBySite.LimitedUses, Credential.Type, CredentialSettingsBySite.IsTemporary, CredentialSettingsBySite.TemporaryGroup_ID, " & _
                    "CredentialSettingsBySite.CredentialNumber, [Credential].PIN " & _
                    "FROM Credential WITH (NOLOCK) " & _
                    "INNER JOIN PersonCredentials WITH (NOLOCK) ON PersonCredentials.Credential_ID = Credential.ID " & _
                    "INNER JOIN Person WITH (NOLOCK) ON Person.ID = PersonCredentials.Person_ID " & _
                    "INNER JOIN CredentialSettingsBySite WITH (NOLOCK) ON CredentialSettingsBySite.Credential_ID = Credential.ID " & _
                    "LEFT JOIN CardFormat WITH (NOLOCK) ON CardFormat.ID = Credential.CardFormat_ID " & _
                    "WHERE CredentialSettingsBySite.Site_ID = @Site_ID " & _
                    "AND Credential.Deleted = 0 " & _
                    "AND (CardFormat.Type = 1 OR Credential.CardFormat_ID IS NULL) "

            If Not String.IsNullOrWhiteSpace(thisserverpackagecardid) Then
                SQL += "AND Credential.ID = @Credential_ID "
            End If

            SQL += "ORDER BY Credential.Number "
        End If

        Dim Persons As New DataTable
        Using sqlComm As Data.Common.DbCommand = DAL.Common.GetNewCommand(SQL, DAL.Common.GetNewConnection)
            sqlComm.Parameters.Add(DAL.Common.CreateParameterWithValue("@Site_ID", DbDataType.UniqueIdentifier, 16, Site_ID))
            sqlComm.Parameters.Add(DAL.Common.CreateParameterWithValue("@Credential_ID", DbDataType.UniqueIdentifier, 16, Credential_id))
            ' All three parameters are always bound, even when the voided-card query uses only one
            ' or none of them.
            sqlComm.Parameters.Add(DAL.Common.CreateParameterWithValue("@Amount", DbDataType.Int, 4, If(ExtendedMemory, 90000, 45000)))
            sqlComm.Connection.Open()
            Using reader As Data.Common.DbDataReader = sqlComm.ExecuteReader()
                Persons.Load(reader)
            End Using
        End Using
        ' Voided cards have no TOP limit, so the array grows to hold every row.
        If Persons.Rows.Count > UBound(UpldCardArray) Then ReDim UpldCardArray(Persons.Rows.Count)

        ' Counter advances only for non-null strings, so array slots stay contiguous and Counter
        ' ends as the number of stored records.
        For Each person As DataRow In Persons.Rows

            Try
                CreateUpdateCardArray = True

                If In17ByteMode Then
                    CardFormatString = Create17ByteCardFormatString(person, Site_ID, SerialNumber, VoidCards, CardCountDownEnabled, Panel_TimeZone)
                Else
                    CardFormatString = CreateCardFormatString(person, Site_ID, SerialNumber, VoidCards, CardCountDownEnabled, Panel_TimeZone)
                End If

                If Not CardFormatString Is Nothing Then
                    UpldCardArray(Counter) = CardFormatString : Counter = Counter + 1
                End If

                ' Fires after any row that leaves Counter at a multiple of 10000, including 0
                ' before the first stored string and repeatedly while rows yield Nothing at such a
                ' count. Each time it sends a status request and reads the reply.
                If Counter Mod 10000 = 0 Then
                    Dim LogData As String, Length As Long
                    Dim ReadStatus As Integer = 0
                    LogData = GsAssembleDataPackage(If(IsCYVORIA, CYVORIA_CHECK_STATUS, CHECK_STATUS), SerialNumber, "")
                    ' The exchange is skipped only when the NIC path is in use and its socket
                    ' reports that it is disconnected.
                    If usingnic AndAlso (Socket.IsConnected = False) Then ReadStatus = -1
                    If ReadStatus <> -1 Then
                        Senddata(LogData, ReadStatus)

                        ' A send status of -3 ends the whole build at once with the result already
                        ' True, leaving later rows out of UpldCardArray.
                        If ReadStatus = -3 Then
                            Exit Function
                        Else
                            ReceiveDataPkg(LogData, Length, ReadStatus, False)
                        End If
                    End If
                End If

            Catch ex As Exception
                WriteSystemLog(Site_ID, SystemTransactionType.Error, "Error gathering Credential Info " & Environment.NewLine & ex.ToString & Environment.NewLine & ex.Message)
            End Try

        Next

    End Function

End Class
