' Searches and reads credential data with SQL Server batches and returns either DataTables or
' lists. GetCredentials builds one multi-statement batch. First it assembles a text fragment of
' column filters and copies the matching, site-scoped credentials into the temp table #Credential.
' Then each further criterion adds a DELETE that removes non-matching rows from that table.
' Finally it selects the rows in the shape the return type asks for and drops the table.
' GetHexCredentials, GetPINs and GetBestPINs each open their own connection, and GetCredentialIDs
' runs on the caller's transaction. GetPINs, GetBestPINs and GetCredentialIDs load their ID lists
' into temp tables before joining against them.
Imports System.Text
Imports System.Data.Common
Imports Valvivio.Enums

Namespace DAL

    Partial Friend Class Credential

#Region " Fields "

#End Region

#Region "Get"

        ''' <summary>
        ''' Get a data table containing the credentials (limited to <paramref name="csc"/>
        '''   The datatable returned is either:
        '''   1) a straight 'select *' on [Credential] filtered as per the conditions of the <paramref name="csc"/>, or
        '''   2) a custom-specified subset/combination of columns from [Credential], and possibly the [Person] table
        '''       (for specifically requested columns).
        '''   Until now, this function is primarily meant to be used with 'CredentialReturnType.CredentialIDs' in 
        '''     <paramref name="csc"/>, but can be used with any method specified. When using 'CredentialReturnType.CredentialIDs',
        '''       ensure that the datatable is enclosed in a UsingDataTable statement to ensure proper disposal.
        ''' </summary>
        ''' <param name="principal"></param>
        ''' <param name="csc"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Friend Shared Function GetCredentials(ByVal principal As Global.Valvivio.ValvivioPrincipal, ByVal csc As CredentialSearchCriteria) As DataTable
            ' Both arguments are required, and either one missing throws before the database state
            ' is even checked.
            If principal Is Nothing Then Throw New ArgumentException("Please provide a principal", "principal")
            If csc Is Nothing Then Throw New ArgumentException("Please provide a search criteria", "csc")
            ' When the database is flagged as unreachable this returns Nothing rather than an
            ' empty table, so callers must handle a null result.
            If Not DatabaseState.CanConnect Then
                Return Nothing
            End If
            ' This string collects every column filter on [Credential], each one starting with
            ' 'AND ' and ending with a space. It holds far more than the Deleted test. The same
            ' text is later inserted into whichever site query is chosen, twice in the UNION case,
            ' so both halves are filtered alike.
            Dim deletedConditional = String.Empty
            ' The connection is disposed when this Using block ends, and that includes the early
            ' Return when opening fails.
            Using connection As DbConnection = Common.GetNewConnection()
                ' If Common.OpenConnection reports failure the function returns Nothing, the same
                ' result callers get when the database is flagged unreachable.
                If Not Common.OpenConnection(connection) Then
                    Return Nothing
                End If

                ' Exactly one of the three return-type branches below assigns this table, so it is
                ' always set before Fill runs.
                Dim returnDataTable As DataTable
                ' Parameters are added to this command as each filter text is appended. Each
                ' parameter name is added at most once, because the branches that reuse @SiteName,
                ' @ExpiryStart or @ExpiryEnd in several statements are mutually exclusive.
                Using dbCommand As DbCommand = Common.GetNewCommand()
                    ' A DeleteState matching neither of these values adds no Deleted test, so
                    ' deleted and non-deleted credentials are both kept.
                    If csc.DeleteState = Enums.DeleteState.NotDeleted Then
                        deletedConditional = "AND [Credential].Deleted = 0 "
                    ElseIf csc.DeleteState = Enums.DeleteState.Deleted Then
                        deletedConditional = "AND [Credential].Deleted = 1 "
                    End If
                    ' Any other ActiveType adds no IsActive test, so active and inactive
                    ' credentials are both kept.
                    If csc.AnyActiveType = Enums.ActiveType.ActiveOnly Then
                        deletedConditional = String.Concat(deletedConditional, "AND [Credential].IsActive = 1 ")
                    ElseIf csc.AnyActiveType = ActiveType.InactiveOnly Then
                        deletedConditional = String.Concat(deletedConditional, "AND [Credential].IsActive = 0 ")
                    End If

                    ' The credential type is compared as its integer enum value through the
                    ' @CredentialType parameter.
                    If csc.CredentialType IsNot Nothing Then
                        deletedConditional = String.Concat(deletedConditional, "AND [Credential].[Type] = @CredentialType ")
                        dbCommand.Parameters.Add(Common.CreateParameterWithValue("@CredentialType", Enums.DbDataType.Int, CInt(csc.CredentialType.Value)))
                        ' With CredentialType set, anyInterac is True exactly when the type's
                        ' integer value is 14. So the CardFormat test below is added only for that
                        ' type, and only when csc.CardFormat is set. For every other type,
                        ' CardFormat is ignored.
                        Dim anyInterac As Boolean? = If(csc.CredentialType Is Nothing, Nothing, CInt(csc.CredentialType.GetValueOrDefault()) = 14)
                        If (anyInterac Is Nothing OrElse anyInterac) Then
                            'We only add the CardFormat condition if the CardFormat isn't nothing, and also if we are looking
                            '  for an Interac card (nothing card format) *OR* anyInterac is specifically 'Nothing' or 'True'.
                            If Not (csc.CardFormat Is Nothing) AndAlso Not anyInterac Is Nothing Then
                                'And cardformat is specified and anyInterac is 'True' or 'False'.
                                deletedConditional = String.Concat(deletedConditional, "AND [Credential].CardFormat_ID = @CardFormat_ID ")
                                ' Compares CardFormat_ID with the ID of the given card format;
                                ' this overload of CreateParameterWithValue is called without a
                                ' size.
                                dbCommand.Parameters.Add(Common.CreateParameterWithValue("@CardFormat_ID", Enums.DbDataType.UniqueIdentifier, csc.CardFormat.ID))
                            End If
                        End If
                    End If

                    ' Description is matched anywhere inside Name: 'abc' becomes '%abc%'. Text
                    ' that is empty or only whitespace counts as not given and adds no filter.
                    If Not String.IsNullOrWhiteSpace(csc.Description) Then
                        deletedConditional = String.Concat(deletedConditional, "AND [Credential].Name LIKE @Description ")
                        dbCommand.Parameters.Add(Common.CreateParameterWithValue("@Description", Enums.DbDataType.NVarChar, 52, "%" & csc.Description & "%"))
                    End If

                    ' A card-number search also excludes PIN-only credentials through the !=
                    ' @PINOnly test, so only credentials that carry a number can match.
                    If Not String.IsNullOrWhiteSpace(csc.CardNumber) Then
                        deletedConditional = String.Concat(deletedConditional, "AND [Credential].Number LIKE @Number AND [Credential].[Type] != @PINOnly ")
                        dbCommand.Parameters.Add(Common.CreateParameterWithValue("@PINOnly", Enums.DbDataType.Int, 4, CredentialType.PINOnly))
                        dbCommand.Parameters.Add(Common.CreateParameterWithValue("@Number", Enums.DbDataType.NVarChar, 52, "%" & csc.CardNumber & "%"))
                    End If

                    ' The PIN is matched as a substring with a parameter sized 7. For example,
                    ' '12' becomes '%12%' and matches any PIN that contains 12.
                    If Not String.IsNullOrWhiteSpace(csc.PINNumber) Then
                        deletedConditional = String.Concat(deletedConditional, "AND [Credential].PIN LIKE @PIN ")
                        dbCommand.Parameters.Add(Common.CreateParameterWithValue("@PIN", Enums.DbDataType.NVarChar, 7, "%" & csc.PINNumber & "%"))
                    End If

                    ' Both LastUpdate bounds are inclusive and either can be given alone. They are
                    ' converted with Utils.ConvertDateToUTCDate before comparison, whereas the
                    ' expiry and UnusedSince dates further down are passed as given.
                    If csc.LastUpdatedStartDate IsNot Nothing Then
                        deletedConditional = String.Concat(deletedConditional, "AND [Credential].LastUpdate >= @LastUpdateStart ")
                        dbCommand.Parameters.Add(Common.CreateParameterWithValue("@LastUpdateStart", Enums.DbDataType.DateTime, 8, Utils.ConvertDateToUTCDate(csc.LastUpdatedStartDate.Value)))
                    End If

                    If csc.LastUpdatedEndDate IsNot Nothing Then
                        deletedConditional = String.Concat(deletedConditional, "AND [Credential].LastUpdate <= @LastUpdateEnd ")
                        dbCommand.Parameters.Add(Common.CreateParameterWithValue("@LastUpdateEnd", Enums.DbDataType.DateTime, 8, Utils.ConvertDateToUTCDate(csc.LastUpdatedEndDate.Value)))
                    End If

                    ' SELECT INTO creates #Credential with the Credential columns. Joining
                    ' CredentialSettingsBySite can produce one row per site setting, and DISTINCT
                    ' collapses these back to one row per credential. Every later DELETE and the
                    ' final SELECT work on this table within the same batch.
                    Dim query As String = "SELECT DISTINCT [Credential].* INTO #Credential FROM [Credential] "

                    ' The three site scopes are mutually exclusive, and NoSite takes precedence
                    ' over WorkingSite. When neither is set, the scope falls back to the
                    ' principal's working sites.
                    If csc.NoSite Then
                        'When set, only return credentials that have no settings on any site.
                        query &= String.Format("LEFT JOIN CredentialSettingsBySite ON [Credential].ID = CredentialSettingsBySite.Credential_ID WHERE CredentialSettingsBySite.Credential_ID IS NULL {0};", deletedConditional)
                    ElseIf csc.WorkingSite IsNot Nothing Then
                        '  Get all credentials with settings on the working site.
                        query &= String.Format("LEFT JOIN CredentialSettingsBySite ON [Credential].ID = CredentialSettingsBySite.Credential_ID WHERE CredentialSettingsBySite.Site_ID = @Site_ID {0};", deletedConditional)
                        ' The WorkingSite branch binds the single name @Site_ID. It does not clash
                        ' with the numbered @Site_ID0, @Site_ID1 and so on used for SiteIDs below.
                        dbCommand.Parameters.Add(Common.CreateParameterWithValue("@Site_ID", Enums.DbDataType.UniqueIdentifier, 16, csc.WorkingSite.ID))
                    Else
                        '  Get all credentials with settings on the principal's working sites, and those with no site settings.
                        query &= String.Format("LEFT JOIN CredentialSettingsBySite ON [Credential].ID = CredentialSettingsBySite.Credential_ID " &
                                    "LEFT JOIN ValvivioPrincipalWorkingSites kpws ON CredentialSettingsBySite.Site_ID = kpws.Site_ID " &
                                    "WHERE kpws.ValvivioPrincipal_ID = @ValvivioPrincipal_ID AND kpws.Session_ID = @Session_ID {0} " &
                                "UNION " &
                                    "SELECT DISTINCT [Credential].* FROM [Credential] LEFT JOIN CredentialSettingsBySite ON [Credential].ID = CredentialSettingsBySite.Credential_ID WHERE CredentialSettingsBySite.Credential_ID IS NULL {0};", deletedConditional)
                        ' The default scope keeps credentials with settings on a site listed in
                        ' ValvivioPrincipalWorkingSites for this principal and session, plus every
                        ' credential with no site settings at all. The WHERE test on kpws columns
                        ' discards rows the LEFT JOIN left unmatched, and UNION removes any
                        ' duplicates between the two halves.
                        dbCommand.Parameters.Add(Common.CreateParameterWithValue("@ValvivioPrincipal_ID", Enums.DbDataType.UniqueIdentifier, 16, principal.ID))
                        ' The session ID narrows the working-site rows to the principal's current
                        ' session, so the same principal can have different site lists in
                        ' different sessions.
                        dbCommand.Parameters.Add(Common.CreateParameterWithValue("@Session_ID", Enums.DbDataType.UniqueIdentifier, 16, principal.SessionID))
                    End If

                    ' From here on, each optional criterion is a DELETE that removes temp rows
                    ' without a match, so the criteria combine as AND. The owner filter checks
                    ' every person recorded in PersonCredentialsHistory for the credential. It
                    ' matches given, middle or surname, 'given surname', or 'given middle
                    ' surname', so 'Ann Lee' matches GivenName Ann with Surname Lee.
                    If Not String.IsNullOrWhiteSpace(csc.OwnerName) Then
                        query &= "DELETE FROM #Credential " &
                               "WHERE ID NOT IN " &
                               "(" &
                               "    SELECT PersonCredentialsHistory.Credential_ID" &
                               "    FROM PersonCredentialsHistory" &
                               "    JOIN Person ON PersonCredentialsHistory.Person_ID = Person.ID" &
                               "    JOIN #Credential c ON PersonCredentialsHistory.Credential_ID = c.ID" &
                               "    WHERE GivenName LIKE @Name OR MiddleName LIKE @Name OR Surname LIKE @Name" &
                               "    OR GivenName + ' ' + Surname LIKE @Name" &
                               "    OR (MiddleName IS NOT NULL AND GivenName + ' ' + MiddleName + ' ' + Surname LIKE @Name)" &
                               "); "
                        ' The owner-name parameter is sized 154, which is larger than the
                        ' single-field parameters used elsewhere; it is compared against
                        ' concatenated full names.
                        dbCommand.Parameters.Add(Common.CreateParameterWithValue("@Name", Enums.DbDataType.NVarChar, 154, "%" & csc.OwnerName & "%"))
                    End If

                    ' The optional-field filter joins PersonCredentials rather than
                    ' PersonCredentialsHistory, so only persons linked there count. A credential
                    ' survives if any of its persons has an optional field value containing the
                    ' text.
                    If Not String.IsNullOrWhiteSpace(csc.OptionalField) Then
                        query &= "DELETE FROM #Credential " &
                                    "WHERE ID NOT IN " &
                                    "(" &
                                    "    SELECT PersonCredentials.Credential_ID" &
                                    "    FROM PersonCredentials" &
                                    "    JOIN PersonOptionalFields ON PersonOptionalFields.Person_ID = PersonCredentials.Person_ID" &
                                    "    JOIN #Credential c ON PersonCredentials.Credential_ID = c.ID" &
                                    "    WHERE Value LIKE @OptionalFieldValue); "
                        ' The search text is lower-cased before being wrapped in %; the stored
                        ' Value is compared as it is.
                        dbCommand.Parameters.Add(Common.CreateParameterWithValue("@OptionalFieldValue", Enums.DbDataType.NVarChar, 52, "%" & csc.OptionalField.ToLower() & "%"))
                    End If

                    ' The person-type filter keeps credentials that have, in
                    ' PersonCredentialsHistory, at least one person of exactly the given
                    ' PersonType ID.
                    If csc.PersonType IsNot Nothing Then
                        query &= "DELETE FROM #Credential " &
                                    "WHERE ID NOT IN " &
                                    "(" &
                                    "    SELECT PersonCredentialsHistory.Credential_ID" &
                                    "    FROM PersonCredentialsHistory" &
                                    "    JOIN Person ON PersonCredentialsHistory.Person_ID = Person.ID" &
                                    "    JOIN #Credential c ON PersonCredentialsHistory.Credential_ID = c.ID" &
                                    "    WHERE PersonType_ID = @PersonType_ID); "
                        dbCommand.Parameters.Add(Common.CreateParameterWithValue("@PersonType_ID", Enums.DbDataType.UniqueIdentifier, 16, csc.PersonType.ID))
                    End If

                    ' This criterion keeps credentials that have at least one person in
                    ' PersonCredentialsHistory whose person type is flagged IsVisitor, whatever
                    ' that type is.
                    If csc.AnyVisitorPersonType Then
                        query &= "DELETE FROM #Credential " &
                                   "WHERE ID NOT IN " &
                                   "(" &
                                   "    SELECT PersonCredentialsHistory.Credential_ID" &
                                   "    FROM PersonCredentialsHistory" &
                                   "    JOIN Person ON PersonCredentialsHistory.Person_ID = Person.ID" &
                                   "    JOIN PersonType ON PersonType.ID = Person.PersonType_ID" &
                                   "    JOIN #Credential c ON PersonCredentialsHistory.Credential_ID = c.ID" &
                                   "    WHERE PersonType.IsVisitor = 1); "
                    End If

                    'Search on credential settings if we aren't using 'NoSite'.
                    If Not csc.NoSite Then
                        ' The group-name filter keeps credentials that have a CredentialSiteGroups
                        ' row whose group Name contains the text, on any site.
                        If Not String.IsNullOrWhiteSpace(csc.GroupName) Then
                            query &= "DELETE FROM #Credential " &
                                         "WHERE ID NOT IN " &
                                         "(" &
                                         "    SELECT DISTINCT CredentialSiteGroups.Credential_ID" &
                                         "    FROM CredentialSiteGroups" &
                                         "    LEFT JOIN ValvivioPrincipalWorkingSites ON CredentialSiteGroups.Site_ID = ValvivioPrincipalWorkingSites.Site_ID" &
                                         "    JOIN [Group] ON CredentialSiteGroups.Group_ID = [Group].ID" &
                                         "    WHERE [Group].Name LIKE @GroupName); "
                            ' The group name parameter is sized 52 and wrapped in % so the text
                            ' can appear anywhere in [Group].Name.
                            dbCommand.Parameters.Add(Common.CreateParameterWithValue("@GroupName", Enums.DbDataType.NVarChar, 52, "%" & csc.GroupName & "%"))
                        End If

                        ' Group by ID can be combined with GroupName. In that case a credential
                        ' must pass both DELETE statements to stay.
                        If csc.Group IsNot Nothing Then
                            query &= "DELETE FROM #Credential " &
                                         "WHERE ID NOT IN " &
                                         "(" &
                                         "    SELECT DISTINCT CredentialSiteGroups.Credential_ID" &
                                         "    FROM CredentialSiteGroups" &
                                         "    LEFT JOIN ValvivioPrincipalWorkingSites ON CredentialSiteGroups.Site_ID = ValvivioPrincipalWorkingSites.Site_ID" &
                                         "    WHERE CredentialSiteGroups.Group_ID = @Group_ID); "
                            dbCommand.Parameters.Add(Common.CreateParameterWithValue("@Group_ID", Enums.DbDataType.UniqueIdentifier, 16, csc.Group.ID))
                        End If

                        'When search by 'SiteName', we are looking for a specific installed site, rather than 'for all sites'
                        '  implied by 'WorkingSite'.
                        If Not String.IsNullOrWhiteSpace(csc.SiteName) Then
                            ' SiteName takes precedence over SiteIDs, and when it is set SiteIDs
                            ' is ignored. It keeps credentials with any settings on a site whose
                            ' Name contains the text.
                            query &= "DELETE FROM #Credential " &
                                         "WHERE ID NOT IN " &
                                         "(" &
                                         "    SELECT CredentialSettingsBySite.Credential_ID" &
                                         "     FROM CredentialSettingsBySite" &
                                         "    JOIN [Site] ON CredentialSettingsBySite.Site_ID = [Site].ID" &
                                         "    WHERE [Site].Name LIKE @SiteName); "
                            ' @SiteName is added once but is used again by whichever expiry DELETE
                            ' follows.
                            dbCommand.Parameters.Add(Common.CreateParameterWithValue("@SiteName", Enums.DbDataType.NVarChar, 52, "%" & csc.SiteName & "%"))

                            'This is to look for credentials with ANY settings at that site, or IsTemporary credentials with a validTo
                            '  time within a certain range at that site.
                            If csc.ExpiryStartDate IsNot Nothing AndAlso csc.ExpiryEndDate IsNot Nothing Then
                                ' With both expiry bounds set, a credential is kept only if one of
                                ' its settings on a matching site is temporary with ValidTo
                                ' between the bounds, both ends inclusive. Credentials with only
                                ' permanent settings there are therefore removed as well.
                                query &= "DELETE FROM #Credential " &
                                             "WHERE ID NOT IN " &
                                             "(" &
                                             "    SELECT CredentialSettingsBySite.Credential_ID" &
                                             "    FROM CredentialSettingsBySite" &
                                             "    JOIN [Site] ON CredentialSettingsBySite.Site_ID = [Site].ID" &
                                             "    WHERE [Site].Name LIKE @SiteName AND CredentialSettingsBySite.IsTemporary = 1" &
                                             "    AND CredentialSettingsBySite.ValidTo BETWEEN @ExpiryStart AND @ExpiryEnd); "
                                ' The expiry dates go in as given, without the UTC conversion
                                ' applied to the LastUpdate bounds.
                                dbCommand.Parameters.Add(Common.CreateParameterWithValue("@ExpiryStart", Enums.DbDataType.DateTime, 8, csc.ExpiryStartDate))
                                dbCommand.Parameters.Add(Common.CreateParameterWithValue("@ExpiryEnd", Enums.DbDataType.DateTime, 8, csc.ExpiryEndDate))
                            ElseIf csc.ExpiryStartDate IsNot Nothing AndAlso csc.ExpiryEndDate Is Nothing Then
                                ' With only a start bound, a temporary setting on a matching site
                                ' must have ValidTo at or after @ExpiryStart.
                                query &= "DELETE FROM #Credential " &
                                             "WHERE ID NOT IN " &
                                             "(" &
                                             "    SELECT CredentialSettingsBySite.Credential_ID" &
                                             "    FROM CredentialSettingsBySite" &
                                             "    JOIN [Site] ON CredentialSettingsBySite.Site_ID = [Site].ID" &
                                             "    WHERE [Site].Name LIKE @SiteName AND CredentialSettingsBySite.IsTemporary = 1" &
                                             "    AND CredentialSettingsBySite.ValidTo >= @ExpiryStart); "
                                dbCommand.Parameters.Add(Common.CreateParameterWithValue("@ExpiryStart", Enums.DbDataType.DateTime, 8, csc.ExpiryStartDate))
                            ElseIf csc.ExpiryStartDate Is Nothing AndAlso csc.ExpiryEndDate IsNot Nothing Then
                                ' With only an end bound, a temporary setting on a matching site
                                ' must have ValidTo at or before @ExpiryEnd.
                                query &= "DELETE FROM #Credential " &
                                             "WHERE ID NOT IN " &
                                             "(" &
                                             "    SELECT CredentialSettingsBySite.Credential_ID" &
                                             "    FROM CredentialSettingsBySite" &
                                             "    JOIN [Site] ON CredentialSettingsBySite.Site_ID = [Site].ID" &
                                             "    WHERE [Site].Name LIKE @SiteName AND CredentialSettingsBySite.IsTemporary = 1" &
                                             "    AND CredentialSettingsBySite.ValidTo <= @ExpiryEnd); "
                                dbCommand.Parameters.Add(Common.CreateParameterWithValue("@ExpiryEnd", Enums.DbDataType.DateTime, 8, csc.ExpiryEndDate))
                            End If
                        ElseIf csc.SiteIDs.Count > 0 Then
                            ' Builds one parameter name per site ID. Three IDs give @Site_ID0,
                            ' @Site_ID1 and @Site_ID2, which are joined as
                            ' '@Site_ID0,@Site_ID1,@Site_ID2' for the IN list. The same list text
                            ' is reused by the expiry DELETE below.
                            Dim siteIDParams() As String = csc.SiteIDs.Select(Function(s, i) "@Site_ID" & i.ToString()).ToArray()
                            Dim siteIDList As String = String.Join(",", siteIDParams)

                            ' Credentials with no settings on any of the listed sites are removed
                            ' from #Credential.
                            query &= String.Format("DELETE FROM #Credential " &
                                         "WHERE ID NOT IN " &
                                         "(" &
                                         "   SELECT Credential_ID" &
                                         "   FROM CredentialSettingsBySite" &
                                         "   WHERE Site_ID IN ({0})); ", siteIDList)

                            ' Parameter i is bound to SiteIDs(i), so the values line up with the
                            ' names built above in the same order.
                            For i As Integer = 0 To siteIDParams.Length - 1
                                dbCommand.Parameters.Add(Common.CreateParameterWithValue(siteIDParams(i), Enums.DbDataType.UniqueIdentifier, csc.SiteIDs(i)))
                            Next i

                            'This is to look for credentials with ANY settings at that site, or IsTemporary credentials with a validTo
                            '  time within a certain range at that site.
                            If csc.ExpiryStartDate IsNot Nothing AndAlso csc.ExpiryEndDate IsNot Nothing Then
                                ' As with SiteName, both bounds require a temporary setting on one
                                ' of the listed sites with ValidTo inside the inclusive range.
                                query &= String.Format("DELETE FROM #Credential " &
                                             "WHERE ID NOT IN " &
                                             "(" &
                                             "    SELECT CredentialSettingsBySite.Credential_ID" &
                                             "    FROM CredentialSettingsBySite" &
                                             "    WHERE Site_ID IN ({0}) AND CredentialSettingsBySite.IsTemporary = 1" &
                                             "    AND CredentialSettingsBySite.ValidTo BETWEEN @ExpiryStart AND @ExpiryEnd); ", siteIDList)
                                dbCommand.Parameters.Add(Common.CreateParameterWithValue("@ExpiryStart", Enums.DbDataType.DateTime, 8, csc.ExpiryStartDate))
                                dbCommand.Parameters.Add(Common.CreateParameterWithValue("@ExpiryEnd", Enums.DbDataType.DateTime, 8, csc.ExpiryEndDate))
                            ElseIf csc.ExpiryStartDate IsNot Nothing AndAlso csc.ExpiryEndDate Is Nothing Then
                                ' With only a start bound, ValidTo must be at or after
                                ' @ExpiryStart for a temporary setting on a listed site.
                                query &= String.Format("DELETE FROM #Credential " &
                                            "WHERE ID NOT IN " &
                                            "(" &
                                            "    SELECT CredentialSettingsBySite.Credential_ID" &
                                            "    FROM CredentialSettingsBySite" &
                                            "    WHERE Site_ID IN ({0}) AND CredentialSettingsBySite.IsTemporary = 1" &
                                            "    AND CredentialSettingsBySite.ValidTo >= @ExpiryStart); ", siteIDList)
                                dbCommand.Parameters.Add(Common.CreateParameterWithValue("@ExpiryStart", Enums.DbDataType.DateTime, 8, csc.ExpiryStartDate))
                            ElseIf csc.ExpiryStartDate Is Nothing AndAlso csc.ExpiryEndDate IsNot Nothing Then
                                ' With only an end bound, ValidTo must be at or before @ExpiryEnd
                                ' for a temporary setting on a listed site.
                                query &= String.Format("DELETE FROM #Credential " &
                                             "WHERE ID NOT IN " &
                                             "(" &
                                             "    SELECT CredentialSettingsBySite.Credential_ID" &
                                             "    FROM CredentialSettingsBySite" &
                                             "    WHERE Site_ID IN ({0}) AND CredentialSettingsBySite.IsTemporary = 1" &
                                             "    AND CredentialSettingsBySite.ValidTo <= @ExpiryEnd); ", siteIDList)
                                dbCommand.Parameters.Add(Common.CreateParameterWithValue("@ExpiryEnd", Enums.DbDataType.DateTime, 8, csc.ExpiryEndDate))
                            End If
                        Else
                            'This is to look for credentials with ANY settings at that site, or IsTemporary credentials with a validTo
                            '  time within a certain range at that site.
                            If csc.ExpiryStartDate IsNot Nothing AndAlso csc.ExpiryEndDate IsNot Nothing Then
                                ' Without SiteName or SiteIDs, the expiry bounds are not tied to a
                                ' named site. A credential is kept if any of its settings is
                                ' temporary with ValidTo inside the inclusive range.
                                query &= "DELETE FROM #Credential " &
                                             "WHERE ID NOT IN " &
                                             "(" &
                                             "    SELECT CredentialSettingsBySite.Credential_ID" &
                                             "    FROM CredentialSettingsBySite" &
                                             "    LEFT JOIN ValvivioPrincipalWorkingSites ON CredentialSettingsBySite.Site_ID = ValvivioPrincipalWorkingSites.Site_ID" &
                                             "    WHERE CredentialSettingsBySite.IsTemporary = 1" &
                                             "    AND CredentialSettingsBySite.ValidTo BETWEEN @ExpiryStart AND @ExpiryEnd); "
                                dbCommand.Parameters.Add(Common.CreateParameterWithValue("@ExpiryStart", Enums.DbDataType.DateTime, 8, csc.ExpiryStartDate))
                                dbCommand.Parameters.Add(Common.CreateParameterWithValue("@ExpiryEnd", Enums.DbDataType.DateTime, 8, csc.ExpiryEndDate))
                            ElseIf csc.ExpiryStartDate IsNot Nothing AndAlso csc.ExpiryEndDate Is Nothing Then
                                ' With only a start bound, any temporary setting with ValidTo at
                                ' or after @ExpiryStart keeps the credential.
                                query &= "DELETE FROM #Credential " &
                                             "WHERE ID NOT IN " &
                                             "(" &
                                             "    SELECT CredentialSettingsBySite.Credential_ID" &
                                             "    FROM CredentialSettingsBySite" &
                                             "    LEFT JOIN ValvivioPrincipalWorkingSites ON CredentialSettingsBySite.Site_ID = ValvivioPrincipalWorkingSites.Site_ID" &
                                             "    WHERE CredentialSettingsBySite.IsTemporary = 1" &
                                             "    AND CredentialSettingsBySite.ValidTo >= @ExpiryStart); "
                                dbCommand.Parameters.Add(Common.CreateParameterWithValue("@ExpiryStart", Enums.DbDataType.DateTime, 8, csc.ExpiryStartDate))
                            ElseIf csc.ExpiryStartDate Is Nothing AndAlso csc.ExpiryEndDate IsNot Nothing Then
                                ' With only an end bound, any temporary setting with ValidTo at or
                                ' before @ExpiryEnd keeps the credential.
                                query &= "DELETE FROM #Credential " &
                                             "WHERE ID NOT IN " &
                                             "(" &
                                             "    SELECT CredentialSettingsBySite.Credential_ID" &
                                             "    FROM CredentialSettingsBySite" &
                                             "    LEFT JOIN ValvivioPrincipalWorkingSites ON CredentialSettingsBySite.Site_ID = ValvivioPrincipalWorkingSites.Site_ID" &
                                             "    WHERE CredentialSettingsBySite.IsTemporary = 1" &
                                             "    AND CredentialSettingsBySite.ValidTo <= @ExpiryEnd); "
                                dbCommand.Parameters.Add(Common.CreateParameterWithValue("@ExpiryEnd", Enums.DbDataType.DateTime, 8, csc.ExpiryEndDate))
                            End If
                        End If

                        ' This filter is inverted compared with the others: it deletes credentials
                        ' that appear in any Alarm row at or after UnusedSince. What remains are
                        ' the credentials with no such alarm. Alarm rows without a credential are
                        ' excluded from the list.
                        If csc.UnusedSince IsNot Nothing Then
                            query &= "DELETE FROM #Credential " &
                                     "WHERE ID IN " &
                                     "(" &
                                     "    SELECT DISTINCT Credential_ID" &
                                     "    FROM Alarm" &
                                     "    WHERE [DateTime] >= @UnusedSince AND Credential_ID IS NOT NULL); "
                            dbCommand.Parameters.Add(Common.CreateParameterWithValue("@UnusedSince", Enums.DbDataType.DateTime, 8, csc.UnusedSince))
                        End If
                    End If

                    ' The IDs-only result is a single Guid column set as the primary key, so
                    ' callers can look up a credential with Rows.Find.
                    If csc.ReturnType = CredentialSearchCriteria.CredentialReturnType.CredentialIDs Then
                        query &= "; " &
                                 "SELECT ID FROM #Credential; "

                        returnDataTable = New DataTable()
                        returnDataTable.Columns.Add("ID", GetType(Guid))
                        returnDataTable.PrimaryKey = New DataColumn() {returnDataTable.Columns(0)}
                    ElseIf csc.ReturnType = CredentialSearchCriteria.CredentialReturnType.CredentialAndOwnerInfo Then
                        ' Owner_Name is 'given surname' by default. When MiddleNameEnabled is on,
                        ' IIF inserts the middle name if it is not NULL, giving 'Ann Marie Lee'
                        ' instead of 'Ann Lee'.
                        Dim FinalName As String = "Person.GivenName + ' ' + Person.Surname"
                        If Global.Valvivio.ApplicationSettings.AppSettings.MiddleNameEnabled Then
                            FinalName = "IIF(Person.MiddleName IS NULL, Person.GivenName  + ' ' + Person.Surname, Person.GivenName + ' ' + Person.MiddleName + ' ' + Person.Surname)"
                        End If
                        ' The inner joins to PersonCredentialsHistory and Person drop credentials
                        ' that have no owner record and emit one row per recorded owner. The rows
                        ' are ordered by card number, and csc.SortDirection is placed as text
                        ' after ORDER BY.
                        query &= String.Format("; " &
                                 "SELECT #Credential.ID, " &
                                   "#Credential.Number AS Card_Number, " &
                                   "#Credential.IsActive AS Card_Active, " &
                                   "#Credential.Type AS Card_Type, " &
                                   "PersonCredentialsHistory.Person_ID AS Owner_ID, " &
                                   "Person.Surname AS Owner_Surname, " &
                                   "Person.GivenName AS Owner_GivenName, " &
                                   "Person.MiddleName AS Owner_MiddleName, {0} AS Owner_Name, " &
                                   "Person.IsActive AS Owner_IsActive " &
                                 "FROM #Credential " &
                                 "JOIN PersonCredentialsHistory ON #Credential.ID = PersonCredentialsHistory.Credential_ID " &
                                 "JOIN Person ON PersonCredentialsHistory.Person_ID = Person.ID " &
                                 "ORDER BY #Credential.Number {1};", FinalName, csc.SortDirection)

                        ' The columns are declared ahead of Fill, which maps them by name and not
                        ' by the order in the SELECT. Card_Type is typed as the CredentialType
                        ' enum.
                        returnDataTable = New DataTable()
                        returnDataTable.Columns.Add("ID", GetType(Guid))
                        returnDataTable.Columns.Add("Owner_ID", GetType(Guid))
                        returnDataTable.Columns.Add("Card_Number", GetType(String))
                        returnDataTable.Columns.Add("Card_Active", GetType(Boolean))
                        returnDataTable.Columns.Add("Card_Type", GetType(CredentialType))
                        returnDataTable.Columns.Add("Owner_GivenName", GetType(String))
                        returnDataTable.Columns.Add("Owner_Surname", GetType(String))
                        returnDataTable.Columns.Add("Owner_MiddleName", GetType(String))
                        returnDataTable.Columns.Add("Owner_Name", GetType(String))
                        returnDataTable.Columns.Add("Owner_IsActive", GetType(Boolean))
                        ' Because ID is the primary key, Fill updates an existing row when a later
                        ' row has the same ID instead of adding a new one. A credential with
                        ' several recorded owners therefore ends up as one row.
                        returnDataTable.PrimaryKey = New DataColumn() {returnDataTable.Columns(0)}
                    Else
                        ' For any other return type, every Credential column of the surviving temp
                        ' rows is selected.
                        query &= "; " &
                                "SELECT * FROM #Credential; "

                        ' Clone copies the structure of the shared dataset's table named by
                        ' tableName without its rows, so the result has that table's columns and
                        ' constraints.
                        returnDataTable = Common.ds.Tables(tableName).Clone()
                    End If

                    ' DROP TABLE is appended as the last statement, so #Credential does not stay
                    ' on this connection after the batch.
                    dbCommand.CommandText = query & "DROP TABLE #Credential;"
                    dbCommand.Connection = connection

                    ' SELECT INTO and the DELETE statements return no result set, so Fill loads
                    ' only the final SELECT.
                    Using dataAdapter As DbDataAdapter = Common.GetNewDataAdapter(dbCommand)
                        dataAdapter.Fill(returnDataTable)
                    End Using
                End Using
                ' The filled table is returned after the command is disposed; the connection is
                ' closed when the outer Using ends.
                Return returnDataTable
            End Using
        End Function

        ''' <summary>
        ''' Returns the HexNumber of every credential that is not deleted and not PIN-only.
        ''' </summary>
        Friend Shared Function GetHexCredentials() As List(Of String)
            Dim result As New List(Of String)
            ' Returns Nothing, not an empty list, when the database is flagged unreachable.
            If Not DatabaseState.CanConnect Then
                Return Nothing
            End If
            Using connection As DbConnection = Common.GetNewConnection()
                ' A failed Open is logged and sets CanConnect to False, so later calls here and in
                ' the other functions skip the database until the flag is set again.
                Try
                    connection.Open()
                Catch ex As Exception
                    ErrorManagement.LogError(ex.ToString)
                    DatabaseState.CanConnect = False
                    Return Nothing
                End Try
                ' PIN-only credentials are excluded through the @PINOnly parameter, the same
                ' exclusion the card-number search uses.
                Using dbCommand As DbCommand = Common.GetNewCommand("SELECT HexNumber FROM [Credential] WHERE Deleted = 0 AND Type != @PINOnly", connection)
                    dbCommand.Parameters.Add(Common.CreateParameterWithValue("@PINOnly", Enums.DbDataType.Int, 4, CredentialType.PINOnly))
                    Using reader As DbDataReader = dbCommand.ExecuteReader
                        ' When there are no rows, the empty list created above is returned.
                        If reader.HasRows Then
                            While reader.Read()
                                ' Column 0 is HexNumber, converted to a string with CStr.
                                result.Add(CStr(reader(0)))
                            End While
                        End If
                    End Using
                End Using
            End Using
            Return result
        End Function

        ''' <summary>
        ''' Takes a list of configured SiteIDs, and returns a DataTable containing all credentials (who have pins) on
        '''   the configured sites, with 1 row per credential-site combination. This allows us to extract
        '''   all PINs for a given higher hierarchy, and downcast it.
        '''   For performance reasons, the DataTable returned is pure - if needed, it has to be given the required primary keys
        '''     based on which you want to call .Rows.Find when using (something like Site.ID - Credential.PIN, or Site.ID - Credential)
        ''' </summary>
        ''' <param name="SiteIDs"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Friend Shared Function GetPINs(ByVal SiteIDs As List(Of Guid)) As DataTable
            ' The result starts as an empty table, so it is returned empty when CanConnect is
            ' false, but Nothing when Open fails.
            Dim result As New DataTable
            Dim cmdText As New StringBuilder
            ' The site IDs go into a temp table with one INSERT each: two IDs give CREATE, two
            ' INSERTs, the SELECT and the DROP. Guid.ToString produces the hyphenated text that
            ' SQL Server converts to uniqueidentifier. An empty list leaves the table empty, and
            ' the join then returns no rows.
            cmdText.Append("CREATE TABLE #SiteIDs(ID uniqueidentifier NOT NULL); ")
            For Each id As Guid In SiteIDs
                cmdText.Append(String.Format("INSERT INTO #SiteIDs (ID) VALUES ('{0}'); ", id.ToString()))
            Next
            ' Returns one row per credential and site pair. PIN != 0 skips zero PINs, and NULL
            ' PINs fail the comparison and are skipped too.
            cmdText.Append("SELECT CSBS.Site_ID, Cred.PIN " &
                           "FROM [Credential] Cred INNER JOIN CredentialSettingsBySite CSBS ON CSBS.Credential_ID = Cred.ID " &
                           "INNER JOIN #SiteIDs SiteIDs ON SiteIDs.ID = CSBS.Site_ID " &
                           "WHERE Cred.Deleted = 0 AND PIN != 0; ")
            cmdText.Append("DROP TABLE #SiteIDs; ")
            ' The batch runs only when the database is flagged reachable; otherwise the empty
            ' table is returned.
            If DatabaseState.CanConnect Then
                Using cn As DbConnection = Common.GetNewConnection
                    Try
                        ' A failed Open is logged and clears CanConnect, the same handling as in
                        ' GetHexCredentials.
                        cn.Open()
                    Catch ex As Exception
                        ErrorManagement.LogError(ex.ToString)
                        DatabaseState.CanConnect = False
                        Return Nothing
                    End Try
                    Using comm As DbCommand = Common.GetNewCommand(cmdText.ToString, cn)
                        ' Fill loads the only result set into the untyped table. Its columns come
                        ' from the query as Site_ID and PIN, and no primary key is set.
                        Common.GetNewDataAdapter(comm).Fill(result)
                    End Using
                End Using
            End If
            Return result
        End Function

        ''' <summary>
        ''' Identical to the above function, except for filtering on credentials which have non empty card format ids
        ''' </summary>
        ''' <param name="SiteIDs"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Friend Shared Function GetBestPINs(ByVal SiteIDs As List(Of Guid)) As DataTable
            ' Builds the same batch as GetPINs and has the same empty-table and Nothing results.
            Dim result As New DataTable
            Dim cmdText As New StringBuilder
            cmdText.Append("CREATE TABLE #SiteIDs(ID uniqueidentifier NOT NULL); ")
            For Each id As Guid In SiteIDs
                cmdText.Append(String.Format("INSERT INTO #SiteIDs (ID) VALUES ('{0}'); ", id.ToString()))
            Next
            ' The only difference from GetPINs is the extra condition that CardFormat_ID is not
            ' NULL.
            cmdText.Append("SELECT CSBS.Site_ID, Cred.PIN " &
                           "FROM [Credential] Cred INNER JOIN CredentialSettingsBySite CSBS ON CSBS.Credential_ID = Cred.ID " &
                           "INNER JOIN #SiteIDs SiteIDs ON SiteIDs.ID = CSBS.Site_ID " &
                           "WHERE Cred.Deleted = 0 AND PIN != 0 AND NOT Cred.CardFormat_ID IS NULL; ")
            cmdText.Append("DROP TABLE #SiteIDs; ")
            ' When CanConnect is false, the empty table created above is returned without any
            ' query.
            If DatabaseState.CanConnect Then
                Using cn As DbConnection = Common.GetNewConnection
                    Try
                        ' A failed Open is logged, sets CanConnect to False and returns Nothing.
                        cn.Open()
                    Catch ex As Exception
                        ErrorManagement.LogError(ex.ToString)
                        DatabaseState.CanConnect = False
                        Return Nothing
                    End Try
                    Using comm As DbCommand = Common.GetNewCommand(cmdText.ToString, cn)
                        ' The table receives the Site_ID and PIN columns from the query and gets
                        ' no primary key.
                        Common.GetNewDataAdapter(comm).Fill(result)
                    End Using
                End Using
            End If
            Return result
        End Function


        ''' <summary>
        ''' Returns the credential Ids that belong to the given person IDs
        ''' </summary>
        ''' <param name="personIDs"></param>
        ''' <returns></returns>
        Public Shared Function GetCredentialIDs(ByVal personIDs As List(Of Guid), ByVal transaction As System.Data.Common.DbTransaction) As List(Of Guid)
            ' Runs on the caller's transaction and its connection, which must already be open.
            ' Unlike the other functions, there is no CanConnect check here.
            Dim CredentialIDs As New List(Of Guid)

            ' Each person ID becomes one INSERT into #personIDs. An empty list yields no rows and
            ' so an empty result.
            Dim cmdText As String = "CREATE TABLE #personIDs([ID] [uniqueidentifier] NOT NULL); "
            For Each Person As Guid In personIDs
                cmdText &= String.Format("INSERT INTO #personIDs (ID) VALUES ('{0}'); ", Person.ToString())
            Next
            ' Only PersonCredentials links are read, and deleted credentials are not filtered out.
            ' A credential linked to several of the listed persons is returned once for each of
            ' them.
            cmdText &= "SELECT Credential_ID " &
                            "    FROM Credential INNER JOIN PersonCredentials ON PersonCredentials.Credential_ID = Credential.ID " &
                            "    INNER JOIN #personIDs ON #personIDs.ID = PersonCredentials.Person_ID;" &
                        "DROP TABLE #personIDs;"

            Using cmd As DbCommand = Common.GetNewCommand(cmdText, transaction.Connection)
                ' The command is enlisted in the caller's transaction, since ADO.NET requires
                ' commands on a connection with an active transaction to carry it.
                cmd.Transaction = transaction
                Using reader As DbDataReader = cmd.ExecuteReader()
                    If reader.HasRows Then
                        While reader.Read()
                            ' Each Credential_ID value is cast to Guid and appended in the order
                            ' the reader returns it.
                            CredentialIDs.Add(CType(reader("Credential_ID"), Guid))
                        End While
                    End If
                End Using
            End Using
            Return CredentialIDs
        End Function

#End Region

    End Class

End Namespace
