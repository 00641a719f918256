' Loads and saves scheduled-task rows kept in the shared DataSet table named ScheduledTask,
' through one shared data adapter built when the class is first used. Populate reads every row
' whose Type is not 0 into a scratch copy of the table. It then removes local rows the database no
' longer returns and merges in only fetched rows whose RowVersion is newer than any held locally,
' raising events for added, deleted and locally edited rows that have vanished. GetScheduledTasks
' refreshes first and then wraps rows as task objects, while Save pushes rows through the adapter
' inside the caller's transaction. Populate never fetches Type 0 rows; UpdateDatabaseLocation
' writes them directly with its own command.
Imports System.Data.Common
Imports System.Threading
Imports Base_Class_Library
Imports Valvivio.Enums
Imports VistaDB

Namespace DAL
    Friend Class ScheduledTask

        ''' <summary>
        ''' Used as the key for the shared DataSet table and for building the schema.
        ''' </summary>
        Private Shared ReadOnly tableName As String = "ScheduledTask"
        ''' <summary>
        ''' Built in the shared constructor; Populate and GetScheduledTasks take zero columns to
        ''' mean the schema has not loaded yet.
        ''' </summary>
        Private Shared ReadOnly table As DataTable
        ''' <summary>
        ''' VB runs shared field initializers before the Shared Sub New body, so the adapter exists
        ''' before the schema table is built. Every caller shares this adapter, including the single
        ''' connection on its select command.
        ''' </summary>
        Private Shared ReadOnly theAdapter As DbDataAdapter = CreateDataAdapter()

        ''' <summary>
        ''' Builds a text SELECT for rows with a nonzero Type, stored procedures for insert and
        ''' update, and a text DELETE. Only the select command gets a connection here.
        ''' </summary>
        Private Shared Function CreateDataAdapter() As DbDataAdapter
            Dim da As DbDataAdapter = GetNewDataAdapter()
            Dim selCmd As DbCommand = GetNewCommand()
            Dim insertCmd As DbCommand = GetNewCommand()
            Dim updateCmd As DbCommand = GetNewCommand()
            Dim deleteCmd As DbCommand = GetNewCommand()

            selCmd.Connection = GetNewConnection()
            ' Type 0 rows are filtered out here, so no refresh ever brings them into the local
            ' table.
            selCmd.CommandText = "SELECT * FROM ScheduledTask WHERE Type <> 0"
            da.SelectCommand = selCmd

            'set up the insert command
            insertCmd.CommandText = "InsertScheduledTask"
            insertCmd.CommandType = CommandType.StoredProcedure
            ' Insert sends each column's current value by column name. RowVersion is not among the
            ' parameters, so the row supplies none on insert.
            insertCmd.Parameters.Add(CreateParameter("@ID", DbDataType.UniqueIdentifier, 16, "ID", DataRowVersion.Current, False, ParameterDirection.Input))
            insertCmd.Parameters.Add(CreateParameter("@Type", DbDataType.Int, 4, "Type", DataRowVersion.Current, False, ParameterDirection.Input))
            insertCmd.Parameters.Add(CreateParameter("@Name", DbDataType.NVarChar, 50, "Name", DataRowVersion.Current, False, ParameterDirection.Input))
            insertCmd.Parameters.Add(CreateParameter("@Location", DbDataType.NVarChar, 255, "Location", DataRowVersion.Current, False, ParameterDirection.Input))
            insertCmd.Parameters.Add(CreateParameter("@TransactionReport_ID", DbDataType.UniqueIdentifier, 16, "TransactionReport_ID", DataRowVersion.Current, False, ParameterDirection.Input))
            insertCmd.Parameters.Add(CreateParameter("@Email", DbDataType.NVarChar, -1, "Email", DataRowVersion.Current, False, ParameterDirection.Input))
            insertCmd.Parameters.Add(CreateParameter("@Monday", DbDataType.Bit, 1, "Monday", DataRowVersion.Current, False, ParameterDirection.Input))
            insertCmd.Parameters.Add(CreateParameter("@Tuesday", DbDataType.Bit, 1, "Tuesday", DataRowVersion.Current, False, ParameterDirection.Input))
            insertCmd.Parameters.Add(CreateParameter("@Wednesday", DbDataType.Bit, 1, "Wednesday", DataRowVersion.Current, False, ParameterDirection.Input))
            insertCmd.Parameters.Add(CreateParameter("@Thursday", DbDataType.Bit, 1, "Thursday", DataRowVersion.Current, False, ParameterDirection.Input))
            insertCmd.Parameters.Add(CreateParameter("@Friday", DbDataType.Bit, 1, "Friday", DataRowVersion.Current, False, ParameterDirection.Input))
            insertCmd.Parameters.Add(CreateParameter("@Saturday", DbDataType.Bit, 1, "Saturday", DataRowVersion.Current, False, ParameterDirection.Input))
            insertCmd.Parameters.Add(CreateParameter("@Sunday", DbDataType.Bit, 1, "Sunday", DataRowVersion.Current, False, ParameterDirection.Input))
            insertCmd.Parameters.Add(CreateParameter("@BackupTime", DbDataType.DateTime, 8, "BackupTime", DataRowVersion.Current, False, ParameterDirection.Input))
            insertCmd.Parameters.Add(CreateParameter("@DeleteDays", DbDataType.Int, 4, "DeleteDays", DataRowVersion.Current, False, ParameterDirection.Input))
            insertCmd.Parameters.Add(CreateParameter("@PurgeEventsDays", DbDataType.Int, 4, "PurgeEventsDays", DataRowVersion.Current, False, ParameterDirection.Input))
            insertCmd.Parameters.Add(CreateParameter("@PurgeLogsDays", DbDataType.Int, 4, "PurgeLogsDays", DataRowVersion.Current, False, ParameterDirection.Input))
            insertCmd.Parameters.Add(CreateParameter("@PurgeVisitsDays", DbDataType.Int, 4, "PurgeVisitsDays", DataRowVersion.Current, False, ParameterDirection.Input))
            insertCmd.Parameters.Add(CreateParameter("@CompressDatabase", DbDataType.Bit, 1, "CompressDatabase", DataRowVersion.Current, False, ParameterDirection.Input))
            insertCmd.Parameters.Add(CreateParameter("@Active", DbDataType.Bit, 1, "Active", DataRowVersion.Current, False, ParameterDirection.Input))
            insertCmd.Parameters.Add(CreateParameter("@ReportFormat", DbDataType.Int, 4, "ReportFormat", DataRowVersion.Current, False, ParameterDirection.Input))
            insertCmd.Parameters.Add(CreateParameter("@CreatedBy", DbDataType.UniqueIdentifier, 16, "CreatedBy", DataRowVersion.Current, False, ParameterDirection.Input))
            insertCmd.Parameters.Add(CreateParameter("@SecurityLevel", DbDataType.Int, 4, "SecurityLevel", DataRowVersion.Current, False, ParameterDirection.Input))
            insertCmd.Parameters.Add(CreateParameter("@LastUpdate", DbDataType.DateTime, 8, "LastUpdate", DataRowVersion.Current, False, ParameterDirection.Input))
            insertCmd.Parameters.Add(CreateParameter("@LastUpdateBy", DbDataType.UniqueIdentifier, 16, "LastUpdateBy", DataRowVersion.Current, False, ParameterDirection.Input))
            da.InsertCommand = insertCmd

            'set up the update command
            updateCmd.CommandText = "UpdateScheduledTask"
            updateCmd.CommandType = CommandType.StoredProcedure
            ' Same list as the insert except that ID is not sent as a current value, so this
            ' command cannot write an edited ID.
            updateCmd.Parameters.Add(CreateParameter("@Type", DbDataType.Int, 4, "Type", DataRowVersion.Current, False, ParameterDirection.Input))
            updateCmd.Parameters.Add(CreateParameter("@Name", DbDataType.NVarChar, 50, "Name", DataRowVersion.Current, False, ParameterDirection.Input))
            updateCmd.Parameters.Add(CreateParameter("@Location", DbDataType.NVarChar, 255, "Location", DataRowVersion.Current, False, ParameterDirection.Input))
            updateCmd.Parameters.Add(CreateParameter("@TransactionReport_ID", DbDataType.UniqueIdentifier, 16, "TransactionReport_ID", DataRowVersion.Current, False, ParameterDirection.Input))
            updateCmd.Parameters.Add(CreateParameter("@Email", DbDataType.NVarChar, -1, "Email", DataRowVersion.Current, False, ParameterDirection.Input))
            updateCmd.Parameters.Add(CreateParameter("@Monday", DbDataType.Bit, 1, "Monday", DataRowVersion.Current, False, ParameterDirection.Input))
            updateCmd.Parameters.Add(CreateParameter("@Tuesday", DbDataType.Bit, 1, "Tuesday", DataRowVersion.Current, False, ParameterDirection.Input))
            updateCmd.Parameters.Add(CreateParameter("@Wednesday", DbDataType.Bit, 1, "Wednesday", DataRowVersion.Current, False, ParameterDirection.Input))
            updateCmd.Parameters.Add(CreateParameter("@Thursday", DbDataType.Bit, 1, "Thursday", DataRowVersion.Current, False, ParameterDirection.Input))
            updateCmd.Parameters.Add(CreateParameter("@Friday", DbDataType.Bit, 1, "Friday", DataRowVersion.Current, False, ParameterDirection.Input))
            updateCmd.Parameters.Add(CreateParameter("@Saturday", DbDataType.Bit, 1, "Saturday", DataRowVersion.Current, False, ParameterDirection.Input))
            updateCmd.Parameters.Add(CreateParameter("@Sunday", DbDataType.Bit, 1, "Sunday", DataRowVersion.Current, False, ParameterDirection.Input))
            updateCmd.Parameters.Add(CreateParameter("@BackupTime", DbDataType.DateTime, 8, "BackupTime", DataRowVersion.Current, False, ParameterDirection.Input))
            updateCmd.Parameters.Add(CreateParameter("@DeleteDays", DbDataType.Int, 4, "DeleteDays", DataRowVersion.Current, False, ParameterDirection.Input))
            updateCmd.Parameters.Add(CreateParameter("@PurgeEventsDays", DbDataType.Int, 4, "PurgeEventsDays", DataRowVersion.Current, False, ParameterDirection.Input))
            updateCmd.Parameters.Add(CreateParameter("@PurgeLogsDays", DbDataType.Int, 4, "PurgeLogsDays", DataRowVersion.Current, False, ParameterDirection.Input))
            updateCmd.Parameters.Add(CreateParameter("@PurgeVisitsDays", DbDataType.Int, 4, "PurgeVisitsDays", DataRowVersion.Current, False, ParameterDirection.Input))
            updateCmd.Parameters.Add(CreateParameter("@CompressDatabase", DbDataType.Bit, 1, "CompressDatabase", DataRowVersion.Current, False, ParameterDirection.Input))
            updateCmd.Parameters.Add(CreateParameter("@Active", DbDataType.Bit, 1, "Active", DataRowVersion.Current, False, ParameterDirection.Input))
            updateCmd.Parameters.Add(CreateParameter("@ReportFormat", DbDataType.Int, 4, "ReportFormat", DataRowVersion.Current, False, ParameterDirection.Input))
            updateCmd.Parameters.Add(CreateParameter("@CreatedBy", DbDataType.UniqueIdentifier, 16, "CreatedBy", DataRowVersion.Current, False, ParameterDirection.Input))
            updateCmd.Parameters.Add(CreateParameter("@SecurityLevel", DbDataType.Int, 4, "SecurityLevel", DataRowVersion.Current, False, ParameterDirection.Input))
            updateCmd.Parameters.Add(CreateParameter("@LastUpdate", DbDataType.DateTime, 8, "LastUpdate", DataRowVersion.Current, False, ParameterDirection.Input))
            updateCmd.Parameters.Add(CreateParameter("@LastUpdateBy", DbDataType.UniqueIdentifier, 16, "LastUpdateBy", DataRowVersion.Current, False, ParameterDirection.Input))
            ' Key and RowVersion come from the Original version, the values as last loaded or
            ' accepted, not as edited locally.
            updateCmd.Parameters.Add(CreateParameter("@Original_ID", DbDataType.UniqueIdentifier, 16, "ID", DataRowVersion.Original, False, ParameterDirection.Input))
            updateCmd.Parameters.Add(CreateParameter("@Original_RowVersion", DbDataType.Image, 8, "RowVersion", DataRowVersion.Original, False, ParameterDirection.Input))
            da.UpdateCommand = updateCmd

            'set up the delete command
            deleteCmd.CommandText = "DELETE FROM ScheduledTask WHERE ID = @Original_ID"
            ' A Deleted row keeps only its Original version, so the key has to be read from it.
            deleteCmd.Parameters.Add(CreateParameter("@Original_ID", DbDataType.UniqueIdentifier, 16, "ID", DataRowVersion.Original, False, ParameterDirection.Input))
            da.DeleteCommand = deleteCmd

            Return da

        End Function

        Shared Sub New()
            ' If the table ends up with no columns, Populate calls FillSchema again before each
            ' refresh.
            table = CreateTableAndFillSchema(tableName)
        End Sub

        ''' <summary>
        ''' With keepChanges, rows edited locally keep their edits and vanished rows listed in
        ''' modifiedIDs are reported first; without it, fetched data overwrites local edits.
        ''' </summary>
        Friend Shared Sub Populate(Optional ByVal keepChanges As Boolean = False, Optional ByVal modifiedIDs As List(Of Guid) = Nothing)
            ' Returns quietly once the database has been flagged unreachable; a failed open below
            ' sets that flag.
            If Not DbExtensions.DatabaseState.CanConnect Then Exit Sub
            If table.Columns.Count = 0 AndAlso Not FillSchema(table) Then Exit Sub

            ' Clone copies the structure, including the primary key that Rows.Find needs, but no
            ' data, so tempDt holds exactly what the query returns.
            Dim tempDt As DataTable = Common.ds.Tables(tableName).Clone()
            ' Locking the shared select command serializes refreshes, so its one connection is
            ' never opened twice at the same time.
            SyncLock theAdapter.SelectCommand
                Try
                    ' On failure the error is logged, the database is flagged unreachable and
                    ' local data is left untouched.
                    theAdapter.SelectCommand.Connection.Open()
                Catch ex As Exception
                    ErrorManagement.LogError(ex.ToString())
                    DbExtensions.DatabaseState.CanConnect = False
                    Return
                End Try
                Try
                    theAdapter.Fill(tempDt)
                Finally
                    ' Runs even when Fill throws; that exception still propagates after the close.
                    theAdapter.SelectCommand.Connection.Close()
                End Try
            End SyncLock

            ' A deferred query over the live table. Each later enumeration sees the rows as they
            ' are at that moment, so removals in the loop below change the maximum RowVersion
            ' computed after it.
            Dim rows As IEnumerable(Of DataRow) = Common.ds.Tables(tableName).AsEnumerable().Select(Function(row) row)

            ' Runs only when keepChanges is set and at least one ID is supplied; an empty or
            ' Nothing list skips it.
            If keepChanges AndAlso modifiedIDs IsNot Nothing AndAlso modifiedIDs.Count > 0 Then
                ' Deleted rows are excluded because reading ID from them would throw. ToArray
                ' takes a snapshot before any rows are removed.
                For Each row As DataRow In rows.Where(Function(rw) rw.RowState <> DataRowState.Deleted AndAlso modifiedIDs.Contains(CType(rw("ID"), Guid))).ToArray
                    If tempDt.Rows.Find(row("ID")) Is Nothing Then
                        ' Copies every column into a new detached row, so handlers still get the
                        ' local values after the original row is removed below.
                        Dim backupRow As DataRow = Common.ds.Tables(tableName).NewRow()
                        For Each dc As DataColumn In Common.ds.Tables(tableName).Columns
                            backupRow(dc) = row(dc)
                        Next
                        RaiseEvent ModifiedRowDeletedEvent(backupRow)
                    End If
                Next
            End If

            ' ToArray is required because rows are removed from this same table during the loop.
            For Each row As DataRow In rows.ToArray()
                ' Reading the Default version of a Deleted row throws, so its Original ID is used
                ' instead.
                Dim idVersion As DataRowVersion = If(row.RowState = DataRowState.Deleted, DataRowVersion.Original, DataRowVersion.Default)
                ' Added rows exist only locally and are kept. Any other row the fetch did not
                ' return is removed, even if it has edits. For example, a Modified row missing
                ' from tempDt is reported above when keepChanges applies and is then removed here.
                If tempDt.Rows.Find(row("ID", idVersion)) Is Nothing And Not row.RowState = DataRowState.Added Then
                    RaiseEvent RowDeletedEvent(CType(row("ID", idVersion), System.Guid), New System.EventArgs)
                    SyncLock Common.ds.Tables(tableName)
                    Common.ds.Tables(tableName).Rows.Remove(row)
                    End SyncLock
                End If
            Next

            ' Computed over the table as it stands after the removals above.
            Dim maxRowVersion As Long = Common.GetMaxRowVersion(rows)

            ' Only fetched rows newer than the local maximum are merged. For example, a local
            ' maximum of 500 with fetched RowVersions 480 and 510 leaves only the 510 row, and the
            ' 480 row is not merged even if the local values differ.
            Dim result As New List(Of DataRow)(tempDt.AsEnumerable().Where(Function(r) TimestampOperators.Compare(r("RowVersion"), maxRowVersion) > 0))
            Dim movedRows As New List(Of DataRow)
            For Each row As DataRow In result.ToArray()
                Dim tempID As Guid = CType(row("ID"), Guid)
                ' Matches on the ID from the version that Common.LoadedVersion picks for each
                ' local row.
                Dim matchingRow = rows.FirstOrDefault(Function(x) Equals(x("ID", Common.LoadedVersion(x)), tempID))

                ' A row with no local match stays in result, so the merge below adds it.
                If matchingRow Is Nothing Then
                    RaiseEvent RowAddedEvent(row, New System.EventArgs)
                ElseIf keepChanges AndAlso matchingRow.RowState = DataRowState.Unchanged Then
                    movedRows.Add(row)
                    result.Remove(row)
                End If
            Next

            SyncLock Common.ds.Tables(tableName)
                If movedRows.Count > 0 Then
                    ' preserveChanges False replaces both the current and original values of these
                    ' unchanged rows.
                    Common.ds.Merge(movedRows.ToArray, False, MissingSchemaAction.Ignore)
                End If
                ' With keepChanges True, local rows that have edits keep their current values and
                ' take the fetched values as their original ones. With keepChanges False, every
                ' fetched row overwrites local edits.
                If result.Count > 0 Then Common.ds.Merge(result.ToArray(), keepChanges, MissingSchemaAction.Ignore)
            End SyncLock
        End Sub

        ''' <summary>
        ''' Refreshes before reading. The sequence is deferred: rows are wrapped only when it is
        ''' enumerated, and deleted rows are skipped. An unloaded schema yields an empty sequence
        ''' instead of an error.
        ''' </summary>
        Public Shared Function GetScheduledTasks() As IEnumerable(Of Global.Valvivio.ScheduledTask)
            Populate()
            Dim result As IEnumerable(Of Global.Valvivio.ScheduledTask)

            If table.Columns.Count = 0 Then
                result = Enumerable.Empty(Of Global.Valvivio.ScheduledTask)()
            Else
                result = Common.ds.Tables(tableName).AsEnumerable().Where(Function(row) row.RowState <> DataRowState.Deleted).[Select](Function(row) New Global.Valvivio.ScheduledTask(row))
            End If

            Return result
        End Function

#Region "Basic Table Structure"
        Public Shared Event RowAddedEvent(ByVal row As DataRow, ByVal e As EventArgs)
        Public Shared Event RowDeletedEvent(ByVal id As Guid, ByVal e As EventArgs)
        Public Shared Event ModifiedRowDeletedEvent(ByVal row As DataRow)
#End Region

#Region "Standard Shared Methods"
        Public Shared Function Create() As DataRow
            Return CreateRow(tableName)
        End Function
        Public Shared Sub Add(row As DataRow)
            AddRow(row, tableName)
        End Sub
        Public Shared Sub Delete(row As DataRow)
            DeleteRow(row)
        End Sub
        ''' <summary>
        ''' A detached row with no Original version has never been loaded or accepted. It is added
        ''' to the table first, which sets its state to Added before Common.Save sees it.
        ''' </summary>
        Public Shared Sub Save(ByVal row As DataRow, transaction As DbTransaction)
            If row.RowState = DataRowState.Detached AndAlso Not row.HasVersion(DataRowVersion.Original) Then
                Common.ds.Tables(tableName).Rows.Add(row)
            End If
            Common.Save(row, theAdapter, transaction)
        End Sub

        ''' <summary>
        ''' Each new detached row is added to the table before all rows go to Common.Save in a
        ''' single call.
        ''' </summary>
        Public Shared Sub Save(ByVal rows() As DataRow, transaction As DbTransaction)
            For Each row As DataRow In rows
                If row.RowState = DataRowState.Detached AndAlso Not row.HasVersion(DataRowVersion.Original) Then
                    Common.ds.Tables(tableName).Rows.Add(row)
                End If
            Next
            Common.Save(rows, theAdapter, transaction)
        End Sub
        Public Shared Sub AcceptChanges(ByVal row As DataRow)
            Common.AcceptChanges(row)
        End Sub

        Public Shared Sub AcceptChanges(ByVal rows() As DataRow)
            Common.AcceptChanges(rows)
        End Sub
        ''' <summary>
        ''' Looks the row up by the table's primary key, ID.
        ''' </summary>
        Public Shared Function Find(ByVal id As Guid) As DataRow
            Return Common.ds.Tables(tableName).Rows.Find(id)
        End Function
#End Region

#Region "Standard Queries"
        Public Shared Function GetMaxRowVersion() As Long
            Return Common.GetMaxRowVersion(tableName)
        End Function
        ''' <summary>
        ''' Updates location for backup
        ''' </summary>
        ''' <param name="transaction">The database transaction (used to set location back if failure)</param>
        ''' <remarks>Cannot be saved with dll as to save connection when saving normal scheduled task.</remarks>
        Public Shared Sub UpdateDatabaseLocation(location As String, transaction As DbTransaction)
            ' The current principal must be a ValvivioPrincipal; otherwise TryCast yields Nothing
            ' and reading its ID below throws.
            Dim myprincipal As Global.Valvivio.ValvivioPrincipal = TryCast(Thread.CurrentPrincipal, Global.Valvivio.ValvivioPrincipal)
            ' Runs on the transaction's connection. The update fires only when the new location
            ' differs from the location stored on the Type 0 row with the manual backup ID, and
            ' then it rewrites every Type 0 row. If that row is missing or its Location is NULL,
            ' the SQL comparison is unknown and nothing changes.
            Using myDBCommand As DbCommand = GetNewCommand("IF @Location <> (SELECT Location FROM ScheduledTask " &
                "WHERE ID = @ID AND Type = 0)" &
                "    UPDATE ScheduledTask SET Location = @Location, LastUpdate = GETUTCDATE(), LastUpdateBy = @LastUpdateBy WHERE [Type] = 0", transaction.Connection)
                myDBCommand.Parameters.Add(CreateParameterWithValue("@Location", DbDataType.NVarChar, 255, location))
                myDBCommand.Parameters.Add(CreateParameterWithValue("@ID", DbDataType.UniqueIdentifier, 16, DatabaseMaintenance.ManualBackupID))
                myDBCommand.Parameters.Add(CreateParameterWithValue("@LastUpdateBy", DbDataType.UniqueIdentifier, 16, myprincipal.ID))
                ' Enlisting in the caller's transaction lets a rollback restore the previous
                ' location along with the rest of the save.
                myDBCommand.Transaction = transaction
                myDBCommand.ExecuteNonQuery()
            End Using
        End Sub
#End Region

    End Class
End Namespace
