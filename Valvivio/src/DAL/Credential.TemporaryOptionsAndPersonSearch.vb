' Updates temporary-credential settings in bulk and searches for credentials through their owning
' people. BulkUpdateTemporaryOptions builds one SQL batch on the caller's transaction. The batch
' sets the temporary flag, validity window and limited uses for each listed credential at each
' listed site. It then stamps the credentials and their people as updated, starts either a full
' site upload or a per-credential package update, and writes audit rows. GetCredentials opens its
' own connection and builds a query from a PersonSearchCriteria, adding join and where fragments
' with their parameters for each criterion set. Rows are limited to the principal's working sites
' for its session, and the matching credentials fill a DataTable.
Imports System.ComponentModel
Imports System.Data.Common
Imports System.Runtime.CompilerServices
Imports Valvivio.Enums

Namespace DAL
    Partial Friend Class Credential

        ''' <summary>
        ''' Updates the temporary options of several credentials at several sites
        ''' </summary>
        ''' <param name="siteIDs">A list of site IDs to save. If all sites need to be checked then pass in an array with the ID of <see cref="D0000000-0000-0000-0000-000000000001"/>.</param>
        ''' <param name="credentialIDs">A list of credential IDs to save.</param>
        ''' <param name="isTemporary">Value to set the credential to be temporary or not.</param>
        ''' <param name="fullUpload">Do full credential upload or not</param>
        ''' <param name="validTo">Valid To</param>
        ''' <param name="validFrom">Valid From</param>
        ''' <param name="limitedUses">Limited Uses</param>
        ''' <param name="transaction">A database transaction.</param>
        Public Shared Sub BulkUpdateTemporaryOptions(siteIDs As List(Of Guid), credentialIDs As List(Of Guid), isTemporary As Boolean, fullUpload As Boolean, validFrom As Date?, validTo As Date?, limitedUses As Integer?, transaction As DbTransaction)
            ' Everything runs as a single batch, so the site and credential ID table variables are
            ' declared and filled first; every later statement joins on them. For example, two
            ' site IDs produce two INSERTs into @Sites.
            Dim sqlCmdText As String = "DECLARE @Sites IDsTable; "
            Dim description As String
            For Each siteID As Guid In siteIDs
                sqlCmdText &= $"INSERT INTO @Sites (ID) VALUES ('{siteID.ToString()}'); "
            Next
            ' The description becomes the audit text in DescriptionFormat and mirrors what the
            ' UPDATE below changes. Dates are reported only when both bounds are given; a single
            ' bound is reported as "No change", just as the SQL skips both.
            If isTemporary Then
                description = "Is Temporary Set To: True"
                If validTo IsNot Nothing AndAlso validFrom IsNot Nothing Then
                    description &= $"{Environment.NewLine}Valid From: {validFrom.ToString()}{Environment.NewLine}Valid To: {validTo.ToString()}"
                Else
                    description &= $"{Environment.NewLine}Valid From: No change{Environment.NewLine}Valid To: No change"
                End If
                If limitedUses IsNot Nothing Then
                    description &= $"{Environment.NewLine}Limited Uses: {limitedUses.ToString()}"
                Else
                    description &= $"{Environment.NewLine}Limited Uses: No change"
                End If
            Else
                ' Clearing temporary status nulls all four columns, so the dates and limited uses
                ' passed in do not affect the stored settings when isTemporary is False.
                description = $"Is Temporary Set To: False{Environment.NewLine}Valid From: Cleared{Environment.NewLine}Valid To: Cleared{Environment.NewLine}Limited Uses: Cleared"
            End If
            sqlCmdText &= "DECLARE @CredentialIDs IDsTable; "
            For Each credentialID As Guid In credentialIDs
                sqlCmdText &= $"INSERT INTO @CredentialIDs (ID) VALUES ('{credentialID.ToString()}'); "
            Next
            ' Audit rows are staged in a temp table so that the NEWID generated for each row can
            ' be written to both SystemTransaction and SystemTransactionItems. ObjectID is kept
            ' here only for the items table.
            sqlCmdText &= "CREATE TABLE #tmpSystemTransaction( " &
                    "    [ID]                    [uniqueidentifier]  NOT NULL, " &
                    "     [Site_ID]               [uniqueidentifier]      NULL, " &
                    "     [TransactionDate]       [datetime]          NOT NULL, " &
                    "     [Type]                  [int]               NOT NULL, " &
                    "     [ValvivioPrincipal_ID]   [uniqueidentifier]  NOT NULL, " &
                    "     [Workstation]           [nvarchar](255)     NOT NULL, " &
                    "     [DescriptionFormat]     [nvarchar](max)     NOT NULL, " &
                    "     [ObjectType]            [nvarchar](255)     NOT NULL, " &
                    "     [ObjectString]          [nvarchar](255)         NULL, " &
                    "     [ObjectID]              [uniqueidentifier]      NULL); " &
                    "UPDATE CredentialSettingsBySite  " &
                    "  SET IsTemporary = @IsTemporary "
            ' The SET clause grows only with the values supplied. LimitedUses and
            ' OriginalLimitedUses get the same value, so the original count starts equal to the
            ' remaining count.
            If isTemporary Then
                If validFrom IsNot Nothing AndAlso validTo IsNot Nothing Then
                    sqlCmdText &= "       , ValidFrom = @ValidFrom, ValidTo = @ValidTo "
                End If
                If limitedUses IsNot Nothing Then
                    sqlCmdText &= "       , LimitedUses = @LimitedUses, OriginalLimitedUses = @LimitedUses "
                End If
            Else
                sqlCmdText &= "       , ValidFrom = NULL, ValidTo = NULL, LimitedUses = NULL, OriginalLimitedUses = NULL "
            End If
            ' Only existing setting rows that match both a listed credential and a listed site are
            ' updated; no rows are inserted for missing pairs. The Credential and Person rows then
            ' get the same timestamp and principal. A person reached through several listed
            ' credentials ends with the same values either way.
            sqlCmdText &= "   FROM CredentialSettingsBySite  " &
                    "  JOIN @CredentialIDs cIDs ON cIDs.ID = CredentialSettingsBySite.Credential_ID  " &
                    "  JOIN @Sites Sites ON Sites.ID = CredentialSettingsBySite.Site_ID; " &
                    "UPDATE [Credential]  " &
                    "  SET LastUpdate = @UpdatedOn, LastUpdateBy = @Principal_ID  " &
                    "  FROM [Credential]  " &
                    "  JOIN @CredentialIDs cIDs ON cIDs.ID = [Credential].ID; " &
                    "UPDATE Person  " &
                    "  SET LastUpdate = @UpdatedOn, LastUpdateBy = @Principal_ID  " &
                    "  FROM Person  " &
                    "  JOIN PersonCredentials ON Person.ID = PersonCredentials.Person_ID  " &
                    "  JOIN @CredentialIDs cIDs ON cIDs.ID = PersonCredentials.Credential_ID; "
            ' A full upload is driven by the site list alone. Otherwise only the listed
            ' credentials at the listed sites are sent, with update type 'U'.
            If fullUpload Then
                sqlCmdText &= "EXEC [sp_SitesFullUpload] @SiteIDs = @Sites;"
            Else
                sqlCmdText &= "EXEC [sp_CredentialsSitesPackages] @CredentialIDs = @CredentialIDs, @SiteIDs = @Sites, @UpdateType = 'U';"
            End If
            ' One audit row is staged per site per non-deleted credential. For example, 3 sites
            ' and 4 credentials, one of them deleted, give 3 × 3 = 9 rows. Deleted credentials
            ' still had their settings updated above but are not logged.
            For Each siteID As Guid In siteIDs
                sqlCmdText &= "INSERT INTO #tmpSystemTransaction  " &
                        " (       ID,  Site_ID, TransactionDate, [Type], ValvivioPrincipal_ID, Workstation,  DescriptionFormat,  ObjectType, ObjectString,        ObjectID)  " &
                        $"  SELECT NEWID(), '{siteID.ToString()}', @UpdatedOn, @Type, @Principal_ID,       @Workstation, @DescriptionFormat, @ObjectType, [Credential].Number, [Credential].ID  " &
                        "  FROM [Credential]   " &
                        "  JOIN @CredentialIDs cIDs ON cIDs.ID = [Credential].ID  " &
                        "  WHERE [Credential].Deleted = 0; "
            Next
            ' Staged rows are copied into both audit tables. Each transaction carries exactly one
            ' item, so ListPosition is 0. The temp table is dropped at the end of the batch so a
            ' later call on the same connection can create it again.
            sqlCmdText &= "INSERT INTO SystemTransaction   " &
                    " (      ID, Site_ID, TransactionDate, [Type], ValvivioPrincipal_ID, Workstation, DescriptionFormat, ObjectType, ObjectString)  " &
                    " SELECT ID, Site_ID, TransactionDate, [Type], ValvivioPrincipal_ID, Workstation, DescriptionFormat, ObjectType, ObjectString  " &
                    "  FROM #tmpSystemTransaction; " &
                    "INSERT INTO SystemTransactionItems (SystemTransaction_ID, [Type], ObjectID, ListPosition)  " &
                    "  SELECT ID, [Type], ObjectID, 0  " &
                    "  FROM #tmpSystemTransaction; " &
                    "DROP TABLE #tmpSystemTransaction;"
            ' The command is enlisted in the caller's transaction and uses its connection.
            ' Committing or rolling back is left to the caller, so a failure anywhere in the batch
            ' can be undone together.
            Using command As DbCommand = GetNewCommand(sqlCmdText, transaction.Connection, 0)
                command.Transaction = transaction
                command.Parameters.Add(CreateParameterWithValue("@IsTemporary", DbDataType.Bit, isTemporary))
                ' The date pair is bound only when both values are present, the same condition
                ' under which they are added to the SET clause.
                If validFrom IsNot Nothing AndAlso validTo IsNot Nothing Then
                    command.Parameters.Add(CreateParameterWithValue("@ValidFrom", DbDataType.DateTime, validFrom))
                    command.Parameters.Add(CreateParameterWithValue("@ValidTo", DbDataType.DateTime, validTo))
                End If
                If limitedUses IsNot Nothing Then
                    command.Parameters.Add(CreateParameterWithValue("@LimitedUses", DbDataType.Int, limitedUses))
                End If
                ' One UTC timestamp is shared by the Credential, Person and audit updates, so all
                ' rows from this call carry an identical time.
                command.Parameters.Add(CreateParameterWithValue("@UpdatedOn", DbDataType.DateTime, 8, Now.ToUniversalTime()))
                command.Parameters.Add(CreateParameterWithValue("@Type", DbDataType.Int, SystemTransactionType.Updated))
                ' This cast throws if the thread principal is not a ValvivioPrincipal.
                command.Parameters.Add(CreateParameterWithValue("@Principal_ID", DbDataType.UniqueIdentifier, CType(System.Threading.Thread.CurrentPrincipal, Valvivio.ValvivioPrincipal).ID))
                ' The workstation recorded is the local machine name. DescriptionFormat is sized
                ' -1 to match the nvarchar(max) column.
                command.Parameters.Add(CreateParameterCheckValue("@Workstation", DbDataType.NVarChar, 255, My.Computer.Name))
                command.Parameters.Add(CreateParameterCheckValue("@DescriptionFormat", DbDataType.NVarChar, -1, description))
                command.Parameters.Add(CreateParameterCheckValue("@ObjectType", DbDataType.NVarChar, 255, "Credential"))
                command.ExecuteNonQuery()
            End Using
        End Sub

        ''' <summary>
        ''' Throws ArgumentException for a missing principal or criteria. Returns Nothing when the
        ''' database cannot be reached, the class table's schema cannot be loaded, or the connection
        ''' fails to open. Otherwise it returns the matching credentials: either full rows shaped
        ''' like the class's cached table, or only their IDs.
        ''' </summary>
        Friend Shared Function GetCredentials(principal As Global.Valvivio.ValvivioPrincipal, psc As PersonSearchCriteria) As DataTable

            'validate
            If principal Is Nothing Then Throw New ArgumentException("Please provide a principal", NameOf(principal))
            If psc Is Nothing Then Throw New ArgumentException("Please provide a search criteria", NameOf(psc))

            'check if we should be working at all
            If Not DatabaseState.CanConnect Then Return Nothing
            ' The class table's schema is loaded on first use only, when it still has no columns.
            ' If that load fails, the search gives up.
            If table.Columns.Count = 0 AndAlso Not FillSchema(table) Then Return Nothing


            Dim results As DataTable
            ' DISTINCT is needed because the joins to site settings, working sites, groups and
            ' visits can return one credential many times.
            Dim sqlCmdText As String = "SELECT DISTINCT c.* FROM [Person] p WITH (NOLOCK) " 'select
            If psc.ReturnOnlyIDs Then
                sqlCmdText = "SELECT DISTINCT c.ID AS ID FROM [Person] p WITH (NOLOCK) " 'select
                results = New DataTable
                results.Columns.Add("ID", GetType(Guid))
                'Values in the DataTable need to be in the same order as the DataColumns. In this case, just having one will suffice.
                results.PrimaryKey = New DataColumn() {results.Columns(0)}

            Else
                results = ds.Tables(tableName).Clone
            End If
            ' Site settings are LEFT joined so people with no site settings are kept. The
            ' working-site condition below then admits them through its IS NULL branch.
            Dim sqlJoin As String = "LEFT JOIN [PersonSettingsBySite] psbs WITH (NOLOCK) ON p.[ID] = psbs.[Person_ID] " &
                        "JOIN [PersonCredentials] pc WITH (NOLOCK) ON p.[ID] = pc.[Person_ID] JOIN [Credential] c WITH (NOLOCK) ON pc.[Credential_ID] = c.[ID] " 'Need to join twice, because there is no direct link.
            Dim sqlwhere As String = "WHERE p.[Deleted] = 0 " 'Using 0 because SQL does not conver true or false to an int properly.
            ' Setting IncludeDeletedPeople swaps the filter, so only deleted people are returned,
            ' not deleted and live together.
            If psc.IncludeDeletedPeople Then
                sqlwhere = "WHERE p.[Deleted] = 1 "
            End If

            Using sqlConn As DbConnection = GetNewConnection()

                If Not OpenConnection(sqlConn) Then Return Nothing

                Using sqlCmd As DbCommand = GetNewCommand()
                    ' Working sites are matched on the site of each person setting. The where
                    ' clause then requires the row to belong to this principal and session.
                    sqlJoin &= "LEFT JOIN ValvivioPrincipalWorkingSites kps WITH (NOLOCK) ON psbs.Site_ID = kps.Site_ID "
                    sqlwhere &= "AND ((kps.ValvivioPrincipal_ID = @PID AND kps.Session_ID = @Session_ID) OR psbs.Person_ID IS NULL) " 'Ensure user's permissions allow them to view this record (otherwise do not care about working sites).
                    sqlCmd.Parameters.Add(CreateParameterWithValue("@PID", DbDataType.UniqueIdentifier, 16, principal.ID))
                    sqlCmd.Parameters.Add(CreateParameterWithValue("@Session_ID", DbDataType.UniqueIdentifier, 16, principal.SessionID))

                    ' A working site narrows results to one site on top of the principal's
                    ' working-site restriction.
                    If psc.WorkingSite IsNot Nothing Then
                        sqlwhere &= "AND (psbs.[Site_ID] = @SID) "
                        sqlCmd.Parameters.Add(CreateParameterWithValue("@SID", DbDataType.UniqueIdentifier, 16, psc.WorkingSite.ID))
                    End If
                    ' Text filters match by containment: the lower-cased input is wrapped in
                    ' wildcards, so "North" becomes "%north%". The Site join is added only when
                    ' this filter needs it.
                    If Not String.IsNullOrWhiteSpace(psc.SiteName) Then
                        sqlJoin &= "JOIN [Site] s WITH (NOLOCK) ON psbs.[Site_ID] = s.[ID] "
                        sqlwhere &= "AND s.[Name] LIKE @SName "
                        sqlCmd.Parameters.Add(CreateParameterWithValue("@SName", DbDataType.NVarChar, 52, "%" & psc.SiteName.ToLower() & "%"))
                    End If

                    ' The person-type filters are exclusive and checked in order: any employee,
                    ' then any visitor, then one specific type. A specific type needs no
                    ' PersonType join because it compares the person's type ID directly.
                    If psc.AnyEmployeePersonType Then
                        'Very important to not filter off of IsVisitor unless AnyEmployeePersonType is selected or there is no PersonType check at all
                        sqlJoin &= "LEFT OUTER JOIN PersonType WITH (NOLOCK) ON PersonType.ID = p.PersonType_ID "
                        sqlwhere &= "AND PersonType.IsVisitor = 0  "
                    ElseIf psc.AnyVisitorPersonType Then
                        sqlJoin &= "LEFT OUTER JOIN PersonType WITH (NOLOCK) ON PersonType.ID = p.PersonType_ID "
                        sqlwhere &= "AND PersonType.IsVisitor = 1  "
                    ElseIf psc.PersonType IsNot Nothing Then
                        sqlwhere &= "AND p.[PersonType_ID] = @PT_ID "
                        sqlCmd.Parameters.Add(CreateParameterWithValue("@PT_ID", DbDataType.UniqueIdentifier, 16, psc.PersonType.ID))
                        'result will not be a visitor because the PT_ID can't be an Visitor PT.
                    End If

                    ' A name matches any single name part or the combined full name. For example,
                    ' "Ann Lee" becomes "%ann lee%" and matches GivenName Ann with Surname Lee
                    ' through the given-plus-surname expression. The middle-name form is tried
                    ' only when a middle name exists.
                    If Not String.IsNullOrWhiteSpace(psc.Name) Then
                        sqlwhere &= "AND (p.[GivenName] LIKE @PName OR p.[MiddleName] LIKE @PName OR p.[Surname] LIKE @PName OR (GivenName + ' ' + Surname) LIKE @PName OR (NOT(MiddleName IS NULL) AND (GivenName + ' ' + MiddleName + ' ' + Surname) LIKE @PName)) "
                        sqlCmd.Parameters.Add(CreateParameterWithValue("@PName", DbDataType.NVarChar, 154, "%" & psc.Name.ToLower() & "%"))
                    End If

                    ' The credential-related filters are grouped so they are evaluated only when
                    ' at least one is set.
                    If Not String.IsNullOrWhiteSpace(psc.CardNumber) OrElse Not String.IsNullOrWhiteSpace(psc.GroupName) OrElse psc.Group IsNot Nothing OrElse Not String.IsNullOrWhiteSpace(psc.PINNumber) Then

                        If Not String.IsNullOrWhiteSpace(psc.CardNumber) Then
                            ' A card-number search excludes PIN-only credentials, since those have
                            ' no card number to match.
                            sqlwhere &= "AND c.[Number] LIKE @CNumber AND c.[Type] != @PINOnly "
                            sqlCmd.Parameters.Add(CreateParameterWithValue("@PINOnly", DbDataType.Int, 4, CredentialType.PINOnly))
                            sqlCmd.Parameters.Add(CreateParameterWithValue("@CNumber", DbDataType.NVarChar, 52, "%" & psc.CardNumber.ToLower() & "%"))
                        End If
                        If Not String.IsNullOrWhiteSpace(psc.GroupName) Then
                            'Need to join to both because we will need credential groups for swipe though and CredentialSettingsBySite for IsTemporary check.
                            sqlJoin &= "JOIN [CredentialSiteGroups] csg WITH (NOLOCK) ON pc.[Credential_ID] = csg.[Credential_ID] AND kps.[Site_ID] = csg.[Site_ID] " &
                                       "JOIN CredentialSettingsBySite CSBS WITH (NOLOCK) ON pc.[Credential_ID] = CSBS.[Credential_ID] AND kps.[Site_ID] = CSBS.[Site_ID] " &
                                       "JOIN [Group] g WITH (NOLOCK) ON csg.[Group_ID] = g.[ID] "
                            sqlwhere &= "AND g.[Name] LIKE @GName "
                            sqlCmd.Parameters.Add(CreateParameterWithValue("@GName", DbDataType.NVarChar, 52, "%" & psc.GroupName.ToLower() & "%"))
                        End If
                        If psc.Group IsNot Nothing Then
                            ' When GroupName and Group are both set, the joins already exist, so
                            ' they are not added twice. Both conditions then apply to the same
                            ' group alias.
                            If Not sqlJoin.Contains("[CredentialSiteGroups]") Then
                                sqlJoin &= "JOIN [CredentialSiteGroups] csg WITH (NOLOCK) ON pc.[Credential_ID] = csg.[Credential_ID] AND kps.[Site_ID] = csg.[Site_ID] " &
                                   "JOIN CredentialSettingsBySite CSBS WITH (NOLOCK) ON pc.[Credential_ID] = CSBS.[Credential_ID] AND kps.[Site_ID] = CSBS.[Site_ID] " &
                                   "JOIN [Group] g WITH (NOLOCK) ON csg.[Group_ID] = g.[ID] "
                            End If
                            sqlwhere &= "AND g.ID = @G_ID "
                            sqlCmd.Parameters.Add(CreateParameterWithValue("@G_ID", DbDataType.UniqueIdentifier, 16, psc.Group.ID))
                        End If
                        If Not String.IsNullOrWhiteSpace(psc.PINNumber) Then
                            sqlwhere &= "AND c.[PIN] LIKE @PIN "
                            ' The PIN is matched as typed, without lower-casing, inside a
                            ' 7-character parameter.
                            sqlCmd.Parameters.Add(CreateParameterWithValue("@PIN", DbDataType.NVarChar, 7, "%" & psc.PINNumber & "%"))
                        End If
                    End If

                    If Not String.IsNullOrWhiteSpace(psc.OptionalField) Then
                        sqlJoin &= "JOIN [PersonOptionalFields] pof WITH (NOLOCK) ON p.[ID] = pof.[Person_ID] "
                        sqlwhere &= "AND pof.[Value] LIKE @OptionalFieldValue "
                        sqlCmd.Parameters.Add(CreateParameterWithValue("@OptionalFieldValue", DbDataType.NVarChar, 52, "%" & psc.OptionalField.ToLower() & "%"))
                    End If

                    ' A missing VisitType is treated as -1, so negative or absent values add no
                    ' visit filter. The visit joins are added only when today's visits or a visit
                    ' status is requested.
                    If psc.TodaysVisitsOnly Or If(psc.VisitType, -1) >= 0 Then
                        sqlJoin &= "LEFT JOIN [PeopleByVisit] pbv WITH (NOLOCK) ON p.[ID] = pbv.[Person_ID] LEFT JOIN [Visit] v WITH (NOLOCK) ON pbv.[Visit_ID] = v.[ID] "
                        If psc.TodaysVisitsOnly Then
                            ' Arrival is compared to today's date in UTC, not local time.
                            sqlwhere &= "AND CAST(v.Arrival AS date) = CAST(GETUTCDATE() AS date) "
                        End If
                        If psc.VisitType.HasValue Then
                            If psc.VisitType >= 0 Then
                                sqlwhere &= "AND v.Status = @VisitStatus "
                                sqlCmd.Parameters.Add(CreateParameterWithValue("@VisitStatus", DbDataType.Int, 4, psc.VisitType))
                            End If
                        End If
                    End If

                    ' ActiveOnly keeps a row when either the person or the credential is active.
                    ' InactiveOnly keeps it when either one is inactive, so a row can satisfy both
                    ' filters.
                    If psc.AnyActiveType = ActiveType.ActiveOnly Then
                        If Not sqlJoin.Contains("[PersonCredentials]") Then
                            sqlJoin &= "LEFT JOIN [PersonCredentials] pc WITH (NOLOCK) ON p.[ID] = pc.[Person_ID] "
                        End If
                        If Not sqlJoin.Contains("[Credential]") Then
                            sqlJoin &= "LEFT JOIN [Credential] c WITH (NOLOCK) ON pc.[Credential_ID] = c.[ID] "
                        End If
                        sqlwhere &= "AND (p.[IsActive] = 1 OR c.[IsActive] = 1) "
                    ElseIf psc.AnyActiveType = ActiveType.InactiveOnly Then
                        If Not sqlJoin.Contains("[PersonCredentials]") Then
                            sqlJoin &= "LEFT JOIN [PersonCredentials] pc WITH (NOLOCK) ON p.[ID] = pc.[Person_ID] "
                        End If
                        If Not sqlJoin.Contains("[Credential]") Then
                            sqlJoin &= "LEFT JOIN [Credential] c WITH (NOLOCK) ON pc.[Credential_ID] = c.[ID] "
                        End If
                        sqlwhere &= "AND (p.[IsActive] = 0 OR c.[IsActive] = 0) "
                    End If

                    sqlCmd.Connection = sqlConn
                    ' The final text is assembled as select, then all joins, then the where
                    ' clause. Every parameter has already been added alongside the fragment that
                    ' uses it.
                    sqlCmd.CommandText = sqlCmdText & sqlJoin & sqlwhere

                    Using sqlDA As DbDataAdapter = GetNewDataAdapter(sqlCmd)
                        ' When only IDs are requested, the results table is keyed on ID, so each
                        ' credential appears once.
                        sqlDA.Fill(results)
                    End Using

                End Using
            End Using

            ' An empty table, not Nothing, is returned when the query succeeds but finds no match.
            GetCredentials = results

        End Function

    End Class

End Namespace
