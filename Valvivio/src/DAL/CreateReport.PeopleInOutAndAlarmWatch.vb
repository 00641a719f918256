' Builds and runs the SQL for three people reports: presence at sites over a date range, current
' status since a look-back time with search filters, and an alarm-watch check of who was or was
' not last seen at chosen readers. Each function opens its own connection through Common, returns
' Nothing if it cannot open it, assembles the query text from fragments picked by its arguments
' and fills a DataTable through a data adapter. ID lists become IN clauses with one generated
' placeholder per value, bound in the same index order as the list. Sightings come from
' PersonLastSeen through a LEFT OUTER JOIN on a date-filtered derived table, so people with no
' sighting in the window can still appear with empty sighting columns.
Imports System
Imports System.Data.Common
Imports System.Text
Imports System.Threading
Imports Valvivio.ApplicationSettings
Imports Valvivio.Enums

Namespace DAL
    Partial Friend Class CreateReport

#Region "Accesso"

        ''' <summary>
        ''' Returns one row per person credentialed at any of the given sites, with their last
        ''' sighting between startDate and endDate, or Nothing when the connection cannot be opened.
        ''' A non-empty peopleIDs narrows the person set; the remaining arguments only add a
        ''' direction filter or change the content of selected columns.
        ''' </summary>
        Friend Shared Function PeopleInOut(ByVal siteIDs As List(Of Guid), ByVal peopleIDs As List(Of Guid), ByVal startDate As DateTime, ByVal endDate As DateTime, ByVal direction As Integer, ByVal includePersonType As Boolean, ByVal commonOptionalFieldIDs As List(Of Guid), ByVal printMiddleName As Boolean) As DataTable
            Dim whereClause As String = String.Empty
            ' Direction codes map as 1 to Reader.Direction 0, 2 to Direction 1 and 3 to NULL; 0 or
            ' any other value adds no filter. Because Reader is left-joined, code 3 also matches
            ' people with no sighting in the range, whose joined reader columns are NULL.
            Select Case direction
                Case 1
                    whereClause = "AND Reader.Direction = 0"
                Case 2
                    whereClause = "AND Reader.Direction = 1"
                Case 3
                    whereClause = "AND Reader.Direction IS NULL"
                Case 0
            End Select
            'Prepare the IN string with as many parameters as sites we have
            Dim sArrayParams = siteIDs.Select(Function(s, i) "@ID" & i.ToString).ToArray()
            ' One placeholder per site, e.g. three sites give "@ID0,@ID1,@ID2"; the values are
            ' bound later by the same index, so @IDi always receives siteIDs(i).
            Dim sLengthParams = sArrayParams.Length
            Dim sInClauseParams = String.Join(",", sArrayParams)
            'Prepare the IN string with as many parameters as peopleIDs we have
            Dim pArrayParams = peopleIDs.Select(Function(p, i) "@PersonID" & i.ToString).ToArray()
            ' Person placeholders use their own prefix so they cannot collide with the site
            ' placeholders in the same command.
            Dim pLengthParams = pArrayParams.Length
            Dim pInClauseParams = String.Join(",", pArrayParams)
            'Check if PersonType column is selected
            Dim cPersonType = ", '' AS PersonType "
            ' Both branches produce a PersonType column, so the result has the same columns
            ' whichever way the flag is set.
            If includePersonType Then
                cPersonType = ", (SELECT PersonType.Name FROM Person p JOIN PersonType ON Person.PersonType_ID = PersonType.ID WHERE Person.ID = p.ID) AS PersonType "
            End If

            Dim peopleIn As New DataTable

            Using sqlConnection As DbConnection = Common.GetNewConnection
                If Not Common.OpenConnection(sqlConnection) Then
                    Return Nothing
                End If

                Using sqlCommand As DbCommand = Common.GetNewCommand

                    ' The default keeps OptionalField1 and OptionalField2 present as empty
                    ' strings. Only a count of exactly 1 or 2 fills them; an empty list or three
                    ' or more ids leaves both blank.
                    Dim cOptionalField1 = "'' AS OptionalField1, '' AS OptionalField2 "
                    Select Case commonOptionalFieldIDs.Count
                        Case 1
                            cOptionalField1 = "(SELECT OptionalField.Name + ': ' + Value FROM OptionalField JOIN PersonOptionalFields ON OptionalField.ID = PersonOptionalFields.OptionalField_ID WHERE OptionalField_ID = @cof1 AND Person_ID = Person.ID) AS OptionalField1, '' AS OptionalField2 "
                            sqlCommand.Parameters.Add(Common.CreateParameterCheckValue("@cof1", DbDataType.UniqueIdentifier, commonOptionalFieldIDs(0)))
                        Case 2
                            ' Each subquery yields "Name: Value" for one optional field of the
                            ' current person, e.g. field "Department" with value "Sales" gives
                            ' "Department: Sales".
                            cOptionalField1 = "(SELECT OptionalField.Name + ': ' + Value FROM OptionalField JOIN PersonOptionalFields ON OptionalField.ID = PersonOptionalFields.OptionalField_ID WHERE OptionalField_ID = @cof1 AND Person_ID = Person.ID) AS OptionalField1, " &
                            "(SELECT OptionalField.Name + ': ' + Value FROM OptionalField JOIN PersonOptionalFields ON OptionalField.ID = PersonOptionalFields.OptionalField_ID WHERE OptionalField_ID = @cof2 AND Person_ID = Person.ID) AS OptionalField2 "
                            sqlCommand.Parameters.Add(Common.CreateParameterCheckValue("@cof1", DbDataType.UniqueIdentifier, commonOptionalFieldIDs(0)))
                            sqlCommand.Parameters.Add(Common.CreateParameterCheckValue("@cof2", DbDataType.UniqueIdentifier, commonOptionalFieldIDs(1)))
                    End Select

                    ' DISTINCT collapses duplicate rows that arise when a person holds several
                    ' credentials valid at the selected sites. PersonLetter is the upper-cased
                    ' first letter of the surname and is the first sort key, grouping the report
                    ' alphabetically.
                    Dim commandText As String = String.Format("SELECT DISTINCT Person.ID AS PersonID, UPPER(LEFT(Person.Surname, 1)) AS PersonLetter, Person.Surname, Person.MiddleName, Person.GivenName, {0} AS PersonName, " &
                        "Person.IsActive, PersonLastSeen.LastSeen, Reader.Direction, ", GetPersonName(printMiddleName))

                    ' With EPlexVisible, the door name comes from the Door and DoorReaders chain
                    ' when PersonLastSeen.Reader_ID exists in Reader, otherwise the same id is
                    ' looked up in EPlexDoor; without it only the Door chain is used, so ids that
                    ' are not readers give NULL.
                    If Global.Valvivio.ApplicationSettings.AppSettings.EPlexVisible Then
                        commandText &= "(    CASE WHEN EXISTS (       SELECT * FROM Reader WHERE ID = PersonLastSeen.Reader_ID)    THEN        (SELECT Door.Name FROM Door INNER JOIN DoorReaders ON DoorReaders.Door_ID = Door.ID         INNER JOIN Reader ON Reader.ID = DoorReaders.Reader_ID         WHERE Reader.ID = PersonLastSeen.Reader_ID)" &
                             "    ELSE (SELECT Name FROM EPlexDoor WHERE ID = PersonLastSeen.Reader_ID)  END) AS DoorName, "

                    Else
                        commandText &= "(SELECT Door.Name FROM Door INNER JOIN DoorReaders ON DoorReaders.Door_ID = Door.ID " &
                        "    INNER JOIN Reader ON Reader.ID = DoorReaders.Reader_ID     WHERE Reader.ID = PersonLastSeen.Reader_ID) AS DoorName, "
                    End If

                    ' The site placeholders {2} appear twice: once limiting the sightings subquery
                    ' to those sites and once limiting people to credentials configured there,
                    ' both bound to the same @ID parameters. Sightings are filtered inside the
                    ' derived table rather than in WHERE, so a person unseen in the range still
                    ' yields a row with NULL LastSeen, DoorName and SiteName.
                    commandText &= String.Format("(SELECT [Site].Name FROM [Site] WHERE Site.ID = PersonLastSeen.Site_ID) AS SiteName, {0} {1} " &
                        "FROM PersonCredentials " &
                        "INNER JOIN Person ON Person.ID = PersonCredentials.Person_ID " &
                        "INNER JOIN CredentialSettingsBySite ON CredentialSettingsBySite.Credential_ID = PersonCredentials.Credential_ID " &
                        "LEFT OUTER JOIN (SELECT PersonLastSeen.* FROM PersonLastSeen " &
                        "    WHERE PersonLastSeen.LastSeen BETWEEN @StartDate AND @EndDate AND PersonLastSeen.Site_ID IN ({2})) " &
                        "      PersonLastSeen ON PersonLastSeen.Person_ID = Person.ID " &
                        "LEFT OUTER JOIN Reader ON Reader.ID = PersonLastSeen.Reader_ID " &
                        "WHERE Person.Deleted = 0 " &
                        "AND CredentialSettingsBySite.Site_ID IN ({2}) {3} ", cOptionalField1, cPersonType, sInClauseParams, whereClause)

                    ' An empty peopleIDs list adds no person filter, so every non-deleted person
                    ' credentialed at the sites is reported.
                    If peopleIDs.Count > 0 Then
                        commandText &= String.Format("AND Person.ID IN ({0}) ", pInClauseParams)

                        For j = 0 To pLengthParams - 1
                            sqlCommand.Parameters.Add(Common.CreateParameterCheckValue(pArrayParams(j), DbDataType.UniqueIdentifier, peopleIDs(j)))
                        Next
                    End If

                    ' ORDER BY is appended last because every AND condition above must come before
                    ' it.
                    commandText &= "ORDER BY PersonLetter, Person.Surname, Person.GivenName, Person.MiddleName"

                    For i = 0 To sLengthParams - 1
                        sqlCommand.Parameters.Add(Common.CreateParameterCheckValue(sArrayParams(i), DbDataType.UniqueIdentifier, siteIDs(i)))
                    Next
                    ' Both bounds pass through ConvertDateToUTCDate before binding; BETWEEN keeps
                    ' sightings equal to either bound.
                    sqlCommand.Parameters.Add(Common.CreateParameterWithValue("@StartDate", DbDataType.DateTime, Utils.ConvertDateToUTCDate(startDate)))
                    sqlCommand.Parameters.Add(Common.CreateParameterWithValue("@EndDate", DbDataType.DateTime, Utils.ConvertDateToUTCDate(endDate)))

                    sqlCommand.CommandText = commandText
                    sqlCommand.Connection = sqlConnection

                    Using sqlAdapter As DbDataAdapter = Common.GetNewDataAdapter(sqlCommand, ReportTimeout)
                        sqlAdapter.Fill(peopleIn)

                    End Using
                End Using
            End Using

            ' An empty result still returns an empty table; Nothing means only that the connection
            ' failed to open.
            Return peopleIn
        End Function

        ''' <summary>
        ''' Lists active, non-deleted people credentialed at the given sites with their sighting
        ''' since lookBackTime, narrowed by the person type, name, group and optional field set in
        ''' psc; returns Nothing if the connection cannot be opened.
        ''' </summary>
        Friend Shared Function PeopleInOutStatus(siteIDs As List(Of Guid), lookBackTime As DateTime, psc As PersonSearchCriteria) As DataTable

            Dim dTable As New DataTable()
            Dim sArrayParams = siteIDs.Select(Function(s, i) "@ID" & i.ToString).ToArray()
            Dim sInClauseParams = String.Join(",", sArrayParams)

            Using sqlConnection As DbConnection = Common.GetNewConnection()
                If Not Common.OpenConnection(sqlConnection) Then
                    Return Nothing
                End If

                Using sqlCommand As DbCommand = Common.GetNewCommand(ReportTimeout)
                    sqlCommand.Connection = sqlConnection

                    ' Direction and site name are taken later through correlated subqueries on
                    ' PersonLastSeen, so they are NULL for people with no sighting since the
                    ' look-back date.
                    Dim commandText As String = "SELECT DISTINCT Person.ID, Person.Surname, Person.MiddleName, Person.GivenName, Person.IsActive, PersonLastSeen.LastSeen, "

                    If Global.Valvivio.ApplicationSettings.AppSettings.EPlexVisible Then
                        commandText = commandText & "(   CASE WHEN EXISTS (       SELECT * FROM Reader WHERE ID = PersonLastSeen.Reader_ID)    THEN        (SELECT Door.Name FROM Door INNER JOIN DoorReaders ON DoorReaders.Door_ID = Door.ID         INNER JOIN Reader ON Reader.ID = DoorReaders.Reader_ID         WHERE Reader.ID = PersonLastSeen.Reader_ID)    ELSE (SELECT Name FROM EPlexDoor WHERE ID = PersonLastSeen.Reader_ID)  END) AS ReaderName, "
                    Else
                        commandText = commandText & "(SELECT Door.Name FROM Door INNER JOIN DoorReaders ON DoorReaders.Door_ID = Door.ID     INNER JOIN Reader ON Reader.ID = DoorReaders.Reader_ID     WHERE Reader.ID = PersonLastSeen.Reader_ID) AS ReaderName, "
                    End If

                    ' The FROM part ends after the left-joined sightings. Joins required by psc
                    ' filters are appended to commandText below while their conditions go to
                    ' commandTextPersonFilter, so the final concatenation places every join before
                    ' the WHERE clause.
                    commandText = commandText & String.Format("(SELECT Reader.Direction FROM Reader WHERE Reader.ID = PersonLastSeen.Reader_ID) AS Direction, " &
                        "(SELECT [Site].Name FROM [Site] WHERE Site.ID = PersonLastSeen.Site_ID) AS SiteName " &
                        "FROM PersonCredentials " &
                        "INNER JOIN Person ON Person.ID = PersonCredentials.Person_ID " &
                        "INNER JOIN CredentialSettingsBySite ON CredentialSettingsBySite.Credential_ID = PersonCredentials.Credential_ID " &
                        "LEFT OUTER JOIN (SELECT PersonLastSeen.* FROM PersonLastSeen " &
                        "    WHERE PersonLastSeen.LastSeen >= @LookBackDate AND PersonLastSeen.Site_ID IN ({0})) " &
                        "      PersonLastSeen ON PersonLastSeen.Person_ID = Person.ID ", sInClauseParams)

                    ' Kept separate from commandText so conditions can be added in any order below
                    ' while joins still land ahead of WHERE.
                    Dim commandTextPersonFilter As String = String.Format("WHERE Person.Deleted = 0 AND Person.IsActive = 1 " &
                        "AND CredentialSettingsBySite.Site_ID IN ({0}) ", sInClauseParams)

                    For i = 0 To sArrayParams.Length - 1
                        sqlCommand.Parameters.Add(Common.CreateParameterCheckValue(sArrayParams(i), DbDataType.UniqueIdentifier, siteIDs(i)))
                    Next

                    ' Each criterion adds its condition and its parameter together, so a parameter
                    ' is bound only when its placeholder is in the text.
                    If psc.PersonType IsNot Nothing Then
                        commandTextPersonFilter = commandTextPersonFilter & "AND Person.PersonType_ID = @PersonType_ID "
                        sqlCommand.Parameters.Add(Common.CreateParameterWithValue("@PersonType_ID", DbDataType.UniqueIdentifier, psc.PersonType.ID))
                    End If

                    If Not String.IsNullOrWhiteSpace(psc.Name) Then
                        ' The search matches given, middle and surname separately, plus "Given
                        ' Surname" and, when a middle name exists, "Given Middle Surname", so "ann
                        ' smith" finds given name Ann with surname Smith.
                        commandTextPersonFilter &= "AND (Person.GivenName LIKE @PName OR Person.MiddleName LIKE @PName OR Person.Surname LIKE @PName OR (GivenName + ' ' + Surname) LIKE @PName OR (NOT(MiddleName IS NULL) AND (GivenName + ' ' + MiddleName + ' ' + Surname) LIKE @PName)) "
                        ' The search text is lower-cased and wrapped in wildcards, e.g. "Ann"
                        ' becomes "%ann%", bound as NVarChar of size 52.
                        sqlCommand.Parameters.Add(Common.CreateParameterWithValue("@PName", DbDataType.NVarChar, 52, "%" & psc.Name.ToLower() & "%"))
                    End If

                    If Not String.IsNullOrWhiteSpace(psc.GroupName) Then
                        ' Joining to groups can give a person one row per matching group; DISTINCT
                        ' in the select removes exact duplicates.
                        commandText = commandText & "JOIN CredentialSiteGroups ON PersonCredentials.Credential_ID = CredentialSiteGroups.Credential_ID JOIN [Group] ON CredentialSiteGroups.Group_ID = [Group].ID "

                        commandTextPersonFilter &= "AND [Group].Name LIKE @GName "
                        sqlCommand.Parameters.Add(Common.CreateParameterWithValue("@GName", DbDataType.NVarChar, 52, "%" & psc.GroupName.ToLower() & "%"))
                    End If

                    If Not String.IsNullOrWhiteSpace(psc.OptionalField) Then
                        commandText &= "JOIN PersonOptionalFields ON Person.ID = PersonOptionalFields.Person_ID "

                        commandTextPersonFilter &= "AND PersonOptionalFields.Value LIKE @OptionalFieldValue "
                        ' Unlike the name and group, the optional field text is not lower-cased
                        ' before being wrapped in wildcards.
                        sqlCommand.Parameters.Add(Common.CreateParameterWithValue("@OptionalFieldValue", DbDataType.NVarChar, 52, "%" & psc.OptionalField & "%"))
                    End If

                    ' Sightings at or after the converted look-back time are kept.
                    sqlCommand.Parameters.Add(Common.CreateParameterWithValue("@LookBackDate", DbDataType.DateTime, Utils.ConvertDateToUTCDate(lookBackTime)))

                    ' Joins come first, then the WHERE clause; there is no ORDER BY, so row order
                    ' is not set by this query.
                    sqlCommand.CommandText = $"{commandText}{commandTextPersonFilter}"
                    ' The timeout here was given to the command when it was created, so the
                    ' adapter is built without one.
                    Using sqlAdapter As DbDataAdapter = Common.GetNewDataAdapter(sqlCommand)
                        sqlAdapter.Fill(dTable)
                    End Using
                End Using

            End Using

            ' When the query produced columns, the first one, Person.ID, is made the table's
            ' primary key so callers can look rows up by person id.
            If dTable.Columns.Count > 0 Then
                If dTable.PrimaryKey IsNot Nothing OrElse dTable.PrimaryKey.Length = 0 Then
                    dTable.PrimaryKey = New DataColumn() {
                        dTable.Columns(0)
                    }
                End If
            End If

            Return dTable

        End Function

        ''' <summary>
        ''' Lists people with settings at one site whose last sighting in the day before the call
        ''' was, or was not, at a set of alarm-watch readers, and can write a readable summary of
        ''' the settings into reportSettings. The incoming startDate and endDate are replaced.
        ''' Returns Nothing when the connection fails or no readers are available.
        ''' </summary>
        Friend Shared Function AlarmWatch(ByVal siteID As Guid, ByVal panelID As Guid, ByVal inputID As Guid, ByVal readerIDs As List(Of Guid),
                                          ByVal notUsedReader As Boolean, ByRef startDate As DateTime, ByRef endDate As DateTime, ByVal direction As Integer,
                                          ByVal activePeopleOnly As Boolean, ByVal printMiddleName As Boolean, ByVal includePersonType As Boolean,
                                          ByVal optionalField1ID As Guid, ByVal optionalField2ID As Guid, ByVal includeReportSettings As Boolean, ByRef reportSettings As String) As DataTable

            Dim whereClause As String = String.Empty
            Dim peopleAlarmWatch As New DataTable
            ' The codes differ from PeopleInOut: here 1 keeps NULL direction, 2 Direction 0 and 3
            ' Direction 1; any other value, including 0, adds no filter.
            Select Case direction
                Case 1
                    whereClause = " AND Direction IS NULL "
                Case 2
                    whereClause = " AND Direction = 0 "
                Case 3
                    whereClause = " AND Direction = 1 "
            End Select
            ' The window is always the last day by the local clock, e.g. a call at 10:00 covers
            ' 10:00 the previous day to 10:00 now; being ByRef, both values reach the caller and
            ' also appear in the settings text.
            endDate = Now
            startDate = endDate.AddDays(-1)

            Dim cultureIsEN As Boolean = True

            ' Only a UI culture named exactly "en" counts as English; a specific culture such as
            ' "en-GB" takes the localized branch.
            If Thread.CurrentThread.CurrentUICulture.Name <> "en" Then
                cultureIsEN = False
            End If

            Dim selectPersonType As String = ", '' AS PersonType "
            Dim joinPersonType As String = String.Empty

            If includePersonType Then

                If cultureIsEN Then ' if culture is EN we join with PersonType to get the name directly from DB (as currently it's like a custom resource)
                    selectPersonType = ", PersonType.Name AS PersonType "
                Else
                    ' In the localized branch the two built-in person types are replaced by
                    ' resource strings bound as parameters; any other type still shows its stored
                    ' name.
                    selectPersonType = ", (CASE WHEN PersonType_ID = @EmployeeID THEN @employee " &
                        "        WHEN PersonType_ID = @VisitorID THEN @visitor " &
                        "        ELSE PersonType.Name END) AS PersonType "
                End If

                ' The join is added only when the column is requested, since both select variants
                ' reference PersonType.
                joinPersonType = "JOIN PersonType ON Person.PersonType_ID = PersonType.ID "
            End If

            Using sqlConnection As DbConnection = Common.GetNewConnection(True)
                If Not Common.OpenConnection(sqlConnection) Then
                    Return Nothing
                End If

                ' With no readers supplied, the site's configured alarm-watch readers are read and
                ' added to the caller's own list, so the caller sees them afterwards.
                If readerIDs.Count = 0 Then
                    Using sqlReadersCMD As DbCommand = Common.GetNewCommand("SELECT Reader_ID FROM AlarmWatchReaders WHERE Site_ID = @Site_ID", sqlConnection, ReportTimeout)
                        sqlReadersCMD.Parameters.Add(Common.CreateParameterWithValue("@Site_ID", DbDataType.UniqueIdentifier, siteID))

                        Using rReader As DbDataReader = sqlReadersCMD.ExecuteReader
                            If rReader.HasRows Then
                                While rReader.Read
                                    readerIDs.Add(CType(rReader("Reader_ID"), Guid))
                                End While
                            End If
                        End Using
                    End Using
                End If

                ' With no readers from either source there is nothing to compare sightings
                ' against, so Nothing is returned and reportSettings is left untouched.
                If readerIDs.Count = 0 Then
                    Return Nothing
                End If

                ' Reader placeholders reuse the @ID prefix; they are the only list in this
                ' command, so nothing clashes.
                Dim rArrayParams = readerIDs.Select(Function(s, i) "@ID" & i.ToString).ToArray()
                Dim rInClauseParams = String.Join(",", rArrayParams)
                Using sqlCommand As DbCommand = Common.GetNewCommand(ReportTimeout)
                    sqlCommand.Connection = sqlConnection

                    ' Both optional field columns are always selected. The second field is used
                    ' only when the first is set, so a non-empty optionalField2ID with an empty
                    ' optionalField1ID gives two blank columns.
                    Dim cOptionalField1 = "'' AS OptionalField1, '' AS OptionalField2 "
                    If Not Object.Equals(optionalField1ID, Guid.Empty) Then
                        If Object.Equals(optionalField2ID, Guid.Empty) Then
                            cOptionalField1 = "(SELECT OptionalField.Name + ': ' + Value FROM OptionalField JOIN PersonOptionalFields ON OptionalField.ID = PersonOptionalFields.OptionalField_ID WHERE OptionalField_ID = @of1 AND Person_ID = Person.ID) AS OptionalField1, '' AS OptionalField2 "
                            sqlCommand.Parameters.Add(Common.CreateParameterCheckValue("@of1", DbDataType.UniqueIdentifier, optionalField1ID))
                        Else
                            cOptionalField1 = "(SELECT OptionalField.Name + ': ' + Value FROM OptionalField JOIN PersonOptionalFields ON OptionalField.ID = PersonOptionalFields.OptionalField_ID WHERE OptionalField_ID = @of1 AND Person_ID = Person.ID) AS OptionalField1, " &
                            "(SELECT OptionalField.Name + ': ' + Value FROM OptionalField JOIN PersonOptionalFields ON OptionalField.ID = PersonOptionalFields.OptionalField_ID WHERE OptionalField_ID = @of2 AND Person_ID = Person.ID) AS OptionalField2 "
                            sqlCommand.Parameters.Add(Common.CreateParameterCheckValue("@of1", DbDataType.UniqueIdentifier, optionalField1ID))
                            sqlCommand.Parameters.Add(Common.CreateParameterCheckValue("@of2", DbDataType.UniqueIdentifier, optionalField2ID))
                        End If

                    End If

                    ' People come from PersonSettingsBySite for the single site, and SiteName is
                    ' that site's name; the sightings subquery is filtered only by date, not by
                    ' site.
                    Dim commandText As String = String.Format("SELECT DISTINCT Person.ID AS PersonID, UPPER(LEFT(Person.Surname, 1)) AS PersonLetter, Person.Surname, " &
                        "Person.MiddleName, Person.GivenName, Site.Name AS SiteName, {0} AS PersonName, Person.IsActive, Reader.Direction, PersonLastSeen.LastSeen, " &
                        "(SELECT Door.Name FROM Door INNER JOIN DoorReaders ON DoorReaders.Door_ID = Door.ID INNER JOIN Reader ON Reader.ID = DoorReaders.Reader_ID " &
                        "WHERE Reader.ID = PersonLastSeen.Reader_ID) AS DoorName, {1} {2} " &
                        "FROM PersonCredentials INNER JOIN Person ON Person.ID = PersonCredentials.Person_ID {3} " &
                        "INNER JOIN PersonSettingsBySite ON PersonSettingsBySite.Person_ID = PersonCredentials.Person_ID " &
                        "INNER JOIN [Site] ON [Site].ID = PersonSettingsBySite.Site_ID " &
                        "LEFT OUTER JOIN (SELECT * FROM PersonLastSeen " &
                        "WHERE PersonLastSeen.LastSeen BETWEEN @StartDate AND @EndDate)  " &
                        "  PersonLastSeen ON PersonLastSeen.Person_ID = Person.ID " &
                        "LEFT OUTER JOIN Reader ON Reader.ID = PersonLastSeen.Reader_ID " &
                        "WHERE Person.Deleted = 0 AND PersonSettingsBySite.Site_ID = @Site_ID {4}", GetPersonName(printMiddleName), cOptionalField1, selectPersonType, joinPersonType, whereClause)

                    If activePeopleOnly Then
                        commandText = commandText & "AND Person.IsActive = 1 "
                    End If

                    ' With notUsedReader, people whose sighting in the window was at none of the
                    ' readers are kept, plus people with no sighting at all; otherwise only people
                    ' seen at one of the readers remain, which drops anyone unseen.
                    If notUsedReader Then
                        commandText = commandText & String.Format("AND (PersonLastSeen.Reader_ID NOT IN ({0}) OR PersonLastSeen.Reader_ID IS NULL) ", rInClauseParams)
                    Else
                        commandText = commandText & String.Format("AND PersonLastSeen.Reader_ID IN ({0}) ", rInClauseParams)
                    End If

                    ' The site name is the last tie-breaker after the name keys.
                    commandText = commandText & "ORDER BY PersonLetter, Person.Surname, Person.GivenName, Person.MiddleName, [Site].Name"
                    sqlCommand.CommandText = commandText
                    sqlCommand.Parameters.Add(Common.CreateParameterCheckValue("@Site_ID", DbDataType.UniqueIdentifier, siteID))
                    For j = 0 To rArrayParams.Length - 1
                        sqlCommand.Parameters.Add(Common.CreateParameterCheckValue(rArrayParams(j), DbDataType.UniqueIdentifier, readerIDs(j)))
                    Next
                    sqlCommand.Parameters.Add(Common.CreateParameterWithValue("@StartDate", DbDataType.DateTime, Utils.ConvertDateToUTCDate(startDate)))
                    sqlCommand.Parameters.Add(Common.CreateParameterWithValue("@EndDate", DbDataType.DateTime, Utils.ConvertDateToUTCDate(endDate)))

                    ' These four parameters are bound only in the same case that puts their
                    ' placeholders into the select: a type column requested under a non-English
                    ' culture.
                    If includePersonType AndAlso Not cultureIsEN Then
                        sqlCommand.Parameters.Add(Common.CreateParameterWithValue("@EmployeeID", DbDataType.UniqueIdentifier, PersonType.EmployeeID))
                        sqlCommand.Parameters.Add(Common.CreateParameterWithValue("@VisitorID", DbDataType.UniqueIdentifier, PersonType.VisitorID))

                        sqlCommand.Parameters.Add(Common.CreateParameterWithValue("@Employee", DbDataType.NVarChar, 50, Utils.GetResource("Employee")))
                        sqlCommand.Parameters.Add(Common.CreateParameterWithValue("@Visitor", DbDataType.NVarChar, 50, Utils.GetResource("Visitor")))
                    End If

                    Using sqlAdapter As DbDataAdapter = Common.GetNewDataAdapter(sqlCommand, ReportTimeout)
                        sqlAdapter.Fill(peopleAlarmWatch)
                    End Using

                End Using

                ' The summary is built on the still-open connection after the report command is
                ' disposed; each line is "label: value" with labels from resources.
                If includeReportSettings Then
                    Dim settingsBuilder As New StringBuilder
                    settingsBuilder.AppendLine(String.Format("{0}: {1}", Utils.GetResource("Site"), Site.GetName(siteID, sqlConnection)))
                    ' Panel and input lines appear only for non-empty ids; site, date range,
                    ' direction and both flags are always written.
                    If Not Object.Equals(panelID, Guid.Empty) Then
                        settingsBuilder.AppendLine(String.Format("{0}: {1}", Utils.GetResource("ACU"), Panel.GetName(panelID, sqlConnection)))
                    End If
                    If Not Object.Equals(inputID, Guid.Empty) Then
                        settingsBuilder.AppendLine(String.Format("{0}: {1}", Utils.GetResource("Input"), Input.GetName(inputID, sqlConnection)))
                    End If

                    ' Shows the computed window, not the dates the caller passed in.
                    settingsBuilder.AppendLine(String.Format("{0}: {1} {2} {3}", Utils.GetResource("DateRange"), startDate, Utils.GetResource("To1").ToLower, endDate))
                    ' The direction code is cast to AlarmWatchDirection to look up its localized
                    ' label.
                    settingsBuilder.AppendLine(String.Format("{0}: {1}", Utils.GetResource("Direction"), Utils.GetEnumResource(CType(direction, AlarmWatchDirection))))
                    settingsBuilder.Append(String.Format("{0}: ", Utils.GetResource("ActivePeopleOnly")))
                    If activePeopleOnly Then
                        settingsBuilder.AppendLine(Utils.GetResource("Selected"))
                    Else
                        settingsBuilder.AppendLine(Utils.GetResource("NotSelected"))
                    End If

                    settingsBuilder.Append(String.Format("{0}: ", Utils.GetResource("NotSelectedReader")))
                    If notUsedReader Then
                        settingsBuilder.AppendLine(Utils.GetResource("Selected"))
                    Else
                        settingsBuilder.AppendLine(Utils.GetResource("NotSelected"))
                    End If

                    Dim readersNameList As New List(Of String)
                    ' The reader-name lookup gets its own parameter objects under the same @ID
                    ' names, leaving the report command's parameters with that command. Only
                    ' readers attached to a door through DoorReaders contribute a name.
                    Using sqlReaderNamesCMD As DbCommand = Common.GetNewCommand(String.Format("SELECT Door.Name FROM Door INNER JOIN DoorReaders ON DoorReaders.Door_ID = Door.ID WHERE DoorReaders.Reader_ID IN ({0})", rInClauseParams), sqlConnection, ReportTimeout)
                        For j = 0 To rArrayParams.Length - 1
                            sqlReaderNamesCMD.Parameters.Add(Common.CreateParameterCheckValue(rArrayParams(j), DbDataType.UniqueIdentifier, readerIDs(j)))
                        Next

                        Using rReaderNames As DbDataReader = sqlReaderNamesCMD.ExecuteReader
                            If rReaderNames.HasRows Then
                                While rReaderNames.Read
                                    readersNameList.Add(CStr(rReaderNames("Name")))
                                End While
                            End If
                        End Using
                    End Using
                    ' Names are joined with ", "; readers without a door add nothing, so the list
                    ' can be shorter than readerIDs or empty.
                    settingsBuilder.AppendLine(String.Format("{0}: {1}", Utils.GetResource("SelectedReaders"), String.Join(", ", readersNameList)))
                    ' reportSettings is assigned only here; when includeReportSettings is False
                    ' the caller's value stays as it was.
                    reportSettings = settingsBuilder.ToString
                End If
            End Using
            ' The table is returned even when empty; Nothing means only a connection failure or no
            ' readers.
            Return peopleAlarmWatch
        End Function

#End Region

    End Class

End Namespace
