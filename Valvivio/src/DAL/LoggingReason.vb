' Keeps the shared dataset's LoggingReason table in step with the database and gives row-level
' access to it. One static adapter selects rows ordered by Reason, inserts and updates through
' stored procedures, and deletes by ID plus RowVersion; both Save overloads hand that adapter to
' Common.Save. Populate reloads the whole table into an empty copy, raises events for rows that
' have left or joined the database, and merges rows whose RowVersion is above the highest cached
' one. Lookups read the cached table, while IsAssigned queries the database directly. Connection
' failures are logged and clear DbExtensions.DatabaseState.CanConnect, which Populate and
' IsAssigned check first.
Imports System.Data.Common

Namespace DAL
    Friend Class LoggingReason

        Private Shared ReadOnly tableName As String = "LoggingReason"
        ''' <summary>
        ''' Given its schema in the shared constructor; Populate reads only its column count to
        ''' decide whether a schema is present, and works on Common.ds.Tables(tableName) for
        ''' everything else.
        ''' </summary>
        Private Shared ReadOnly table As DataTable
        ''' <summary>
        ''' Built once when the type initialises and shared by every caller, so Populate locks its
        ''' select command while the single select connection is in use.
        ''' </summary>
        Private Shared theAdapter As DbDataAdapter = CreateDataAdapter()

        Public Shared Event RowAddedEvent(ByVal row As DataRow, ByVal e As EventArgs)
        Public Shared Event RowDeletedEvent(ByVal id As Guid, ByVal e As EventArgs)
        ''' <summary>
        ''' Receives a detached copy of a locally edited row whose ID no longer exists in the
        ''' database, so handlers can still read its values after Populate removes the cached row.
        ''' </summary>
        Public Shared Event ModifiedRowDeletedEvent(ByVal row As DataRow)

        Shared Sub New()
            table = Common.CreateTableAndFillSchema(tableName)
        End Sub

        Private Shared Function CreateDataAdapter() As DbDataAdapter

            Dim da As DbDataAdapter = Common.GetNewDataAdapter

            Dim selectCommand As DbCommand = Common.GetNewCommand
            Dim insertCommand As DbCommand = Common.GetNewCommand
            Dim updateCommand As DbCommand = Common.GetNewCommand
            Dim deleteCommand As DbCommand = Common.GetNewCommand

            selectCommand.CommandText = "SELECT * FROM LoggingReason ORDER BY Reason"
            selectCommand.Connection = Common.GetNewConnection

            da.SelectCommand = selectCommand

            insertCommand.CommandText = "InsertLoggingReason"
            insertCommand.CommandType = CommandType.StoredProcedure

            insertCommand.Parameters.Add(Common.CreateParameter("@ID", Enums.DbDataType.UniqueIdentifier, 16, "ID", DataRowVersion.Current, False, ParameterDirection.Input))
            insertCommand.Parameters.Add(Common.CreateParameter("@Reason", Enums.DbDataType.NVarChar, 50, "Reason", DataRowVersion.Current, False, ParameterDirection.Input))
            insertCommand.Parameters.Add(Common.CreateParameter("@SecurityLevel", Enums.DbDataType.Int, 4, "SecurityLevel", DataRowVersion.Current, False, ParameterDirection.Input))
            insertCommand.Parameters.Add(Common.CreateParameter("@LastUpdate", Enums.DbDataType.DateTime, 8, "LastUpdate", DataRowVersion.Current, False, ParameterDirection.Input))
            insertCommand.Parameters.Add(Common.CreateParameter("@LastUpdateBy", Enums.DbDataType.UniqueIdentifier, 16, "LastUpdateBy", DataRowVersion.Current, False, ParameterDirection.Input))

            da.InsertCommand = insertCommand

            updateCommand.CommandText = "UpdateLoggingReason"
            updateCommand.CommandType = CommandType.StoredProcedure

            ' The update sends no current ID; it identifies the row by its original ID and
            ' original RowVersion.
            updateCommand.Parameters.Add(Common.CreateParameter("@Reason", Enums.DbDataType.NVarChar, 50, "Reason", DataRowVersion.Current, False, ParameterDirection.Input))
            updateCommand.Parameters.Add(Common.CreateParameter("@SecurityLevel", Enums.DbDataType.Int, 4, "SecurityLevel", DataRowVersion.Current, False, ParameterDirection.Input))
            updateCommand.Parameters.Add(Common.CreateParameter("@LastUpdate", Enums.DbDataType.DateTime, 8, "LastUpdate", DataRowVersion.Current, False, ParameterDirection.Input))
            updateCommand.Parameters.Add(Common.CreateParameter("@LastUpdateBy", Enums.DbDataType.UniqueIdentifier, 16, "LastUpdateBy", DataRowVersion.Current, False, ParameterDirection.Input))
            updateCommand.Parameters.Add(Common.CreateParameter("@Original_ID", Enums.DbDataType.UniqueIdentifier, 16, "ID", DataRowVersion.Original, False, ParameterDirection.Input))
            updateCommand.Parameters.Add(Common.CreateParameter("@Original_RowVersion", Enums.DbDataType.Image, 8, "RowVersion", DataRowVersion.Original, False, ParameterDirection.Input))

            da.UpdateCommand = updateCommand

            ' A row changed in the database since it was loaded has a different RowVersion, so
            ' this matches nothing and affects zero rows, which a DbDataAdapter update reports as
            ' a concurrency violation.
            deleteCommand.CommandText = "DELETE FROM LoggingReason WHERE ID = @Original_ID AND [RowVersion] = @Original_RowVersion"

            deleteCommand.Parameters.Add(Common.CreateParameter("@Original_ID", Enums.DbDataType.UniqueIdentifier, 16, "ID", DataRowVersion.Original, False, ParameterDirection.Input))
            deleteCommand.Parameters.Add(Common.CreateParameter("@Original_RowVersion", Enums.DbDataType.Image, 8, "RowVersion", DataRowVersion.Original, False, ParameterDirection.Input))

            da.DeleteCommand = deleteCommand

            Return da

        End Function

        ''' <summary>
        ''' keepChanges only has an effect on cached rows: modifiedIDs picks locally edited rows to
        ''' report when they have vanished, and keepChanges also decides whether merged database
        ''' values overwrite local edits.
        ''' </summary>
        Public Shared Sub Populate(Optional ByVal keepChanges As Boolean = False, Optional ByVal modifiedIDs As List(Of Guid) = Nothing)

            Dim schemaTable As DataTable
            Dim modifiedRows As IEnumerable(Of DataRow)
            Dim modifiedRowsList As List(Of DataRow)
            Dim unchangedModifiedRows As List(Of DataRow)

            If DbExtensions.DatabaseState.CanConnect Then

                ' If no schema is present and Common.FillSchema fails, the method does nothing.
                If table.Columns.Count <> 0 OrElse Common.FillSchema(table) Then

                    ' The clone is empty but has the cached schema and primary key, so Fill loads
                    ' fresh rows without touching cached ones and Rows.Find below works on it.
                    schemaTable = Common.ds.Tables(tableName).Clone()

                    SyncLock theAdapter.SelectCommand

                        Try
                            ' On a failed open the error is logged, the database is marked
                            ' unreachable and the cache is left as it was.
                            theAdapter.SelectCommand.Connection.Open()
                        Catch ex As Exception
                            ErrorManagement.LogError(ex.ToString)
                            DbExtensions.DatabaseState.CanConnect = False
                            Return
                        End Try

                        Try
                            theAdapter.Fill(schemaTable)
                        Finally
                            ' Closing in Finally frees the connection even when Fill throws; the
                            ' exception still reaches the caller.
                            theAdapter.SelectCommand.Connection.Close()
                        End Try

                    End SyncLock

                    ' A lazy query over the live cached table holding every cached row; each later
                    ' enumeration re-reads the table, so the removals in the loop below are
                    ' already gone when the highest RowVersion is computed and rows are matched.
                    modifiedRows = From row In Common.ds.Tables(tableName)

                    If keepChanges AndAlso
                       Not modifiedIDs Is Nothing AndAlso
                       modifiedIDs.Count > 0 Then
                        ' Deleted rows are skipped because their current ID cannot be read; the
                        ' ToArray snapshot lets the cached table change while looping.
                        For Each row As DataRow In (From r In modifiedRows
                                                        Where r.RowState <> DataRowState.Deleted AndAlso modifiedIDs.Contains(CType(r.Item("ID"), Guid))).ToArray
                            If schemaTable.Rows.Find(row.Item("ID")) Is Nothing Then
                                ' NewRow makes a detached row, and copying each column gives
                                ' handlers a copy that outlives the removal of the original in the
                                ' next loop.
                                Dim fakeInsertedRow As DataRow = Common.ds.Tables(tableName).NewRow
                                For Each column As DataColumn In Common.ds.Tables(tableName).Columns
                                    fakeInsertedRow(column) = row(column)
                                Next
                                RaiseEvent ModifiedRowDeletedEvent(fakeInsertedRow)
                            End If
                        Next
                    End If

                    For Each row As DataRow In modifiedRows.ToArray

                        ' A Deleted row only exposes its Original version, and reading Current on
                        ' it throws.
                        Dim idVersion As DataRowVersion = If(row.RowState = DataRowState.Deleted, DataRowVersion.Original, DataRowVersion.Current)
                        ' Added rows exist only locally and are kept; any other cached row missing
                        ' from the database is reported and removed outright, so any pending local
                        ' change on it is discarded and nothing is sent for it on Save.
                        If schemaTable.Rows.Find(row.Item("ID", idVersion)) Is Nothing And row.RowState <> DataRowState.Added Then
                            RaiseEvent RowDeletedEvent(CType(row.Item("ID", idVersion), Guid), New EventArgs)
                            SyncLock Common.ds.Tables(tableName)
                            Common.ds.Tables(tableName).Rows.Remove(row)
                            End SyncLock
                        End If

                    Next

                    Dim maxTimestamp As Long = Common.GetMaxRowVersion(modifiedRows)

                    ' Only fetched rows newer than everything cached count as changed: with a
                    ' cached maximum of 5000, a fetched row at 5001 is kept and one at 5000 is
                    ' skipped.
                    modifiedRowsList = New List(Of DataRow)(From row In schemaTable
                                                            Where TimestampOperators.Compare(row.Item("RowVersion"), maxTimestamp) > 0)

                    unchangedModifiedRows = New List(Of DataRow)

                    For Each row As DataRow In modifiedRowsList.ToArray
                        Dim rowID As Guid = CType(row.Item("ID"), Guid)
                        ' The same Original/Current choice as above lets cached Deleted rows be
                        ' matched by ID.
                        Dim physicalRow As DataRow = modifiedRows.FirstOrDefault(Function(x) _
                                                                                         Object.Equals(x.Item("ID", If(x.RowState = DataRowState.Deleted, DataRowVersion.Original, DataRowVersion.Current)), rowID))
                        If physicalRow Is Nothing Then
                            ' A row not cached at all is announced here and still merged below.
                            RaiseEvent RowAddedEvent(row, New EventArgs())
                        ElseIf keepChanges AndAlso physicalRow.RowState = DataRowState.Unchanged Then
                            unchangedModifiedRows.Add(row)
                            modifiedRowsList.Remove(row)
                        End If
                    Next

                    SyncLock Common.ds.Tables(tableName)
                        If unchangedModifiedRows.Count > 0 Then Common.ds.Merge(unchangedModifiedRows.ToArray(), False, MissingSchemaAction.Ignore)
                        ' Passing keepChanges as preserveChanges lets locally edited rows keep
                        ' their current values while their original values take the database
                        ' state; MissingSchemaAction.Ignore drops any fetched column the cached
                        ' table lacks.
                        If modifiedRowsList.Count > 0 Then Common.ds.Merge(modifiedRowsList.ToArray(), keepChanges, MissingSchemaAction.Ignore)
                    End SyncLock
                End If
            End If
        End Sub

        Public Shared Function GetLoggingReasons() As IEnumerable(Of Valvivio.LoggingReason)

            ' Runs with keepChanges False, so newer database values overwrite local edits on rows
            ' that changed.
            Populate()

            ' The result is lazy; a new LoggingReason object is built from the cached table each
            ' time it is enumerated.
            GetLoggingReasons = From row In Common.ds.Tables(tableName)
                                Select New Valvivio.LoggingReason(row)

        End Function

        Public Shared Function GetLoggingReason(ByVal LoggingReasonID As Guid) As Valvivio.LoggingReason
            ' Reads the cache without refreshing it and returns Nothing when no row has that ID.
            Return (From row In Common.ds.Tables(tableName)
                    Where Object.Equals(row.Item("ID"), LoggingReasonID)
                    Select New Valvivio.LoggingReason(row)).ElementAtOrDefault(0)
        End Function

        Public Shared Function Create() As DataRow
            Return Common.CreateRow(tableName)
        End Function

        Public Shared Sub Add(ByVal row As DataRow)
            Common.AddRow(row, tableName)
        End Sub

        Public Shared Sub Delete(ByVal row As DataRow)
            Common.DeleteRow(row)
        End Sub

        Public Shared Sub Save(ByVal row As DataRow, ByVal transaction As DbTransaction)
            Common.Save(row, theAdapter, transaction)
        End Sub

        Public Shared Sub Save(ByVal rows() As DataRow, ByVal transaction As DbTransaction)
            Common.Save(rows, theAdapter, transaction)
        End Sub

        Public Shared Sub AcceptChanges(ByVal row As DataRow)
            Common.AcceptChanges(row)
        End Sub

        Public Shared Sub AcceptChanges(ByVal rows() As DataRow)
            Common.AcceptChanges(rows)
        End Sub

        Public Shared Function Find(ByVal id As Guid) As DataRow
            ' Uses the cached table's primary key and returns Nothing when no row has that ID.
            Return Common.ds.Tables(tableName).Rows.Find(id)
        End Function

        Public Shared Function GetMaxRowVersion() As Long
            Return Common.GetMaxRowVersion(tableName)
        End Function

        ''' <summary>
        ''' True when at least one LoggingSettings row references this reason; it also returns False
        ''' when offline or when the connection fails, so False does not prove the reason is unused.
        ''' </summary>
        Public Shared Function IsAssigned(ByVal ID As Guid) As Boolean

            If Not DbExtensions.DatabaseState.CanConnect Then Return False

            Using conn = Common.GetNewConnection

                Using command = Common.GetNewCommand

                    command.CommandText = "SELECT ID FROM LoggingSettings WHERE LoggingReason_ID = @ID"
                    command.Connection = conn
                    command.Parameters.Add(Common.CreateParameterWithValue("@ID", Enums.DbDataType.UniqueIdentifier, 16, ID))

                    Try
                        conn.Open()
                    Catch ex As Exception
                        ErrorManagement.LogError(ex.ToString)
                        DbExtensions.DatabaseState.CanConnect = False
                        Return False
                    End Try

                    Using reader = command.ExecuteReader()
                        ' Only the presence of a row matters; no values are read.
                        If reader.HasRows Then
                            Return True
                        Else
                            Return False
                        End If
                    End Using

                End Using

            End Using

        End Function

    End Class

End Namespace
