' Runs credential queries and updates against the database through the Common helpers
' GetNewConnection, GetNewCommand, CreateParameterWithValue and GetNewDataAdapter. Every method
' but the last two opens and disposes its own connection; those two run on the connection of a
' transaction the caller supplies. Several methods first check the shared DatabaseState.CanConnect
' flag and return a neutral value (Nothing, False or 0) when it is False. Where opening fails
' inside a Try, they log the exception and set that flag to False, so later guarded calls here
' return early while it stays False. Methods that take lists of IDs build, fill, query and drop a
' #credentialIDs temporary table within one command batch.
Imports System.Data.Common
Imports Valvivio.BaseWebServiceModels
Imports Valvivio.Enums

Namespace DAL
Partial Class Credential
  ''' <summary>
  ''' Returns the BestNumber of every non-deleted credential that has a card format and whose Type
  ''' is not PINOnly. It returns Nothing, not an empty list, when the database is marked unreachable
  ''' or the connection fails. Callers must therefore treat Nothing as unknown and an empty list as
  ''' no matching credentials.
  ''' </summary>
  Friend Shared Function GetBestNumbers() As List(Of String)
    Dim bestNumbers As New List(Of String)
    If Not DatabaseState.CanConnect Then
      Return Nothing
    End If
    Using conn As DbConnection = GetNewConnection()
      Try
        conn.Open()
      Catch ex As Exception
        ErrorManagement.LogError(ex.ToString)
        DatabaseState.CanConnect = False
        Return Nothing
      End Try

      Using comm As DbCommand = GetNewCommand("SELECT BestNumber FROM [Credential] WHERE Deleted = 0 AND Type != @PINOnly AND NOT CardFormat_ID Is NULL", conn)

        ' The enum is sent as an Int parameter, so the filter compares Type against the enum's
        ' underlying integer value.
        comm.Parameters.Add(CreateParameterWithValue("@PINOnly", DbDataType.Int, 4, CredentialType.PINOnly))

        Using dataReader As DbDataReader = comm.ExecuteReader()
          If dataReader.HasRows Then
            While dataReader.Read()
              ' The query has no ORDER BY, so the list follows whatever row order the server
              ' returns.
              bestNumbers.Add(dataReader(0))
            End While
          End If
        End Using
      End Using
    End Using
    Return bestNumbers
  End Function
  ''' <summary>
  ''' Maps a list of credential IDs to the distinct Person_IDs linked to them where the credential
  ''' has PIN = 0, is not deleted, and the person's type has EPlexPersonType above -1. An empty
  ''' input list produces a batch with no inserts and returns an empty list. A connection failure
  ''' returns Nothing. This method does not check CanConnect before trying to connect.
  ''' </summary>
  Public Shared Function EPlexPeopleCredentialsNoPINs(credentialIDs As List(Of Guid)) As List(Of Guid)
    Dim results As New List(Of Guid)
    Dim fillSql As String = "CREATE TABLE #credentialIDs([ID] [uniqueidentifier] NOT NULL); "

    For Each credID As Guid In credentialIDs
      ' Guid.ToString gives the hyphenated form, which SQL Server converts to uniqueidentifier
      ' from the quoted literal. For example, two IDs add two INSERT statements ahead of the
      ' SELECT.
      fillSql &= $"INSERT INTO #credentialIDs (ID) VALUES ('{credID.ToString()}'); "
    Next
    ' DISTINCT collapses a person who holds several matching credentials to one row. The DROP runs
    ' in the same batch, after the SELECT, so the temporary table does not stay on the session.
    fillSql &= "SELECT DISTINCT(pc.Person_ID) " &
        "FROM PersonCredentials pc " &
        "INNER JOIN [Credential] cred ON cred.ID = pc.Credential_ID " &
        "INNER JOIN #credentialIDs ON #credentialIDs.ID = cred.ID " &
        "INNER JOIN [Person] p ON p.ID = pc.Person_ID " &
        "INNER JOIN [PersonType] pt ON pt.ID = p.PersonType_ID " &
        "WHERE cred.PIN = 0 AND Cred.Deleted = 0 AND pt.EPlexPersonType > -1; DROP TABLE #credentialIDs;"
    Using connection As DbConnection = GetNewConnection()
      Try
        connection.Open()
      Catch ex As Exception
        ErrorManagement.LogError(ex.ToString)
        DatabaseState.CanConnect = False
        Return Nothing
      End Try
      ' CREATE, INSERT, SELECT and DROP all run as one command, so the temporary table exists for
      ' exactly this batch. The reader's rows come from the SELECT, the only statement here that
      ' returns a result set.
      Using command As DbCommand = GetNewCommand(fillSql, connection, 0)
        Using dataReader As DbDataReader = command.ExecuteReader()
          If dataReader.HasRows Then
            While dataReader.Read
              results.Add(dataReader("Person_ID"))
            End While
          End If
        End Using
      End Using
    End Using
    Return results
  End Function
  ''' <summary>
  ''' Returns True when at least one CredentialSiteGroups row ties the credential to this group at
  ''' this site. Fill creates Tables(0) from the query's schema even when no rows match, so the
  ''' Count test works on an empty result.
  ''' </summary>
  Public Shared Function IsEnrolledInGroup(credentialID As Guid, siteID As Guid, groupID As Guid) As Boolean
    If Not DatabaseState.CanConnect Then
      Return False
    End If
    Dim ds As New DataSet
    Using connection As DbConnection = GetNewConnection()
      Using command As DbCommand = GetNewCommand("SELECT Credential_ID FROM CredentialSiteGroups WHERE Credential_ID=@Credential_ID AND Site_ID=@Site_ID AND Group_ID=@Group_ID", connection)
        command.Parameters.Add(CreateParameterWithValue("@Credential_ID", DbDataType.UniqueIdentifier, 16, credentialID))
        command.Parameters.Add(CreateParameterWithValue("@Site_ID", DbDataType.UniqueIdentifier, 16, siteID))
        command.Parameters.Add(CreateParameterWithValue("@Group_ID", DbDataType.UniqueIdentifier, 16, groupID))
        ' All parameters are added before Open. On failure, the early Return still disposes the
        ' command and connection through their Using blocks.
        Try
          connection.Open()
        Catch ex As Exception
          ErrorManagement.LogError(ex.ToString)
          DatabaseState.CanConnect = False
          Return False
        End Try
        Using adapter As DbDataAdapter = GetNewDataAdapter(command)
          adapter.Fill(ds)
        End Using
      End Using
    End Using
    If ds.Tables(0).Rows.Count > 0 Then
      Return True
    Else
      Return False
    End If
  End Function
  ''' <summary>
  ''' Counts the credential's group assignments at the site. COUNT(Group_ID) skips NULL Group_ID
  ''' values and always yields one row, so no matches gives 0. When CanConnect is False or Open
  ''' fails, Return Nothing in an Integer function yields 0. Callers therefore cannot tell a failure
  ''' apart from zero groups.
  ''' </summary>
  Public Shared Function GetTotalGroups(credentialID As Guid, siteID As Guid) As Integer
    If Not DatabaseState.CanConnect Then
      Return Nothing
    End If
    Dim ds As New DataSet
    Using connection As DbConnection = GetNewConnection()
      Using command As DbCommand = GetNewCommand("SELECT COUNT(Group_ID) FROM CredentialSiteGroups WHERE Credential_ID=@Credential_ID AND Site_ID=@Site_ID", connection)
        command.Parameters.Add(CreateParameterWithValue("@Credential_ID", DbDataType.UniqueIdentifier, 16, credentialID))
        command.Parameters.Add(CreateParameterWithValue("@Site_ID", DbDataType.UniqueIdentifier, 16, siteID))
        Try
          connection.Open()
        Catch ex As Exception
          ErrorManagement.LogError(ex.ToString)
          DatabaseState.CanConnect = False
          Return Nothing
        End Try
        Using adapter As DbDataAdapter = GetNewDataAdapter(command)
          adapter.Fill(ds)
        End Using
      End Using
    End Using
    ' Example: three matching rows with non-NULL Group_IDs produce a scalar of 3, which CInt
    ' returns.
    Return CInt(ds.Tables(0).Rows(0)(0))
  End Function
  ''' <summary>
  ''' Follows the same pattern as IsEnrolledInGroup without the group filter. It returns True when
  ''' the credential has any group row at the site.
  ''' </summary>
  Public Shared Function IsEnrolledInSite(credentialID As Guid, siteID As Guid) As Boolean
    If Not DatabaseState.CanConnect Then
      Return False
    End If
    Dim ds As New DataSet
    Using connection As DbConnection = GetNewConnection()
      Using command As DbCommand = GetNewCommand("SELECT Credential_ID FROM CredentialSiteGroups WHERE Credential_ID=@Credential_ID AND Site_ID=@Site_ID", connection)
        command.Parameters.Add(CreateParameterWithValue("@Credential_ID", DbDataType.UniqueIdentifier, 16, credentialID))
        command.Parameters.Add(CreateParameterWithValue("@Site_ID", DbDataType.UniqueIdentifier, 16, siteID))
        Try
          connection.Open()
        Catch ex As Exception
          ErrorManagement.LogError(ex.ToString)
          DatabaseState.CanConnect = False
          Return False
        End Try
        Using adapter As DbDataAdapter = GetNewDataAdapter(command)
          adapter.Fill(ds)
        End Using
      End Using
    End Using
    If ds.Tables(0).Rows.Count > 0 Then
      Return True
    Else
      Return False
    End If
  End Function
  ''' <summary>
  ''' Returns True when the first person row linked to the credential has a PersonType whose
  ''' EpLexPersonType is zero or more. With the LEFT JOINs, a link to a missing person or type
  ''' yields DBNull, which leaves the result False. TOP 1 has no ORDER BY, so for a credential
  ''' linked to several people only one of them decides. Open is not wrapped here, so a connection
  ''' failure throws to the caller and CanConnect is not changed.
  ''' </summary>
  Public Shared Function CredentialForEplexPerson(credentialID As Guid) As Boolean
    If Not DatabaseState.CanConnect Then
      Return False
    End If
    Dim retVal As Boolean
    Using connection As DbConnection = GetNewConnection()
      connection.Open()
      Using command As DbCommand = GetNewCommand("SELECT TOP 1 PersonType.EpLexPersonType FROM PersonCredentials LEFT JOIN Person ON PersonCredentials.Person_ID = Person.ID LEFT JOIN PersonType ON Person.PersonType_ID = PersonType.ID WHERE Credential_ID=@Credential_ID", connection)
        command.Parameters.Add(CreateParameterWithValue("@Credential_ID", DbDataType.UniqueIdentifier, 16, credentialID))
        Using dataReader As DbDataReader = command.ExecuteReader()
          If dataReader.HasRows Then
            dataReader.Read()
            If Not IsDBNull(dataReader(0)) Then
              ' The comparison is late-bound on the Object value. Example: -1 gives False, while 0
              ' or 2 gives True.
              If dataReader(0) >= 0 Then
                retVal = True
              End If
            End If
          End If
        End Using
      End Using
    End Using
    Return retVal
  End Function
  ''' <summary>
  ''' Returns True when any credential in the list is linked to a person whose type has
  ''' EPlexPersonType above -1. For integer values, that test matches the &gt;= 0 test in
  ''' CredentialForEplexPerson. The batch uses the same temporary-table pattern as
  ''' EPlexPeopleCredentialsNoPINs. An empty list returns False.
  ''' </summary>
  Public Shared Function CredentialListContainsEPlexPeople(credentialIDs As List(Of Guid)) As Boolean
    If Not DatabaseState.CanConnect Then
      Return False
    End If
    Dim retVal As Boolean = False
    Dim sql As String = "CREATE TABLE #credentialIDs([ID] [uniqueidentifier] NOT NULL); "

    For Each credID In credentialIDs
      sql &= $"INSERT INTO #credentialIDs (id) VALUES('{credID.ToString}'); "
    Next
    ' Inner joins drop credentials with no person or person type. Only whether a row exists
    ' matters, so TOP 1 stops at the first match.
    sql &= "SELECT TOP 1 PersonType.EpLexPersonType FROM PersonCredentials INNER JOIN Person ON PersonCredentials.Person_ID = Person.ID INNER JOIN PersonType ON Person.PersonType_ID = PersonType.ID INNER JOIN #credentialIDs c ON c.ID = PersonCredentials.Credential_ID WHERE PersonType.EPlexPersonType > -1; "

    ' Dropping the table in the same batch keeps #credentialIDs from remaining on the session
    ' after this command.
    sql &= "DROP TABLE #credentialIDs; "

    Using connection As DbConnection = GetNewConnection()
      connection.Open()
      Using command As DbCommand = GetNewCommand(sql, connection, 0)
        Using dataReader As DbDataReader = command.ExecuteReader()
          ' No row is read. HasRows on the SELECT's result set is the whole answer.
          retVal = dataReader.HasRows
        End Using
      End Using
    End Using
    Return retVal
  End Function
  ''' <summary>
  ''' Returns True when the site's count of non-deleted credentials in CredentialSettingsBySite has
  ''' reached its limit. The limit is 90000 when the site's ExtendedMemory is 1 and 45000 otherwise.
  ''' A missing Site row or a NULL flag makes the first IF unknown and falls to the ELSE branch.
  ''' Example: ExtendedMemory 0 with 45000 such rows selects 1, giving True; ExtendedMemory 1 with
  ''' the same count selects 0, giving False.
  ''' </summary>
  Friend Shared Function MaxCredentialsPerSiteReached(siteID As Guid) As Boolean
    If Not DatabaseState.CanConnect Then
      Return False
    End If
    Dim ds As New DataSet
    Using connection As DbConnection = GetNewConnection()

      ' Deleted = 0 sits in the WHERE clause. Settings rows whose Credential is missing therefore
      ' have a NULL Deleted and are excluded, just as an inner join would exclude them.
      Using command As DbCommand = GetNewCommand(
          "IF (SELECT ExtendedMemory FROM Site WHERE ID=@Site_ID) = 1 " &
            "IF (SELECT COUNT(Credential_ID) FROM CredentialSettingsBySite LEFT JOIN Credential ON Credential.ID = CredentialSettingsBySite.Credential_ID WHERE Site_ID=@Site_ID AND Deleted = 0) >= 90000 SELECT 1 ELSE SELECT 0 " &
            "ELSE " &
            "IF (SELECT COUNT(Credential_ID) FROM CredentialSettingsBySite LEFT JOIN Credential ON Credential.ID = CredentialSettingsBySite.Credential_ID WHERE Site_ID=@Site_ID AND Deleted = 0) >= 45000 SELECT 1 ELSE SELECT 0 ", connection)

        command.Parameters.Add(CreateParameterWithValue("@Site_ID", DbDataType.UniqueIdentifier, 16, siteID))
        Try
          connection.Open()
        Catch ex As Exception
          ErrorManagement.LogError(ex.ToString)
          DatabaseState.CanConnect = False
          Return False
        End Try
        Using adapter As DbDataAdapter = GetNewDataAdapter(command)
          adapter.Fill(ds)
        End Using
      End Using
    End Using
    ' Each IF branch selects exactly one value, so Rows(0) always exists when the batch succeeds.
    If ds.Tables(0).Rows(0)(0) = 1 Then
      Return True
    Else
      Return False
    End If
  End Function
  ''' <summary>
  ''' Returns True when the non-deleted credential belongs to an IsEPlex group at a site where it
  ''' also has CredentialSettingsBySite settings. The credential must also be linked to a person
  ''' whose type has EPlexPersonType above -1. Joining csg.Site_ID to csbs.Site_ID requires the
  ''' group assignment and the settings to be for the same site. There is no CanConnect check, and
  ''' connection failures propagate to the caller.
  ''' </summary>
  Public Shared Function CheckIfCredentialHasEPlexGroup(ByVal credentialID As Guid) As Boolean

    Dim retVal As Boolean = False
    Using connection As DbConnection = Common.GetNewConnection()
      connection.Open()

      Using command As DbCommand = Common.GetNewCommand("SELECT TOP 1 csbs.Credential_ID " &
                                                        " FROM [CredentialSettingsBySite] csbs " &
                                                        "INNER JOIN [Credential] ON [Credential].ID = CSBS.Credential_ID " &
                                                        "INNER JOIN [CredentialSiteGroups] csg on csg.Credential_ID = [Credential].ID AND csg.Site_ID = csbs.Site_ID " &
                                                        "INNER JOIN [Group] grp ON grp.ID = csg.Group_ID " &
                                                        "INNER JOIN [PersonCredentials] pc ON pc.Credential_ID = [Credential].ID " &
                                                        "INNER JOIN [Person] p ON p.ID = pc.Person_ID " &
                                                        "INNER JOIN [PersonType] pt ON pt.ID = p.PersonType_ID " &
                                                        "WHERE [Credential].ID = @Credential_ID AND grp.IsEPlex = 1 AND pt.EPlexPersonType > -1 AND [Credential].Deleted = 0 ", connection)

        command.Parameters.Add(Common.CreateParameterWithValue("@Credential_ID", Enums.DbDataType.UniqueIdentifier, 16, credentialID))
        Using dataReader As DbDataReader = command.ExecuteReader()
          retVal = dataReader.HasRows

        End Using
      End Using
    End Using
    Return retVal
  End Function
  ''' <summary>
  ''' Returns True only when the credential row exists and its PIN is a non-NULL value above zero. A
  ''' missing row, a NULL PIN or 0 gives False. The Deleted flag is not checked here.
  ''' </summary>
  Public Shared Function CheckIfCredentialHasPIN(ByVal credentialID As Guid) As Boolean

    Dim retVal As Boolean = False
    Using connection As DbConnection = Common.GetNewConnection()
      connection.Open()

      Using command As DbCommand = Common.GetNewCommand("SELECT TOP 1 PIN " &
                                                        "FROM [Credential] " &
                                                        "WHERE ID = @Credential_ID ", connection)

        command.Parameters.Add(Common.CreateParameterWithValue("@Credential_ID", Enums.DbDataType.UniqueIdentifier, 16, credentialID))
        Using dataReader As DbDataReader = command.ExecuteReader()
          If dataReader.HasRows Then
            dataReader.Read()
            If Not IsDBNull(dataReader("PIN")) Then
              If dataReader("PIN") > 0 Then
                retVal = True
              End If
            End If
          End If
        End Using
      End Using
    End Using
    Return retVal
  End Function
  ''' <summary>
  ''' Returns True when any CommandCards row has either input value in either HexNumber or
  ''' EPlexHexNumber. Swapping the two arguments therefore gives the same result. Both values are
  ''' sent as NVarChar(50) parameters.
  ''' </summary>
  Public Shared Function CheckIfCommandCard(hexValue As String, ePlexHexValue As String) As Boolean
    Dim retVal As Boolean = False
    Using connection As DbConnection = Common.GetNewConnection()
      connection.Open()

      Using command As DbCommand = Common.GetNewCommand("SELECT TOP 1 * FROM CommandCards WHERE HexNumber = @hexValue OR EPlexHexNumber = @hexValue OR HexNumber = @ePlexHexValue OR EPlexHexNumber = @ePlexHexValue", connection)

        command.Parameters.Add(Common.CreateParameterWithValue("@hexValue", Enums.DbDataType.NVarChar, 50, hexValue))
        command.Parameters.Add(Common.CreateParameterWithValue("@ePlexHexValue", Enums.DbDataType.NVarChar, 50, ePlexHexValue))
        Using dataReader As DbDataReader = command.ExecuteReader()
          retVal = dataReader.HasRows
        End Using
      End Using
    End Using
    Return retVal
  End Function
  ''' <summary>
  ''' Calls the GetIssueCode stored procedure and returns the first column of the last row it
  ''' yields. It returns -1 when the procedure returns no rows.
  ''' </summary>
  Public Shared Function GetIssueCode(cardNumber As String, siteID As Guid) As Integer
    Dim issueCode As Integer = -1
    Using connection As DbConnection = Common.GetNewConnection()
      connection.Open()

      Using command As DbCommand = Common.GetNewCommand("GetIssueCode", connection)
        command.Parameters.Add(Common.CreateParameterWithValue("@CardNumber", Enums.DbDataType.NVarChar, 50, cardNumber))
        command.Parameters.Add(Common.CreateParameterWithValue("@Site_ID", Enums.DbDataType.UniqueIdentifier, 16, siteID))
        ' CommandType only has to be set before ExecuteReader, so setting it after the parameters
        ' are added is enough.
        command.CommandType = CommandType.StoredProcedure
        Using dataReader As DbDataReader = command.ExecuteReader()
          If dataReader.HasRows Then
            While dataReader.Read()
              ' Each row overwrites issueCode, so when several rows come back the last one wins.
              issueCode = dataReader(0)
            End While
          End If
        End Using
      End Using
    End Using
    Return issueCode
  End Function
  ''' <summary>
  ''' Runs the UpdateIssueCode procedure and returns True when ExecuteNonQuery reports at least one
  ''' affected row. With SQL Server, a procedure that sets NOCOUNT ON makes ExecuteNonQuery return
  ''' -1, which reads as False here.
  ''' </summary>
  Public Shared Function UpdateIssueCode(credentialID As Guid, personID As Guid, siteID As Guid, issueCode As Integer, LastUpdateBy As Guid) As Boolean
    Using connection As DbConnection = Common.GetNewConnection()
      connection.Open()

      Using command As DbCommand = Common.GetNewCommand("UpdateIssueCode", connection)
        command.Parameters.Add(Common.CreateParameterWithValue("@Credential_ID", Enums.DbDataType.UniqueIdentifier, 16, credentialID))
        command.Parameters.Add(Common.CreateParameterWithValue("@Person_ID", Enums.DbDataType.UniqueIdentifier, 16, personID))
        command.Parameters.Add(Common.CreateParameterWithValue("@Site_ID", Enums.DbDataType.UniqueIdentifier, 16, siteID))
        command.Parameters.Add(Common.CreateParameterWithValue("@IssueCode", Enums.DbDataType.Int, 4, issueCode))
        command.Parameters.Add(Common.CreateParameterWithValue("@LastUpdateBy", Enums.DbDataType.UniqueIdentifier, 16, LastUpdateBy))
        command.CommandType = CommandType.StoredProcedure
        ' Returning inside the Using blocks still disposes the command and the connection.
        Return command.ExecuteNonQuery > 0
      End Using
    End Using
  End Function
  ''' <summary>
  ''' Returns the value from the GetLastEncoded procedure's last row, or Nothing when there are no
  ''' rows or that value is DBNull.
  ''' </summary>
  Public Shared Function GetLastEncoded(cardNumber As String, siteID As Guid) As Date?
    Dim lastEncoded As Date? = Nothing
    Using connection As DbConnection = Common.GetNewConnection()
      connection.Open()

      Using command As DbCommand = Common.GetNewCommand("GetLastEncoded", connection)
        command.Parameters.Add(Common.CreateParameterWithValue("@CardNumber", Enums.DbDataType.NVarChar, 50, cardNumber))
        command.Parameters.Add(Common.CreateParameterWithValue("@Site_ID", Enums.DbDataType.UniqueIdentifier, 16, siteID))
        command.CommandType = CommandType.StoredProcedure
        Using dataReader As DbDataReader = command.ExecuteReader()
          If dataReader.HasRows Then
            While dataReader.Read()
              ' The IsDBNull test maps DBNull to an empty Date? before any conversion to Date is
              ' attempted.
              lastEncoded = If(IsDBNull(dataReader(0)), CType(Nothing, Date?), dataReader(0))
            End While
          End If
        End Using
      End Using
    End Using
    Return lastEncoded
  End Function
  ''' <summary>
  ''' Uses the same True-when-rows-affected contract as UpdateIssueCode, applied to the
  ''' UpdateLastEncoded procedure.
  ''' </summary>
  Public Shared Function UpdateLastEncoded(credentialID As Guid, personID As Guid, siteID As Guid, LastUpdateBy As Guid) As Boolean
    Using connection As DbConnection = Common.GetNewConnection()
      connection.Open()
      Using command As DbCommand = Common.GetNewCommand("UpdateLastEncoded", connection)
        command.Parameters.Add(Common.CreateParameterWithValue("@Person_ID", Enums.DbDataType.UniqueIdentifier, 16, personID))
        command.Parameters.Add(Common.CreateParameterWithValue("@Credential_ID", Enums.DbDataType.UniqueIdentifier, 16, credentialID))
        command.Parameters.Add(Common.CreateParameterWithValue("@Site_ID", Enums.DbDataType.UniqueIdentifier, 16, siteID))
        command.Parameters.Add(Common.CreateParameterWithValue("@LastUpdateBy", Enums.DbDataType.UniqueIdentifier, 16, LastUpdateBy))
        command.CommandType = CommandType.StoredProcedure
        Return command.ExecuteNonQuery > 0
      End Using
    End Using
  End Function
  ''' <summary>
  ''' Returns the credential ID that the procedure reports for this BestNumber and issue code at the
  ''' site. It returns Guid.Empty when no row comes back, and the last row read wins when there are
  ''' several.
  ''' </summary>
  Public Shared Function GetCredentialAssignedToIssueCode(bestCardNumber As Integer, issueCode As Integer, siteID As Guid) As Guid
    Dim credentialID As Guid = Guid.Empty
    Using connection As DbConnection = Common.GetNewConnection()
      connection.Open()

      Using command As DbCommand = Common.GetNewCommand("GetCredentialAssignedToIssueCode", connection)
        command.Parameters.Add(Common.CreateParameterWithValue("@Site_ID", Enums.DbDataType.UniqueIdentifier, 16, siteID))
        command.Parameters.Add(Common.CreateParameterWithValue("@IssueCode", Enums.DbDataType.Int, 4, issueCode))
        command.Parameters.Add(Common.CreateParameterWithValue("@BestNumber", Enums.DbDataType.Int, 4, bestCardNumber))
        command.CommandType = CommandType.StoredProcedure
        Using dataReader As DbDataReader = command.ExecuteReader()
          If dataReader.HasRows Then
            While dataReader.Read()
              credentialID = dataReader(0)
            End While
          End If
        End Using
      End Using
    End Using
    Return credentialID
  End Function


  ''' <summary>
  ''' This function returns a datatable containing door and door group names for all door group assignment that fall within the best card number range for the given best number and site.
  ''' </summary>
  ''' <param name="cardNumber">card number to get assigned Best doors for</param>
  ''' <param name="cardFormat">card format of card passed</param>
  ''' <param name="site">The site that doors belong too, and site to pull doors for</param>
  Public Shared Function GetAssignedBestRooms(cardNumber As Integer, cardFormat As Global.Valvivio.CardFormat, site As Valvivio.Site) As DataTable
    Dim doorDataTable As New DataTable
    ' With no card format, the table is returned with no columns and no rows, because the columns
    ' are only added after this check.
    If cardFormat Is Nothing Then Return doorDataTable

    With doorDataTable
      ' Defining these columns before Fill lets the adapter load result columns with matching
      ' names into them. By the adapter's default schema handling, any other result columns are
      ' added to the table.
      .Columns.Add("BestDoorName", GetType(String))
      .Columns.Add("BestDoorGroupName", GetType(String))
    End With

    Using conn As DbConnection = GetNewConnection()
      conn.Open()

      Using comm As DbCommand = GetNewCommand("GetBestCardDoorAssignments", conn)
        comm.Parameters.Add(CreateParameterWithValue("@CredentialNumber", DbDataType.Int, 4, cardNumber))
        comm.Parameters.Add(CreateParameterWithValue("@cardFormatID", DbDataType.UniqueIdentifier, 16, cardFormat.ID))
        ' This method always passes BestDoorGroupGSeries as the door group type.
        comm.Parameters.Add(CreateParameterWithValue("@doorGroupType", DbDataType.Int, 4, DoorGroupType.BestDoorGroupGSeries))
        ' site must not be Nothing, because its ID is read here without a check.
        comm.Parameters.Add(CreateParameterWithValue("@siteID", DbDataType.UniqueIdentifier, 16, site.ID))
        comm.CommandType = CommandType.StoredProcedure

        ' Here the adapter is created without a command and given comm as its SelectCommand,
        ' unlike the GetNewDataAdapter(command) calls above.
        Using adapter = GetNewDataAdapter()
          adapter.SelectCommand = comm
          adapter.Fill(doorDataTable)
        End Using
      End Using
    End Using
    Return doorDataTable
  End Function

  ''' <summary>
  ''' Loads full Credential rows for the person's active, non-deleted credentials that belong, at
  ''' the site, to a group with a JalvaroAccessTemplate_ID. DISTINCT removes duplicates when one
  ''' credential sits in several such groups. The method runs on the caller's transaction and that
  ''' transaction's connection, which must already be open; it neither opens nor closes the
  ''' connection.
  ''' </summary>
  Friend Shared Function JalvaroPersonCredentialsInSite(personID As Guid, siteID As Guid, transaction As DbTransaction) As DataTable
    Dim sqlJalvaroPacks As String = "SELECT DISTINCT [Credential].* " &
    "FROM [Credential] " &
    "INNER Join PersonCredentials On PersonCredentials.Credential_ID = [Credential].ID " &
    "INNER JOIN CredentialSiteGroups csg On csg.Credential_ID = [Credential].ID " &
    "INNER Join [Group] grp On grp.ID = csg.Group_ID " &
    "WHERE csg.Site_ID = @Site_ID AND grp.JalvaroAccessTemplate_ID Is Not NULL AND PersonCredentials.Person_ID = @Person_ID AND [Credential].Deleted = 0 AND [Credential].IsActive = 1"
    Dim resultTable As New DataTable
    Using comm As DbCommand = GetNewCommand(sqlJalvaroPacks, transaction.Connection)
      ' With SQL Server providers, a command on a connection that has a pending local transaction
      ' must carry that transaction, or execution fails.
      comm.Transaction = transaction
      comm.Parameters.Add(CreateParameterWithValue("@Site_ID", DbDataType.UniqueIdentifier, 16, siteID))
      comm.Parameters.Add(CreateParameterWithValue("@Person_ID", DbDataType.UniqueIdentifier, 16, personID))
      Using reader = comm.ExecuteReader
        ' Load reads the schema and all rows. Disposing the reader frees the connection for the
        ' caller's next command in the transaction.
        resultTable.Load(reader)
      End Using
    End Using
    Return resultTable
  End Function

  ''' <summary>
  ''' Runs the named stored procedure inside the caller's transaction, so its work commits or rolls
  ''' back together with the caller's other steps. The connection must already be open. UpdateType
  ''' is sent as a one-character NVarChar, and nothing is read back.
  ''' </summary>
  Friend Shared Sub CredentialPackagesForSitesNotAssignedToPrincipal(CredentialID As Guid, PrincipalID As Guid, UpdateType As String, Priority As Integer, transaction As DbTransaction)
    Using comm As DbCommand = GetNewCommand("sp_CredentialPackagesForSitesNotAssignedToPrincipal", transaction.Connection)
      comm.Transaction = transaction
      comm.Parameters.Add(CreateParameterWithValue("@Credential_ID", DbDataType.UniqueIdentifier, 16, CredentialID))
      comm.Parameters.Add(CreateParameterWithValue("@Principal_ID", DbDataType.UniqueIdentifier, 16, PrincipalID))
      comm.Parameters.Add(CreateParameterWithValue("@UpdateType", DbDataType.NVarChar, 1, UpdateType))
      comm.Parameters.Add(CreateParameterWithValue("@Priority", DbDataType.Int, 4, Priority))
      comm.CommandType = CommandType.StoredProcedure
      comm.ExecuteNonQuery()

    End Using
  End Sub

End Class
End Namespace
