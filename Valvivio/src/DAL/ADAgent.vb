' Synchronises directory user data with the database's Person, Credential, site-enrollment and
' optional-field tables, and keeps an in-memory copy of the agent settings table. A shared adapter
' and a shared DataTable are built once by the shared constructor. Populate, GetADAgent and the
' row helpers work against the cached table in Common.ds, and Save pushes rows back through that
' adapter. Most other methods open their own connection, while the ones that take a DbTransaction
' run inside it and leave commit or rollback to the caller. A sync pass runs ADToDBPersonCompare
' for the Person row, then enrollment, credential, group and optional-field methods, and each
' records what changed through SystemTransaction.InsertNew.
Imports System.Data.Common
Imports System.Data.SqlClient
Imports System.Text
Imports Valvivio.Enums
Imports Valvivio.ApplicationSettings

Namespace DAL
    ''' <summary>
    ''' Every member is Shared, so the adapter, table name and table below are one process-wide copy
    ''' used by every caller and thread.
    ''' </summary>
    Friend Class ADAgent

#Region "Events"
        Public Shared Event ADAgentDeleted(ByVal row As DataRow)
        Public Shared Event ADAgentAdded(ByVal row As DataRow)
#End Region
#Region "Variables"
        ''' <summary>
        ''' Built once by the shared constructor. Its SelectCommand owns the one connection Populate
        ''' opens and closes, which is why Populate locks on that command object before using it.
        ''' </summary>
        Private Shared theAdapter As DbDataAdapter
        ''' <summary>
        ''' Key into Common.ds.Tables and the table name passed to each Common helper below, so all
        ''' of them address the same cached table.
        ''' </summary>
        Private Shared tableName As String = "ADAgent"
        ''' <summary>
        ''' Populate and GetADAgent only test this table's column count to decide whether schema has
        ''' been loaded. Cached rows are merged into Common.ds.Tables(tableName), not into this
        ''' field.
        ''' </summary>
        Private Shared table As DataTable
#End Region
#Region "Construction"
        ''' <summary>
        ''' The shared constructor runs once, before the first use of any shared member. The adapter
        ''' is created before the schema table, so both fields are set when Populate first runs.
        ''' </summary>
        Shared Sub New()
            theAdapter = CreateADAgentDataAdapter()
            table = Common.CreateTableAndFillSchema(tableName)
        End Sub

        ''' <summary>
        ''' Needed explicitly for legacy inserts.
        ''' </summary>
        ''' <returns></returns>
        Private Shared Function CreateADAgentDataAdapter() As DbDataAdapter
            ' Only the SelectCommand is given a connection here. The insert, update and delete
            ' commands are created without one.
            Dim adapter = Common.GetNewDataAdapter
            Dim command As DbCommand

            command = Common.GetNewCommand
            command.CommandText = "SELECT * FROM ADAgent"
            command.Connection = Common.GetNewConnection
            adapter.SelectCommand = command

            command = Common.GetNewCommand
            command.CommandText = "InsertADAgent"
            command.CommandType = CommandType.StoredProcedure

            ' Every insert parameter is bound to a source column at DataRowVersion.Current,
            ' including @ID. The row's ID therefore has to be set on the DataRow before the
            ' adapter inserts it.
            command.Parameters.Add(Common.CreateParameter("@ID", DbDataType.UniqueIdentifier, 16, "ID", DataRowVersion.Current, False, ParameterDirection.Input))
            command.Parameters.Add(Common.CreateParameter("@CredentialType", DbDataType.Int, 4, "CredentialType", DataRowVersion.Current, False, ParameterDirection.Input))
            command.Parameters.Add(Common.CreateParameter("@CredentialProperty", DbDataType.NVarChar, 50, "CredentialProperty", DataRowVersion.Current, False, ParameterDirection.Input))
            command.Parameters.Add(Common.CreateParameter("@OnCredentialChange", DbDataType.Int, 4, "OnCredentialChange", DataRowVersion.Current, False, ParameterDirection.Input))
            command.Parameters.Add(Common.CreateParameter("@SiteProperty", DbDataType.NVarChar, 50, "SiteProperty", DataRowVersion.Current, False, ParameterDirection.Input))
            command.Parameters.Add(Common.CreateParameter("@SyncGroup", DbDataType.NVarChar, 50, "SyncGroup", DataRowVersion.Current, False, ParameterDirection.Input))
            command.Parameters.Add(Common.CreateParameter("@SecurityLevel", DbDataType.Int, 4, "SecurityLevel", DataRowVersion.Current, False, ParameterDirection.Input))
            command.Parameters.Add(Common.CreateParameter("@LastUpdate", DbDataType.DateTime, 8, "LastUpdate", DataRowVersion.Current, False, ParameterDirection.Input))
            command.Parameters.Add(Common.CreateParameter("@LastUpdateBy", DbDataType.UniqueIdentifier, 16, "LastUpdateBy", DataRowVersion.Current, False, ParameterDirection.Input))
            command.Parameters.Add(Common.CreateParameter("@SyncEnabled", DbDataType.Bit, 1, "SyncEnabled", DataRowVersion.Current, False, ParameterDirection.Input))
            command.Parameters.Add(Common.CreateParameter("@SyncAccessToAllCredentials", DbDataType.Bit, 1, "SyncAccessToAllCredentials", DataRowVersion.Current, True, ParameterDirection.Input))
            command.Parameters.Add(Common.CreateParameter("@UseGlobalCatalog", DbDataType.Bit, 1, "UseGlobalCatalog", DataRowVersion.Current, True, ParameterDirection.Input))
            adapter.InsertCommand = command

            command = Common.GetNewCommand
            command.CommandText = "UpdateADAgent"
            command.CommandType = CommandType.StoredProcedure

            ' The update procedure gets the edited values at their Current version. The row is
            ' identified by @Original_ID and @Original_RowVersion, both read from the Original
            ' version that was loaded from the database.
            command.Parameters.Add(Common.CreateParameter("@CredentialType", DbDataType.Int, 4, "CredentialType", DataRowVersion.Current, False, ParameterDirection.Input))
            command.Parameters.Add(Common.CreateParameter("@CredentialProperty", DbDataType.NVarChar, 50, "CredentialProperty", DataRowVersion.Current, False, ParameterDirection.Input))
            command.Parameters.Add(Common.CreateParameter("@OnCredentialChange", DbDataType.Int, 4, "OnCredentialChange", DataRowVersion.Current, False, ParameterDirection.Input))
            command.Parameters.Add(Common.CreateParameter("@SiteProperty", DbDataType.NVarChar, 50, "SiteProperty", DataRowVersion.Current, False, ParameterDirection.Input))
            command.Parameters.Add(Common.CreateParameter("@SyncGroup", DbDataType.NVarChar, 50, "SyncGroup", DataRowVersion.Current, False, ParameterDirection.Input))
            command.Parameters.Add(Common.CreateParameter("@SecurityLevel", DbDataType.Int, 4, "SecurityLevel", DataRowVersion.Current, False, ParameterDirection.Input))
            command.Parameters.Add(Common.CreateParameter("@LastUpdate", DbDataType.DateTime, 8, "LastUpdate", DataRowVersion.Current, False, ParameterDirection.Input))
            command.Parameters.Add(Common.CreateParameter("@LastUpdateBy", DbDataType.UniqueIdentifier, 16, "LastUpdateBy", DataRowVersion.Current, False, ParameterDirection.Input))
            command.Parameters.Add(Common.CreateParameter("@Original_ID", DbDataType.UniqueIdentifier, 16, "ID", DataRowVersion.Original, False, ParameterDirection.Input))
            ' RowVersion travels as an 8-byte binary (Image) value taken from the originally
            ' loaded row. The same pairing appears on the delete command below.
            command.Parameters.Add(Common.CreateParameter("@Original_RowVersion", DbDataType.Image, 8, "RowVersion", DataRowVersion.Original, False, ParameterDirection.Input))
            command.Parameters.Add(Common.CreateParameter("@SyncEnabled", DbDataType.Bit, 1, "SyncEnabled", DataRowVersion.Current, False, ParameterDirection.Input))
            command.Parameters.Add(Common.CreateParameter("@SyncAccessToAllCredentials", DbDataType.Bit, 1, "SyncAccessToAllCredentials", DataRowVersion.Current, True, ParameterDirection.Input))
            command.Parameters.Add(Common.CreateParameter("@UseGlobalCatalog", DbDataType.Bit, 1, "UseGlobalCatalog", DataRowVersion.Current, True, ParameterDirection.Input))
            adapter.UpdateCommand = command

            command = Common.GetNewCommand
            ' The delete matches on both the loaded ID and the loaded RowVersion. If the row
            ' changed in the database after it was loaded, its RowVersion differs and the
            ' statement affects no rows.
            command.CommandText = "DELETE FROM ADAgent WHERE ID = @Original_ID AND [RowVersion] = @Original_RowVersion"
            command.Parameters.Add(Common.CreateParameter("@Original_ID", DbDataType.UniqueIdentifier, 16, "ID", DataRowVersion.Original, False, ParameterDirection.Input))
            command.Parameters.Add(Common.CreateParameter("@Original_RowVersion", DbDataType.Image, 8, "RowVersion", DataRowVersion.Original, False, ParameterDirection.Input))
            adapter.DeleteCommand = command
            Return adapter
        End Function
#End Region
#Region "Data Management"
        ''' <summary>
        ''' Incremental refresh. It reads every database row into an empty copy of the cached schema
        ''' and keeps only rows whose RowVersion is newer than the newest cached one. Those rows are
        ''' then merged into Common.ds. Example: with a cached maximum RowVersion of 500 and
        ''' database rows at 480, 510 and 620, only the 510 and 620 rows are merged. When the
        ''' database is marked unreachable, it returns without doing anything.
        ''' </summary>
        Public Shared Sub Populate(Optional KeepChanges As Boolean = False, Optional ByVal modifiedIDs As List(Of Guid) = Nothing)
            If DbExtensions.DatabaseState.CanConnect Then
                ' FillSchema is called only when the cached table still has no columns. If it
                ' fails, the whole refresh is skipped.
                If table.Columns.Count <> 0 OrElse Common.FillSchema(table) Then
                    ' Clone copies columns and keys but no rows, so Fill loads fresh database rows
                    ' without touching cached data.
                    Dim dbTable As DataTable = Common.ds.Tables(tableName).Clone
                    ' Serialises fills, because every call shares the SelectCommand and its single
                    ' connection object.
                    SyncLock theAdapter.SelectCommand
                        Try
                            ' An open failure is logged and sets CanConnect to False, so later
                            ' calls that check that flag skip the database. Exit Sub inside
                            ' SyncLock still releases the lock.
                            theAdapter.SelectCommand.Connection.Open()
                        Catch ex As Exception
                            ErrorManagement.LogError(ex.ToString)
                            DbExtensions.DatabaseState.CanConnect = False
                            Exit Sub
                        End Try
                        Try
                            theAdapter.Fill(dbTable)
                        Finally
                            theAdapter.SelectCommand.Connection.Close()
                        End Try
                    End SyncLock
                    ' This is a deferred query over the cached table, so each enumeration below
                    ' reads the table's current rows again.
                    Dim matchingRows As IEnumerable(Of DataRow) = (From r In Common.ds.Tables(tableName) Select r)
                    Dim rowVersion As Long = Common.GetMaxRowVersion(matchingRows)
                    ' TimestampOperators.Compare orders a row's binary RowVersion against the
                    ' numeric maximum. Rows at or below the cached maximum are assumed to be
                    ' present already and are dropped here.
                    Dim dbTableRows As New List(Of DataRow)((From r In dbTable Where TimestampOperators.Compare(r("RowVersion"), rowVersion) > 0))
                    Dim missingRows As New List(Of DataRow)
                    ' ToArray takes a snapshot because matching rows are removed from dbTableRows
                    ' inside the loop.
                    For Each dbTableRow In dbTableRows.ToArray
                        Dim row = matchingRows.FirstOrDefault(Function(x) Object.Equals(x("ID"), dbTableRow("ID")))
                        If row IsNot Nothing Then
                            ' This applies only when KeepChanges is set and the cached row has no
                            ' local edits. Such a row moves to missingRows and is merged below
                            ' with preserveChanges False, so database values replace it. Rows with
                            ' local edits stay in dbTableRows and keep those edits. The "id"
                            ' lookup works because DataRow column names are case-insensitive.
                            If KeepChanges AndAlso Common.ds.Tables(tableName).Rows.Find(dbTableRow("id")).RowState = DataRowState.Unchanged Then
                                missingRows.Add(dbTableRow)
                                dbTableRows.Remove(dbTableRow)
                            End If
                        End If
                    Next
                    ' The cached table is locked while merging so that other code locking on it
                    ' does not see a half-merged table. MissingSchemaAction.Ignore drops any
                    ' database column the cached schema lacks.
                    SyncLock Common.ds.Tables(tableName)
                        ' Unchanged rows are merged first and overwritten. The rest are then
                        ' merged with preserveChanges equal to KeepChanges, so when KeepChanges is
                        ' False every new row is overwritten.
                        If missingRows.Count > 0 Then Common.ds.Merge(missingRows.ToArray, preserveChanges:=False, missingSchemaAction:=MissingSchemaAction.Ignore)
                        Common.ds.Merge(dbTableRows.ToArray, preserveChanges:=KeepChanges, missingSchemaAction:=MissingSchemaAction.Ignore)
                    End SyncLock
                End If
            End If
        End Sub
        ''' <summary>
        ''' Refreshes the cache, then treats the first cached row as the agent settings. It returns
        ''' Nothing when no schema could be loaded.
        ''' </summary>
        Public Shared Function GetADAgent() As Valvivio.ADAgent
            Populate()
            If table.Columns.Count = 0 Then Return Nothing
            Return New Valvivio.ADAgent(Common.ds.Tables(tableName).Rows(0))
        End Function
        ''' <summary>
        ''' Create, Delete, Find, Add and AcceptChanges forward to Common with this table's name or
        ''' row, so they all work on the same cached table in Common.ds.
        ''' </summary>
        Public Shared Function Create() As DataRow
            Return Common.CreateRow(tableName)
        End Function
        Public Shared Sub Delete(row As DataRow)
            Common.DeleteRow(row)
        End Sub
        Public Shared Function Find(ID As Guid) As DataRow
            ' Find looks the ID up by the cached table's primary key and returns Nothing when no
            ' cached row has it. Populate has to have run first for the row to be present.
            Return Common.ds.Tables(tableName).Rows.Find(ID)
        End Function
        Public Shared Sub Add(row As DataRow)
            Common.AddRow(row, tableName)
        End Sub
        ''' <summary>
        ''' Saves through the shared adapter, so the insert procedure, the update procedure and the
        ''' RowVersion-checked delete above apply. The caller supplies and owns the transaction.
        ''' </summary>
        Public Shared Sub Save(row As DataRow, transaction As DbTransaction)
            Common.Save(row, theAdapter, transaction)
        End Sub
        ''' <summary>
        ''' Uses the same maximum-RowVersion helper Populate relies on, applied to the whole cached
        ''' table.
        ''' </summary>
        Public Shared Function GetMaxRowVersion() As Long
            Return Common.GetMaxRowVersion(tableName)
        End Function
        Public Shared Sub AcceptChanges(ByVal row As DataRow)
            Common.AcceptChanges(row)
        End Sub
#End Region


        ''' <summary>
        ''' Returns True when any non-deleted Person row carries the SID. The Return inside the
        ''' Using blocks still disposes the reader, command and connection. NOLOCK lets the read see
        ''' uncommitted rows.
        ''' </summary>
        Public Shared Function SIDAssignedToPerson(SID As String) As Boolean
            Dim sql As String = "SELECT SID FROM PERSON WITH (NOLOCK) WHERE SID = @SID AND DELETED = 0"
            Using dbCon As DbConnection = Common.GetNewConnection()
                Using dbCmd As DbCommand = Common.GetNewCommand(sql, dbCon)
                    dbCmd.Parameters.Add(Common.CreateParameterWithValue("@SID", DbDataType.NVarChar, 50, SID))
                    dbCon.Open()
                    Using r As DbDataReader = dbCmd.ExecuteReader()
                        If Not r.HasRows Then Return False
                    End Using
                End Using
            End Using
            Return True
        End Function


        ''' <summary>
        ''' Returns the ADLinked flag of the first non-deleted Person with the SID. When no such
        ''' person exists it returns True.
        ''' </summary>
        Public Shared Function PersonAllowingADUpdates(SID As String) As Boolean
            Dim ADAllowed As Boolean

            Dim sql As String = "SELECT ADLinked FROM PERSON WITH (NOLOCK) WHERE SID = @SID AND DELETED = 0"
            Using dbCon As DbConnection = Common.GetNewConnection()
                Using dbCmd As DbCommand = Common.GetNewCommand(sql, dbCon)
                    dbCmd.Parameters.Add(Common.CreateParameterWithValue("@SID", DbDataType.NVarChar, 50, SID))
                    dbCon.Open()
                    Using r As DbDataReader = dbCmd.ExecuteReader()
                        If r.HasRows Then
                            r.Read()
                            ' ADLinked comes back as an Object and is converted to Boolean by late
                            ' binding. Only the first matching row is read.
                            ADAllowed = r("ADLinked")
                        Else
                            Return True
                        End If
                    End Using
                End Using
            End Using
            Return ADAllowed
        End Function

        ''' <summary>
        ''' Compares the directory entry with the Person row that has the same SID and returns that
        ''' row's ID, or Guid.Empty when there is none. Directory values are cut to the column
        ''' widths (50, 50, 255) before comparing. Example: a 60-character given name stored as its
        ''' first 50 characters compares equal, so it is not reported again on every sync. On any
        ''' difference it rewrites the person, and it handles an active-state change separately. One
        ''' audit entry lists the changes.
        ''' </summary>
        Public Shared Function ADToDBPersonCompare(agent As Valvivio.ADAgent, User As DirectoryServices.DirectoryEntry) As Guid
            Dim GivenName As String = agent.GetPropertyInfo(ADAgentProperties.GivenName, User)
            Dim Surname As String = agent.GetPropertyInfo(ADAgentProperties.Surname, User)
            Dim IsActive As Boolean = agent.IsAccountActive(User)
            Dim Email As String = agent.GetPropertyInfo(ADAgentProperties.Email, User)

            Dim strBuilder As New System.Text.StringBuilder
            Dim isChanged As Boolean = False
            Dim isActiveChanged As Boolean = False
            Dim Person_ID As Guid = Guid.Empty
            Dim sql As String = "SELECT ID, GivenName, Surname, IsActive, Email FROM Person WITH (NOLOCK) WHERE SID = @SID AND DELETED = 0"
            Using dbCon As DbConnection = Common.GetNewConnection()
                Using dbCmd As DbCommand = Common.GetNewCommand(sql, dbCon)
                    ' The lookup uses the SID read from the directory entry, so every comparison
                    ' below is against the Person row holding that SID.
                    dbCmd.Parameters.Add(Common.CreateParameterWithValue("@SID", DbDataType.NVarChar, 50, agent.GetPropertyInfo(ADAgentProperties.SID, User)))
                    dbCon.Open()
                    Using r As DbDataReader = dbCmd.ExecuteReader()
                        If r.HasRows Then
                            r.Read()
                            Person_ID = r("ID")
                            ' r("GivenName") is an Object, so <> is evaluated by late binding
                            ' against the truncated string.
                            If r("GivenName") <> Left(GivenName, 50) Then
                                isChanged = True
                                ' The placeholders lay out the text as the field name, then an
                                ' indented "Old Value:" line with the database value, then an
                                ' indented "New Value:" line with the full directory value. The
                                ' logged new value is not truncated.
                                strBuilder.AppendLine(String.Format("Given Name{0}{1}{2}{4}{0}{1}{3}{5}", Environment.NewLine, "   ", "Old Value: ", "New Value: ", r("GivenName"), GivenName))
                            End If
                            If r("Surname") <> Left(Surname, 50) Then
                                isChanged = True
                                strBuilder.AppendLine(String.Format("Surname{0}{1}{2}{4}{0}{1}{3}{5}", Environment.NewLine, "   ", "Old Value: ", "New Value: ", r("Surname"), Surname))
                            End If
                            ' A NULL database email is turned into Nothing, so it is compared
                            ' against the directory value instead of the raw DBNull.
                            If If(IsDBNull(r("Email")), Nothing, r("Email")) <> Left(Email, 255) Then
                                isChanged = True
                                strBuilder.AppendLine(String.Format("Email{0}{1}{2}{4}{0}{1}{3}{5}", Environment.NewLine, "   ", "Old Value: ", "New Value: ", r("Email"), Email))
                            End If
                            ' A change of active state is flagged separately because, beyond the
                            ' Person update, it also rebuilds the person package and marks door
                            ' devices.
                            If r("IsActive") <> IsActive Then
                                isActiveChanged = True
                                isChanged = True
                                strBuilder.AppendLine(String.Format("Active{0}{1}{2}{4}{0}{1}{3}{5}", Environment.NewLine, "   ", "Old Value: ", "New Value: ", r("IsActive"), IsActive))
                            End If
                        End If
                    End Using
                End Using
            End Using

            ' Person fields are written first, then the package and device marking, and the audit
            ' entry last. The audit is written even if the device marking below rolls back.
            If isChanged Then
                UpdatePersonInformation(agent, User)
                If isActiveChanged Then
                    'create person package and make devices dirty
                    CreatePersonPackage(Person_ID, "U")
                    ' Device marking gets its own connection and transaction. A failure is logged
                    ' and rolled back without being rethrown, so the Person update already written
                    ' stays in place.
                    Using transactedCon = Common.GetNewConnection()
                        transactedCon.Open()
                        Using transaction = transactedCon.BeginTransaction
                            Try
                                DeviceStatus.MarkEPlexDoorDirtyByPeople(transaction, New List(Of Guid) From {Person_ID})
                                transaction.Commit()
                            Catch ex As Exception
                                ErrorManagement.LogError($"{ex.ToString}{Environment.NewLine}{ex.StackTrace}{Environment.NewLine}")
                                transaction.Rollback()
                            End Try
                        End Using
                    End Using
                End If
                ' Only the sixth-from-last argument carries detail here: the accumulated change
                ' text, labelled with "GivenName Surname" from the directory.
                SystemTransaction.InsertNew(SystemTransactionType.Updated, ObjectType.Person, Nothing, Nothing, Nothing, Nothing, Nothing, strBuilder.ToString, $"{GivenName} {Surname}")
            End If

            ' The person's ID is returned whether or not anything changed. Only a missing Person
            ' row yields Guid.Empty.
            Return Person_ID
        End Function

        ''' <summary>
        ''' Writes the directory's name, email and active state onto the Person row. When either
        ''' name is blank it logs and returns without writing. The WHERE clause matches on SID
        ''' alone.
        ''' </summary>
        Public Shared Sub UpdatePersonInformation(agent As Valvivio.ADAgent, User As DirectoryServices.DirectoryEntry)
            If String.IsNullOrWhiteSpace(agent.GetPropertyInfo(ADAgentProperties.GivenName, User)) OrElse String.IsNullOrWhiteSpace(agent.GetPropertyInfo(ADAgentProperties.Surname, User)) Then
                ErrorManagement.LogError($"Given name and surname are required{Environment.NewLine}SID: {agent.GetPropertyInfo(ADAgentProperties.SID, User)}")
                Exit Sub
            End If

            Dim command As DbCommand = Common.GetNewCommand("UPDATE Person SET GivenName = @GivenName, Surname = @Surname, IsActive = @IsActive, Email = @Email, LastUpdate = @LastUpdate, LastUpdateBy = @LastUpdateBy WHERE SID = @SID ", Common.GetNewConnection())

            command.Parameters.Add(Common.CreateParameterWithValue("@GivenName", DbDataType.NVarChar, 50, agent.GetPropertyInfo(ADAgentProperties.GivenName, User)))
            command.Parameters.Add(Common.CreateParameterWithValue("@Surname", DbDataType.NVarChar, 50, agent.GetPropertyInfo(ADAgentProperties.Surname, User)))
            ' In Visual Basic a string compared = Nothing is also True for "", so both a missing
            ' and an empty directory email are stored as NULL.
            command.Parameters.Add(Common.CreateParameterWithValue("@Email", DbDataType.NVarChar, 255, If(agent.GetPropertyInfo(ADAgentProperties.Email, User) = Nothing, DBNull.Value, agent.GetPropertyInfo(ADAgentProperties.Email, User))))
            command.Parameters.Add(Common.CreateParameterWithValue("@IsActive", DbDataType.Bit, 1, agent.IsAccountActive(User)))
            command.Parameters.Add(Common.CreateParameterWithValue("@SID", DbDataType.NVarChar, 50, agent.GetPropertyInfo(ADAgentProperties.SID, User)))
            command.Parameters.Add(Common.CreateParameterWithValue("@LastUpdate", DbDataType.DateTime, 8, Date.UtcNow))
            ' The modifier is a fixed GUID constant. The same constant is written by
            ' CreateNewPersonWithSID, CreateCredential and SetPersonLastUpdate.
            command.Parameters.Add(Common.CreateParameterWithValue("@LastUpdateBy", DbDataType.UniqueIdentifier, 16, New Guid("afcba8ca-6327-4e6b-b7a5-dc04c7df884b")))

            ' The connection is closed and the command disposed even when the update throws. The
            ' exception still reaches the caller.
            Try
                command.Connection.Open()
                command.ExecuteNonQuery()
            Finally
                command.Connection.Close()
                command.Dispose()
            End Try
        End Sub
        ''' <summary>
        ''' Enrolls the person into the sites whose IDs are passed in, by calling
        ''' sp_AddPersonToSites inside its own transaction. The procedure's result rows (ID, Name)
        ''' describe the sites enrolled. One audit entry per site is written after commit. A
        ''' database error propagates, the undisposed-uncommitted transaction rolls back, and no
        ''' audits are written. When the method returns normally the result is True.
        ''' </summary>
        Public Shared Function ADToDBAddSiteEnrollment(agent As Valvivio.ADAgent, Person_ID As Guid, User As DirectoryServices.DirectoryEntry, siteLinks As IEnumerable(Of String)) As Boolean
            Dim sitesEnrolled As New Dictionary(Of Guid, String)
            Dim strBuilder As New System.Text.StringBuilder
            Dim AllEnrollmentsSuccessful As Boolean = False
            Dim siteTbl As New DataTable
            ' A table-valued parameter is matched to the server type by column position, not by
            ' name. This one string column therefore fills the type's first column whatever it is
            ' called.
            siteTbl.Columns.Add("SiteID", GetType(String))
            For Each siteID As String In siteLinks
                Dim r As DataRow = siteTbl.NewRow
                r.SetField(0, siteID)
                siteTbl.Rows.Add(r)
            Next

            ' DbCommand.CreateParameter is assigned to a SqlParameter by narrowing conversion,
            ' which works only while Common's connections are SqlClient connections.
            Dim param As SqlParameter

            Using enrollmentCon = Common.GetNewConnection()
                enrollmentCon.Open()
                Using enrollTrans = enrollmentCon.BeginTransaction()
                    Dim command As DbCommand = enrollTrans.Connection.CreateCommand
                    command.Transaction = enrollTrans
                    command.CommandType = CommandType.StoredProcedure
                    command.CommandText = "sp_AddPersonToSites"

                    command.Parameters.Add(Common.CreateParameterWithValue("@Person_ID", DbDataType.UniqueIdentifier, 16, Person_ID))

                    param = command.CreateParameter
                    param.ParameterName = "@Sites"
                    param.TypeName = "CustomIDsTable"
                    ' Structured plus TypeName sends the DataTable as a table-valued parameter of
                    ' the server type CustomIDsTable.
                    param.SqlDbType = SqlDbType.Structured
                    param.Direction = ParameterDirection.Input
                    param.Value = siteTbl
                    command.Parameters.Add(param)

                    ' The reader is closed by its Using block before Commit runs. A connection
                    ' with an open reader cannot commit.
                    Using r As DbDataReader = command.ExecuteReader()
                        If r.HasRows Then
                            While r.Read
                                strBuilder.Clear()
                                strBuilder.Append(String.Format("Enrolled Into Site {0}{1}", Environment.NewLine, r("Name")))
                                ' Dictionary.Add throws if the procedure returns the same site ID
                                ' twice. That throw happens before Commit, so the enrollment rolls
                                ' back.
                                sitesEnrolled.Add(r("ID"), strBuilder.ToString)
                            End While
                        End If
                    End Using
                    ' all of the sites were successfully enrolled
                    enrollTrans.Commit()
                    AllEnrollmentsSuccessful = True
                End Using
            End Using
            ' Audits are written only after a successful commit, one per site, with the site ID as
            ' the fourth argument.
            If AllEnrollmentsSuccessful Then
                For Each kvp As KeyValuePair(Of Guid, String) In sitesEnrolled
                    SystemTransaction.InsertNew(SystemTransactionType.Updated, ObjectType.Person, Nothing, kvp.Key, Nothing, Nothing, Nothing, kvp.Value, agent.GetPropertyInfo(ADAgentProperties.FullName, User))
                Next
            End If
            Return AllEnrollmentsSuccessful
        End Function

        ''' <summary>
        ''' Mirror of ADToDBAddSiteEnrollment for sp_RemovePersonFromSites. It takes the same
        ''' site-ID table and transaction, writes "Removed From Site: &lt;Name&gt;" audit text per
        ''' returned row, and returns True whenever it completes.
        ''' </summary>
        Public Shared Function ADToDBRemoveSiteEnrollment(agent As Valvivio.ADAgent, Person_ID As Guid, User As DirectoryServices.DirectoryEntry, siteLinks As IEnumerable(Of String)) As Boolean
            Dim sitesEnrolled As New Dictionary(Of Guid, String)
            Dim strBuilder As New System.Text.StringBuilder
            Dim AllUnenrollmentSuccessful = False
            Dim siteTbl As New DataTable
            siteTbl.Columns.Add("SiteID", GetType(String))
            For Each siteID As String In siteLinks
                Dim r As DataRow = siteTbl.NewRow
                r.SetField(0, siteID)
                siteTbl.Rows.Add(r)
            Next

            Dim param As SqlParameter

            Using enrollmentCon = Common.GetNewConnection()
                enrollmentCon.Open()
                Using enrollTrans = enrollmentCon.BeginTransaction()
                    Dim command As DbCommand = enrollTrans.Connection.CreateCommand
                    command.Transaction = enrollTrans
                    command.CommandType = CommandType.StoredProcedure
                    command.CommandText = "sp_RemovePersonFromSites"

                    command.Parameters.Add(Common.CreateParameterWithValue("@Person_ID", DbDataType.UniqueIdentifier, 16, Person_ID))

                    param = command.CreateParameter
                    param.ParameterName = "@Sites"
                    param.TypeName = "CustomIDsTable"
                    param.SqlDbType = SqlDbType.Structured
                    param.Direction = ParameterDirection.Input
                    param.Value = siteTbl
                    command.Parameters.Add(param)

                    Using r As DbDataReader = command.ExecuteReader()
                        If r.HasRows Then
                            Do While r.Read
                                strBuilder.Clear()
                                strBuilder.Append(String.Format("Removed From Site: {0}", r("Name")))
                                ' As with enrollment, a site returned twice makes Add throw before
                                ' Commit, which rolls the removal back.
                                sitesEnrolled.Add(r("ID"), strBuilder.ToString)
                            Loop
                        End If
                    End Using
                    'All of the site unenrollments were successful
                    enrollTrans.Commit()
                    AllUnenrollmentSuccessful = True
                End Using
            End Using
            If AllUnenrollmentSuccessful Then
                For Each kvp As KeyValuePair(Of Guid, String) In sitesEnrolled
                    SystemTransaction.InsertNew(SystemTransactionType.Updated, ObjectType.Person, Nothing, kvp.Key, Nothing, Nothing, Nothing, kvp.Value, agent.GetPropertyInfo(ADAgentProperties.FullName, User))
                Next
            End If
            Return AllUnenrollmentSuccessful
        End Function

        ''' <summary>
        ''' Creates a new person and returns a guid on success or Guid.Empty on failure.
        ''' </summary>
        ''' <param name="agent"></param>
        ''' <param name="User"></param>
        ''' <param name="transaction"></param>
        ''' <returns></returns>
        Public Shared Function CreateNewPersonWithSID(agent As Valvivio.ADAgent, User As DirectoryServices.DirectoryEntry, transaction As DbTransaction) As Guid
            ' In a Guid function, Return Nothing yields Guid.Empty, the failure value the summary
            ' describes. This gate stops creation when no AD-enabled site exists and site
            ' enrollment is enforced.
            If Not CheckPersonSiteRules() Then
                Return Nothing
            End If
            ' The ID is generated client-side so it can be returned without reading it back from
            ' the database.
            Dim Person_ID As Guid = Guid.NewGuid

            ' Both names are checked before any write, so a failure here leaves the caller's
            ' transaction untouched.
            If String.IsNullOrWhiteSpace(agent.GetPropertyInfo(ADAgentProperties.GivenName, User)) OrElse String.IsNullOrWhiteSpace(agent.GetPropertyInfo(ADAgentProperties.Surname, User)) Then
                ErrorManagement.LogError($"Given name and surname are required{Environment.NewLine}SID: {agent.GetPropertyInfo(ADAgentProperties.SID, User)}")
                Return Nothing
            End If

            ' The insert runs inside the caller's transaction and is not committed here. Until the
            ' caller commits, the new ID refers to an uncommitted row.
            Dim dbCmd = transaction.Connection.CreateCommand
            ' New people are created with ADLinked set, Accessibility off and SecurityLevel 0.
            ' DeletePeople later considers only ADLinked rows.
            dbCmd.CommandText = "INSERT INTO Person (ID, GivenName, Surname, PersonType_ID, Accessibility, IsActive, Email, SID, ADLinked, SecurityLevel, LastUpdate, LastUpdateBy) VALUES (@ID, @GivenName, @Surname, @PersonType_ID, @Accessibility, @IsActive, @Email, @SID, @ADLinked, @SecurityLevel, @LastUpdate, @LastUpdateBy)"

            dbCmd.Parameters.Add(Common.CreateParameterWithValue("@ID", DbDataType.UniqueIdentifier, 16, Person_ID))
            dbCmd.Parameters.Add(Common.CreateParameterWithValue("@GivenName", DbDataType.NVarChar, 50, agent.GetPropertyInfo(ADAgentProperties.GivenName, User)))
            dbCmd.Parameters.Add(Common.CreateParameterWithValue("@Surname", DbDataType.NVarChar, 50, agent.GetPropertyInfo(ADAgentProperties.Surname, User)))
            ' An empty or missing directory email becomes NULL, the same rule
            ' UpdatePersonInformation uses.
            dbCmd.Parameters.Add(Common.CreateParameterWithValue("@Email", DbDataType.NVarChar, 255, If(agent.GetPropertyInfo(ADAgentProperties.Email, User) = Nothing, DBNull.Value, agent.GetPropertyInfo(ADAgentProperties.Email, User))))
            dbCmd.Parameters.Add(Common.CreateParameterWithValue("@IsActive", DbDataType.Bit, 1, agent.IsAccountActive(User)))
            dbCmd.Parameters.Add(Common.CreateParameterWithValue("@SID", DbDataType.NVarChar, 50, agent.GetPropertyInfo(ADAgentProperties.SID, User)))
            dbCmd.Parameters.Add(Common.CreateParameterWithValue("@ADLinked", DbDataType.Bit, 1, True))
            ' PersonType_ID is a fixed GUID constant assigned to every person created here.
            dbCmd.Parameters.Add(Common.CreateParameterWithValue("@PersonType_ID", DbDataType.UniqueIdentifier, 16, New Guid("7e750688-7e00-eeee-0000-007e7506887e")))
            dbCmd.Parameters.Add(Common.CreateParameterWithValue("@Accessibility", DbDataType.Bit, 1, False))
            dbCmd.Parameters.Add(Common.CreateParameterWithValue("@SecurityLevel", DbDataType.Int, 4, 0))
            dbCmd.Parameters.Add(Common.CreateParameterWithValue("@LastUpdate", DbDataType.DateTime, 8, Date.UtcNow))
            dbCmd.Parameters.Add(Common.CreateParameterWithValue("@LastUpdateBy", DbDataType.UniqueIdentifier, 16, New Guid("afcba8ca-6327-4e6b-b7a5-dc04c7df884b")))

            dbCmd.Transaction = transaction
            dbCmd.ExecuteNonQuery()
            Return Person_ID
        End Function

        ''' <summary>
        ''' Enrolls a person inside the caller's transaction. With no site list it uses every
        ''' non-deleted AD-enabled site. Otherwise it uses the non-deleted sites whose CustomID
        ''' appears in the list. Nothing is committed here.
        ''' </summary>
        Public Shared Sub AddToSites(personID As Guid, user As DirectoryServices.DirectoryEntry, siteLinks As IEnumerable(Of String), trans As DbTransaction)
            Dim dbCmd = trans.Connection.CreateCommand
            dbCmd.Transaction = trans

            'Requirement UN-385 default new user to Enrolled to ALL sites with ADAgent checked
            If siteLinks Is Nothing OrElse siteLinks.Count = 0 Then
                ' This inserts one enrollment row per site with Deleted = 0 and ADAgent = 1.
                dbCmd.CommandText = "INSERT INTO [PersonSettingsBySite] (Person_ID, Site_ID) SELECT   @Person_ID, [Site].ID FROM     [Site] WITH (NOLOCK) WHERE    [Site].Deleted = 0          AND [Site].ADAgent = 1; "
                dbCmd.Parameters.Add(Common.CreateParameterWithValue("@Person_ID", DbDataType.UniqueIdentifier, 16, personID))
            Else
                'we have a list of sites

                'build a datatable to hold all ad sites ids
                Dim siteTbl As New DataTable
                siteTbl.Columns.Add("SiteID", GetType(String))
                For Each siteID As String In siteLinks
                    Dim r As DataRow = siteTbl.NewRow
                    r.SetField(0, siteID)
                    siteTbl.Rows.Add(r)
                Next

                ' The SQL reads the parameter's column as CustomID while the DataTable names it
                ' SiteID. That works because the column binds by position. A listed ID with no
                ' matching site adds nothing. An ID listed twice produces two rows.
                dbCmd.CommandText = "INSERT INTO [PersonSettingsBySite] (Person_ID, Site_ID) SELECT   @Person_ID, [Site].ID FROM     [Site] WITH (NOLOCK)" &
                                    "          JOIN @ADSiteIDs cid ON [Site].[CustomID] = cid.[CustomID] WHERE    [Site].Deleted = 0 ;"

                dbCmd.Parameters.Add(Common.CreateParameterWithValue("@Person_ID", DbDataType.UniqueIdentifier, 16, personID))

                Dim param As SqlParameter = dbCmd.CreateParameter
                param.ParameterName = "@ADSiteIDs"
                param.TypeName = "CustomIDsTable"
                param.SqlDbType = SqlDbType.Structured
                param.Direction = ParameterDirection.Input
                param.Value = siteTbl
                dbCmd.Parameters.Add(param)
            End If
            dbCmd.ExecuteNonQuery()
        End Sub

        ''' <summary>
        ''' Creates a credential for the person inside the caller's transaction and returns its new
        ''' ID. First, when the agent is set to deactivate or delete a person's other credentials,
        ''' sp_ADCredentialChange runs; the new credential does not exist yet at that point, so it
        ''' cannot be affected. Next come the Credential row, the person links and history, and
        ''' finally site and group placement by sp_AD_AddCredentialToSites. Nothing is committed
        ''' here.
        ''' </summary>
        Public Shared Function CreateCredential(agent As Valvivio.ADAgent, Person_ID As Guid, CredentialNumber As String, User As DirectoryServices.DirectoryEntry, transaction As DbTransaction) As Guid
            If agent.OnCredentialChange = ADCredentialChangedOption.DeactivateAllOthers Or
                        agent.OnCredentialChange = ADCredentialChangedOption.DeleteAllOthers Then
                Using changeCommand = transaction.Connection.CreateCommand
                    changeCommand.Transaction = transaction
                    changeCommand.CommandType = CommandType.StoredProcedure
                    changeCommand.CommandText = "sp_ADCredentialChange"

                    changeCommand.Parameters.Add(Common.CreateParameterWithValue("@Person_ID", DbDataType.UniqueIdentifier, 16, Person_ID))
                    changeCommand.Parameters.Add(Common.CreateParameterWithValue("@Principal_ID", DbDataType.UniqueIdentifier, 16, New Guid("afcba8ca-6327-4e6b-b7a5-dc04c7df884b")))
                    ' The change option enum is passed as its integer value, so the procedure
                    ' receives the same number stored in the agent's settings.
                    changeCommand.Parameters.Add(Common.CreateParameterWithValue("@ChangeOption", DbDataType.Int, 4, agent.OnCredentialChange))
                    changeCommand.Parameters.Add(Common.CreateParameterWithValue("@Workstation", DbDataType.NVarChar, 255, System.Environment.MachineName))
                    changeCommand.ExecuteNonQuery()

                End Using
            End If

            ' One command is reused for two inserts. Its parameters are cleared between them so
            ' the second batch's names do not clash with the first.
            Dim dbCmd = transaction.Connection.CreateCommand
            dbCmd.Transaction = transaction

            Dim Credential_ID As Guid = Guid.NewGuid

            dbCmd.CommandText = "INSERT INTO Credential (ID, Number, PIN, Type, HexNumber, EPlexHexNumber, IsActive, SecurityLevel, LastUpdate, LastUpdateBy, Deleted) " &
                                "VALUES (@ID, @Number, @PIN, @Type, @HexNumber, @EPlexHexNumber, @IsActive, @SecurityLevel, @LastUpdate, @LastUpdateBy, @Deleted); "

            dbCmd.Parameters.Add(Common.CreateParameterWithValue("@ID", DbDataType.UniqueIdentifier, 16, Credential_ID))
            dbCmd.Parameters.Add(Common.CreateParameterWithValue("@Number", DbDataType.NVarChar, 50, CredentialNumber))
            dbCmd.Parameters.Add(Common.CreateParameterWithValue("@PIN", DbDataType.Int, 4, 0))
            dbCmd.Parameters.Add(Common.CreateParameterWithValue("@Type", DbDataType.Int, 4, agent.CredentialType))
            ' HexNumber holds the raw-hex form of the number. CardNumberExists,
            ' CardBelongsToUserExists, GroupsForNewlyCreatedCredentialsPublic and
            ' UpdateIntegratedPerson look credentials up with that same form.
            dbCmd.Parameters.Add(Common.CreateParameterWithValue("@HexNumber", DbDataType.NVarChar, 50, Valvivio.Credential.FormatCredentialToRawHex(CredentialNumber, agent.CredentialType)))
            ' The EPlex form is stored as NULL whenever the formatter returns blank text for this
            ' credential type. The formatter is called twice, once to test and once for the value.
            dbCmd.Parameters.Add(Common.CreateParameterWithValue("@EPlexHexNumber", DbDataType.NVarChar, 50, If(Not String.IsNullOrWhiteSpace(Valvivio.Credential.FormatCredentialToEplexHex(CredentialNumber, agent.CredentialType)), Valvivio.Credential.FormatCredentialToEplexHex(CredentialNumber, agent.CredentialType), DBNull.Value)))
            dbCmd.Parameters.Add(Common.CreateParameterWithValue("@IsActive", DbDataType.Bit, 1, 1))
            dbCmd.Parameters.Add(Common.CreateParameterWithValue("@SecurityLevel", DbDataType.Int, 4, 0))
            dbCmd.Parameters.Add(Common.CreateParameterWithValue("@LastUpdate", DbDataType.DateTime, 8, Date.UtcNow))
            dbCmd.Parameters.Add(Common.CreateParameterWithValue("@LastUpdateBy", DbDataType.UniqueIdentifier, 16, New Guid("afcba8ca-6327-4e6b-b7a5-dc04c7df884b")))
            ' New credentials are active with PIN 0. CanEnrollSitePIN treats PIN 0 as having
            ' nothing to check.
            dbCmd.Parameters.Add(Common.CreateParameterWithValue("@Deleted", DbDataType.Int, 4, 0))

            dbCmd.ExecuteNonQuery()

            dbCmd.Parameters.Clear()

            ' Two statements in one batch: the current person-credential link and a history row
            ' stamped with the assignment time.
            dbCmd.CommandText = "INSERT INTO [PersonCredentials] (Person_ID, Credential_ID) " &
                                "       VALUES (@Person_ID, @Credential_ID); " &
                                "INSERT INTO PersonCredentialsHistory (Person_ID, Credential_ID, Assigned) " &
                                "       VALUES (@Person_ID, @Credential_ID, @Assigned); "

            dbCmd.Parameters.Add(Common.CreateParameterWithValue("@Person_ID", DbDataType.UniqueIdentifier, 16, Person_ID))
            dbCmd.Parameters.Add(Common.CreateParameterWithValue("@Credential_ID", DbDataType.UniqueIdentifier, 16, Credential_ID))
            ' Now.ToUniversalTime gives the same UTC moment as Date.UtcNow used for LastUpdate.
            dbCmd.Parameters.Add(Common.CreateParameterWithValue("@Assigned", DbDataType.DateTime, 8, Now.ToUniversalTime))
            dbCmd.ExecuteNonQuery()

            ' The person's directory group names go into a NamesTable parameter, again bound by
            ' column position.
            Dim groupTbl As New DataTable
            groupTbl.Columns.Add("Name", GetType(String))
            For Each group In agent.GetGroups(User)
                Dim r As DataRow = groupTbl.NewRow
                r.SetField(0, group)
                groupTbl.Rows.Add(r)
            Next

            Dim command = transaction.Connection.CreateCommand
            command.Transaction = transaction
            command.CommandType = CommandType.StoredProcedure
            command.CommandText = "sp_AD_AddCredentialToSites"

            command.Parameters.Add(Common.CreateParameterWithValue("@Person_ID", DbDataType.UniqueIdentifier, 16, Person_ID))
            command.Parameters.Add(Common.CreateParameterWithValue("@Credential_ID", DbDataType.UniqueIdentifier, 16, Credential_ID))

            ' Per-lock credential capacities and the agent's group limit are passed in, so the
            ' procedure can apply those limits while placing the credential into sites and groups.
            command.Parameters.Add(Common.CreateParameterWithValue("@MaxNumOfCreds", DbDataType.Int, 4, Global.Valvivio.EPlexDoor.MaxCredentialsPerLock))
            command.Parameters.Add(Common.CreateParameterWithValue("@7900MaxNumOfCreds", DbDataType.Int, 4, Global.Valvivio.EPlexDoor.MaxCredntialsPer7900Lock))
            command.Parameters.Add(Common.CreateParameterWithValue("@MaxGroups", DbDataType.Int, 4, agent.MaxGroups))
            Dim param As SqlParameter = command.CreateParameter
            param.ParameterName = "@GroupNames"
            param.TypeName = "NamesTable"
            param.SqlDbType = SqlDbType.Structured
            param.Direction = ParameterDirection.Input
            param.Value = groupTbl
            command.Parameters.Add(param)

            command.ExecuteNonQuery()
            Return Credential_ID
        End Function

        ''' <summary>
        ''' Runs sp_PersonPackages on its own connection and commits on its own, outside any caller
        ''' transaction. ADToDBPersonCompare calls it with "U" after an active-state change. The
        ''' connection is closed and the command disposed even when the procedure throws.
        ''' </summary>
        Public Shared Sub CreatePersonPackage(Person_ID As Guid, Action As String)
            Dim command = Common.GetNewCommand("[sp_PersonPackages]", Common.GetNewConnection)
            command.Parameters.Add(Common.CreateParameterWithValue("@PersonID", DbDataType.UniqueIdentifier, 16, Person_ID))
            command.Parameters.Add(Common.CreateParameterWithValue("@UpdateType", DbDataType.NVarChar, 1, Action))

            Try
                command.Connection.Open()
                command.CommandType = CommandType.StoredProcedure
                command.ExecuteNonQuery()
            Finally
                command.Connection.Close()
                command.Dispose()
            End Try
        End Sub
        ''' <summary>
        ''' Site-scoped variant that calls sp_PersonSitePackages inside the caller's transaction, so
        ''' its effect commits or rolls back with the caller's other work.
        ''' </summary>
        Public Shared Sub CreatePersonPackage(Person_ID As Guid, Action As String, Site_ID As Guid, Transaction As DbTransaction)
            Using command = Transaction.Connection.CreateCommand
                command.Transaction = Transaction
                command.Parameters.Add(Common.CreateParameterWithValue("@PersonID", DbDataType.UniqueIdentifier, 16, Person_ID))
                command.Parameters.Add(Common.CreateParameterWithValue("@UpdateType", DbDataType.NVarChar, 1, Action))
                command.Parameters.Add(Common.CreateParameterWithValue("@SiteID", DbDataType.UniqueIdentifier, 16, Site_ID))

                command.CommandText = "[sp_PersonSitePackages]"
                command.CommandType = CommandType.StoredProcedure
                command.ExecuteNonQuery()
            End Using
        End Sub

        ''' <summary>
        ''' Builds audit entries listing which groups a newly created credential was placed into,
        ''' one entry per AD-enabled site. It only reads. The transaction is never committed, which
        ''' is harmless since nothing is written, and disposing it rolls back.
        ''' </summary>
        Public Shared Sub GroupsForNewlyCreatedCredentialsPublic(agent As Valvivio.ADAgent, Person_ID As Guid, CredentialNumber As String, User As DirectoryServices.DirectoryEntry)
            Dim CredentialsAddedToSites As New Dictionary(Of Guid, String)
            Dim strBuilder As New Text.StringBuilder
            Dim SitesWithCardAssigned As Guid = Guid.Empty
            Using trackEnrollment = Common.GetNewConnection()
                trackEnrollment.Open()
                Using TransactionTest = trackEnrollment.BeginTransaction()
                    Dim dbCmd = TransactionTest.Connection.CreateCommand

                    Dim paramCount As Integer = 0
                    Dim paramNames As String = Nothing
                    ' When GetGroups yields no name, the IN list below holds only NULL and matches
                    ' nothing. Each group gets its own numbered parameter
                    ' rather than being pasted into the SQL.
                    For Each Group As String In agent.GetGroups(User)
                        ' Each name gets a numbered parameter. Example: groups "Staff" and "Lab"
                        ' give @Group0 and @Group1, and paramNames becomes "@Group0,@Group1,"
                        ' before the trailing comma is trimmed.
                        dbCmd.Parameters.Add(Common.CreateParameterWithValue(String.Format("@Group{0}", paramCount), DbDataType.NVarChar, 50, Group))
                        paramNames = paramNames & String.Format("@Group{0},", paramCount)
                        paramCount += 1
                    Next
                    If paramNames IsNot Nothing Then paramNames = paramNames.Remove(paramNames.Length - 1, 1) Else paramNames = "NULL"

                    ' ROW_NUMBER restarts for each site and counts groups in ascending
                    ' group-number order. The outer filter therefore keeps at most MaxGroups
                    ' groups per site. MaxGroups is an integer formatted straight into the text.
                    ' The final ORDER BY on Site_ID keeps each site's rows together for the loop
                    ' below.
                    dbCmd.CommandText = String.Format("SELECT * FROM (" &
                                                    "SELECT [Group].Number, [Group].Name AS Group_Name, Site.ID AS Site_ID, Site.Name AS Site_Name, ROW_NUMBER() OVER (Partition BY Site.ID ORDER BY [Group].Number) AS RowNumber FROM [Group] WITH (NOLOCK) " &
                                                    "INNER JOIN SiteGroups ON SiteGroups.Group_ID = [Group].ID " &
                                                    "INNER JOIN CredentialSettingsBySite WITH (NOLOCK) ON CredentialSettingsBySite.Site_ID = SiteGroups.Site_ID  " &
                                                    "INNER JOIN Credential WITH (NOLOCK) ON Credential.ID = CredentialSettingsBySite.Credential_ID " &
                                                    "INNER JOIN PersonCredentials WITH (NOLOCK) ON PersonCredentials.Credential_ID = CredentialSettingsBySite.Credential_ID " &
                                                    "INNER JOIN Site WITH (NOLOCK) ON Site.ID = SiteGroups.Site_ID " &
                                                    "WHERE Site.ADAgent = 1 AND PersonCredentials.Person_ID = @Person_ID AND Credential.HexNumber = @HexNumber AND Credential.Deleted = 0 AND [Group].Name IN ({0})) AS Groups WHERE Groups.RowNumber <= {1}" &
                                                    "ORDER BY Groups.Site_ID , Groups.Number ", paramNames, agent.MaxGroups)

                    dbCmd.Transaction = TransactionTest

                    dbCmd.Parameters.Add(Common.CreateParameterWithValue("@Person_ID", DbDataType.UniqueIdentifier, 16, Person_ID))
                    ' The credential is matched by the raw-hex form of the number, the same form
                    ' CreateCredential stores.
                    dbCmd.Parameters.Add(Common.CreateParameterWithValue("@HexNumber", DbDataType.NVarChar, 50, Valvivio.Credential.FormatCredentialToRawHex(CredentialNumber, agent.CredentialType)))

                    Using r As DbDataReader = dbCmd.ExecuteReader()
                        If r.HasRows Then
                            Do While r.Read
                                ' Rows arrive grouped by site, so a change of Site_ID closes the
                                ' previous site's text. Example: rows (A, group 1), (A, group 2),
                                ' (B, group 3). Reaching B stores A's header plus two group lines,
                                ' and the line after the loop stores B.
                                If Not SitesWithCardAssigned = CType(r("Site_ID"), Guid) Then
                                    ' The starting Guid.Empty marks that no site has been opened
                                    ' yet, so nothing is stored before the first site's header.
                                    If Not SitesWithCardAssigned.Equals(Guid.Empty) Then
                                        CredentialsAddedToSites.Add(SitesWithCardAssigned, strBuilder.ToString)
                                    End If
                                    SitesWithCardAssigned = r("Site_ID")
                                    strBuilder.Clear()

                                    strBuilder.Append(String.Format("Credential ({0}) in Site ({1}) added to groups:{2} ", CredentialNumber, r("Site_Name"), Environment.NewLine))
                                End If
                                strBuilder.AppendLine(String.Format("Group #{0}: {1}", r("Number"), r("Group_Name")))
                            Loop
                            ' The final site is flushed after the loop, but only when the query
                            ' returned rows.
                            CredentialsAddedToSites.Add(SitesWithCardAssigned, strBuilder.ToString)
                        End If
                    End Using
                End Using
            End Using

            ' Each entry is recorded as an Added PersonAccess audit, carrying its site ID and the
            ' person's full directory name.
            For Each [group] As KeyValuePair(Of Guid, String) In CredentialsAddedToSites
                SystemTransaction.InsertNew(SystemTransactionType.Added, ObjectType.PersonAccess, Nothing, [group].Key, Nothing, Nothing, Nothing, [group].Value, agent.GetPropertyInfo(ADAgentProperties.FullName, User))
            Next
        End Sub

        ''' <summary>
        ''' Removes AD-linked people who no longer exist in the directory. It reads every
        ''' non-deleted AD-linked person with a SID, looks each SID up in the directory while the
        ''' reader and transaction are open, and collects the ones not found. Person.DeletePeople
        ''' then deletes them in the same transaction. It commits only when someone was collected.
        ''' </summary>
        Public Shared Sub DeletePeople()
            Dim people As New List(Of Guid)
            Using dbCon As DbConnection = Common.GetNewConnection()
                dbCon.Open()
                Using trans = dbCon.BeginTransaction
                    Using dbCmd As DbCommand = Common.GetNewCommand("SELECT ID, SID FROM Person WHERE SID IS NOT NULL AND ADLinked = 1 AND Deleted = 0", trans.Connection)
                        dbCmd.Transaction = trans
                        'Add users that are not found to delete list
                        Using r As DbDataReader = dbCmd.ExecuteReader
                            If r.HasRows Then
                                While r.Read
                                    ' Not binds more loosely than IsNot, so this reads as
                                    ' "FindUserBySID returned Nothing".
                                    If Not ADAgentSettings.FindUserBySID(r("SID")) IsNot Nothing Then
                                        people.Add(r("ID"))
                                    End If
                                End While
                            End If
                        End Using
                    End Using

                    If people.Count > 0 Then
                        ' The modifier is the current thread's principal ID when that principal is
                        ' a ValvivioPrincipal, and the default principal otherwise.
                        Dim modifiedBy As Guid = ValvivioPrincipal.DefaultPrincipalID
                        If TypeOf Threading.Thread.CurrentPrincipal Is Global.Valvivio.ValvivioPrincipal Then modifiedBy = CType(Threading.Thread.CurrentPrincipal, Global.Valvivio.ValvivioPrincipal).ID
                        Person.DeletePeople(people, False, modifiedBy, trans)
                        trans.Commit()
                    End If
                End Using
            End Using
        End Sub

        ''' <summary>
        ''' The list holds the SIDs still present in the directory. The LEFT JOIN with "IS NULL"
        ''' keeps AD-linked, non-deleted people whose SID is absent from it, and those are deleted.
        ''' Example: with an empty list, every non-deleted AD-linked person that has a SID is
        ''' selected and deleted.
        ''' </summary>
        Public Shared Sub DeletePeople(sids As List(Of String))
            Dim people As New List(Of Guid)
            Dim siteTbl As New DataTable
            siteTbl.Columns.Add("SiteID", GetType(String))
            For Each SID As String In sids
                Dim r As DataRow = siteTbl.NewRow
                r.SetField(0, SID)
                siteTbl.Rows.Add(r)
            Next

            Using dbCon As DbConnection = Common.GetNewConnection()
                dbCon.Open()
                Using trans = dbCon.BeginTransaction
                    Using dbCmd As DbCommand = Common.GetNewCommand("
                        SELECT  p.[ID]
                        FROM    [Person] p
                                LEFT JOIN @Sids s ON p.[SID] = s.[CustomID]
                        WHERE   p.[SID] IS NOT NULL AND
                                p.[ADLinked] = 1 AND
                                p.[Deleted] = 0 AND
                                s.[CustomID] IS NULL", trans.Connection)

                        ' The SIDs travel as the same positional CustomIDsTable type the site
                        ' methods use.
                        Dim param As SqlParameter = dbCmd.CreateParameter
                        param.ParameterName = "@Sids"
                        param.TypeName = "CustomIDsTable"
                        param.SqlDbType = SqlDbType.Structured
                        param.Direction = ParameterDirection.Input
                        param.Value = siteTbl
                        dbCmd.Parameters.Add(param)
                        dbCmd.Transaction = trans
                        'Add users that are not found to delete list
                        Using r As DbDataReader = dbCmd.ExecuteReader
                            While r.Read
                                people.Add(r("ID"))
                            End While
                        End Using
                    End Using

                    If people.Count > 0 Then
                        Dim modifiedBy As Guid = ValvivioPrincipal.DefaultPrincipalID
                        If TypeOf Threading.Thread.CurrentPrincipal Is Global.Valvivio.ValvivioPrincipal Then modifiedBy = CType(Threading.Thread.CurrentPrincipal, Global.Valvivio.ValvivioPrincipal).ID
                        Person.DeletePeople(people, False, modifiedBy, trans)
                        trans.Commit()
                    End If
                End Using
            End Using
        End Sub

        ''' <summary>
        ''' Copies directory values into the person's global optional fields. Each field's current
        ''' value is read, the field name is mapped to a directory property, and a DELETE, INSERT or
        ''' UPDATE is queued for each value that differs and is valid for the field type. All queued
        ''' statements run as one batch in the same transaction, followed by one audit entry.
        ''' Returns True only when that batch ran and committed.
        ''' </summary>
        Public Shared Function ADToDBOptionalFields(agent As Valvivio.ADAgent, Person_ID As Guid, User As DirectoryServices.DirectoryEntry) As Boolean
            Dim isChanged As Boolean = False
            Dim strBuilder As New System.Text.StringBuilder
            Dim sqlCmd As String = Nothing
            Dim counter As Integer = 0

            ' The {0} and {1} slots receive parameter names such as @Value_3 and @ID_3, never the
            ' values themselves. @Person_ID is added once and shared by every queued statement.
            Dim UpdateOptionalFields As String = "UPDATE PersonOptionalFields SET Value = {0} WHERE Person_ID = @Person_ID AND OptionalField_ID = {1}; "
            Dim DeleteOptionalFields As String = "DELETE FROM PersonOptionalFields WHERE Person_ID = @Person_ID AND OptionalField_ID = {0}; "
            Dim InsertOptionalFields As String = "INSERT INTO PersonOptionalFields (ID, Person_ID, OptionalField_ID, Value) VALUES (NEWID(), @Person_ID, {0}, {1}); "

            ' The batch command is created before any connection exists. It is attached to the
            ' connection and transaction only when there is something to run.
            Dim dbCmd = Common.GetNewCommand()
            dbCmd.Parameters.Add(Common.CreateParameterWithValue("@Person_ID", DbDataType.UniqueIdentifier, 16, Person_ID))

            Using dbCon As DbConnection = Common.GetNewConnection()
                dbCon.Open()

                Using trans As DbTransaction = dbCon.BeginTransaction
                    Dim command = trans.Connection.CreateCommand()
                    ' Every global field is listed with a correlated subquery supplying this
                    ' person's stored value, or NULL when none exists.
                    command.CommandText = "SELECT OptionalField.ID, OptionalField.Name, OptionalField.Type, (SELECT Value FROM PersonOptionalFields WHERE Person_ID = @Person_ID AND OptionalField_ID = OptionalField.ID) AS Value FROM OptionalField WHERE OptionalField.IsGlobal = 1 "
                    command.Transaction = trans

                    command.Parameters.Add(Common.CreateParameterWithValue("@Person_ID", DbDataType.UniqueIdentifier, 16, Person_ID))

                    Using r As DbDataReader = command.ExecuteReader()
                        If r.HasRows Then
                            Do While r.Read
                                Dim DBFieldName As String = r("Name")
                                ' NULL becomes Nothing, so "no stored value" is what selects the
                                ' INSERT branch below.
                                Dim DBFieldValue As String = If(IsDBNull(r("Value")), Nothing, r("Value"))
                                ' The counter advances for every field read, including skipped
                                ' ones. Parameter numbers can have gaps but never repeat within
                                ' the batch.
                                counter += 1
                                DBFieldName = LTrim(DBFieldName)
                                DBFieldName = RTrim(DBFieldName)
                                ' Matching ignores case and surrounding spaces, so " Phone Number
                                ' " selects the WorkNumber case.
                                Select Case DBFieldName.ToLower
                                    Case "work number", "phone number"
                                        Dim ADFieldValue As String = agent.GetPropertyInfo(ADAgentProperties.WorkNumber, User)
                                        ' Cut to 50 characters to fit the NVarChar(50) parameters
                                        ' below. Otherwise a long directory value would never
                                        ' compare equal.
                                        If ADFieldValue IsNot Nothing Then ADFieldValue = Left(ADFieldValue, 50)
                                        ' String = treats Nothing and "" as equal, so a value that
                                        ' is missing on both sides is skipped. A directory value
                                        ' that fails the field's type check is also skipped and
                                        ' leaves the stored value unchanged.
                                        If ADFieldValue = DBFieldValue OrElse Not IsValidOptionalFieldValue(r("Type"), ADFieldValue) Then Continue Do
                                        dbCmd.Parameters.Add(Common.CreateParameterWithValue(String.Format("@ID_{0}", counter), DbDataType.UniqueIdentifier, 16, r("ID")))
                                        ' String.Empty = Nothing is also True, so both missing and
                                        ' empty directory values delete the row. Example: stored
                                        ' "555-1000" with an empty directory value queues "DELETE
                                        ' ... OptionalField_ID = @ID_3". With no stored value, an
                                        ' INSERT is queued. Otherwise an UPDATE is queued.
                                        If ADFieldValue Is Nothing Or ADFieldValue = String.Empty Then
                                            sqlCmd = sqlCmd & String.Format(DeleteOptionalFields, String.Format("@ID_{0}", counter))
                                        ElseIf DBFieldValue Is Nothing Then
                                            dbCmd.Parameters.Add(Common.CreateParameterWithValue(String.Format("@Value_{0}", counter), DbDataType.NVarChar, 50, ADFieldValue))
                                            sqlCmd = sqlCmd & String.Format(InsertOptionalFields, String.Format("@ID_{0}", counter), String.Format("@Value_{0}", counter))
                                        Else
                                            dbCmd.Parameters.Add(Common.CreateParameterWithValue(String.Format("@Value_{0}", counter), DbDataType.NVarChar, 50, ADFieldValue))
                                            sqlCmd = sqlCmd & String.Format(UpdateOptionalFields, String.Format("@Value_{0}", counter), String.Format("@ID_{0}", counter))
                                        End If
                                        ' The audit line shows the trimmed field name, then old
                                        ' and new values on indented lines, in the same layout
                                        ' ADToDBPersonCompare uses.
                                        strBuilder.AppendLine(String.Format("Common Optional Field: {0}{1}{2}{3}{5}{1}{2}{4}{6}", DBFieldName, Environment.NewLine, "   ", "Old Value: ", "New Value: ", DBFieldValue, ADFieldValue))
                                    ' Same steps as the work-number case, fed from the directory's
                                    ' street address.
                                    Case "street address", "address"
                                        Dim ADFieldValue As String = agent.GetPropertyInfo(ADAgentProperties.StreetAddress, User)
                                        If ADFieldValue IsNot Nothing Then ADFieldValue = Left(ADFieldValue, 50)
                                        If ADFieldValue = DBFieldValue OrElse Not IsValidOptionalFieldValue(r("Type"), ADFieldValue) Then Continue Do
                                        dbCmd.Parameters.Add(Common.CreateParameterWithValue(String.Format("@ID_{0}", counter), DbDataType.UniqueIdentifier, 16, r("ID")))
                                        If ADFieldValue Is Nothing Or ADFieldValue = String.Empty Then
                                            sqlCmd = sqlCmd & String.Format(DeleteOptionalFields, String.Format("@ID_{0}", counter))
                                        ElseIf DBFieldValue Is Nothing Then
                                            dbCmd.Parameters.Add(Common.CreateParameterWithValue(String.Format("@Value_{0}", counter), DbDataType.NVarChar, 50, ADFieldValue))
                                            sqlCmd = sqlCmd & String.Format(InsertOptionalFields, String.Format("@ID_{0}", counter), String.Format("@Value_{0}", counter))
                                        Else
                                            dbCmd.Parameters.Add(Common.CreateParameterWithValue(String.Format("@Value_{0}", counter), DbDataType.NVarChar, 50, ADFieldValue))
                                            sqlCmd = sqlCmd & String.Format(UpdateOptionalFields, String.Format("@Value_{0}", counter), String.Format("@ID_{0}", counter))
                                        End If
                                        strBuilder.AppendLine(String.Format("Common Optional Field: {0}{1}{2}{3}{5}{1}{2}{4}{6}", DBFieldName, Environment.NewLine, "   ", "Old Value: ", "New Value: ", DBFieldValue, ADFieldValue))
                                    ' Same steps, fed from the directory's city.
                                    Case "city", "town"
                                        Dim ADFieldValue As String = agent.GetPropertyInfo(ADAgentProperties.City, User)
                                        If ADFieldValue IsNot Nothing Then ADFieldValue = Left(ADFieldValue, 50)
                                        If ADFieldValue = DBFieldValue OrElse Not IsValidOptionalFieldValue(r("Type"), ADFieldValue) Then Continue Do
                                        dbCmd.Parameters.Add(Common.CreateParameterWithValue(String.Format("@ID_{0}", counter), DbDataType.UniqueIdentifier, 16, r("ID")))
                                        If ADFieldValue Is Nothing Or ADFieldValue = String.Empty Then
                                            sqlCmd = sqlCmd & String.Format(DeleteOptionalFields, String.Format("@ID_{0}", counter))
                                        ElseIf DBFieldValue Is Nothing Then
                                            dbCmd.Parameters.Add(Common.CreateParameterWithValue(String.Format("@Value_{0}", counter), DbDataType.NVarChar, 50, ADFieldValue))
                                            sqlCmd = sqlCmd & String.Format(InsertOptionalFields, String.Format("@ID_{0}", counter), String.Format("@Value_{0}", counter))
                                        Else
                                            dbCmd.Parameters.Add(Common.CreateParameterWithValue(String.Format("@Value_{0}", counter), DbDataType.NVarChar, 50, ADFieldValue))
                                            sqlCmd = sqlCmd & String.Format(UpdateOptionalFields, String.Format("@Value_{0}", counter), String.Format("@ID_{0}", counter))
                                        End If
                                        strBuilder.AppendLine(String.Format("Common Optional Field: {0}{1}{2}{3}{5}{1}{2}{4}{6}", DBFieldName, Environment.NewLine, "   ", "Old Value: ", "New Value: ", DBFieldValue, ADFieldValue))
                                    ' Same steps, fed from the directory's province or state
                                    ' value.
                                    Case "province", "state"
                                        Dim ADFieldValue As String = agent.GetPropertyInfo(ADAgentProperties.Province, User)
                                        If ADFieldValue IsNot Nothing Then ADFieldValue = Left(ADFieldValue, 50)
                                        If ADFieldValue = DBFieldValue OrElse Not IsValidOptionalFieldValue(r("Type"), ADFieldValue) Then Continue Do
                                        dbCmd.Parameters.Add(Common.CreateParameterWithValue(String.Format("@ID_{0}", counter), DbDataType.UniqueIdentifier, 16, r("ID")))
                                        If ADFieldValue Is Nothing Or ADFieldValue = String.Empty Then
                                            sqlCmd = sqlCmd & String.Format(DeleteOptionalFields, String.Format("@ID_{0}", counter))
                                        ElseIf DBFieldValue Is Nothing Then
                                            dbCmd.Parameters.Add(Common.CreateParameterWithValue(String.Format("@Value_{0}", counter), DbDataType.NVarChar, 50, ADFieldValue))
                                            sqlCmd = sqlCmd & String.Format(InsertOptionalFields, String.Format("@ID_{0}", counter), String.Format("@Value_{0}", counter))
                                        Else
                                            dbCmd.Parameters.Add(Common.CreateParameterWithValue(String.Format("@Value_{0}", counter), DbDataType.NVarChar, 50, ADFieldValue))
                                            sqlCmd = sqlCmd & String.Format(UpdateOptionalFields, String.Format("@Value_{0}", counter), String.Format("@ID_{0}", counter))
                                        End If
                                        strBuilder.AppendLine(String.Format("Common Optional Field: {0}{1}{2}{3}{5}{1}{2}{4}{6}", DBFieldName, Environment.NewLine, "   ", "Old Value: ", "New Value: ", DBFieldValue, ADFieldValue))
                                    ' Same steps, fed from the directory's postal code, for any of
                                    ' three field names.
                                    Case "postal code", "zip code", "zip"
                                        Dim ADFieldValue As String = agent.GetPropertyInfo(ADAgentProperties.PostalCode, User)
                                        If ADFieldValue IsNot Nothing Then ADFieldValue = Left(ADFieldValue, 50)
                                        If ADFieldValue = DBFieldValue OrElse Not IsValidOptionalFieldValue(r("Type"), ADFieldValue) Then Continue Do
                                        dbCmd.Parameters.Add(Common.CreateParameterWithValue(String.Format("@ID_{0}", counter), DbDataType.UniqueIdentifier, 16, r("ID")))
                                        If ADFieldValue Is Nothing Or ADFieldValue = String.Empty Then
                                            sqlCmd = sqlCmd & String.Format(DeleteOptionalFields, String.Format("@ID_{0}", counter))
                                        ElseIf DBFieldValue Is Nothing Then
                                            dbCmd.Parameters.Add(Common.CreateParameterWithValue(String.Format("@Value_{0}", counter), DbDataType.NVarChar, 50, ADFieldValue))
                                            sqlCmd = sqlCmd & String.Format(InsertOptionalFields, String.Format("@ID_{0}", counter), String.Format("@Value_{0}", counter))
                                        Else
                                            dbCmd.Parameters.Add(Common.CreateParameterWithValue(String.Format("@Value_{0}", counter), DbDataType.NVarChar, 50, ADFieldValue))
                                            sqlCmd = sqlCmd & String.Format(UpdateOptionalFields, String.Format("@Value_{0}", counter), String.Format("@ID_{0}", counter))
                                        End If
                                        strBuilder.AppendLine(String.Format("Common Optional Field: {0}{1}{2}{3}{5}{1}{2}{4}{6}", DBFieldName, Environment.NewLine, "   ", "Old Value: ", "New Value: ", DBFieldValue, ADFieldValue))
                                    ' Same steps, fed from the directory's country.
                                    Case "country"
                                        Dim ADFieldValue As String = agent.GetPropertyInfo(ADAgentProperties.Country, User)
                                        If ADFieldValue IsNot Nothing Then ADFieldValue = Left(ADFieldValue, 50)
                                        If ADFieldValue = DBFieldValue OrElse Not IsValidOptionalFieldValue(r("Type"), ADFieldValue) Then Continue Do
                                        dbCmd.Parameters.Add(Common.CreateParameterWithValue(String.Format("@ID_{0}", counter), DbDataType.UniqueIdentifier, 16, r("ID")))
                                        If ADFieldValue Is Nothing Or ADFieldValue = String.Empty Then
                                            sqlCmd = sqlCmd & String.Format(DeleteOptionalFields, String.Format("@ID_{0}", counter))
                                        ElseIf DBFieldValue Is Nothing Then
                                            dbCmd.Parameters.Add(Common.CreateParameterWithValue(String.Format("@Value_{0}", counter), DbDataType.NVarChar, 50, ADFieldValue))
                                            sqlCmd = sqlCmd & String.Format(InsertOptionalFields, String.Format("@ID_{0}", counter), String.Format("@Value_{0}", counter))
                                        Else
                                            dbCmd.Parameters.Add(Common.CreateParameterWithValue(String.Format("@Value_{0}", counter), DbDataType.NVarChar, 50, ADFieldValue))
                                            sqlCmd = sqlCmd & String.Format(UpdateOptionalFields, String.Format("@Value_{0}", counter), String.Format("@ID_{0}", counter))
                                        End If
                                        strBuilder.AppendLine(String.Format("Common Optional Field: {0}{1}{2}{3}{5}{1}{2}{4}{6}", DBFieldName, Environment.NewLine, "   ", "Old Value: ", "New Value: ", DBFieldValue, ADFieldValue))
                                    ' Same steps, fed from the directory's mobile number.
                                    Case "mobile", "cell"
                                        Dim ADFieldValue As String = agent.GetPropertyInfo(ADAgentProperties.Mobile, User)
                                        If ADFieldValue IsNot Nothing Then ADFieldValue = Left(ADFieldValue, 50)
                                        If ADFieldValue = DBFieldValue OrElse Not IsValidOptionalFieldValue(r("Type"), ADFieldValue) Then Continue Do
                                        dbCmd.Parameters.Add(Common.CreateParameterWithValue(String.Format("@ID_{0}", counter), DbDataType.UniqueIdentifier, 16, r("ID")))
                                        If ADFieldValue Is Nothing Or ADFieldValue = String.Empty Then
                                            sqlCmd = sqlCmd & String.Format(DeleteOptionalFields, String.Format("@ID_{0}", counter))
                                        ElseIf DBFieldValue Is Nothing Then
                                            dbCmd.Parameters.Add(Common.CreateParameterWithValue(String.Format("@Value_{0}", counter), DbDataType.NVarChar, 50, ADFieldValue))
                                            sqlCmd = sqlCmd & String.Format(InsertOptionalFields, String.Format("@ID_{0}", counter), String.Format("@Value_{0}", counter))
                                        Else
                                            dbCmd.Parameters.Add(Common.CreateParameterWithValue(String.Format("@Value_{0}", counter), DbDataType.NVarChar, 50, ADFieldValue))
                                            sqlCmd = sqlCmd & String.Format(UpdateOptionalFields, String.Format("@Value_{0}", counter), String.Format("@ID_{0}", counter))
                                        End If
                                        strBuilder.AppendLine(String.Format("Common Optional Field: {0}{1}{2}{3}{5}{1}{2}{4}{6}", DBFieldName, Environment.NewLine, "   ", "Old Value: ", "New Value: ", DBFieldValue, ADFieldValue))
                                    Case Else
                                        Try
                                            ' Any other field is looked up as a custom directory
                                            ' property named after the field with its spaces
                                            ' removed. Example: "Employee Number" is looked up as
                                            ' "EmployeeNumber". Anything thrown in this branch
                                            ' skips only this field.
                                            Dim ADFieldValue As String = agent.GetPropertyInfo(ADAgentProperties.Custom, User, r("Name").ToString.Replace(" ", ""))
                                            If ADFieldValue IsNot Nothing Then ADFieldValue = Left(ADFieldValue, 50)
                                            If ADFieldValue = DBFieldValue OrElse Not IsValidOptionalFieldValue(r("Type"), ADFieldValue) Then Continue Do
                                            dbCmd.Parameters.Add(Common.CreateParameterWithValue(String.Format("@ID_{0}", counter), DbDataType.UniqueIdentifier, 16, r("ID")))
                                            If ADFieldValue Is Nothing Or ADFieldValue = String.Empty Then
                                                sqlCmd = sqlCmd & String.Format(DeleteOptionalFields, String.Format("@ID_{0}", counter))
                                            ElseIf DBFieldValue Is Nothing Then
                                                dbCmd.Parameters.Add(Common.CreateParameterWithValue(String.Format("@Value_{0}", counter), DbDataType.NVarChar, 50, ADFieldValue))
                                                sqlCmd = sqlCmd & String.Format(InsertOptionalFields, String.Format("@ID_{0}", counter), String.Format("@Value_{0}", counter))
                                            Else
                                                dbCmd.Parameters.Add(Common.CreateParameterWithValue(String.Format("@Value_{0}", counter), DbDataType.NVarChar, 50, ADFieldValue))
                                                sqlCmd = sqlCmd & String.Format(UpdateOptionalFields, String.Format("@Value_{0}", counter), String.Format("@ID_{0}", counter))
                                            End If
                                            strBuilder.AppendLine(String.Format("Common Optional Field: {0}{1}{2}{3}{5}{1}{2}{4}{6}", DBFieldName, Environment.NewLine, "   ", "Old Value: ", "New Value: ", DBFieldValue, ADFieldValue))
                                        Catch ex As Exception
                                            'Do nothing (not worth the exception here, because we lookup ALL common optional fields for all users and we may not have a match on an optional field so an exception is always thrown)
                                        End Try
                                End Select
                            Loop
                        End If
                    End Using

                    ' Comparing a String <> Nothing is True only for non-empty text, so the batch
                    ' runs only when at least one statement was queued. Otherwise the uncommitted
                    ' transaction is rolled back on dispose, which loses nothing because only the
                    ' SELECT ran.
                    If sqlCmd <> Nothing Then
                        dbCmd.Connection = dbCon
                        dbCmd.Transaction = trans
                        dbCmd.CommandText = sqlCmd
                        dbCmd.ExecuteNonQuery()
                        trans.Commit()
                        isChanged = True
                        ' One audit entry covers all optional fields changed in this call.
                        SystemTransaction.InsertNew(SystemTransactionType.Updated, ObjectType.Person, Nothing, Nothing, Nothing, Nothing, Nothing, strBuilder.ToString, agent.GetPropertyInfo(ADAgentProperties.FullName, User))
                    End If
                    dbCmd.Dispose()
                End Using
            End Using
            Return isChanged
        End Function
        ''' <summary>
        ''' A Nothing value is always valid because it leads to a delete. "Double" values must parse
        ''' with Double.TryParse and "DateTime" values with Date.TryParse, both using the current
        ''' culture. Any other type name accepts any text. Example: "12,5" passes as a Double only
        ''' where the comma is the decimal separator.
        ''' </summary>
        Friend Shared Function IsValidOptionalFieldValue(type As String, value As String) As Boolean
            Dim valid As Boolean = True

            If value IsNot Nothing Then
                Dim formatted = Nothing
                Select Case type
                    Case "Double"
                        If Double.TryParse(value, formatted) = False Then valid = False
                    Case "DateTime"
                        If Date.TryParse(value, formatted) = False Then valid = False
                End Select 'Intentionally leaving strings unrestricted on content
            End If
            Return valid
        End Function

        ''' <summary>
        ''' True when a non-deleted person other than Person_ID already holds the SID. The result is
        ''' False when it is free and also when the database is marked unreachable, so callers
        ''' cannot tell the two apart.
        ''' </summary>
        Friend Shared Function SIDExists(SID As String, Person_ID As Guid) As Boolean
            If DbExtensions.DatabaseState.CanConnect Then
                Using dbcon As DbConnection = Common.GetNewConnection()
                    Using dbCmd As DbCommand = Common.GetNewCommand("SELECT SID FROM Person WITH (NOLOCK) WHERE SID = @SID AND [Deleted] = 0 AND ID != @Person_ID", dbcon)
                        dbCmd.Parameters.Add(Common.CreateParameterWithValue("@SID", DbDataType.NVarChar, 50, SID))
                        dbCmd.Parameters.Add(Common.CreateParameterWithValue("@Person_ID", DbDataType.UniqueIdentifier, 16, Person_ID))
                        dbcon.Open()
                        Using r As DbDataReader = dbCmd.ExecuteReader()
                            Return r.HasRows
                        End Using
                    End Using
                End Using
            End If
            Return False ' ignore for now we didn't get a good connection
        End Function

        ''' <summary>
        ''' True when a non-deleted credential has this hex number. It returns False without
        ''' querying when the database is marked unreachable.
        ''' </summary>
        Friend Shared Function CardNumberExists(Hex As String) As Boolean
            If DbExtensions.DatabaseState.CanConnect Then
                Using dbcon As DbConnection = Common.GetNewConnection()
                    Using dbCmd As DbCommand = Common.GetNewCommand("SELECT Number FROM [Credential] WITH (NOLOCK) WHERE [HexNumber] = @HexNumber AND [Deleted] = 0 ", dbcon)
                        dbCmd.Parameters.Add(Common.CreateParameterWithValue("@HexNumber", DbDataType.NVarChar, 50, Hex))
                        dbcon.Open()
                        Using r As DbDataReader = dbCmd.ExecuteReader()
                            Return r.HasRows
                        End Using
                    End Using
                End Using
            End If
            Return False ' ignore for now we didn't get a good connection
        End Function

        ''' <summary>
        ''' True when a non-deleted credential with this hex is linked to a person with this SID.
        ''' Only Credential.Deleted is checked, not Person.Deleted.
        ''' </summary>
        Friend Shared Function CardBelongsToUserExists(Hex As String, SID As String) As Boolean
            If DbExtensions.DatabaseState.CanConnect Then
                Using dbcon As DbConnection = Common.GetNewConnection()
                    Using dbCmd As DbCommand = Common.GetNewCommand("SELECT Credential.Number FROM Credential WITH (NOLOCK) INNER JOIN PersonCredentials WITH (NOLOCK) ON PersonCredentials.Credential_ID = Credential.ID INNER JOIN Person WITH (NOLOCK) ON Person.ID = PersonCredentials.Person_ID WHERE Credential.HexNumber = @HexNumber AND Credential.[Deleted] = 0 AND Person.SID = @SID ", dbcon)
                        dbCmd.Parameters.Add(Common.CreateParameterWithValue("@HexNumber", DbDataType.NVarChar, 50, Hex))
                        dbCmd.Parameters.Add(Common.CreateParameterWithValue("@SID", DbDataType.NVarChar, 50, SID))
                        dbcon.Open()
                        Using r As DbDataReader = dbCmd.ExecuteReader()
                            Return r.HasRows
                        End Using
                    End Using
                End Using
            End If
            Return False ' ignore for now we didn't get a good connection
        End Function

        ''' <summary>
        ''' Stamps the person with the database server's UTC time and the fixed agent modifier GUID.
        ''' Finally closes the connection even if the update throws, and Using disposes the command.
        ''' </summary>
        Friend Shared Sub SetPersonLastUpdate(Person_ID As Guid)
            Using commd As DbCommand = Common.GetNewCommand("Update Person Set LastUpdate = GETUTCDATE(), LastUpdateBy = @PrincipalID WHERE ID = @Person_ID ", Common.GetNewConnection())
                commd.Parameters.Add(Common.CreateParameterWithValue("@Person_ID", DbDataType.UniqueIdentifier, 16, Person_ID))
                commd.Parameters.Add(Common.CreateParameterWithValue("@PrincipalID", DbDataType.UniqueIdentifier, 16, New Guid("afcba8ca-6327-4e6b-b7a5-dc04c7df884b")))
                Try
                    commd.Connection.Open()
                    commd.ExecuteNonQuery()
                Finally
                    commd.Connection.Close()
                End Try
            End Using
        End Sub

        ''' <summary>
        ''' Checks whether the credential with this hex can be enrolled into the site without a PIN
        ''' clash. When no non-deleted credential has the hex, or its PIN is 0, there is nothing to
        ''' check and it returns True. A clash with the site's master PIN, or with another
        ''' credential's PIN at that site, is logged with the site's name and returns False.
        ''' </summary>
        Private Shared Function CanEnrollSitePIN(site_ID As Guid, HexNumber As String, PersonName As String, CredentialNumber As String) As Boolean
            'validate PIN to insure we can continue
            Dim CredentialPin As Integer = Nothing
            Dim CredentialID As Guid = Guid.Empty
            Using connectCon = Common.GetNewConnection()
                Using cmd = Common.GetNewCommand("SELECT TOP 1 ID, PIN FROM [Credential] WHERE HexNumber = @HexNumber AND Deleted = 0", connectCon)
                    cmd.Parameters.Add(Common.CreateParameterWithValue("@HexNumber", DbDataType.NVarChar, 50, HexNumber))
                    connectCon.Open()
                    ' CloseConnection closes the connection when the reader is closed. SingleRow
                    ' matches the TOP 1 in the query.
                    Using r = cmd.ExecuteReader(CommandBehavior.SingleRow Or CommandBehavior.CloseConnection)
                        If r.HasRows Then
                            r.Read()
                            CredentialID = r("ID")
                            CredentialPin = r("PIN")
                        End If
                    End Using
                End Using
            End Using

            ' Assigning Nothing to an Integer gives 0, so a missing credential and a credential
            ' with PIN 0 both take this early True.
            If CredentialPin = 0 OrElse CredentialID.Equals(Guid.Empty) Then
                Return True
            End If

            ' The check is limited to this one site. The credential's own ID is passed so it is
            ' not counted against itself.
            If Site.IsMasterPIN(CredentialPin, New List(Of Guid) From {site_ID}) OrElse
                Credential.PINExists(CredentialPin, CredentialID, New List(Of Guid) From {site_ID}) Then
                Dim siteName As String = String.Empty
                Using connectCon = Common.GetNewConnection()
                    connectCon.Open()
                    siteName = Site.GetName(site_ID, connectCon)
                End Using
                ErrorManagement.LogError(String.Format("Unable to Enroll {0} ({1}) into site {2} due to PIN already in use", PersonName, CredentialNumber, siteName))
            Else
                Return True
            End If

            Return False
        End Function

        ''' <summary>
        ''' True when any settings row has SyncEnabled = 1. It returns False when the database is
        ''' marked unreachable, when OpenConnection fails, or when the query throws; an exception is
        ''' logged first.
        ''' </summary>
        Friend Shared Function IsSyncEnabled() As Boolean
            If Not DbExtensions.DatabaseState.CanConnect Then
                Return False
            End If
            Dim sql As String = "SELECT * FROM ADAgent WHERE SyncEnabled = 1"
            Try
                Using dbCon As DbConnection = Common.GetNewConnection()
                    Using dbCmd As DbCommand = Common.GetNewCommand(sql, dbCon)
                        If Not Common.OpenConnection(dbCon) Then Return False
                        Using r As DbDataReader = dbCmd.ExecuteReader()
                            Return r.HasRows
                        End Using
                    End Using
                End Using
            Catch ex As Exception
                ErrorManagement.LogError($"Unable to check if AD Agent sync is enabled{Environment.NewLine}{ex.ToString}")
            End Try
            Return False
        End Function

        ''' <summary>
        ''' True when some non-deleted AD-enabled site exists, or when the
        ''' EnforcePeopleSiteEnrollment setting is 0. In that second case any Site row satisfies the
        ''' OR, so an empty Site table still gives False. Errors and an unreachable database also
        ''' give False. CreateNewPersonWithSID uses this as its gate.
        ''' </summary>
        Friend Shared Function CheckPersonSiteRules() As Boolean
            Try
                Dim sql As String = "SELECT Top 1 [ID] from [Site] WHERE (Deleted=0 And ADAgent=1) OR (SELECT Top 1 EnforcePeopleSiteEnrollment from ApplicationSettings)=0"
                If DbExtensions.DatabaseState.CanConnect Then
                    Using dbCon As DbConnection = Common.GetNewConnection()
                        Using dbCmd As DbCommand = Common.GetNewCommand(sql, dbCon)
                            dbCon.Open()
                            Using r As DbDataReader = dbCmd.ExecuteReader()
                                Return r.HasRows
                            End Using
                        End Using
                    End Using
                End If
            Catch ex As Exception
                ErrorManagement.LogError($"Unable to check for AD Agent enabled sites:{ex.ToString}")
            End Try
            Return False
        End Function

#Region "OP-1881 Person New Credential Group and Site Update"

        ''' <summary>
        ''' Updates the groups and sites that are currently enrolled for the given credential (hex). 
        ''' </summary>
        ''' <param name="agent"></param>
        ''' <param name="Person_ID"></param>
        ''' <param name="User"></param>
        ''' <param name="CredentialNumber"></param>
        ''' <param name="siteLinks"></param>
        ''' <returns></returns>
        Public Shared Function UpdateIntegratedPerson(agent As Valvivio.ADAgent, Person_ID As Guid, User As DirectoryServices.DirectoryEntry, CredentialNumber As String, siteLinks As IEnumerable(Of String)) As Boolean
            ' success starts False and becomes True only after Commit returns.
            Dim success As Boolean = False
            Dim hasException As Boolean = False

            ' Sites and directory groups are each packed into their positional table types, as in
            ' the enrollment and credential methods above.
            Dim siteTbl As New DataTable
            siteTbl.Columns.Add("SiteID", GetType(String))
            For Each siteID As String In siteLinks
                Dim r As DataRow = siteTbl.NewRow
                r.SetField(0, siteID)
                siteTbl.Rows.Add(r)
            Next

            Dim groupTbl As New DataTable
            groupTbl.Columns.Add("Name", GetType(String))
            For Each group In agent.GetGroups(User)
                Dim r As DataRow = groupTbl.NewRow
                r.SetField(0, group)
                groupTbl.Rows.Add(r)
            Next

            Using trackEnrollmentCon = Common.GetNewConnection()
                trackEnrollmentCon.Open()
                Using trackEnrollmentTans = trackEnrollmentCon.BeginTransaction
                    Using dbCmd = trackEnrollmentTans.Connection.CreateCommand
                        dbCmd.CommandText = "sp_UpdateADIntegratedUser"
                        dbCmd.CommandType = System.Data.CommandType.StoredProcedure
                        dbCmd.Transaction = trackEnrollmentTans

                        dbCmd.Parameters.Add(Common.CreateParameterWithValue("@Person_ID", DbDataType.UniqueIdentifier, 16, Person_ID))
                        ' The credential is passed as the raw-hex form of its number, the form
                        ' CreateCredential stores in HexNumber.
                        dbCmd.Parameters.Add(Common.CreateParameterWithValue("@HexNumber", DbDataType.NVarChar, 50, Valvivio.Credential.FormatCredentialToRawHex(CredentialNumber, agent.CredentialType)))

                        Dim param As SqlParameter = dbCmd.CreateParameter
                        param.ParameterName = "@Groups"
                        param.TypeName = "NamesTable"
                        param.SqlDbType = SqlDbType.Structured
                        param.Direction = ParameterDirection.Input
                        param.Value = groupTbl
                        dbCmd.Parameters.Add(param)

                        param = dbCmd.CreateParameter
                        param.ParameterName = "@Sites"
                        param.TypeName = "CustomIDsTable"
                        param.SqlDbType = SqlDbType.Structured
                        param.Direction = ParameterDirection.Input
                        param.Value = siteTbl
                        dbCmd.Parameters.Add(param)

                        dbCmd.Parameters.Add(Common.CreateParameterWithValue("@MaxNumOfCreds", DbDataType.Int, 4, Global.Valvivio.EPlexDoor.MaxCredentialsPerLock))
                        dbCmd.Parameters.Add(Common.CreateParameterWithValue("@7900MaxNumOfCreds", DbDataType.Int, 4, Global.Valvivio.EPlexDoor.MaxCredntialsPer7900Lock))
                        dbCmd.Parameters.Add(Common.CreateParameterWithValue("@MaxGroups", DbDataType.Int, 4, agent.MaxGroups))
                        ' A procedure error is caught without being logged. It only sets
                        ' hasException, so Commit is skipped, disposing the transaction rolls it
                        ' back, and the method returns False.
                        Try
                            dbCmd.ExecuteNonQuery()
                        Catch ex As Exception
                            hasException = True
                        End Try
                    End Using
                    If Not hasException Then
                        ' A failed Commit also returns False rather than throwing.
                        Try
                            trackEnrollmentTans.Commit()
                            success = True
                        Catch ex As Exception
                            success = False
                        End Try
                    End If
                End Using
            End Using
            Return success
        End Function

        ''' <summary>
        ''' Updates the sites that are currently enrolled for all of the person's credentials.
        ''' </summary>
        ''' <param name="agent"></param>
        ''' <param name="Person_ID"></param>
        ''' <param name="User"></param>
        ''' <param name="siteLinks"></param>
        ''' <returns></returns>
        Public Shared Function UpdateIntegratedPerson(agent As Valvivio.ADAgent, Person_ID As Guid, User As DirectoryServices.DirectoryEntry, siteLinks As IEnumerable(Of String)) As Boolean
            Dim success As Boolean = False
            Dim hasException As Boolean = False

            Dim siteTbl As New DataTable
            siteTbl.Columns.Add("SiteID", GetType(String))
            For Each siteID As String In siteLinks
                Dim r As DataRow = siteTbl.NewRow
                r.SetField(0, siteID)
                siteTbl.Rows.Add(r)
            Next

            Dim groupTbl As New DataTable
            groupTbl.Columns.Add("Name", GetType(String))
            For Each group In agent.GetGroups(User)
                Dim r As DataRow = groupTbl.NewRow
                r.SetField(0, group)
                groupTbl.Rows.Add(r)
            Next

            Using trackEnrollmentCon = Common.GetNewConnection()
                trackEnrollmentCon.Open()
                Using trackEnrollmentTans = trackEnrollmentCon.BeginTransaction
                    Using dbCmd = trackEnrollmentTans.Connection.CreateCommand
                        dbCmd.CommandText = "sp_UpdateADIntegratedUserAllCredentials"
                        dbCmd.CommandType = System.Data.CommandType.StoredProcedure
                        dbCmd.Transaction = trackEnrollmentTans

                        dbCmd.Parameters.Add(Common.CreateParameterWithValue("@Person_ID", DbDataType.UniqueIdentifier, 16, Person_ID))

                        Dim param As SqlParameter = dbCmd.CreateParameter
                        param.ParameterName = "@Groups"
                        param.TypeName = "NamesTable"
                        param.SqlDbType = SqlDbType.Structured
                        param.Direction = ParameterDirection.Input
                        param.Value = groupTbl
                        dbCmd.Parameters.Add(param)

                        param = dbCmd.CreateParameter
                        param.ParameterName = "@Sites"
                        param.TypeName = "CustomIDsTable"
                        param.SqlDbType = SqlDbType.Structured
                        param.Direction = ParameterDirection.Input
                        param.Value = siteTbl
                        dbCmd.Parameters.Add(param)

                        dbCmd.Parameters.Add(Common.CreateParameterWithValue("@MaxNumOfCreds", DbDataType.Int, 4, Global.Valvivio.EPlexDoor.MaxCredentialsPerLock))
                        dbCmd.Parameters.Add(Common.CreateParameterWithValue("@7900MaxNumOfCreds", DbDataType.Int, 4, Global.Valvivio.EPlexDoor.MaxCredntialsPer7900Lock))
                        dbCmd.Parameters.Add(Common.CreateParameterWithValue("@MaxGroups", DbDataType.Int, 4, agent.MaxGroups))
                        ' As in the single-credential overload, a procedure error leaves the
                        ' transaction uncommitted, and disposing it rolls it back.
                        Try
                            dbCmd.ExecuteNonQuery()
                        Catch ex As Exception
                            hasException = True
                        End Try
                    End Using
                    If Not hasException Then
                        Try
                            trackEnrollmentTans.Commit()
                            success = True
                        Catch ex As Exception
                            success = False
                        End Try
                    End If
                End Using
            End Using
            Return success
        End Function

#End Region


    End Class
End Namespace
