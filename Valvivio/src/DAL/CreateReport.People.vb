' Builds and runs the SQL behind people reports, returning DataSets or one flattened DataTable of
' people with their credentials, groups and optional field values. Most functions pick their rows
' with the same three-way scope: people with no site when noSite is set, people at the principal's
' working sites for the current session plus unassigned people when siteID is Guid.Empty, and
' otherwise people at the single site siteID. Person IDs reach the SQL either as numbered
' parameters @ID0, @ID1, … placed in IN lists, or, in PeopleList1000, as rows of a temporary table
' that each batch creates and drops. The task overload of PeopleList instead scopes by the task
' creator's sites and pairs people with credentials in memory through a DataRelation. Every
' function runs its queries in order on one connection and returns Nothing if that connection
' cannot be opened.
Imports Valvivio.Enums

Namespace DAL
    Friend Partial Class CreateReport

        ''' <summary>
        ''' Always fills a "Person" table. It adds "Credentials" and "Groups" only when the
        ''' principal is in View-Credentials, and "OptionalFields" only when includeOptionalFields
        ''' is set and the principal is in View-OptionalFieldValues, so code reading the DataSet
        ''' cannot assume those tables exist.
        ''' </summary>
        Friend Shared Function PeopleInformation(peopleIDs As List(Of Guid), noSite As Boolean, siteID As Guid, principal As Global.Valvivio.ValvivioPrincipal, includeOptionalFields As Boolean, includePictures As Boolean, printMiddleName As Boolean) As DataSet
            ' Parameter names are numbered by position, so three IDs give @ID0, @ID1 and @ID2, and
            ' paramIDs becomes "@ID0,@ID1,@ID2" for every IN list below. Each command later binds
            ' paramNames(i) to peopleIDs(i), so the list must not change between building these
            ' names and binding them.
            Dim paramNames As String() = peopleIDs.Select(Function(s, idx) "@ID" & idx.ToString()).ToArray()
            Dim paramIDs As String = String.Join(",", paramNames)
            Dim imageSelect As String = String.Empty
            Dim whereClause As String = String.Empty
            Dim join As String = String.Empty
            ' Only the working-site branch puts anything into join; the picture join below is
            ' appended with &= so both joins can be present together.
            If noSite Then
                'Unassigned people
                whereClause = "PersonSettingsBySite.Person_ID IS NULL "
            ElseIf siteID.Equals(Guid.Empty) Then
                'People associated with the principals working sites or unnasigned
                whereClause = "((ValvivioPrincipalWorkingSites.ValvivioPrincipal_ID = @Principal_ID AND ValvivioPrincipalWorkingSites.Session_ID = @Session_ID) OR PersonSettingsBySite.Person_ID IS NULL) "
                ' A LEFT JOIN keeps every settings row and leaves the WHERE clause to decide. A
                ' person with no PersonSettingsBySite row passes through the IS NULL alternative.
                join = "LEFT JOIN ValvivioPrincipalWorkingSites ON PersonSettingsBySite.Site_ID = ValvivioPrincipalWorkingSites.Site_ID "
            Else
                'People in the selected site
                whereClause = "PersonSettingsBySite.Site_ID = @Site_ID "
            End If
            ' Only the image flagged [Default] = 1 is joined, and through LEFT JOINs, so people
            ' without a picture still appear with a NULL Contents.
            If includePictures Then
                imageSelect = "ValvivioImage.Contents "
                join &= "LEFT JOIN ImageLookup ON Person.ID = ImageLookup.ObjectID AND ImageLookup.[Default] = 1 LEFT JOIN ValvivioImage ON ValvivioImage.ID = ImageLookup.ValvivioImage_ID "
            Else
                ' A NULL column still named Contents keeps the Person table the same shape whether
                ' or not pictures were requested.
                imageSelect = "NULL As Contents "
            End If
            ' Placeholders: {0} is the name expression from GetPersonName, {1} the picture column,
            ' {2} the extra joins, {3} the scope filter and {4} the ID parameter list. No site
            ' column is selected, so DISTINCT collapses the repeats that occur when a person has
            ' several settings rows or matches several working-site rows.
            Dim sbPeopleQuery As String =
                      String.Format("SELECT DISTINCT Person.Surname, Person.GivenName, {0} AS PersonName, Person.ID AS PersonID,Person.IsActive, Person.Accessibility, Person.Comment, Person.CustomID, PersonType.Name AS PersonType, PersonType.IsVisitor, PersonType.SecurityLevel, {1} " &
                      "FROM Person " &
                      "JOIN PersonType " &
                      "ON PersonType.ID = Person.PersonType_ID " &
                      "LEFT OUTER JOIN PersonSettingsBySite " &
                      "ON Person.ID = PersonSettingsBySite.Person_ID " &
                      "{2} " &
                      "WHERE {3} " &
                      "AND Person.ID IN ({4}) " &
                      "ORDER BY Person.Surname, Person.GivenName",
                      GetPersonName(printMiddleName), imageSelect, join, whereClause, paramIDs)

            Dim peopleDS As New DataSet
            ' One connection serves every query in this function. The Using block disposes it on
            ' each exit, including the early Return Nothing.
            Using conn As System.Data.Common.DbConnection = Common.GetNewConnection(True)
                ' A failed open returns Nothing before any table is filled, which callers can tell
                ' apart from an empty DataSet.
                If Not Common.OpenConnection(conn) Then
                    Return Nothing
                End If

                Using cmd As System.Data.Common.DbCommand = Common.GetNewCommand(sbPeopleQuery, conn)
                    Dim i As Integer = 0
                    Dim paramLength As Integer = paramNames.Length
                    While i < paramLength
                        ' Each positional name is bound to the GUID at the same index. The same
                        ' loop is repeated for every command because each command holds its own
                        ' parameter collection.
                        cmd.Parameters.Add(Common.CreateParameterCheckValue(paramNames(i), DbDataType.UniqueIdentifier, peopleIDs(i)))
                        i += 1
                    End While
                    ' All three scope parameters are bound whatever the branch. The text uses only
                    ' the ones its branch added; for example, the single-site filter uses only
                    ' @Site_ID.
                    cmd.Parameters.Add(Common.CreateParameterWithValue("@Principal_ID", DbDataType.UniqueIdentifier, principal.ID))
                    cmd.Parameters.Add(Common.CreateParameterWithValue("@Session_ID", DbDataType.UniqueIdentifier, principal.SessionID))
                    cmd.Parameters.Add(Common.CreateParameterWithValue("@Site_ID", DbDataType.UniqueIdentifier, siteID))
                    Using da As System.Data.Common.DbDataAdapter = Common.GetNewDataAdapter(cmd, ReportTimeout)
                        da.Fill(peopleDS, "Person")
                    End Using
                End Using
                ' Credential and group data are produced only for principals in the
                ' View-Credentials role.
                If principal.IsInRole("View-Credentials") Then
                    Dim credQuery As String = "SELECT [Credential].ID AS CredentialID, [Credential].Number AS CredentialNumber, [Credential].IsActive, [Credential].Type AS CredentialType, [Credential].Name AS CredentialDescription, CredentialSettingsBySite.*, Person.ID AS PersonID, "
                    If noSite Then
                        ' With no site, the LEFT OUTER JOIN keeps credentials that have no
                        ' settings row, and the site columns come back as NULL to match the
                        ' site-less people scope.
                        credQuery &= String.Format("NULL AS SiteID, NULL AS SiteName FROM Person INNER JOIN PersonCredentials ON Person.ID = PersonCredentials.Person_ID INNER JOIN [Credential] ON PersonCredentials.Credential_ID = [Credential].ID LEFT OUTER JOIN CredentialSettingsBySite ON Credential.ID = CredentialSettingsBySite.Credential_ID WHERE Person.ID IN ({0}) AND Credential.Deleted = 0 ORDER BY Credential.Number", paramIDs)

                    Else
                        ' For site-scoped reports the INNER JOINs drop credentials that have no
                        ' CredentialSettingsBySite row, and a credential appears once for each
                        ' site it is configured at.
                        credQuery &= "[Site].ID AS SiteID, [Site].Name AS SiteName FROM Person INNER JOIN PersonCredentials ON Person.ID = PersonCredentials.Person_ID INNER JOIN [Credential] ON PersonCredentials.Credential_ID = [Credential].ID INNER JOIN CredentialSettingsBySite ON Credential.ID = CredentialSettingsBySite.Credential_ID INNER JOIN Site ON CredentialSettingsBySite.Site_ID = Site.ID "
                        If siteID.Equals(Guid.Empty) Then
                            credQuery &= "LEFT JOIN ValvivioPrincipalWorkingSites ON CredentialSettingsBySite.Site_ID = ValvivioPrincipalWorkingSites.Site_ID WHERE ((ValvivioPrincipalWorkingSites.ValvivioPrincipal_ID = @Principal_ID AND ValvivioPrincipalWorkingSites.Session_ID = @Session_ID) OR CredentialSettingsBySite.Credential_ID IS NULL) "
                        Else
                            credQuery &= "WHERE CredentialSettingsBySite.Site_ID = @Site_ID "
                        End If
                        ' Every branch above ends in a WHERE clause, so this fragment begins with
                        ' AND. Sorting by number and then site name puts a credential configured
                        ' at two sites on adjacent rows.
                        credQuery &= String.Format("AND Person.ID IN ({0}) AND Credential.Deleted = 0 ORDER BY Credential.Number, Site.Name", paramIDs)
                    End If
                    Using cmd As System.Data.Common.DbCommand = Common.GetNewCommand(credQuery, conn)
                        Dim i As Integer = 0
                        Dim paramLength As Integer = paramNames.Length
                        While i < paramLength
                            cmd.Parameters.Add(Common.CreateParameterCheckValue(paramNames(i), DbDataType.UniqueIdentifier, peopleIDs(i)))
                            i += 1
                        End While
                        cmd.Parameters.Add(Common.CreateParameterWithValue("@Principal_ID", DbDataType.UniqueIdentifier, principal.ID))
                        cmd.Parameters.Add(Common.CreateParameterWithValue("@Session_ID", DbDataType.UniqueIdentifier, principal.SessionID))
                        cmd.Parameters.Add(Common.CreateParameterWithValue("@Site_ID", DbDataType.UniqueIdentifier, siteID))
                        Using da As System.Data.Common.DbDataAdapter = Common.GetNewDataAdapter(cmd, ReportTimeout)
                            da.Fill(peopleDS, "Credentials")
                        End Using
                    End Using

                    ' Group names are listed per credential and site for these people. This query
                    ' filters only by person, not by site scope, so it binds only the @ID
                    ' parameters.
                    Using cmd As System.Data.Common.DbCommand = Common.GetNewCommand
                        Dim groupQuery As String
                        groupQuery = String.Format("SELECT [Group].Name AS GroupName, CredentialSiteGroups.Site_ID AS SiteID, PersonCredentials.Person_ID AS PersonID, PersonCredentials.Credential_ID AS CredentialID FROM CredentialSiteGroups INNER Join [Group] ON CredentialSiteGroups.Group_ID = [Group].ID INNER JOIN PersonCredentials ON PersonCredentials.Credential_ID = CredentialSiteGroups.Credential_ID WHERE PersonCredentials.Person_ID IN ({0})", paramIDs)
                        Dim i As Integer = 0
                        Dim paramLength As Integer = paramNames.Length
                        While i < paramLength
                            cmd.Parameters.Add(Common.CreateParameterCheckValue(paramNames(i), DbDataType.UniqueIdentifier, peopleIDs(i)))
                            i += 1
                        End While

                        ' Text and connection are assigned after construction because this call to
                        ' GetNewCommand takes no arguments.
                        cmd.CommandText = groupQuery
                        cmd.Connection = conn
                        Using da As System.Data.Common.DbDataAdapter = Common.GetNewDataAdapter(cmd, ReportTimeout)
                            da.Fill(peopleDS, "Groups")
                        End Using
                    End Using
                End If
                ' Optional field values require both the caller's request and the
                ' View-OptionalFieldValues role.
                If includeOptionalFields Then
                    If principal.IsInRole("View-OptionalFieldValues") Then
                        Using cmd As System.Data.Common.DbCommand = Common.GetNewCommand
                            ' The first part returns site-independent values (Site_ID IS NULL)
                            ' with a NULL SiteName. The {0} here and the one in the UNION part are
                            ' filled only when the command text is set below.
                            Dim strQuery As String = "SELECT OptionalField.Name, PersonOptionalFields.Value, PersonOptionalFields.Person_ID AS PersonID, NULL AS SiteName FROM PersonOptionalFields INNER JOIN OptionalField ON OptionalField.ID = PersonOptionalFields.OptionalField_ID WHERE PersonOptionalFields.Person_ID IN ({0}) AND PersonOptionalFields.Site_ID IS NULL "
                            If Not noSite Then
                                ' With a site scope, UNION adds site-specific values under the
                                ' same scope rules and removes exact duplicate rows from the
                                ' combined result. With noSite only the site-independent part
                                ' runs.
                                strQuery &= "UNION SELECT OptionalField.Name, PersonOptionalFields.Value, PersonOptionalFields.Person_ID AS PersonID, [Site].Name AS SiteName FROM PersonOptionalFields INNER JOIN OptionalField ON OptionalField.ID = PersonOptionalFields.OptionalField_ID JOIN [Site] ON [Site].ID = PersonOptionalFields.Site_ID "
                                If siteID.Equals(Guid.Empty) Then
                                    ' Unlike the people query, there is no IS NULL alternative
                                    ' here, because the site-independent values already come from
                                    ' the first SELECT.
                                    strQuery &= "LEFT JOIN ValvivioPrincipalWorkingSites ON PersonOptionalFields.Site_ID = ValvivioPrincipalWorkingSites.Site_ID WHERE ValvivioPrincipalWorkingSites.ValvivioPrincipal_ID = @Principal_ID AND ValvivioPrincipalWorkingSites.Session_ID = @Session_ID "
                                Else
                                    strQuery &= "WHERE PersonOptionalFields.Site_ID = @Site_ID "
                                End If
                                strQuery &= "AND PersonOptionalFields.Person_ID IN ({0})"
                            End If
                            ' ORDER BY applies to the whole union. In SQL Server, ascending order
                            ' puts NULL SiteName rows, the site-independent values, ahead of the
                            ' site-specific ones, and then sorts by field name.
                            strQuery &= "ORDER BY SiteName, OptionalField.Name "

                            ' These calls pass an explicit size of 16, the byte length of a GUID.
                            cmd.Parameters.Add(Common.CreateParameterWithValue("@Principal_ID", DbDataType.UniqueIdentifier, 16, principal.ID))
                            cmd.Parameters.Add(Common.CreateParameterWithValue("@Session_ID", DbDataType.UniqueIdentifier, 16, principal.SessionID))
                            cmd.Parameters.Add(Common.CreateParameterWithValue("@Site_ID", DbDataType.UniqueIdentifier, 16, siteID))

                            Dim i As Integer = 0
                            Dim paramLength As Integer = paramNames.Length
                            While i < paramLength
                                cmd.Parameters.Add(Common.CreateParameterCheckValue(paramNames(i), DbDataType.UniqueIdentifier, peopleIDs(i)))
                                i += 1
                            End While

                            ' String.Format replaces every {0} in the assembled text, including
                            ' the one added inside the UNION branch.
                            cmd.CommandText = String.Format(strQuery, paramIDs)
                            cmd.Connection = conn
                            Using da As System.Data.Common.DbDataAdapter = Common.GetNewDataAdapter(cmd, ReportTimeout)
                                da.Fill(peopleDS, "OptionalFields")
                            End Using
                        End Using
                    End If
                End If
            End Using
            ' The returned DataSet holds "Person" plus whichever of the optional tables were
            ' filled.
            Return peopleDS
        End Function

        ''' <summary>
        ''' Returns a "People" table with one row per person per site and a "Credentials" table with
        ''' one row per credential per site, both limited to the same scope and both carrying
        ''' PersonID and SiteID.
        ''' </summary>
        Friend Shared Function PeopleList(peopleIDs As List(Of Guid), noSite As Boolean, siteID As Guid, principalID As Guid, sessionID As Guid, printMiddleName As Boolean) As DataSet
            Dim paramNames As String() = peopleIDs.Select(Function(s, idx) "@ID" & idx.ToString()).ToArray()
            Dim paramIDs As String = String.Join(",", paramNames)
            ' In the no-site case the site join matches nothing, so SiteID is emitted as a
            ' constant Guid.Empty cast to uniqueidentifier instead of NULL, while SiteName stays
            ' NULL.
            Dim MySiteID As String = "[Site].ID"
            If noSite Then
                MySiteID = "CAST('" & Guid.Empty.ToString() & "' AS uniqueidentifier)"
            End If
            ' Site columns are selected here, so a person assigned to sites A and B gives two
            ' rows. DISTINCT only removes repeats caused by several matching working-site rows.
            Dim sbPeopleQuery As String =
                  String.Format("SELECT DISTINCT Person.Surname, Person.GivenName, {0} AS PersonName, Person.ID AS PersonID, PersonType.Name AS PersonType, Person.CustomID, Person.IsActive, [Site].Name AS SiteName, {1} AS SiteID " &
                  "FROM Person " &
                  "JOIN PersonType " &
                  "ON PersonType.ID = Person.PersonType_ID " &
                  "LEFT OUTER JOIN PersonSettingsBySite " &
                  "ON Person.ID = PersonSettingsBySite.Person_ID " &
                  "LEFT OUTER JOIN [Site] " &
                  "ON PersonSettingsBySite.Site_ID = [Site].ID ",
                  GetPersonName(printMiddleName), MySiteID)
            ' The filter is appended after the FROM clause. In the working-site case the extra
            ' LEFT JOIN has to come before its WHERE, which is why the join and the filter are
            ' added together.
            If noSite Then
                sbPeopleQuery &= "WHERE PersonSettingsBySite.Person_ID IS NULL "
            ElseIf siteID.Equals(Guid.Empty) Then
                sbPeopleQuery &= "LEFT JOIN ValvivioPrincipalWorkingSites ON PersonSettingsBySite.Site_ID = ValvivioPrincipalWorkingSites.Site_ID WHERE ((ValvivioPrincipalWorkingSites.ValvivioPrincipal_ID = @Principal_ID AND ValvivioPrincipalWorkingSites.Session_ID = @Session_ID) OR PersonSettingsBySite.Person_ID IS NULL) "
            Else
                sbPeopleQuery &= "WHERE PersonSettingsBySite.Site_ID = @Site_ID "
            End If
            ' Each branch ends in a WHERE clause, so this fragment starts with AND. Sorting by
            ' SiteName last keeps one person's site rows together.
            sbPeopleQuery &= String.Format("AND Person.ID IN ({0}) " &
                                           "ORDER BY Person.Surname, Person.GivenName, SiteName", paramIDs)

            ' The LEFT OUTER JOINs keep credentials that have no settings row. The noSite branch
            ' keeps only those credentials, and then SiteID is the same constant used in the
            ' people query.
            Dim sbCredentialQuery As String =
            String.Format("SELECT DISTINCT Person.ID AS PersonID, [Credential].Number, [Credential].Type, [Credential].IsActive, [Credential].Name, [Site].Name AS SiteName, {0} AS SiteID, CredentialSettingsBySite.* " &
                          "FROM Person " &
                          "JOIN PersonCredentials " &
                          "ON Person.ID = PersonCredentials.Person_ID " &
                          "JOIN [Credential] " &
                          "ON PersonCredentials.Credential_ID = [Credential].ID " &
                          "LEFT OUTER JOIN CredentialSettingsBySite " &
                          "ON [Credential].ID = CredentialSettingsBySite.Credential_ID " &
                          "LEFT OUTER JOIN [Site] " &
                          "ON CredentialSettingsBySite.Site_ID = [Site].ID ", MySiteID)
            If noSite Then
                sbCredentialQuery &= "WHERE CredentialSettingsBySite.Credential_ID IS NULL "
            ElseIf siteID.Equals(Guid.Empty) Then
                sbCredentialQuery &= "LEFT JOIN ValvivioPrincipalWorkingSites ON CredentialSettingsBySite.Site_ID = ValvivioPrincipalWorkingSites.Site_ID WHERE ((ValvivioPrincipalWorkingSites.ValvivioPrincipal_ID = @Principal_ID AND ValvivioPrincipalWorkingSites.Session_ID = @Session_ID) OR CredentialSettingsBySite.Credential_ID IS NULL) "
            Else
                sbCredentialQuery &= "WHERE CredentialSettingsBySite.Site_ID = @Site_ID "
            End If

            ' Here a NULL Deleted counts as not deleted, so such credentials are listed.
            sbCredentialQuery &= String.Format("AND Person.ID IN ({0}) " &
                                               "AND ([Credential].Deleted = 0 OR [Credential].Deleted IS NULL) " &
                                               "ORDER BY [Credential].Number, SiteName", paramIDs)

            Dim peopleDS As New DataSet
            Using conn As System.Data.Common.DbConnection = Common.GetNewConnection(True)
                If Not Common.OpenConnection(conn) Then
                    Return Nothing
                End If

                Using cmd As System.Data.Common.DbCommand = Common.GetNewCommand(sbPeopleQuery, conn)
                    Dim i As Integer = 0
                    Dim paramLength As Integer = paramNames.Length
                    While i < paramLength
                        cmd.Parameters.Add(Common.CreateParameterCheckValue(paramNames(i), DbDataType.UniqueIdentifier, peopleIDs(i)))
                        i += 1
                    End While
                    cmd.Parameters.Add(Common.CreateParameterWithValue("@Principal_ID", DbDataType.UniqueIdentifier, principalID))
                    cmd.Parameters.Add(Common.CreateParameterWithValue("@Session_ID", DbDataType.UniqueIdentifier, sessionID))
                    cmd.Parameters.Add(Common.CreateParameterWithValue("@Site_ID", DbDataType.UniqueIdentifier, siteID))
                    Using da As System.Data.Common.DbDataAdapter = Common.GetNewDataAdapter(cmd, ReportTimeout)
                        ' The people table is named "People" here, while PeopleInformation names
                        ' its table "Person".
                        da.Fill(peopleDS, "People")
                    End Using
                End Using

                ' The credential command gets its own copies of the ID and scope parameters.
                Using cmd As System.Data.Common.DbCommand = Common.GetNewCommand(sbCredentialQuery, conn)
                    Dim i As Integer = 0
                    Dim paramLength As Integer = paramNames.Length
                    While i < paramLength
                        cmd.Parameters.Add(Common.CreateParameterCheckValue(paramNames(i), DbDataType.UniqueIdentifier, peopleIDs(i)))
                        i += 1
                    End While
                    cmd.Parameters.Add(Common.CreateParameterWithValue("@Principal_ID", DbDataType.UniqueIdentifier, principalID))
                    cmd.Parameters.Add(Common.CreateParameterWithValue("@Session_ID", DbDataType.UniqueIdentifier, sessionID))
                    cmd.Parameters.Add(Common.CreateParameterWithValue("@Site_ID", DbDataType.UniqueIdentifier, siteID))
                    Using da As System.Data.Common.DbDataAdapter = Common.GetNewDataAdapter(cmd, ReportTimeout)
                        da.Fill(peopleDS, "Credentials")
                    End Using
                End Using
            End Using
            Return peopleDS
        End Function

        ''' <summary>
        ''' Retrieves a list of people.
        ''' </summary>
        Friend Shared Function PeopleList1000(peopleIDs As List(Of Guid), noSite As Boolean, siteID As Guid, principalID As Guid, sessionID As Guid, printMiddleName As Boolean) As DataSet
            ' Returns the same two tables and columns as PeopleList, but passes the IDs through a
            ' temporary table instead of an IN list of parameters.
            Dim MySiteID As String = "[Site].ID"
            If noSite Then
                MySiteID = "CAST('" & Guid.Empty.ToString() & "' AS uniqueidentifier)"
            End If

            ' The IDs go in as literal GUID rows rather than one parameter each, so the parameter
            ' count stays at three however many IDs are passed. Guid.ToString gives the hyphenated
            ' 36-character form, which SQL Server converts to uniqueidentifier.
            Dim sbTempPeopleQuery As String = "CREATE TABLE #PeopleIDs (ID uniqueidentifier NOT NULL);"
            For Each id In peopleIDs
                sbTempPeopleQuery &= "INSERT INTO #PeopleIDs (ID) VALUES ('" & id.ToString() & "');"
            Next

            ' Both batches start with the same CREATE and INSERT prefix, because each command
            ' builds its own copy of #PeopleIDs.
            Dim sbPeopleQuery As String = sbTempPeopleQuery
            ' The inner join to #PeopleIDs does the filtering that the IN list does in PeopleList.
            sbPeopleQuery &= String.Format("SELECT DISTINCT Person.Surname, Person.GivenName, {0} AS PersonName, Person.ID AS PersonID, PersonType.Name AS PersonType, Person.CustomID, Person.IsActive, [Site].Name AS SiteName, {1} AS SiteID " &
                  "FROM Person " &
                  "JOIN #PeopleIDs p " &
                  "ON Person.ID = p.ID " &
                  "JOIN PersonType " &
                  "ON PersonType.ID = Person.PersonType_ID " &
                  "LEFT OUTER JOIN PersonSettingsBySite " &
                  "ON Person.ID = PersonSettingsBySite.Person_ID " &
                  "LEFT OUTER JOIN [Site] " &
                  "ON PersonSettingsBySite.Site_ID = [Site].ID ", GetPersonName(printMiddleName), MySiteID)
            If noSite Then
                sbPeopleQuery &= "WHERE PersonSettingsBySite.Person_ID IS NULL "
            ElseIf siteID.Equals(Guid.Empty) Then
                sbPeopleQuery &= "LEFT JOIN ValvivioPrincipalWorkingSites ON PersonSettingsBySite.Site_ID = ValvivioPrincipalWorkingSites.Site_ID WHERE ((ValvivioPrincipalWorkingSites.ValvivioPrincipal_ID = @Principal_ID AND ValvivioPrincipalWorkingSites.Session_ID = @Session_ID) OR PersonSettingsBySite.Person_ID IS NULL) "
            Else
                sbPeopleQuery &= "WHERE PersonSettingsBySite.Site_ID = @Site_ID "
            End If

            ' The DROP at the end of each batch is needed because both commands share one
            ' connection. A local temporary table lasts for the session, so the second batch's
            ' CREATE TABLE #PeopleIDs would otherwise fail because the table already exists.
            sbPeopleQuery &= "ORDER BY Person.Surname, Person.GivenName, SiteName; DROP TABLE #PeopleIDs;"

            ' The credential batch reuses the same temp-table prefix, not the people query.
            Dim sbCredentialQuery As String = sbTempPeopleQuery
            sbCredentialQuery &= String.Format("SELECT DISTINCT Person.ID AS PersonID, [Credential].Number, [Credential].Type, [Credential].IsActive, [Credential].Name, [Site].Name AS SiteName, {0} AS SiteID, CredentialSettingsBySite.* " & _
                                               "FROM Person " & _
                                               "JOIN #PeopleIDs p " & _
                                               "ON Person.ID = p.ID " & _
                                               "JOIN PersonCredentials " & _
                                               "ON Person.ID = PersonCredentials.Person_ID " & _
                                               "JOIN [Credential] " & _
                                               "ON PersonCredentials.Credential_ID = [Credential].ID " &
                                               "LEFT OUTER JOIN CredentialSettingsBySite " & _
                                               "ON [Credential].ID = CredentialSettingsBySite.Credential_ID " & _
                                               "LEFT OUTER JOIN [Site] " & _
                                               "ON CredentialSettingsBySite.Site_ID = [Site].ID ", MySiteID)
            If noSite Then
                sbCredentialQuery &= "WHERE CredentialSettingsBySite.Credential_ID IS NULL "
            ElseIf siteID.Equals(Guid.Empty) Then
                sbCredentialQuery &= "LEFT JOIN ValvivioPrincipalWorkingSites ON CredentialSettingsBySite.Site_ID = ValvivioPrincipalWorkingSites.Site_ID WHERE ((ValvivioPrincipalWorkingSites.ValvivioPrincipal_ID = @Principal_ID AND ValvivioPrincipalWorkingSites.Session_ID = @Session_ID) OR CredentialSettingsBySite.Credential_ID IS NULL) "
            Else
                sbCredentialQuery &= "WHERE CredentialSettingsBySite.Site_ID = @Site_ID "
            End If

            ' No Person.ID filter is needed here because the join to #PeopleIDs already limits the
            ' rows. The AND continues the WHERE clause that every branch ends with.
            sbCredentialQuery &= "AND ([Credential].Deleted = 0 OR [Credential].Deleted IS NULL) ORDER BY [Credential].Number, SiteName; DROP TABLE #PeopleIDs;"

            Dim peopleDS As New DataSet
            ' The tables are named up front and filled directly, then added to the DataSet at the
            ' end, giving the same table names as PeopleList.
            Dim dtPeople As New DataTable("People")
            Dim dtCredentials As New DataTable("Credentials")
            Using conn As System.Data.Common.DbConnection = Common.GetNewConnection(True)
                If Not Common.OpenConnection(conn) Then
                    Return Nothing
                End If

                ' Only the three scope parameters are bound, because the IDs are already written
                ' into the command text.
                Using cmd As System.Data.Common.DbCommand = Common.GetNewCommand(sbPeopleQuery, conn)
                    cmd.Parameters.Add(Common.CreateParameterWithValue("@Principal_ID", DbDataType.UniqueIdentifier, principalID))
                    cmd.Parameters.Add(Common.CreateParameterWithValue("@Session_ID", DbDataType.UniqueIdentifier, sessionID))
                    cmd.Parameters.Add(Common.CreateParameterWithValue("@Site_ID", DbDataType.UniqueIdentifier, siteID))
                    Using da As System.Data.Common.DbDataAdapter = Common.GetNewDataAdapter(cmd, ReportTimeout)
                        da.Fill(dtPeople)
                    End Using
                End Using

                Using cmd As System.Data.Common.DbCommand = Common.GetNewCommand(sbCredentialQuery, conn)
                    cmd.Parameters.Add(Common.CreateParameterWithValue("@Principal_ID", DbDataType.UniqueIdentifier, principalID))
                    cmd.Parameters.Add(Common.CreateParameterWithValue("@Session_ID", DbDataType.UniqueIdentifier, sessionID))
                    cmd.Parameters.Add(Common.CreateParameterWithValue("@Site_ID", DbDataType.UniqueIdentifier, siteID))
                    Using da As System.Data.Common.DbDataAdapter = Common.GetNewDataAdapter(cmd, ReportTimeout)
                        da.Fill(dtCredentials)
                    End Using
                End Using
            End Using
            peopleDS.Tables.Add(dtPeople)
            peopleDS.Tables.Add(dtCredentials)
            Return peopleDS
        End Function

        ''' <summary>
        ''' Returns one flattened table rather than a DataSet. Each person-site row is paired in
        ''' memory with the credentials configured at that same site.
        ''' </summary>
        Friend Shared Function PeopleList(taskID As Guid) As DataTable
            ' The task's creator (ScheduledTask.CreatedBy) scopes the report through
            ' ValvivioPrincipalSites, so no session ID is involved. People with no site are
            ' included too. Deleted people are excluded, and a NULL Deleted counts as not deleted.
            Dim sbPeopleQuery As String = "SELECT DISTINCT Person.ID AS PersonID, Person.Surname, Person.GivenName, PersonType.Name AS PersonType, Person.CustomID, Person.IsActive, [Site].Name AS Site, [Site].ID AS SiteID " &
            "FROM Person JOIN PersonType ON PersonType.ID = Person.PersonType_ID " &
                                          "LEFT OUTER JOIN PersonSettingsBySite ON Person.ID = PersonSettingsBySite.Person_ID " &
                                          "LEFT OUTER JOIN [Site] ON PersonSettingsBySite.Site_ID = [Site].ID " &
                                          "LEFT JOIN ValvivioPrincipalSites ON PersonSettingsBySite.Site_ID = ValvivioPrincipalSites.Site_ID  " &
"WHERE (ValvivioPrincipalSites.ValvivioPrincipal_ID = (SELECT CreatedBy FROM ScheduledTask WHERE ID = @TaskID) " &
                                          "OR PersonSettingsBySite.Person_ID IS NULL) " &
            "AND (Person.Deleted = 0 OR Person.Deleted IS NULL) " &
                                          "ORDER BY Person.Surname, Person.GivenName, [Site].Name"
            ' CredentialSettingsBySite columns are named explicitly because the flattening loop
            ' reads them by name. The WHERE has no IS NULL alternative, so credentials with no
            ' site settings are left out, and because of Deleted = 0 a NULL Deleted is excluded
            ' here.
            Dim sbCredentialQuery As String =
              "SELECT DISTINCT Person.ID AS PersonID, [Credential].Number, [Credential].Type, [Credential].IsActive, " &
                                      "[Credential].Name, [Site].Name AS Site, [Site].ID AS SiteID, CredentialSettingsBySite.ValidFrom, " &
                                      "CredentialSettingsBySite.ValidTo, CredentialSettingsBySite.LimitedUses, CredentialSettingsBySite.OriginalLimitedUses " &
                                "FROM Person " &
                                      "JOIN PersonCredentials " &
                                      "ON Person.ID = PersonCredentials.Person_ID " &
                                      "JOIN [Credential] " &
                                            "ON PersonCredentials.Credential_ID = [Credential].ID " &
                                      "LEFT OUTER JOIN CredentialSettingsBySite " &
                                            "ON [Credential].ID = CredentialSettingsBySite.Credential_ID " &
                                      "LEFT OUTER JOIN [Site] " &
                                            "ON CredentialSettingsBySite.Site_ID = [Site].ID " &
                                      "LEFT JOIN ValvivioPrincipalSites " &
                                      "ON CredentialSettingsBySite.Site_ID = ValvivioPrincipalSites.Site_ID " &
                                "WHERE ValvivioPrincipalSites.ValvivioPrincipal_ID = (SELECT CreatedBy FROM ScheduledTask WHERE ID = @TaskID) " &
                                "AND [Credential].Deleted = 0 " &
                                "ORDER BY [Credential].Number, [Site].Name"

            Dim peopleDS As New DataSet
            Using conn As System.Data.Common.DbConnection = Common.GetNewConnection(True)
                If Not Common.OpenConnection(conn) Then
                    Return Nothing
                End If

                Using cmd As System.Data.Common.DbCommand = Common.GetNewCommand(sbPeopleQuery, conn)
                    cmd.Parameters.Add(Common.CreateParameterWithValue("@TaskID", DbDataType.UniqueIdentifier, taskID))
                    Using da As System.Data.Common.DbDataAdapter = Common.GetNewDataAdapter(cmd, ReportTimeout)
                        da.Fill(peopleDS, "People")
                    End Using
                End Using

                Using cmd As System.Data.Common.DbCommand = Common.GetNewCommand(sbCredentialQuery, conn)
                    cmd.Parameters.Add(Common.CreateParameterWithValue("@TaskID", DbDataType.UniqueIdentifier, taskID))
                    Using da As System.Data.Common.DbDataAdapter = Common.GetNewDataAdapter(cmd, ReportTimeout)
                        da.Fill(peopleDS, "Credentials")
                    End Using
                End Using
            End Using

            ' The relation matches People rows to Credentials rows that share both PersonID and
            ' SiteID, so a credential is listed under a person only at the site it is configured
            ' for.
            Dim joinCols1(1) As DataColumn
            joinCols1(0) = peopleDS.Tables("People").Columns("PersonID")
            joinCols1(1) = peopleDS.Tables("People").Columns("SiteID")
            Dim joinCols2(1) As DataColumn
            joinCols2(0) = peopleDS.Tables("Credentials").Columns("PersonID")
            joinCols2(1) = peopleDS.Tables("Credentials").Columns("SiteID")
            ' False means no constraints are created, so neither table needs unique keys and
            ' repeated parent keys are allowed.
            Dim personLink As System.Data.DataRelation = New DataRelation("PersonJoin", joinCols1, joinCols2, False)
            peopleDS.Relations.Add(personLink)
            'Create person table
            Dim dtPeople As New DataTable("Person")
            ' These 14 columns must stay in the same order as the object arrays passed to Rows.Add
            ' below, because the values are placed by position.
            dtPeople.Columns.Add("Surname", GetType(System.String))
            dtPeople.Columns.Add("GivenName", GetType(System.String))
            dtPeople.Columns.Add("IsActive", GetType(System.Boolean))
            dtPeople.Columns.Add("PersonType", GetType(System.String))
            dtPeople.Columns.Add("CustomID", GetType(System.String))
            dtPeople.Columns.Add("Site", GetType(System.String))
            dtPeople.Columns.Add("Credential", GetType(System.String))
            dtPeople.Columns.Add("CredentialIsActive", GetType(System.Boolean))
            dtPeople.Columns.Add("CredentialType", GetType(System.String))
            dtPeople.Columns.Add("CredentialDescription", GetType(System.String))
            dtPeople.Columns.Add("ValidFrom", GetType(DateTime))
            dtPeople.Columns.Add("ValidTo", GetType(DateTime))
            dtPeople.Columns.Add("LimitedUses", GetType(Integer))
            dtPeople.Columns.Add("OriginalLimitedUses", GetType(Integer))
            ' The output table is added to the same DataSet that holds the intermediate tables and
            ' the relation.
            peopleDS.Tables.Add(dtPeople)
            For Each person As DataRow In peopleDS.Tables("People").Rows
                ' For example, a person at site A with two credentials configured there gives two
                ' output rows that repeat the person columns. The same person's row for site B,
                ' with no matching credentials, gives one row through the Else branch.
                Dim credentials() As DataRow = person.GetChildRows("PersonJoin")
                If credentials.Length > 0 Then
                    For Each cred As DataRow In credentials
                        ' The credential's Type value is cast with DirectCast to CredentialType,
                        ' so its stored type must match the enum's underlying type.
                        ' Utils.GetEnumResource then supplies the text stored in the
                        ' CredentialType column.
                        dtPeople.Rows.Add(New Object() {person("Surname"), person("GivenName"), person("IsActive"),
                                                        person("PersonType"), person("CustomID"), person("Site"), cred("Number"),
                                                        cred("IsActive"), Utils.GetEnumResource(DirectCast(cred("Type"), CredentialType)),
                                                        cred("Name"), cred("ValidFrom"), cred("ValidTo"), cred("LimitedUses"),
                                                        cred("OriginalLimitedUses")})
                    Next
                Else
                    ' People with no credentials at that site still appear, with Nothing for each
                    ' of the eight credential columns so the row still has 14 values.
                    dtPeople.Rows.Add(New Object() {person("Surname"), person("GivenName"), person("IsActive"),
                                                    person("PersonType"), person("CustomID"), person("Site"),
                                                    Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing})
                End If
            Next
            ' Only the flattened table is returned; the People and Credentials tables stay inside
            ' peopleDS.
            Return dtPeople
        End Function

    End Class
End Namespace
