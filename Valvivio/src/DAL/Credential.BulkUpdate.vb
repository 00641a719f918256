' Bulk operations on credentials run as SQL batches inside a transaction the caller supplies, plus
' a wrapper that opens and commits its own transaction. BulkDelete soft-deletes credentials,
' writes one audit row per live credential, queues device uploads and strips their person, group
' and site links. RemoveBulkDeletedCredentials works on the cached dataset, removing rows for the
' given IDs and raising CredentialDeleted for each one found. BulkUpdate applies property and
' group changes: group changes run as separate commands straight away, while property changes,
' timestamps and audit rows go into one batch that runs last. Both batches identify the acting
' user through Thread.CurrentPrincipal, which must be a ValvivioPrincipal.
Imports Valvivio.Enums
Imports System.Runtime.CompilerServices
Imports System.Text
Imports System.Threading
Imports Valvivio.DAL

Namespace DAL
Partial Friend Class Credential

#Region "Events"
#End Region

#Region "Table Information"
#End Region

    ' EPLEX-478: SEE ALSO: Credential.DeleteCredentials(), Credential.BulkUpdate()

    Public Shared Sub BulkDelete(credentialIDs As List(Of Guid), transaction As System.Data.Common.DbTransaction, fullUpload As Boolean)
        ' Builds one batch that audits, queues uploads, marks EPlex doors dirty and then
        ' soft-deletes the credentials, and runs it in the caller's transaction without
        ' committing. The statement order matters, because later steps remove or change the rows
        ' that earlier steps join on.
        Dim Sql As String = "DECLARE @credentialIDs IDsTable;"

        ' Each ID becomes a literal INSERT in the batch text, so the batch grows by one statement
        ' per credential. With an empty list the table variable stays empty and every join below
        ' matches nothing, but the upload procedure chosen below still runs.
        For Each CredentialID In credentialIDs
            Sql = Sql & String.Format("INSERT INTO @credentialIDs (ID) VALUES ('{0}');", CredentialID.ToString)
        Next CredentialID

        ' Audit rows are built only for credentials still having Deleted = 0, so this block has to
        ' come before the UPDATE that sets Deleted = 1; an ID already deleted or not in the table
        ' gets no audit row. ObjectID has no column in SystemTransaction; it reaches only
        ' SystemTransactionItems, linked by the shared NEWID() value.
        Sql = Sql & "CREATE TABLE #tempSystemTransaction(" &
               "    ID uniqueidentifier NOT NULL," &
               "    TransactionDate datetime NOT NULL," &
               "    [Type] int NOT NULL," &
               "    ValvivioPrincipal_ID uniqueidentifier NOT NULL," &
               "    Workstation nvarchar(255) NOT NULL," &
               "    DescriptionFormat nvarchar(max) NOT NULL," &
               "    ObjectType nvarchar(255) NOT NULL," &
               "    ObjectString nvarchar(255) NULL," &
               "    ObjectID uniqueidentifier" &
               ");" &
               "INSERT INTO #tempSystemTransaction " &
               "    (ID, TransactionDate, [Type], ValvivioPrincipal_ID, Workstation, DescriptionFormat, ObjectType, ObjectString, ObjectID) " &
               "    SELECT NEWID(), GETUTCDATE(), @DeletedType, @PrincipalID, @Workstation, '', 'Credential', Credential.Number, Credential.ID " &
               "    FROM Credential JOIN @credentialIDs credentialIDs ON Credential.ID = credentialIDs.ID WHERE Credential.Deleted = 0;" &
               "INSERT INTO SystemTransaction " &
               "    (ID, TransactionDate, [Type], ValvivioPrincipal_ID, Workstation, DescriptionFormat, ObjectType, ObjectString) " &
               "    SELECT ID, TransactionDate, [Type], ValvivioPrincipal_ID, Workstation, DescriptionFormat, ObjectType, ObjectString  " &
               "    FROM #tempSystemTransaction;" &
               "INSERT INTO SystemTransactionItems (SystemTransaction_ID, [Type], ObjectID, ListPosition) " &
               "    SELECT tempTrans.ID, tempTrans.[Type], tempTrans.ObjectID, 0 FROM #tempSystemTransaction tempTrans; " &
               "DROP TABLE #tempSystemTransaction;"

        ' With fullUpload the general sp_FullUpload runs instead of the per-credential procedure
        ' that receives the ID table and update type 'D'.
        If fullUpload Then
            Sql = Sql & "EXEC sp_FullUpload; "
        Else
            Sql = Sql & "EXEC sp_CredentialsFullUpload @CredentialIDs = @credentialIDs, @UpdateType = 'D'; "
        End If

        ' Marks dirty the status of each door reachable from these credentials: credential to its
        ' site groups, to those groups' door access levels, limited to EPlex groups, persons whose
        ' type has EPlexPersonType above -1, and access levels whose time zone differs from
        ' @TimeZone_ID. It joins CredentialSiteGroups and PersonCredentials, so it must run before
        ' the DELETEs below remove those rows.
        Sql = Sql & "IF EXISTS (SELECT 1 FROM EPlexGroupAccessLevel) " &
                    "   BEGIN " &
                    "       UPDATE DeviceStatus SET Dirty = 1 " &
                    "       FROM @credentialIDs credentialIDs " &
                    "       INNER JOIN CredentialSiteGroups ON credentialIDs.ID = CredentialSiteGroups.Credential_ID " &
                    "       INNER JOIN EPlexGroupAccessLevel ON CredentialSiteGroups.Group_ID = EPlexGroupAccessLevel.Group_ID " &
                    "       INNER JOIN DeviceStatus ON EPlexGroupAccessLevel.EPlexDoor_ID = DeviceStatus.Device_ID " &
                    "        INNER JOIN [Group] ON CredentialSiteGroups.Group_ID = [Group].ID " &
                    "       INNER JOIN PersonCredentials ON CredentialSiteGroups.Credential_ID = PersonCredentials.Credential_ID " &
                    "       INNER JOIN Person ON Person.ID = PersonCredentials.Person_ID " &
                    "       INNER JOIN PersonType ON PersonType.ID = Person.PersonType_ID " &
                    "       WHERE [Group].IsEPlex = 1 AND PersonType.EPlexPersonType > -1 " &
                    "       AND EPlexGroupAccessLevel.TimeZone_ID != @TimeZone_ID; " &
                    "   END; "

        ' The credential rows are kept and flagged with Deleted = 1 rather than removed. The
        ' Person timestamp update joins through PersonCredentials, so it has to precede the DELETE
        ' of PersonCredentials, and the history rows are closed by setting Removed before the live
        ' links are deleted.
        Sql = Sql & "UPDATE [Credential] SET Deleted = 1, LastUpdate = GETUTCDATE(), LastUpdateBy = @PrincipalID  " &
              "  FROM [Credential] JOIN @credentialIDs credentialIDs ON [Credential].ID = credentialIDs.ID; " &
              "UPDATE Person SET LastUpdate = GETUTCDATE(), LastUpdateBy = @PrincipalID  " &
              "  FROM Person  " &
              "  JOIN PersonCredentials ON PersonCredentials.Person_ID = Person.ID  " &
              "  JOIN @credentialIDs credentialIDs ON PersonCredentials.Credential_ID = credentialIDs.ID; " &
              "UPDATE PersonCredentialsHistory SET Removed = GETUTCDATE()  " &
              "  FROM PersonCredentialsHistory JOIN @credentialIDs credentialIDs ON PersonCredentialsHistory.Credential_ID = credentialIDs.ID; " &
              "DELETE FROM PersonCredentials  " &
              "  FROM PersonCredentials JOIN @credentialIDs credentialIDs ON PersonCredentials.Credential_ID = credentialIDs.ID; " &
              "DELETE FROM CredentialSiteGroups  " &
              "  FROM CredentialSiteGroups JOIN @credentialIDs credentialIDs ON CredentialSiteGroups.Credential_ID = credentialIDs.ID; " &
              "DELETE FROM CredentialSettingsBySite  " &
              "  FROM CredentialSettingsBySite JOIN @credentialIDs credentialIDs ON CredentialSettingsBySite.Credential_ID = credentialIDs.ID; "

        ' The command uses the transaction's own connection and joins the transaction, so nothing
        ' here commits; the caller commits or rolls back the whole batch together with any other
        ' work in that transaction.
        Using command = Common.GetNewCommand(Sql, transaction.Connection, 0)
            command.Parameters.Add(Common.CreateParameterWithValue("@DeletedType", DbDataType.Int, SystemTransactionType.Deleted))
            ' Requires Thread.CurrentPrincipal to be a ValvivioPrincipal. Any other principal
            ' throws before the batch runs, so nothing is written.
            command.Parameters.Add(Common.CreateParameterWithValue("@PrincipalID", DbDataType.UniqueIdentifier, DirectCast(Thread.CurrentPrincipal, Global.Valvivio.ValvivioPrincipal).ID))
            command.Parameters.Add(Common.CreateParameterWithValue("@Workstation", DbDataType.NVarChar, 255, Environment.MachineName))
            ' @TimeZone_ID is read only by the EPlex door filter, which skips access levels set to
            ' this time zone.
            command.Parameters.Add(Common.CreateParameterWithValue("@TimeZone_ID", DbDataType.UniqueIdentifier, TimeZone.NATimeZoneID))

            command.Transaction = transaction
            command.ExecuteNonQuery()
        End Using

    End Sub

    ''' <summary>
    ''' Updates the in-memory table for IDs that have been deleted in the database. Rows.Find looks
    ''' up by the table's primary key; an ID with no cached row is skipped and raises no event.
    ''' </summary>
    Public Shared Sub RemoveBulkDeletedCredentials(ByVal credentialIDs As List(Of Guid))
        For Each credentialID In credentialIDs
            Dim row As System.Data.DataRow = Common.ds.Tables(tableName).Rows.Find(credentialID)
            If row IsNot Nothing Then
                ' The event is raised while the row is still in the table, so handlers can still
                ' look it up by ID.
                RaiseEvent CredentialDeleted(credentialID)
                Common.ds.Tables(tableName).Rows.Remove(row)
            End If
        Next credentialID

    End Sub

    ''' <summary>
    ''' Applies each setting in UpdateSettings to all listed credentials in the caller's
    ''' transaction. Group settings execute their own commands during the loop, while IsActive and
    ''' LockdownAccess changes are only appended to Sql, so they take effect in the final batch
    ''' after every group change. Setting names other than the three handled are ignored.
    ''' </summary>
    Public Shared Sub BulkUpdate(bulkUpdateDetails As CredentialBulkUpdateSettings, transaction As System.Data.Common.DbTransaction)
        Dim doUpdate As Boolean = True

        ' A null or empty ID list makes the whole method do nothing, including the timestamps and
        ' audit rows.
        If bulkUpdateDetails.CredentialIDs IsNot Nothing AndAlso bulkUpdateDetails.CredentialIDs.Count > 0 Then

            ' This one command carries the parameters for the property updates and is also reused
            ' to run the group inserts and deletes, so its parameter collection accumulates across
            ' settings before it finally runs the batch.
            Dim updateCredentialCommand As System.Data.Common.DbCommand = transaction.Connection.CreateCommand()
            Dim Sql As New StringBuilder()
            Dim TransactionDetails As New StringBuilder()

            Sql.Append("DECLARE @credentialIDs IDsTable; ")

            ' The temp table lasts only for the batch and is dropped at its end; unlike the one in
            ' BulkDelete it carries a Site_ID column through to SystemTransaction.
            Sql.Append("Create Table #tempSystemTransaction(" &
                               "[ID] [uniqueidentifier] NOT NULL," &
                               "[Site_ID] [uniqueidentifier] NULL," &
                               "[TransactionDate] [datetime] NOT NULL," &
                               "[Type] [int] NOT NULL," &
                               "[ValvivioPrincipal_ID] [uniqueidentifier] NOT NULL," &
                               "[Workstation] [nvarchar](255) NOT NULL," &
                               "[DescriptionFormat] [nvarchar](max) NOT NULL," &
                               "[ObjectType] [nvarchar](255) NOT NULL," &
                               "[ObjectString] [nvarchar](255) NULL, " &
                               "[ObjectID] uniqueidentifier); ")

            For Each CredentialID In bulkUpdateDetails.CredentialIDs
                Sql.Append($"Insert Into @credentialIDs (ID) Values('{CredentialID.ToString}'); ")
            Next CredentialID

            ' Every listed credential, and every person holding one, gets a fresh LastUpdate
            ' stamp, whichever settings follow.
            Sql.Append("Update [Credential] Set LastUpdate = GETUTCDATE(), LastUpdateBy = @PrincipalID " &
                        "From [Credential] Join @credentialIDs credentialIDs On credentialIDs.ID = [Credential].ID; ")
            Sql.Append("Update Person Set LastUpdate = GETUTCDATE(), LastUpdateBy = @PrincipalID " &
                        "From Person Join PersonCredentials on Person.ID = PersonCredentials.Person_ID Join @credentialIDs credentialIDs On credentialIDs.ID = PersonCredentials.Credential_ID; ")

            For Each CredentialUpdateSetting In bulkUpdateDetails.UpdateSettings
                Dim sqlString As String

                Select Case CredentialUpdateSetting.PropertyToUpdate
                    Case "IsActive"
                        If Global.Valvivio.ApplicationSettings.AppSettings.LoggingLevel = LoggingLevel.Enhanced Then
                            TransactionDetails.Append($"Is Active Set To: {CredentialUpdateSetting.Value}")
                        Else
                            TransactionDetails.Append($"Is Active Set To: {CredentialUpdateSetting.Value}")
                        End If

                        ' The package procedure call is appended only when FullUpload is off; it
                        ' follows the property UPDATE in the batch, so it runs after the new value
                        ' is stored.
                        sqlString = "EXEC [sp_CredentialsPackages] @CredentialIDs = @credentialIDs, @UpdateType = 'U'; "

                        Sql.Append("Update [Credential] Set IsActive = @IsActive " &
                                "From [Credential] Join @credentialIDs credentialIDs On credentialIDs.ID = [Credential].ID; ")
                        updateCredentialCommand.Parameters.Add(Common.CreateParameter("@IsActive", DbDataType.Bit, 1, "IsActive", DataRowVersion.Current, False, ParameterDirection.Input))
                        updateCredentialCommand.Parameters.Item("@IsActive").Value = CredentialUpdateSetting.Value

                        If Not bulkUpdateDetails.FullUpload Then
                            Sql.Append(sqlString)
                        End If

                    Case "LockdownAccess"
                        TransactionDetails.Append($"Has Lockdown Access Set To: {CredentialUpdateSetting.Value}")
                        ' Works like IsActive, updating HasLockdownAccess and appending the same
                        ' package call unless FullUpload is set.
                        sqlString = "EXEC [sp_CredentialsPackages] @CredentialIDs = @credentialIDs, @UpdateType = 'U'; "
                        Sql.Append("Update [Credential] Set HasLockdownAccess = @HasLockdownAccess " &
                                "From [Credential] Join @credentialIDs credentialIDs On credentialIDs.ID = [Credential].ID; ")
                        updateCredentialCommand.Parameters.Add(Common.CreateParameter("@HasLockdownAccess", DbDataType.Bit, 1, "HasLockdownAccess", DataRowVersion.Current, False, ParameterDirection.Input))
                        updateCredentialCommand.Parameters.Item("@HasLockdownAccess").Value = CredentialUpdateSetting.Value

                        If Not bulkUpdateDetails.FullUpload Then
                            Sql.Append(sqlString)
                        End If

                    ' Group changes for one site are executed immediately against the transaction,
                    ' one statement per credential and group, rather than being added to the final
                    ' batch.
                    Case "Groups"
                        Using conn = Common.GetNewConnection()
                            conn.Open()
                            Dim updateGroupCommand As System.Data.Common.DbCommand = transaction.Connection.CreateCommand()
                            Dim insertCredentialSettingsBySiteCommand As System.Data.Common.DbCommand = transaction.Connection.CreateCommand()
                            Dim credentialSiteGroupUpdateSettings = DirectCast(CredentialUpdateSetting, CredentialGroupsUpdateSetting)

                            Select Case credentialSiteGroupUpdateSettings.AddGroup
                                Case True
                                    ' A group is inserted only while the credential has fewer than
                                    ' the limit of groups at the site and does not already hold
                                    ' that group. The limit is 30 or 40 under an Enterprise
                                    ' licence, depending on SymelorIntegratedMode, and 10 otherwise.
                                    ' Extra groups are skipped without an error. With 9 groups and
                                    ' 3 to add under the limit of 10, only the first is inserted,
                                    ' because the count is checked again before each insert.
                                    updateCredentialCommand.CommandText = $"IF ((SELECT Count(*) FROM CredentialSiteGroups WHERE Credential_ID = @Credential_ID AND Site_ID = @Site_ID) < {If(SoftwareRegistration.IsLicensedFor(LicenseType.Enterprise), If(Global.Valvivio.ApplicationSettings.AppSettings.SymelorIntegratedMode, 30, 40), 10)} AND NOT EXISTS (SELECT * FROM CredentialSiteGroups WHERE Credential_ID = @Credential_ID AND Site_ID = @Site_ID AND Group_ID = @Group_ID)) INSERT INTO CredentialSiteGroups (Credential_ID, Site_ID, Group_ID) VALUES (@Credential_ID, @Site_ID, @Group_ID)"
                                    ' When groups are added, each credential first gets a
                                    ' CredentialSettingsBySite row for the site if it lacks one,
                                    ' numbered by the database function NextAvailableCSBSNumber
                                    ' for that site and marked not temporary. This row is created
                                    ' even if every group insert is then skipped by the limit.
                                    updateGroupCommand.CommandText = "IF NOT EXISTS (SELECT * FROM CredentialSettingsBySite WHERE Credential_ID = @Credential_ID AND Site_ID = @Site_ID) INSERT INTO CredentialSettingsBySite (Credential_ID, Site_ID, CredentialNumber, IsTemporary) VALUES (@Credential_ID, @Site_ID, [dbo].[NextAvailableCSBSNumber](@Site_ID), 0) "
                                    updateGroupCommand.Parameters.Add(Common.CreateParameter("@Credential_ID", DbDataType.UniqueIdentifier, 16, "Credential_ID", DataRowVersion.Current, False, ParameterDirection.Input))
                                    updateGroupCommand.Parameters.Add(Common.CreateParameterWithValue("@Site_ID", DbDataType.UniqueIdentifier, 16, "Site_ID", DirectCast(CredentialUpdateSetting, CredentialGroupsUpdateSetting).Site.ID))
                                    updateGroupCommand.Transaction = transaction
                                Case False
                                    ' Removing a group deletes only the exact credential, site and
                                    ' group link; a link that does not exist makes the DELETE
                                    ' affect no rows.
                                    updateCredentialCommand.CommandText = $"DELETE FROM CredentialSiteGroups WHERE Credential_ID = @Credential_ID AND Site_ID = @Site_ID AND Group_ID = @Group_ID"
                            End Select

                            Using updateCredentialCommand
                                ' The parameters are added only when there are groups and an
                                ' earlier group setting has not added them to this shared command
                                ' already. The inner loop below is their only reader, and it runs
                                ' zero times otherwise.
                                If DirectCast(CredentialUpdateSetting, CredentialGroupsUpdateSetting).GroupIDs.Count > 0 AndAlso Not updateCredentialCommand.Parameters.Contains("@Credential_ID") Then
                                    updateCredentialCommand.Parameters.Add(Common.CreateParameter("@Credential_ID", DbDataType.UniqueIdentifier, 16, "Credential_ID", DataRowVersion.Current, False, ParameterDirection.Input))
                                    updateCredentialCommand.Parameters.Add(Common.CreateParameter("@Site_ID", DbDataType.UniqueIdentifier, 16, "Site_ID", DataRowVersion.Current, False, ParameterDirection.Input))
                                    updateCredentialCommand.Parameters.Add(Common.CreateParameter("@Group_ID", DbDataType.UniqueIdentifier, 16, "Group_ID", DataRowVersion.Current, False, ParameterDirection.Input))
                                End If

                                ' For each credential the site settings row is ensured before its
                                ' group inserts. With 50 credentials and 3 groups this makes 50
                                ' settings commands and 150 group commands; with no groups only
                                ' the settings commands run.
                                For Each CredentialID In bulkUpdateDetails.CredentialIDs
                                    If DirectCast(CredentialUpdateSetting, CredentialGroupsUpdateSetting).AddGroup Then
                                        updateGroupCommand.Parameters("@Credential_ID").Value = CredentialID
                                        updateGroupCommand.ExecuteNonQuery()
                                    End If

                                    For i As Integer = 0 To DirectCast(CredentialUpdateSetting, CredentialGroupsUpdateSetting).GroupIDs.Count - 1
                                        updateCredentialCommand.Parameters("@Credential_ID").Value = CredentialID
                                        updateCredentialCommand.Parameters("@Site_ID").Value = DirectCast(CredentialUpdateSetting, CredentialGroupsUpdateSetting).Site.ID
                                        updateCredentialCommand.Parameters("@Group_ID").Value = DirectCast(CredentialUpdateSetting, CredentialGroupsUpdateSetting).GroupIDs(i)
                                        updateCredentialCommand.Transaction = transaction
                                        updateCredentialCommand.ExecuteNonQuery()
                                    Next
                                Next CredentialID
                            End Using

                            Select Case credentialSiteGroupUpdateSettings.AddGroup
                                Case True
                                    'if applying to more than one credential, we check each for an existing settingsbysite record.  ensure we 
                                    'apply each site to every person on every credential selected.
                                    Using updatePersonCommand = transaction.Connection.CreateCommand
                                        ' After groups are added, every person holding any
                                        ' selected credential needs a PersonSettingsBySite row for
                                        ' the site.
                                        Dim updatePerson As New StringBuilder
                                        updatePerson.Append("DECLARE @CredentialIDs IDsTable; " &
                                                            "CREATE TABLE #PersonIDs (ID uniqueidentifier NOT NULL); ")

                                        For Each CredentialID In bulkUpdateDetails.CredentialIDs
                                            updatePerson.Append($"INSERT INTO @CredentialIDs (ID) VALUES ('{CredentialID.ToString}'); ")
                                        Next CredentialID

                                        ' DISTINCT collapses a person who holds two of the
                                        ' selected credentials into one row, so the insert below
                                        ' adds at most one row per person.
                                        updatePerson.Append("INSERT INTO #PersonIDs (ID) (SELECT DISTINCT Person.ID FROM Person " &
                                                            "JOIN PersonCredentials ON Person.ID = PersonCredentials.Person_ID " &
                                                            "JOIN @CredentialIDs CredentialIDs ON CredentialIDs.ID = PersonCredentials.Credential_ID); ")

                                        ' The LEFT JOIN keeps only persons with no row yet at
                                        ' @Site_ID, so repeating the same add inserts nothing new.
                                        updatePerson.Append("INSERT INTO PersonSettingsBySite (Person_ID, Site_ID) SELECT #PersonIDs.ID, @Site_ID FROM #PersonIDs " &
                                                            "LEFT JOIN PersonSettingsBySite ON PersonSettingsBySite.Person_ID = #PersonIDs.ID " &
                                                            "AND PersonSettingsBySite.Site_ID = @Site_ID WHERE PersonSettingsBySite.Site_ID IS NULL; ")

                                        ' The site package procedure receives the whole ID table
                                        ' with update type 'U', and is left out for a full upload.
                                        If Not bulkUpdateDetails.FullUpload Then
                                            updatePerson.Append($"EXEC [sp_CredentialsSitePackages] @CredentialIDs = @CredentialIDs, @SiteID = @Site_ID, @UpdateType = 'U';")
                                        End If

                                        updatePerson.Append("DROP TABLE #PersonIDs;")

                                        updatePersonCommand.Parameters.Add(Common.CreateParameterWithValue("@Site_ID", DbDataType.UniqueIdentifier, 16, "Site_ID", DirectCast(CredentialUpdateSetting, CredentialGroupsUpdateSetting).Site.ID))
                                        updatePersonCommand.CommandText = updatePerson.ToString
                                        updatePersonCommand.Transaction = transaction
                                        updatePersonCommand.ExecuteNonQuery()

                                    End Using
                                Case False

                                    If Not bulkUpdateDetails.FullUpload Then
                                        ' Chooses the update type per credential from what remains
                                        ' after the group DELETEs above, counting the credential's
                                        ' settings row at the site joined to its remaining group
                                        ' links. With groups G1 and G2 at the site and only G1
                                        ' removed, the count is 1 and the type is 'U'; with both
                                        ' removed, or with no settings row, the count is 0 and the
                                        ' type is 'D'.
                                        Dim getUpdateType As String = "DECLARE @UpdateType NVARCHAR(1) = (SELECT CASE WHEN COUNT(*) >= 1 THEN 'U' WHEN COUNT(*) = 0 THEN 'D' END FROM CredentialSettingsBySite INNER JOIN CredentialSiteGroups ON CredentialSiteGroups.Site_ID = CredentialSettingsBySite.Site_ID AND CredentialSiteGroups.Credential_ID = CredentialSettingsBySite.Credential_ID " &
                                                                      " WHERE CredentialSettingsBySite.Credential_ID = @Credential_ID AND CredentialSettingsBySite.Site_ID = @Site_ID); "

                                        Using updateCommand As System.Data.Common.DbCommand = transaction.Connection.CreateCommand
                                            updateCommand.Transaction = transaction
                                            updateCommand.Parameters.Add(Common.CreateParameter("@Credential_ID", DbDataType.UniqueIdentifier, 16, "Credential_ID", DataRowVersion.Current, False, ParameterDirection.Input))
                                            updateCommand.Parameters.Add(Common.CreateParameter("@Site_ID", DbDataType.UniqueIdentifier, 16, "Site_ID", DataRowVersion.Current, False, ParameterDirection.Input))

                                            ' Runs once per credential, before the settings rows
                                            ' are deleted below, so the credential's settings row
                                            ' still exists when the procedure runs with 'D'.
                                            For Each id As Guid In bulkUpdateDetails.CredentialIDs
                                                updateCommand.CommandText = getUpdateType
                                                updateCommand.CommandText &= $"EXEC [sp_CredentialSitePackages] @CredentialID = @Credential_ID, @SiteID = @Site_ID, @UpdateType = @UpdateType; "

                                                updateCommand.Parameters("@Credential_ID").Value = id
                                                updateCommand.Parameters("@Site_ID").Value = DirectCast(CredentialUpdateSetting, CredentialGroupsUpdateSetting).Site.ID
                                                updateCommand.ExecuteNonQuery()
                                            Next
                                        End Using
                                    End If
                                    ' Removes each CredentialSettingsBySite row with no matching
                                    ' CredentialSiteGroups row for the same credential and site.
                                    ' The statement has no filter on the selected credentials or
                                    ' on the site, so it applies across the whole table.
                                    Dim removeCredentialSettingsBySiteCsv As String = "DELETE FROM CredentialSettingsBySite FROM CredentialSettingsBySite " &
                                                                "LEFT JOIN CredentialSiteGroups ON CredentialSiteGroups.Site_ID = CredentialSettingsBySite.Site_ID " &
                                                                "AND CredentialSiteGroups.Credential_ID = CredentialSettingsBySite.Credential_ID " &
                                                                " WHERE CredentialSiteGroups.Group_ID Is NULL"

                                    updateCredentialCommand.CommandText = removeCredentialSettingsBySiteCsv
                                    updateCredentialCommand.Transaction = transaction
                                    updateCredentialCommand.ExecuteNonQuery()
                            End Select
                        End Using
                End Select


            Next

            ' Audit rows are written once per listed credential that is not deleted, after all
            ' changes above, with Site_ID left NULL and the collected setting texts as
            ' DescriptionFormat; an update with only group settings leaves that text empty.
            Sql.Append("Insert Into #tempSystemTransaction  " &
                        "([ID],[Site_ID],[TransactionDate],[Type],[ValvivioPrincipal_ID],[Workstation],[DescriptionFormat],[ObjectType],[ObjectString],[ObjectID])  " &
                        "Select NEWID(), NULL, GETUTCDATE(), @DeletedType, @PrincipalID, @Workstation, @DescriptionFormat, 'Credential', pt.Number, pt.ID  " &
                        "From Credential pt Join @credentialIDs credentialIDs on credentialIDs.ID = pt.ID Where pt.Deleted = 0; " &
                        "Insert Into SystemTransaction  " &
                        "([ID],[Site_ID],[TransactionDate],[Type],[ValvivioPrincipal_ID],[Workstation],[DescriptionFormat],[ObjectType],[ObjectString]) " &
                        "Select [ID],[Site_ID],[TransactionDate],[Type],[ValvivioPrincipal_ID],[Workstation],[DescriptionFormat],[ObjectType],[ObjectString]  " &
                        "From #tempSystemTransaction; " &
                        "Insert Into [SystemTransactionItems]  " &
                        "([SystemTransaction_ID], [Type], [ObjectID], [ListPosition]) " &
                        "Select tempTrans.ID, tempTrans.[Type], tempTrans.[ObjectID], 0 From #tempSystemTransaction tempTrans; ")


            Sql.Append("Drop Table #tempSystemTransaction;  ")

            updateCredentialCommand.CommandText = Sql.ToString
            updateCredentialCommand.Parameters.Add(Common.CreateParameter("@DeletedType", DbDataType.Int, 4))

            updateCredentialCommand.Parameters.Add(Common.CreateParameter("@PrincipalID", DbDataType.UniqueIdentifier, 16))
            updateCredentialCommand.Parameters.Add(Common.CreateParameter("@Workstation", DbDataType.NVarChar, 255))
            updateCredentialCommand.Parameters.Add(Common.CreateParameter("@DescriptionFormat", DbDataType.NVarChar, 0))

            ' Despite its name, @DeletedType carries SystemTransactionType.Updated, which is the
            ' type stored on these audit rows.
            updateCredentialCommand.Parameters("@DeletedType").Value = SystemTransactionType.Updated
            ' The principal cast happens only here, after the group commands have already run in
            ' the transaction; a principal that is not a ValvivioPrincipal throws at this point
            ' and leaves those writes for the caller to roll back.
            updateCredentialCommand.Parameters("@PrincipalID").Value = DirectCast(Thread.CurrentPrincipal, Global.Valvivio.ValvivioPrincipal).ID
            updateCredentialCommand.Parameters("@Workstation").Value = My.Computer.Name
            updateCredentialCommand.Parameters("@DescriptionFormat").Value = TransactionDetails.ToString()

            ' A CommandTimeout of 0 lets the batch run without a time limit, since a long ID list
            ' produces a long batch.
            updateCredentialCommand.CommandTimeout = 0
            updateCredentialCommand.Transaction = transaction
            updateCredentialCommand.ExecuteNonQuery()

        End If

    End Sub

    ''' <summary>
    ''' Runs the temporary-options update in its own connection and transaction and reports the
    ''' outcome as a Boolean instead of throwing.
    ''' </summary>
    Public Shared Function BulkUpdateTemporaryOptions(siteIDs As List(Of Guid), credentialIDs As List(Of Guid), editTemporaryOptions As Boolean, fullUpload As Boolean, fromDate As DateTime?, toDate As DateTime?, limitedUses As Integer?) As Boolean
        Dim success As Boolean = False
        Using conn = Common.GetNewConnection()
            conn.Open()

            Using tran = conn.BeginTransaction
                Try
                    ' Doors are marked dirty first within the same transaction, so a failure later
                    ' rolls the marking back too.
                    If Global.Valvivio.ApplicationSettings.AppSettings.EPlexVisible Then
                        DeviceStatus.MarkEPlexDoorDirty(tran, credentialIDs)
                    End If

                    ' The overload taking the transaction does the actual update; the commit
                    ' happens only if it and the door marking both finish without an exception.
                    BulkUpdateTemporaryOptions(siteIDs, credentialIDs, editTemporaryOptions, fullUpload, fromDate, toDate, limitedUses, tran)
                    tran.Commit()
                    success = True
                Catch ex As Exception
                    ' Any exception is rolled back and logged, not rethrown, so success stays
                    ' False and the caller learns of the failure only through the return value.
                    tran.Rollback()
                    ErrorManagement.LogError($"{ex.ToString()}{Environment.NewLine}{ex.StackTrace}{Environment.NewLine}")
                End Try

            End Using

        End Using

        Return success
    End Function

End Class
End Namespace
