' Loads, caches and saves access-template rows for one site at a time, and lists the templates a
' person reaches in a site. One shared adapter is built when the class is first used, with a
' site-filtered SELECT and stored procedures for insert, update and delete. Populate reads a
' site's rows into a scratch table, raises events for rows that appeared or vanished on the
' server, and merges only rows whose RowVersion is newer than the newest cached one.
' GetJalvaroAccessTemplates calls Populate before wrapping rows, while the save and edit methods
' pass rows to shared helpers along with this table name or adapter.
Imports System.Data.Common
Imports System.Linq.Expressions

Namespace DAL


    Friend Class JalvaroAccessTemplate

        Private Shared tableName As String = "JalvaroAccessTemplate"
        Private Shared table As DataTable
        ''' <summary>
        ''' Shared field initializers run before the body of Shared Sub New, so the adapter exists
        ''' before the table schema is filled.
        ''' </summary>
        Private Shared theAdapter As DbDataAdapter = CreateJalvaroAccessTemplateDataAdapter()

        Public Shared Event RowAddedEvent(row As DataRow, e As EventArgs)
        Public Shared Event RowDeletedEvent(id As Guid, e As EventArgs)
        ''' <summary>
        ''' Receives a detached copy of a locally modified row that is about to be removed because
        ''' the server no longer returns it.
        ''' </summary>
        Public Shared Event ModifiedRowDeletedEvent(row As DataRow)


        Shared Sub New()
            table = CreateTableAndFillSchema(tableName)
        End Sub

        Private Shared Function CreateJalvaroAccessTemplateDataAdapter() As DbDataAdapter
            ' The select command.

            ' Create instances of the DataAdapter and all DbCommands
            Dim adapter As DbDataAdapter = GetNewDataAdapter()
            Dim insertCommand As DbCommand = GetNewCommand()
            Dim updateCommand As DbCommand = GetNewCommand()
            Dim deleteCommand As DbCommand = GetNewCommand()

            ' =================== Select command ================================
            Dim selectCommand As DbCommand
            selectCommand = GetNewCommand()
            ' Each fill is limited to the site bound to @Site_ID, which is what lets Populate
            ' treat a missing ID as deleted on the server.
            selectCommand.CommandText = "SELECT * FROM JalvaroAccessTemplate WHERE Site_ID = @Site_ID Order By Name "
            selectCommand.Connection = GetNewConnection()
            'Site_ID
            selectCommand.Parameters.Add(CreateParameter("@Site_ID", Enums.DbDataType.UniqueIdentifier, 16, "Site_ID", DataRowVersion.Current, False, ParameterDirection.Input))

            adapter.SelectCommand = selectCommand


            ' =================== Insert command ================================
            insertCommand.CommandText = "InsertJalvaroAccessTemplate"
            insertCommand.CommandType = CommandType.StoredProcedure

            'ID
            insertCommand.Parameters.Add(CreateParameter("@ID", Enums.DbDataType.UniqueIdentifier, 16, "ID", DataRowVersion.Current, False, ParameterDirection.Input))
            'Site_ID
            insertCommand.Parameters.Add(CreateParameter("@Site_ID", Enums.DbDataType.UniqueIdentifier, 16, "Site_ID", DataRowVersion.Current, False, ParameterDirection.Input))
            'Name
            insertCommand.Parameters.Add(CreateParameter("@Name", Enums.DbDataType.NVarChar, 50, "Name", DataRowVersion.Current, False, ParameterDirection.Input))
            'SecurityLevel
            insertCommand.Parameters.Add(CreateParameter("@SecurityLevel", Enums.DbDataType.Int, 4, "SecurityLevel", DataRowVersion.Current, False, ParameterDirection.Input))
            'LastUpdate
            insertCommand.Parameters.Add(CreateParameter("@LastUpdate", Enums.DbDataType.DateTime, 8, "LastUpdate", DataRowVersion.Current, False, ParameterDirection.Input))
            'LastUpdateBy
            insertCommand.Parameters.Add(CreateParameter("@LastUpdateBy", Enums.DbDataType.UniqueIdentifier, 16, "LastUpdateBy", DataRowVersion.Current, False, ParameterDirection.Input))

            adapter.InsertCommand = insertCommand


            ' ================== Update command =================================
            updateCommand.CommandText = "UpdateJalvaroAccessTemplate"
            updateCommand.CommandType = CommandType.StoredProcedure

            'Site_ID
            updateCommand.Parameters.Add(CreateParameter("@Site_ID", Enums.DbDataType.UniqueIdentifier, 16, "Site_ID", DataRowVersion.Current, False, ParameterDirection.Input))
            'Name
            updateCommand.Parameters.Add(CreateParameter("@Name", Enums.DbDataType.NVarChar, 50, "Name", DataRowVersion.Current, False, ParameterDirection.Input))
            'SecurityLevel
            updateCommand.Parameters.Add(CreateParameter("@SecurityLevel", Enums.DbDataType.Int, 4, "SecurityLevel", DataRowVersion.Current, False, ParameterDirection.Input))
            'LastUpdate
            updateCommand.Parameters.Add(CreateParameter("@LastUpdate", Enums.DbDataType.DateTime, 8, "LastUpdate", DataRowVersion.Current, False, ParameterDirection.Input))
            'LastUpdateBy
            updateCommand.Parameters.Add(CreateParameter("@LastUpdateBy", Enums.DbDataType.UniqueIdentifier, 16, "LastUpdateBy", DataRowVersion.Current, False, ParameterDirection.Input))
            'Original_ID
            updateCommand.Parameters.Add(CreateParameter("@Original_ID", Enums.DbDataType.UniqueIdentifier, 16, "ID", DataRowVersion.Original, False, ParameterDirection.Input))
            'Original_RowVersion
            updateCommand.Parameters.Add(CreateParameter("@Original_RowVersion", Enums.DbDataType.Image, 8, "RowVersion", DataRowVersion.Original, False, ParameterDirection.Input))
            adapter.UpdateCommand = updateCommand


            ' ================== Delete command =================================
            deleteCommand.CommandText = "sp_DeleteJalvaroAccessTemplate"
            deleteCommand.CommandType = CommandType.StoredProcedure
            ' Allows the delete procedure up to 300 seconds before the command times out.
            deleteCommand.CommandTimeout = 300
            'ID
            deleteCommand.Parameters.Add(CreateParameter("@ID", Enums.DbDataType.UniqueIdentifier, 16, "ID", DataRowVersion.Original, False, ParameterDirection.Input))


            adapter.DeleteCommand = deleteCommand

            Return adapter
        End Function

        Public Shared Sub Populate(siteID As Guid,
                                    Optional keepChanges As Boolean = False,
                                    Optional modifiedIDs As List(Of Guid) = Nothing)

            If Not DatabaseState.CanConnect Then Return
            ' An empty column list means the schema was never loaded; if loading it fails, nothing
            ' is fetched.
            If table.Columns.Count = 0 AndAlso Not FillSchema(table) Then Return

            ' Clone copies the columns and primary key but no rows, so Rows.Find works on the
            ' scratch table and fetched data stays apart from the cache until the merge.
            Dim tempTable As DataTable = ds.Tables(tableName).Clone

            ' The select command, its parameter and its connection are shared by every call, so
            ' concurrent refreshes must not overlap.
            SyncLock theAdapter.SelectCommand
                theAdapter.SelectCommand.Parameters("@Site_ID").Value = siteID
                Try
                    theAdapter.SelectCommand.Connection.Open()
                Catch ex As Exception
                    ErrorManagement.LogError(ex.ToString)
                    ' Clearing the flag makes later Populate calls return at the first check
                    ' instead of retrying the connection.
                    DatabaseState.CanConnect = False
                    Exit Sub
                End Try
                Try
                    theAdapter.Fill(tempTable)
                Finally
                    theAdapter.SelectCommand.Connection.Close()
                End Try
            End SyncLock

            ' The query is deferred and runs again at each enumeration, so code after the removal
            ' loop no longer sees the removed rows.
            Dim currentRows = ds.Tables(tableName).AsEnumerable.Where(Function(row) row.RowState <> DataRowState.Deleted AndAlso Equals(row("Site_ID"), siteID)).Select(Function(row) row)

            If keepChanges Then
                If modifiedIDs IsNot Nothing AndAlso modifiedIDs.Count > 0 Then
                    ' ToArray takes a snapshot before any rows are removed below.
                    For Each modifiedRow In currentRows.Where(Function(row) modifiedIDs.Contains(CType(row("ID"), Guid))).ToArray
                        If tempTable.Rows.Find(modifiedRow("ID")) Is Nothing Then
                            ' The row is copied because the removal loop below takes the original
                            ' out of the table; the copy is never added to it.
                            Dim newRow As DataRow = ds.Tables(tableName).NewRow
                            For Each col As DataColumn In ds.Tables(tableName).Columns
                                newRow(col) = modifiedRow(col)
                            Next
                            RaiseEvent ModifiedRowDeletedEvent(newRow)
                        End If
                    Next
                End If
            End If

            ' Now we need to remove any rows that are in the dataset but aren't present in the new table.
            For Each removeRow In currentRows.ToArray
                ' Locally added rows are skipped because they are not yet on the server.
                ' Rows.Remove drops the row without leaving a pending deletion for Save.
                If tempTable.Rows.Find(removeRow("ID")) Is Nothing And Not removeRow.RowState = DataRowState.Added Then
                    RaiseEvent RowDeletedEvent(CType(removeRow("ID"), Guid), New EventArgs)
                    SyncLock ds.Tables(tableName)
                    ds.Tables(tableName).Rows.Remove(removeRow)
                    End SyncLock
                End If
            Next

            ' Computed after the removals, because currentRows runs again here and no longer
            ' includes the removed rows.
            Dim maxRowVersion As Long = Common.GetMaxRowVersion(currentRows)

            ' Only rows newer than anything cached are processed. For example, if the cached
            ' maximum is 1000 and the server returns versions 998 and 1005, only the 1005 row is
            ' kept.
            Dim modifiedRows As New List(Of DataRow)(tempTable.AsEnumerable.Where(Function(r) TimestampOperators.Compare(r("RowVersion"), maxRowVersion) > 0))
            Dim unchangedModifiedRows As New List(Of DataRow)

            ' Rows existing in the temp table but not the original table are new
            For Each tempRow In modifiedRows.ToArray
                Dim newId = CType(tempRow("ID"), Guid)
                Dim existing As DataRow = currentRows.FirstOrDefault(Function(x) Equals(x("ID"), newId))

                ' No cached row with this ID means it is new. The event fires before the merge and
                ' passes the scratch-table row.
                If existing Is Nothing Then
                    ' Existing row is not in the original data set - it's new.
                    RaiseEvent RowAddedEvent(tempRow, New EventArgs)
                ElseIf keepChanges AndAlso existing.RowState = DataRowState.Unchanged Then
                    ' Existing row is in the original data set.
                    ' If the entry hasn't been modified, we're OK to update
                    unchangedModifiedRows.Add(tempRow)
                    ' Taking it out of modifiedRows means the second merge does not process it
                    ' again.
                    modifiedRows.Remove(tempRow)
                End If
            Next

            SyncLock ds.Tables(tableName)
                ' preserveChanges False lets server values overwrite rows that have no local
                ' edits.
                If unchangedModifiedRows.Count > 0 Then ds.Merge(unchangedModifiedRows.ToArray, False, MissingSchemaAction.Ignore)
                ' When keepChanges is True, rows left here are new or locally edited; Merge then
                ' keeps the local current values and updates only their original values. When it
                ' is False, server values overwrite all of them.
                If modifiedRows.Count > 0 Then ds.Merge(modifiedRows.ToArray, keepChanges, MissingSchemaAction.Ignore)
            End SyncLock

        End Sub

        Public Shared Function GetJalvaroAccessTemplates(site As Valvivio.Site) As IEnumerable(Of Valvivio.JalvaroAccessTemplate)

            ' Populate runs with keepChanges False, so any fetched row newer than the cache
            ' overwrites local edits.
            Populate(site.ID)

            ' The result is a deferred query, so rows are read and wrapped each time the caller
            ' enumerates it.
            Return (From row In ds.Tables(tableName).Rows
                    Where row.RowState <> DataRowState.Deleted AndAlso CType(row("Site_ID"), Guid) = site.ID
                    Select New Valvivio.JalvaroAccessTemplate(row, site))
        End Function


        Public Shared Function Create() As DataRow
            Return CreateRow(tableName)
        End Function

        Public Shared Sub Add(row As DataRow)
            AddRow(row, tableName)
        End Sub

        Public Shared Sub Delete(row As DataRow)
            DeleteRow(row)
        End Sub

        Public Shared Sub Save(row As DataRow, transaction As DbTransaction)
            Common.Save(row, theAdapter, transaction)
        End Sub

        Public Shared Sub Save(rows() As DataRow, transaction As DbTransaction)
            Common.Save(rows, theAdapter, transaction)
        End Sub

        Public Shared Sub AcceptChanges(row As DataRow)
            Common.AcceptChanges(row)
        End Sub

        Public Shared Sub AcceptChanges(rows() As DataRow)
            Common.AcceptChanges(rows)
        End Sub

        Public Shared Function Find(ID As Guid) As DataRow
            ' Looks the row up by the table's primary key and returns Nothing when that ID is not
            ' cached.
            Return ds.Tables(tableName).Rows.Find(ID)
        End Function

        Public Shared Function GetMaxRowVersion(siteID As Guid) As Long
            Return Common.GetMaxRowVersion(tableName, "Site_ID", siteID)
        End Function

        Friend Shared Function JalvaroPersonAccessTemplatesInSite(personID As Guid, siteID As Guid, transaction As DbTransaction) As DataTable

            ' DISTINCT collapses duplicates when one person reaches the same template through
            ' several credentials or groups. Deleted and inactive credentials give no access.
            Dim query As String = "SELECT DISTINCT JalvaroAccessTemplate.* " &
                    "FROM JalvaroAccessTemplate " &
                    "INNER Join [Group] grp ON grp.JalvaroAccessTemplate_ID = JalvaroAccessTemplate.ID " &
                    "INNER JOIN CredentialSiteGroups csg ON csg.Group_ID = grp.ID " &
                    "INNER JOIN [Credential] ON [Credential].ID = csg.Credential_ID " &
                    "INNER JOIN PersonCredentials ON PersonCredentials.Credential_ID = [Credential].ID " &
                    "WHERE JalvaroAccessTemplate.Site_ID = @Site_ID " &
                    "AND PersonCredentials.Person_ID = @Person_ID " &
                    "AND [Credential].Deleted = 0 AND [Credential].IsActive = 1"

            'Create template from table schema
            Dim table As New DataTable

            ' Runs on the transaction's connection, which must already be open, so the read sees
            ' changes not yet committed in that transaction.
            Using command As DbCommand = GetNewCommand(query, transaction.Connection)
                command.Parameters.Add(CreateParameterWithValue("@Site_ID", Enums.DbDataType.UniqueIdentifier, 16, siteID))
                command.Parameters.Add(CreateParameterWithValue("@Person_ID", Enums.DbDataType.UniqueIdentifier, 16, personID))
                command.Transaction = transaction
                Using reader As DbDataReader = command.ExecuteReader
                    ' Load takes its schema from the reader into a new table that is not part of
                    ' the cached data; this local table hides the shared field of the same name.
                    table.Load(reader)
                End Using
            End Using

            Return table
        End Function


    End Class

End Namespace
