' Loads, caches and writes back the single table of mail server settings through one shared data
' adapter. A shared constructor builds the adapter and the table schema once, and Populate then
' brings newer database rows into the shared dataset `ds`. It merges only rows whose RowVersion is
' above the highest version already held locally. Update and delete match rows on their loaded ID
' and RowVersion. HostExists checks whether a host value is stored without touching the cached
' rows.
Imports System.Data.Common
Imports System.Runtime.CompilerServices
Imports System.Data.SqlTypes
Imports System.Linq

Namespace DAL

    Friend Class SMTP

        ''' <summary>
        ''' Holds the select, insert, update and delete commands together, so Save and Populate
        ''' share one configuration; Populate also locks on its select command.
        ''' </summary>
        Private Shared theAdapter As DbDataAdapter
        Private Shared tableName As String = "SMTP"
        ''' <summary>
        ''' An empty column collection on this table means the schema has not been loaded yet;
        ''' Populate and GetSMTP both test for that.
        ''' </summary>
        Private Shared table As DataTable

        ''' <summary>
        ''' Runs once, before the class is first used, so the adapter and table exist before any
        ''' shared member runs.
        ''' </summary>
        Shared Sub New()
            theAdapter = CreateSMTPDataAdapter()
            table = CreateTableAndFillSchema(tableName)
        End Sub

        Private Shared Function CreateSMTPDataAdapter() As DbDataAdapter
            Dim da As DbDataAdapter = GetNewDataAdapter()
            Dim selectCommand As DbCommand = GetNewCommand()
            Dim insertCommand As DbCommand = GetNewCommand()
            Dim updateCommand As DbCommand = GetNewCommand()
            Dim deleteCommand As DbCommand = GetNewCommand()

            selectCommand.CommandText = "SELECT * FROM SMTP"
            ' Only the select command is given a connection here.
            selectCommand.Connection = GetNewConnection()
            da.SelectCommand = selectCommand

            insertCommand.CommandText = "InsertSMTP"
            insertCommand.CommandType = CommandType.StoredProcedure
            ' Insert sends the row's own ID and no RowVersion, so the ID must already be set on
            ' the row before it is saved.
            insertCommand.Parameters.Add(CreateParameter("@ID", Enums.DbDataType.UniqueIdentifier, 16, "ID", DataRowVersion.Current, False, ParameterDirection.Input))
            insertCommand.Parameters.Add(CreateParameter("@Host", Enums.DbDataType.NVarChar, 50, "Host", DataRowVersion.Current, False, ParameterDirection.Input))
            insertCommand.Parameters.Add(CreateParameter("@From", Enums.DbDataType.NVarChar, 255, "From", DataRowVersion.Current, True, ParameterDirection.Input))
            insertCommand.Parameters.Add(CreateParameter("@MailUser", Enums.DbDataType.NVarChar, 50, "MailUser", DataRowVersion.Current, True, ParameterDirection.Input))
            insertCommand.Parameters.Add(CreateParameter("@Password", Enums.DbDataType.NVarChar, 50, "Password", DataRowVersion.Current, True, ParameterDirection.Input))
            insertCommand.Parameters.Add(CreateParameter("@TimeOut", Enums.DbDataType.Int, 4, "TimeOut", DataRowVersion.Current, True, ParameterDirection.Input))
            insertCommand.Parameters.Add(CreateParameter("@AuthenticationType", Enums.DbDataType.Int, 4, "AuthenticationType", DataRowVersion.Current, False, ParameterDirection.Input))
            insertCommand.Parameters.Add(CreateParameter("@Port", Enums.DbDataType.Int, 4, "Port", DataRowVersion.Current, False, ParameterDirection.Input))
            insertCommand.Parameters.Add(CreateParameter("@EnableSSL", Enums.DbDataType.Bit, 1, "EnableSSL", DataRowVersion.Current, False, ParameterDirection.Input))
            insertCommand.Parameters.Add(CreateParameter("@UseNonDefaultCredentials", Enums.DbDataType.Bit, 1, "UseNonDefaultCredentials", DataRowVersion.Current, False, ParameterDirection.Input))
            insertCommand.Parameters.Add(CreateParameter("@SecurityLevel", Enums.DbDataType.Int, 4, "SecurityLevel", DataRowVersion.Current, False, ParameterDirection.Input))
            insertCommand.Parameters.Add(CreateParameter("@LastUpdate", Enums.DbDataType.DateTime, 8, "LastUpdate", DataRowVersion.Current, False, ParameterDirection.Input))
            insertCommand.Parameters.Add(CreateParameter("@LastUpdateBy", Enums.DbDataType.UniqueIdentifier, 16, "LastUpdateBy", DataRowVersion.Current, False, ParameterDirection.Input))
            da.InsertCommand = insertCommand

            updateCommand.CommandText = "UpdateSMTP"
            updateCommand.CommandType = CommandType.StoredProcedure
            updateCommand.Parameters.Add(CreateParameter("@Host", Enums.DbDataType.NVarChar, 50, "Host", DataRowVersion.Current, False, ParameterDirection.Input))
            updateCommand.Parameters.Add(CreateParameter("@From", Enums.DbDataType.NVarChar, 255, "From", DataRowVersion.Current, True, ParameterDirection.Input))
            updateCommand.Parameters.Add(CreateParameter("@MailUser", Enums.DbDataType.NVarChar, 50, "MailUser", DataRowVersion.Current, True, ParameterDirection.Input))
            updateCommand.Parameters.Add(CreateParameter("@Password", Enums.DbDataType.NVarChar, 50, "Password", DataRowVersion.Current, True, ParameterDirection.Input))
            updateCommand.Parameters.Add(CreateParameter("@TimeOut", Enums.DbDataType.Int, 4, "TimeOut", DataRowVersion.Current, True, ParameterDirection.Input))
            updateCommand.Parameters.Add(CreateParameter("@AuthenticationType", Enums.DbDataType.Int, 4, "AuthenticationType", DataRowVersion.Current, False, ParameterDirection.Input))
            updateCommand.Parameters.Add(CreateParameter("@Port", Enums.DbDataType.Int, 4, "Port", DataRowVersion.Current, False, ParameterDirection.Input))
            updateCommand.Parameters.Add(CreateParameter("@EnableSSL", Enums.DbDataType.Bit, 1, "EnableSSL", DataRowVersion.Current, False, ParameterDirection.Input))
            updateCommand.Parameters.Add(CreateParameter("@UseNonDefaultCredentials", Enums.DbDataType.Bit, 1, "UseNonDefaultCredentials", DataRowVersion.Current, False, ParameterDirection.Input))
            updateCommand.Parameters.Add(CreateParameter("@SecurityLevel", Enums.DbDataType.Int, 4, "SecurityLevel", DataRowVersion.Current, False, ParameterDirection.Input))
            updateCommand.Parameters.Add(CreateParameter("@LastUpdate", Enums.DbDataType.DateTime, 8, "LastUpdate", DataRowVersion.Current, False, ParameterDirection.Input))
            updateCommand.Parameters.Add(CreateParameter("@LastUpdateBy", Enums.DbDataType.UniqueIdentifier, 16, "LastUpdateBy", DataRowVersion.Current, False, ParameterDirection.Input))
            ' Every other parameter reads the row's current values, but these two read its
            ' original values, so the update targets the row by the ID and RowVersion it had when
            ' it was loaded.
            updateCommand.Parameters.Add(CreateParameter("@Original_ID", Enums.DbDataType.UniqueIdentifier, 16, "ID", DataRowVersion.Original, False, ParameterDirection.Input))
            updateCommand.Parameters.Add(CreateParameter("@Original_RowVersion", Enums.DbDataType.Image, 8, "RowVersion", DataRowVersion.Original, False, ParameterDirection.Input))
            da.UpdateCommand = updateCommand

            ' If another writer has changed the row since it was loaded, its RowVersion no longer
            ' matches, and this statement affects no rows.
            deleteCommand.CommandText = "DELETE FROM SMTP WHERE ID = @Original_ID AND [RowVersion] = @Original_RowVersion"
            deleteCommand.Parameters.Add(CreateParameter("@Original_ID", Enums.DbDataType.UniqueIdentifier, 16, "ID", DataRowVersion.Original, False, ParameterDirection.Input))
            deleteCommand.Parameters.Add(CreateParameter("@Original_RowVersion", Enums.DbDataType.Image, 8, "RowVersion", DataRowVersion.Original, False, ParameterDirection.Input))
            da.DeleteCommand = deleteCommand

            Return da
        End Function

        Public Shared Sub Populate(Optional KeepChanges As Boolean = False)
            Dim maxDbVersion As Long
            Dim dbData As IEnumerable(Of DataRow)
            Dim dsRowsToMerge As List(Of DataRow)
            Dim rowsWithChanges As List(Of DataRow)

            If DatabaseState.CanConnect Then
                ' Because of OrElse, FillSchema runs only while the table still has no columns,
                ' and the whole refresh is skipped if that call returns False.
                If table.Columns.Count <> 0 OrElse FillSchema(table) Then

                    ' The clone has the dataset table's schema but no rows, so the fetched rows
                    ' stay apart from the cached ones until they are merged.
                    Dim dtTemp As DataTable = ds.Tables(tableName).Clone

                    ' Locking on the shared select command stops two callers from opening or
                    ' closing its single connection at the same time.
                    SyncLock theAdapter.SelectCommand
                        Try
                            theAdapter.SelectCommand.Connection.Open()
                        Catch ex As Exception
                            LogError(ex.ToString)
                            DatabaseState.CanConnect = False
                            Exit Sub
                        End Try
                        Try
                            theAdapter.Fill(dtTemp)
                        Finally
                            theAdapter.SelectCommand.Connection.Close()
                        End Try
                    End SyncLock

                    ' Deleted rows are left out, so only live local rows set the version baseline.
                    dbData = ds.Tables(tableName).AsEnumerable.Where(Function(r) r.RowState <> DataRowState.Deleted)
                    maxDbVersion = Common.GetMaxRowVersion(dbData)
                    ' Example: if local rows carry versions 990 and 1000 and the fetch returns 998
                    ' and 1005, only the row at 1005 is kept for merging.
                    dsRowsToMerge = New List(Of DataRow)(dtTemp.AsEnumerable.Where(Function(r) TimestampOperators.Compare(r("RowVersion"), maxDbVersion) > 0))
                    rowsWithChanges = New List(Of DataRow)
                    ' The loop walks an array copy because it removes items from dsRowsToMerge as
                    ' it goes.
                    For Each r In dsRowsToMerge.ToArray
                        Dim lookingFor As Object = r("ID")
                        Dim newDataRow As DataRow = dbData.FirstOrDefault(Function(x) Object.Equals(x("ID"), lookingFor))
                        If newDataRow IsNot Nothing Then
                            ' With KeepChanges, a fetched row whose local copy has no pending
                            ' edits is moved to its own list, so the stored values can overwrite
                            ' it.
                            If KeepChanges AndAlso ds.Tables(tableName).Rows.Find(r("id")).RowState = DataRowState.Unchanged Then
                                rowsWithChanges.Add(r)
                                dsRowsToMerge.Remove(r)
                            End If
                        End If
                    Next
                    SyncLock ds.Tables(tableName)
                        If rowsWithChanges.Count > 0 Then
                            ' These rows are merged with preserveChanges False, so database values
                            ' replace the local unchanged copies.
                            ds.Merge(rowsWithChanges.ToArray, False, MissingSchemaAction.Ignore)
                        End If
                        ' The remaining rows are merged with preserveChanges set to KeepChanges,
                        ' so local edits survive only when it is True; MissingSchemaAction.Ignore
                        ' drops any fetched columns that the dataset table lacks.
                        ds.Merge(dsRowsToMerge.ToArray, KeepChanges, MissingSchemaAction.Ignore)
                    End SyncLock
                End If
            End If
        End Sub

        ''' <summary>
        ''' Refreshes first, then wraps the first cached row; Nothing is returned only when the
        ''' schema could not be loaded.
        ''' </summary>
        Public Shared Function GetSMTP() As Valvivio.SMTP
            Populate()
            If table.Columns.Count = 0 Then
                Return Nothing
            Else
                Return New Valvivio.SMTP(ds.Tables(tableName).Rows(0))
            End If
        End Function

        Public Shared Function Create() As DataRow
            Return CreateRow(tableName)
        End Function

        Public Shared Sub Delete(row As DataRow)
            DeleteRow(row)
        End Sub

        ''' <summary>
        ''' Searches only the cached rows by primary key and does not query the database.
        ''' </summary>
        Public Shared Function Find(ID As System.Guid) As DataRow
            Return ds.Tables(tableName).Rows.Find(ID)
        End Function

        Public Shared Sub Add(row As DataRow)
            AddRow(row, tableName)
        End Sub

        ''' <summary>
        ''' Delegates to Common.Save with this class's adapter, so the stored procedure and
        ''' concurrency parameters above are the ones applied.
        ''' </summary>
        Public Shared Sub Save(row As DataRow, transaction As DbTransaction)
            Common.Save(row, theAdapter, transaction)
        End Sub

        Public Shared Function GetMaxRowVersion() As Long
            Return Common.GetMaxRowVersion(tableName)
        End Function

        Public Shared Sub AcceptChanges(row As DataRow)
            Common.AcceptChanges(row)
        End Sub

        ''' <summary>
        ''' The caller supplies an already open connection. Only the first returned row is read, and
        ''' a NULL Host counts as no host.
        ''' </summary>
        Public Shared Function HostExists(connection As DbConnection) As Boolean
            Using command As DbCommand = GetNewCommand("SELECT Host FROM SMTP", connection)
                Using reader As DbDataReader = command.ExecuteReader
                    If reader.HasRows() AndAlso reader.Read AndAlso Not IsDBNull(reader("Host")) Then Return True
                End Using
            End Using
            Return False
        End Function

        ''' <summary>
        ''' Opens and disposes its own connection. A failed open is logged, clears CanConnect and
        ''' reports no host instead of throwing.
        ''' </summary>
        Public Shared Function HostExists() As Boolean
            Using connection As DbConnection = GetNewConnection()
                Try
                    connection.Open()
                Catch ex As Exception
                    LogError(ex.ToString)
                    DatabaseState.CanConnect = False
                    Return False
                End Try
                Return HostExists(connection)
            End Using
        End Function

    End Class

End Namespace
