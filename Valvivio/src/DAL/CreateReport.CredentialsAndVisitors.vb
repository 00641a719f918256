' Builds ad hoc SQL report queries for credentials, visitor details, visitor lists and visitor
' searches, runs them and returns the rows as a DataSet, a DataTable or a sequence of Credential
' objects. Each method assembles its command text from fixed fragments chosen by its arguments,
' and passes filter text, dates and status as command parameters. Lists of GUIDs are written into
' the script as inserts into a temporary table that the query then joins against. All queries run
' with ReportTimeout through Common's command, connection and adapter helpers, and the methods
' share no state with each other.
Imports System.Data.Common
Imports System.Threading
Imports System.Xml.Serialization
Imports Valvivio.Cryptography

Namespace DAL
    Partial Friend Class CreateReport

#Region "CredentialReports"

        ''' <summary>
        ''' Returns distinct credentials that have person-credential history, narrowed by site,
        ''' number pattern, group name pattern, active flag and deleted flag. The SQL is composed
        ''' from placeholder fragments, and every optional fragment starts with AND. The site
        ''' constraint is always written, so the WHERE clause is never empty.
        ''' </summary>
        Friend Shared Function TransactionsGetCredentials(ByVal siteID As Guid, ByVal principalID As Guid, ByVal sessionID As Guid,
                                                        ByVal activeOnly As Boolean, ByVal includeDeleted As Boolean,
                                                        Optional ByVal credentialFilter As String = Nothing,
                                                        Optional ByVal groupFilter As String = Nothing) As IEnumerable(Of Global.Valvivio.Credential)
            Dim returnDataset As New DataSet
            Using sprocCmd As DbCommand = Common.GetNewCommand()

                Dim whereSiteConstraint As New System.Text.StringBuilder
                Dim siteConstraint As New System.Text.StringBuilder
                ' Comparing a Guid to Nothing tests for Guid.Empty. With no site given, the query
                ' is scoped to the sites listed for this principal and session in
                ' ValvivioPrincipalWorkingSites.
                If siteID = Nothing Then
                    siteConstraint.Append("LEFT JOIN ValvivioPrincipalWorkingSites ON ValvivioPrincipalWorkingSites.Site_ID = CredentialSettingsBySite.Site_ID")
                    ' With includeDeleted, rows whose LEFT JOIN found no match (NULL principal)
                    ' are also let through, which widens the result beyond the working sites.
                    If includeDeleted Then
                        whereSiteConstraint.Append("((ValvivioPrincipalWorkingSites.ValvivioPrincipal_ID = @PrincipalID AND ValvivioPrincipalWorkingSites.Session_ID = @Session_ID)" & _
                                                         " OR ValvivioPrincipalWorkingSites.ValvivioPrincipal_ID IS NULL)")
                    Else
                        whereSiteConstraint.Append("ValvivioPrincipalWorkingSites.ValvivioPrincipal_ID = @PrincipalID" & _
                                                            " AND ValvivioPrincipalWorkingSites.Session_ID = @Session_ID")
                    End If
                    Utils.AddWithValue(sprocCmd.Parameters, "@PrincipalID", principalID, Enums.DbDataType.UniqueIdentifier)
                    Utils.AddWithValue(sprocCmd.Parameters, "@Session_ID", sessionID, Enums.DbDataType.UniqueIdentifier)
                Else
                    ' With includeDeleted, credentials with no CredentialSettingsBySite row at all
                    ' (NULL Site_ID after the LEFT JOIN) are kept alongside those of the given
                    ' site.
                    If includeDeleted Then
                        whereSiteConstraint.Append("(CredentialSettingsBySite.Site_ID = @SiteID OR CredentialSettingsBySite.Site_ID IS NULL)")
                    Else
                        whereSiteConstraint.Append("CredentialSettingsBySite.Site_ID = @SiteID")
                    End If
                    Utils.AddWithValue(sprocCmd.Parameters, "@SiteID", siteID, Enums.DbDataType.UniqueIdentifier)
                End If

                Dim credList As String = String.Empty
                If Not String.IsNullOrEmpty(credentialFilter) Then
                    credList = "AND [Credential].Number LIKE @Number"
                    ' The first character chooses the match mode. A "^" prefix gives starts-with,
                    ' so "^12" becomes "12%". A "~" prefix gives ends-with, so "~12" becomes
                    ' "%12". Anything else gives contains, so "12" becomes "%12%". The parameter
                    ' size is one larger in the contains case, to match the extra wildcard added.
                    Select Case Left(credentialFilter, 1)
                        Case "^"
                            Utils.AddWithValue(sprocCmd.Parameters, "@Number", Right(credentialFilter, credentialFilter.Length - 1).Insert(Right(credentialFilter, credentialFilter.Length - 1).Length, "%"), Enums.DbDataType.NVarChar, 51)
                        Case "~"
                            Utils.AddWithValue(sprocCmd.Parameters, "@Number", Right(credentialFilter, credentialFilter.Length - 1).Insert(0, "%"), Enums.DbDataType.NVarChar, 51)
                        Case Else
                            Utils.AddWithValue(sprocCmd.Parameters, "@Number", "%" & credentialFilter & "%", Enums.DbDataType.NVarChar, 52)
                    End Select
                End If

                Dim groupJoin As String = String.Empty
                Dim groupFilterString As String = String.Empty
                ' The group filter uses the same "^" and "~" prefix rules as the credential
                ' filter. It also adds two joins, from the credential's history through
                ' CredentialSiteGroups to [Group], so that the group name can be matched.
                If Not String.IsNullOrEmpty(groupFilter) Then
                    groupFilterString = "AND [Group].Name LIKE @Name"
                    ' The trailing space keeps this join text apart from the next placeholder when
                    ' it is formatted into the script.
                    groupJoin = "JOIN CredentialSiteGroups ON CredentialSiteGroups.Credential_ID = PersonCredentialsHistory.Credential_ID " &
                                "JOIN [Group] ON [Group].ID = CredentialSiteGroups.Group_ID "
                    Select Case Left(groupFilter, 1)
                        Case "^"
                            Utils.AddWithValue(sprocCmd.Parameters, "@Name", Right(groupFilter, groupFilter.Length - 1).Insert(Right(groupFilter, groupFilter.Length - 1).Length, "%"), Enums.DbDataType.NVarChar, 51)
                        Case "~"
                            Utils.AddWithValue(sprocCmd.Parameters, "@Name", Right(groupFilter, groupFilter.Length - 1).Insert(0, "%"), Enums.DbDataType.NVarChar, 51)
                        Case Else
                            Utils.AddWithValue(sprocCmd.Parameters, "@Name", "%" & groupFilter & "%", Enums.DbDataType.NVarChar, 52)
                    End Select
                End If

                Dim activeOnlyString As String = String.Empty
                If activeOnly Then activeOnlyString = "AND [Credential].IsActive = 1"

                Dim includeDeletedString As String = String.Empty
                If Not includeDeleted Then includeDeletedString = "AND [Credential].Deleted = 0"

                ' The placeholders take, in order: the site join, the group join, the site WHERE
                ' condition, then the number, group, active and deleted conditions. Empty
                ' fragments leave only spaces behind. DISTINCT collapses the duplicate credential
                ' rows produced by multiple history, site or group matches.
                Dim script As String = String.Format("SELECT DISTINCT [Credential].* FROM [Credential] LEFT JOIN CredentialSettingsBySite ON [Credential].ID = CredentialSettingsBySite.Credential_ID " & _
                                                      "JOIN PersonCredentialsHistory ON PersonCredentialsHistory.Credential_ID = [Credential].ID " & _
                                                      "{0} {1} WHERE {2} {3} {4} {5} {6}",
                                                       siteConstraint.ToString, groupJoin, whereSiteConstraint.ToString, credList, groupFilterString, activeOnlyString, includeDeletedString)

                sprocCmd.CommandText = script

                Using conn As DbConnection = Common.GetNewConnection()
                    sprocCmd.Connection = conn

                    ' If the connection can't be opened, an empty sequence is returned instead of
                    ' Nothing, so callers can enumerate the result without checking.
                    If Common.OpenConnection(conn) Then
                        Using sprocAdapter = Common.GetNewDataAdapter(sprocCmd, ReportTimeout)
                            sprocAdapter.Fill(returnDataset)
                        End Using
                    Else
                        Return Enumerable.Empty(Of Global.Valvivio.Credential)()
                    End If
                End Using

            End Using
            ' The LINQ query is deferred: a new Credential object is built from each DataRow every
            ' time the result is enumerated. Because the DataSet was already filled, this works
            ' after the connection has been closed.
            Return (From row As DataRow In returnDataset.Tables(0) Select New Global.Valvivio.Credential(row))
        End Function
#End Region

#Region "Visitor Information Report"
        ''' <summary>
        ''' Fills a DataSet with separate tables for the given people. "Person" is always present.
        ''' "Credentials" and "OptionalFields" are present only when requested and the principal has
        ''' the matching role. "Visits"/"VisitPeople" and "History"/"HistoryPeople" are present only
        ''' when requested, and each *People table only when its visit table has rows. Callers must
        ''' check that a table exists before reading it.
        ''' </summary>
        Friend Shared Function VisitorInformation(ByVal peopleIDs As List(Of Guid), ByVal includeCredentials As Boolean,
                                ByVal includeOptionalFields As Boolean, ByVal includeVisits As Boolean,
                                ByVal includeHistory As Boolean, ByVal includePictures As Boolean,
                                ByVal printMiddleName As Boolean) As DataSet
            ' GetPersonName yields a SQL expression for the name column. It is formatted into
            ' several SELECTs below, so all of them show names the same way.
            Dim personName As String = GetPersonName(printMiddleName)
            ' The role checks below call IsInRole on this value, so when credentials or optional
            ' fields are requested the current principal must be a ValvivioPrincipal.
            Dim currPrincipal As Global.Valvivio.ValvivioPrincipal = TryCast(Thread.CurrentPrincipal, Global.Valvivio.ValvivioPrincipal)

            ' This prefix is reused by every query below. Each of them appends its own DROP TABLE
            ' #PeopleIDs. Since all commands run on the same open connection, the temp table would
            ' otherwise still exist when the next command tries to CREATE it again.
            Dim script As String = "CREATE TABLE #PeopleIDs (ID uniqueidentifier NOT NULL);"

            For Each id As Guid In peopleIDs
                script = script & "INSERT INTO #PeopleIDs (ID) VALUES ('" & id.ToString & "');"
            Next

            Dim ds As New DataSet
            Using conn As DbConnection = Common.GetNewConnection(True)
                ' Unlike TransactionsGetCredentials, a connection failure here returns Nothing
                ' rather than an empty result.
                If Not Common.OpenConnection(conn) Then
                    Return Nothing
                End If

                Dim detailsScript As String = script

                detailsScript &= String.Format("SELECT {0} AS PersonName, Person.ID AS PersonID, PersonType.Name AS PersonType, Person.IsActive, Person.Accessibility ", personName)
                ' When pictures are wanted, an extra Contents column comes from the person's
                ' default image. LEFT JOINs keep people who have no image, giving NULL Contents.
                If includePictures Then
                    detailsScript &= ", ValvivioImage.Contents FROM Person JOIN #PeopleIDs p ON Person.ID = p.ID JOIN PersonType ON " & _
                                    "PersonType.ID = Person.PersonType_ID LEFT JOIN ImageLookup ON Person.ID = ImageLookup.ObjectID " & _
                                    "AND ImageLookup.[Default] = 1 LEFT JOIN ValvivioImage ON ValvivioImage.ID = ImageLookup.ValvivioImage_ID; "
                Else
                    detailsScript &= "FROM Person JOIN #PeopleIDs p ON Person.ID = p.ID JOIN PersonType ON " & _
                                "PersonType.ID = Person.PersonType_ID; "
                End If

                detailsScript &= "DROP TABLE #PeopleIDs;"

                Using detailsCmd As DbCommand = Common.GetNewCommand(detailsScript, conn)
                    Using detailsAdapter = Common.GetNewDataAdapter(detailsCmd, ReportTimeout)
                        detailsAdapter.Fill(ds, "Person")
                    End Using
                End Using

                ' Only non-deleted credentials are listed, ordered by number. Rows carry PersonID
                ' so they can be related back to the Person table.
                If includeCredentials AndAlso currPrincipal.IsInRole("View-Credentials") Then

                    'Get the credentials assigned to these people
                    Dim credentialsScript As String = script

                    credentialsScript &= "SELECT Credential.ID AS CredentialID, Credential.Number AS CredentialNumber, Credential.Type AS CredentialType, Credential.Name AS CredentialDescription, Person.ID AS PersonID " & _
                                                "FROM Person JOIN #PeopleIDs p ON Person.ID = p.ID JOIN PersonCredentials ON Person.ID = PersonCredentials.Person_ID INNER JOIN Credential ON PersonCredentials.Credential_ID = Credential.ID WHERE Credential.Deleted = 0 ORDER BY Credential.Number; "

                    credentialsScript &= "DROP TABLE #PeopleIDs;"

                    Using credentialsCmd As DbCommand = Common.GetNewCommand(credentialsScript, conn)
                        Using credentialsAdapter = Common.GetNewDataAdapter(credentialsCmd, ReportTimeout)
                            credentialsAdapter.Fill(ds, "Credentials")
                        End Using
                    End Using
                End If

                If includeOptionalFields AndAlso currPrincipal.IsInRole("View-OptionalFieldValues") Then
                    Dim fieldScript As String = script

                    ' The UNION merges site-specific values, labelled with their site name, and
                    ' site-independent values, where Site_ID is NULL and SiteName is NULL. The
                    ' final ORDER BY sorts the combined result, so site-less values group together
                    ' under the NULL site name.
                    fieldScript &= "SELECT OptionalField.Name, PersonOptionalFields.Value, PersonOptionalFields.Person_ID AS PersonID, [Site].Name AS SiteName " & _
                                   "FROM PersonOptionalFields JOIN #PeopleIDs p ON PersonOptionalFields.Person_ID = p.ID " & _
                                   "JOIN OptionalField ON OptionalField.ID = PersonOptionalFields.OptionalField_ID " & _
                                   "JOIN [Site] ON [Site].ID = PersonOptionalFields.Site_ID UNION " & _
                                   "SELECT OptionalField.Name, PersonOptionalFields.Value, PersonOptionalFields.Person_ID AS PersonID, NULL AS SiteName " & _
                                   "FROM PersonOptionalFields JOIN #PeopleIDs p ON PersonOptionalFields.Person_ID = p.ID " & _
                                   "INNER JOIN OptionalField ON OptionalField.ID = PersonOptionalFields.OptionalField_ID " & _
                                   "WHERE PersonOptionalFields.Site_ID IS NULL " & _
                                   "ORDER BY SiteName, OptionalField.Name; "

                    fieldScript &= "DROP TABLE #PeopleIDs;"

                    Using fieldCmd As DbCommand = Common.GetNewCommand(fieldScript, conn)
                        Using fieldAdapter = Common.GetNewDataAdapter(fieldCmd, ReportTimeout)
                            fieldAdapter.Fill(ds, "OptionalFields")
                        End Using
                    End Using
                End If

                ' Visits take rows with Status below 3, while History below takes Status above 2.
                ' Each visit therefore lands in exactly one of the two tables. Visit.* is followed
                ' by a VisitID alias so that the ID can be read by a fixed name below.
                If includeVisits Then
                    Dim visitScript As String = script

                    visitScript &= "SELECT PeopleByVisit.Person_ID AS PersonID, Visit.*, Visit.ID AS VisitID FROM Visit JOIN PeopleByVisit ON Visit.ID = " & _
                                "PeopleByVisit.Visit_ID JOIN #PeopleIDs p ON PeopleByVisit.Person_ID = p.ID " & _
                                "WHERE Visit.Status < 3 ORDER BY PeopleByVisit.Person_ID, Visit.Arrival Desc; DROP TABLE #PeopleIDs;"

                    Using visitCmd As DbCommand = Common.GetNewCommand(visitScript, conn)
                        Using visitAdapter = Common.GetNewDataAdapter(visitCmd, ReportTimeout)
                            visitAdapter.Fill(ds, "Visits")
                        End Using
                    End Using

                    ' A second temp table is built from the visit IDs just loaded, and used to
                    ' fetch everyone on those visits, including people not in the requested list.
                    Dim visitRows As EnumerableRowCollection(Of DataRow) = ds.Tables("Visits").AsEnumerable()

                    Dim visitIDScript As String = "CREATE TABLE #VisitIDs (ID uniqueidentifier NOT NULL);"

                    For Each visit As DataRow In visitRows.ToArray
                        Dim visitID As Guid = CType(visit.Item("VisitID"), Guid)
                        visitIDScript = String.Concat(visitIDScript, "INSERT INTO #VisitIDs (ID) VALUES ('", visitID.ToString, "');")
                    Next

                    ' With no visits found, the VisitPeople query is skipped entirely. This avoids
                    ' running a join against an empty #VisitIDs, and it means the VisitPeople
                    ' table is never added to the DataSet.
                    If visitRows.ToArray.Count > 0 Then
                        Dim visitPeopleScript As String = visitIDScript
                        ' Companions are ordered by visit and then by surname and given name. The
                        ' temp table is dropped in the same command for the same reuse reason as
                        ' #PeopleIDs.
                        visitPeopleScript &= String.Format("SELECT {0} AS PersonName, Person.ID AS PersonID, PeopleByVisit.Visit_ID AS VisitID, " & _
                            "PersonType.Name AS PersonType FROM PeopleByVisit JOIN #VisitIDs v ON PeopleByVisit.Visit_ID = v.ID JOIN Person ON Person.ID = PeopleByVisit.Person_ID " & _
                            "JOIN PersonType ON PersonType.ID = Person.PersonType_ID " & _
                            "ORDER BY PeopleByVisit.Visit_ID, Person.Surname, Person.GivenName; DROP TABLE #VisitIDs;", personName)

                        Using visitPeopleCmd As DbCommand = Common.GetNewCommand(visitPeopleScript, conn)
                            Using visitAdapter = Common.GetNewDataAdapter(visitPeopleCmd, ReportTimeout)
                                visitAdapter.Fill(ds, "VisitPeople")
                            End Using
                        End Using
                    End If
                End If

                ' This mirrors the visits block, but for Status above 2. The results go into
                ' "History" and "HistoryPeople", with the same rule of skipping the companions
                ' query when no rows are found.
                If includeHistory Then

                    Dim historyScript As String = script

                    historyScript &= "SELECT PeopleByVisit.Person_ID AS PersonID, Visit.*, Visit.ID AS VisitID FROM Visit JOIN PeopleByVisit ON Visit.ID = " & _
                                "PeopleByVisit.Visit_ID JOIN #PeopleIDs p ON PeopleByVisit.Person_ID = p.ID " & _
                                "WHERE Visit.Status > 2 ORDER BY PeopleByVisit.Person_ID, Visit.Arrival Desc; DROP TABLE #PeopleIDs;"

                    Using historyCmd As DbCommand = Common.GetNewCommand(historyScript, conn)
                        Using historyAdapter = Common.GetNewDataAdapter(historyCmd, ReportTimeout)
                            historyAdapter.Fill(ds, "History")
                        End Using
                    End Using

                    Dim visitRows As EnumerableRowCollection(Of DataRow) = ds.Tables("History").AsEnumerable()

                    Dim visitIDScript As String = "CREATE TABLE #VisitIDs (ID uniqueidentifier NOT NULL);"

                    For Each visit As DataRow In visitRows.ToArray
                        Dim visitID As Guid = CType(visit.Item("VisitID"), Guid)
                        visitIDScript = String.Concat(visitIDScript, "INSERT INTO #VisitIDs (ID) VALUES ('", visitID.ToString, "');")
                    Next

                    If visitRows.ToArray.Count > 0 Then
                        Dim visitPeopleScript As String = visitIDScript
                        visitPeopleScript &= String.Format("SELECT {0} AS PersonName, Person.ID AS PersonID, PeopleByVisit.Visit_ID AS VisitID, " & _
                            "PersonType.Name AS PersonType FROM PeopleByVisit JOIN #VisitIDs v ON PeopleByVisit.Visit_ID = v.ID JOIN Person ON Person.ID = PeopleByVisit.Person_ID " & _
                            "JOIN PersonType ON PersonType.ID = Person.PersonType_ID " & _
                            "ORDER BY PeopleByVisit.Visit_ID, Person.Surname, Person.GivenName; DROP TABLE #VisitIDs;", personName)

                        Using visitPeopleCmd As DbCommand = Common.GetNewCommand(visitPeopleScript, conn)
                            Using visitAdapter = Common.GetNewDataAdapter(visitPeopleCmd, ReportTimeout)
                                visitAdapter.Fill(ds, "HistoryPeople")
                            End Using
                        End Using
                    End If


                End If
            End Using

            Return ds

        End Function

#End Region

#Region "Visitor List"
        ''' <summary>
        ''' Returns one row per person-credential pair for the given people, sorted by surname,
        ''' given name and credential number. Because the credential join is a LEFT OUTER JOIN, a
        ''' person with no live credential still appears once, with NULL credential columns.
        ''' </summary>
        Friend Shared Function VisitorList(ByVal peopleIDs As List(Of Guid),
                                    ByVal printMiddleName As Boolean) As DataTable
            Dim script As String = "CREATE TABLE #PeopleIDs (ID uniqueidentifier NOT NULL);"

            For Each id As Guid In peopleIDs
                script = script & "INSERT INTO #PeopleIDs (ID) VALUES ('" & id.ToString & "');"
            Next

            ' The WHERE clause repeats the Deleted test and accepts NULL. This keeps the people
            ' who have no credentials, whose credential columns are NULL after the outer join.
            script &= String.Format("SELECT {0} AS PersonName, PersonType.Name AS PersonType, " & _
                                        "Person.IsActive, [Credential].Number AS CredentialNumber, [Credential].IsActive AS CredentialActive FROM Person " & _
                                        "JOIN #PeopleIDs p ON Person.ID = p.ID " & _
                                        "JOIN PersonType ON PersonType.ID = Person.PersonType_ID " & _
                                        "LEFT OUTER JOIN (PersonCredentials INNER JOIN [Credential] ON PersonCredentials.Credential_ID = [Credential].ID " & _
                                        "AND ([Credential].Deleted = 0 OR [Credential].Deleted IS NULL)) ON Person.ID = PersonCredentials.Person_ID " & _
                                        "WHERE ([Credential].Deleted = 0 OR [Credential].Deleted IS NULL) ORDER BY Person.Surname, Person.GivenName, CredentialNumber; " & _
                                        "DROP TABLE #PeopleIDs;", GetPersonName(printMiddleName))

            Dim retTbl As New DataTable
            Using conn As DbConnection = Common.GetNewConnection()
                ' On connection failure, Nothing is returned, not an empty table.
                If Not Common.OpenConnection(conn) Then
                    Return Nothing
                End If

                Using cmd As DbCommand = Common.GetNewCommand(script, conn)
                    Using adapter = Common.GetNewDataAdapter(cmd, ReportTimeout)
                        adapter.Fill(retTbl)
                    End Using
                End Using
            End Using

            Return retTbl

        End Function
#End Region

#Region "Visitors"
        ''' <summary>
        ''' Returns distinct, non-deleted people linked to any of the given sites, and optionally
        ''' people with no site settings at all, filtered by visit arrival dates and visit status.
        ''' The same conditions and parameters apply to both halves of the query.
        ''' </summary>
        Friend Shared Function GetVisitors(ByVal siteIDs As List(Of Guid),
                                           ByVal noSite As Boolean,
                                           ByVal visitStatus As Enums.VisitStatus,
                                           ByVal useDates As Boolean,
                                           ByVal startDate As Date,
                                           ByVal endDate As Date) As DataTable

            Dim returnTbl As New DataTable
            Dim script As String = "CREATE TABLE #SiteIDs (ID uniqueidentifier NOT NULL);"
            For Each id As Guid In siteIDs
                script = script & "INSERT INTO #SiteIDs (ID) VALUES ('" & id.ToString & "');"
            Next

            ' Joining #SiteIDs with a plain JOIN drops people whose site settings don't match a
            ' listed site. An empty siteIDs list therefore yields no rows from this half.
            script = script & "SELECT DISTINCT Person.* FROM Person " & _
                                    "LEFT JOIN PersonSettingsBySite ON Person.ID = PersonSettingsBySite.Person_ID " & _
                                    "JOIN #SiteIDs s ON PersonSettingsBySite.Site_ID = s.ID " & _
                                    "LEFT JOIN PeopleByVisit ON Person.ID = PeopleByVisit.Person_ID " & _
                                    "LEFT JOIN Visit ON PeopleByVisit.Visit_ID = Visit.ID " & _
                                    "WHERE Person.Deleted = 0 "
            ' The no-site branch selects people with no PersonSettingsBySite row. Each filter
            ' below is appended to both strings in step, so the two halves of the UNION stay
            ' consistent.
            Dim noSiteString As New System.Text.StringBuilder()
            noSiteString.Append("UNION SELECT DISTINCT Person.* FROM Person LEFT JOIN PersonSettingsBySite ON Person.ID = PersonSettingsBySite.Person_ID LEFT JOIN PeopleByVisit ON " & _
                                "Person.ID = PeopleByVisit.Person_ID " & _
                                "LEFT JOIN Visit ON PeopleByVisit.Visit_ID = Visit.ID " & _
                                "WHERE Person.Deleted = 0 AND PersonSettingsBySite.Person_ID IS NULL ")
            Using conn As DbConnection = Common.GetNewConnection()
                If Not Common.OpenConnection(conn) Then
                    ' On connection failure, an empty table is returned.
                    Return returnTbl
                End If
                Using sprocCmd As DbCommand = Common.GetNewCommand()
                    ' The dates are converted to UTC before they are compared with Visit.Arrival.
                    ' Without a date range, Arrival IS NOT NULL is used instead. Either way,
                    ' people with no visit (NULL Arrival after the LEFT JOIN) are excluded.
                    If useDates Then
                        script = script & "AND Visit.Arrival >= @StartDate AND Visit.Arrival <= @EndDate "
                        noSiteString.Append("AND Visit.Arrival >= @StartDate AND Visit.Arrival <= @EndDate ")
                        sprocCmd.Parameters.Add(Common.CreateParameterWithValue("@StartDate", Enums.DbDataType.DateTime, Utils.ConvertDateToUTCDate(startDate)))
                        sprocCmd.Parameters.Add(Common.CreateParameterWithValue("@EndDate", Enums.DbDataType.DateTime, Utils.ConvertDateToUTCDate(endDate)))
                    Else
                        script = script & "AND Visit.Arrival IS NOT NULL "
                        noSiteString.Append("AND Visit.Arrival IS NOT NULL ")
                    End If

                    ' A negative visitStatus disables the status filter. Otherwise both halves
                    ' share the single @VisitStatus parameter.
                    If visitStatus >= 0 Then
                        script = script & "AND Visit.Status = @VisitStatus "
                        noSiteString.Append("AND Visit.Status = @VisitStatus ")
                        sprocCmd.Parameters.Add(Common.CreateParameterWithValue("@VisitStatus", Enums.DbDataType.Int, visitStatus))
                    End If

                    ' The UNION is only appended when noSite is set. UNION also removes rows
                    ' duplicated across the two halves.
                    If noSite Then
                        script = script & noSiteString.ToString
                    End If

                    ' The statement separator is placed before the DROP, so the temp table is
                    ' removed in the same batch after the SELECT.
                    sprocCmd.CommandText = script & "; DROP TABLE #SiteIDs;"
                    sprocCmd.Connection = conn

                    Using sprocAdapter = Common.GetNewDataAdapter(sprocCmd, ReportTimeout)
                        sprocAdapter.Fill(returnTbl)
                    End Using
                End Using
            End Using

            Return returnTbl

        End Function
#End Region

    End Class
End Namespace
