' Keeps a shared, in-memory cache of global optional-field rows (the `ds.Tables(tableName)` table)
' in step with the database, using one data adapter built once for select, insert, update and
' delete. Populate fetches the current rows into a temporary clone and compares them with the
' cache. It raises events for rows that vanished on the server or newly appeared, then merges only
' rows whose RowVersion is newer than the cache's highest. The other members create, attach,
' delete, save and find rows in that same cached table, delegating most work to shared helpers in
' Common.
Imports System.Data.Common
Imports Valvivio.Enums

Namespace DAL
    Friend Class CommonOptionalField

#Region "Events"
        Public Delegate Sub ModifiedOptionalFieldRemovedEventHandler(ByVal row As DataRow)
        Public Shared Event ModifiedOptionalFieldRemoved As ModifiedOptionalFieldRemovedEventHandler

        Public Delegate Sub OptionalFieldDeletedEventHandler(ByVal id As Guid, ByVal e As EventArgs)
        Public Shared Event OptionalFieldDeleted As OptionalFieldDeletedEventHandler

        Public Delegate Sub OptionalFieldAddedEventHandler(ByVal id As DataRow, ByVal e As EventArgs)
        Public Shared Event OptionalFieldAdded As OptionalFieldAddedEventHandler
#End Region

        ''' <summary>
        ''' Shared fields initialize in textual order, so tableName must stay above `table`, whose
        ''' initializer uses it.
        ''' </summary>
        Private Shared tableName As String = "CommonOptionalField"
        ''' <summary>
        ''' One adapter is shared by all calls; Populate locks on its SelectCommand so concurrent
        ''' refreshes do not share the connection at once.
        ''' </summary>
        Private Shared theAdapter As DbDataAdapter = CreateOptionalFieldDataAdapter()
        Private Shared table As DataTable = CreateTableAndFillSchema(tableName, "OptionalField")

#Region "CreateOptionalFieldDataAdapter"
        ''' <summary>
        ''' Only the select command gets a connection here; the insert, update and delete commands
        ''' are bound to stored procedures and mapped to row columns.
        ''' </summary>
        Private Shared Function CreateOptionalFieldDataAdapter() As DbDataAdapter

            CreateOptionalFieldDataAdapter = GetNewDataAdapter()

            Dim SelectCmd As DbCommand = GetNewCommand()
            Dim insertCmd As DbCommand = GetNewCommand()
            Dim updateCmd As DbCommand = GetNewCommand()
            Dim deleteCmd As DbCommand = GetNewCommand()

            SelectCmd.CommandText = "SELECT * FROM OptionalField Where IsGlobal=1 ORDER BY Name"
            SelectCmd.Connection = GetNewConnection()
            CreateOptionalFieldDataAdapter.SelectCommand = SelectCmd

            insertCmd.CommandText = "InsertOptionalField"
            insertCmd.CommandType = CommandType.StoredProcedure
            insertCmd.Parameters.Add(CreateParameter("@ID", DbDataType.UniqueIdentifier, 16, "ID", DataRowVersion.Current, False, ParameterDirection.Input))
            insertCmd.Parameters.Add(CreateParameter("@Name", DbDataType.NVarChar, 50, "Name", DataRowVersion.Current, False, ParameterDirection.Input))
            insertCmd.Parameters.Add(CreateParameter("@Type", DbDataType.NVarChar, 50, "Type", DataRowVersion.Current, False, ParameterDirection.Input))
            insertCmd.Parameters.Add(CreateParameter("@IsGlobal", DbDataType.Bit, 1, "IsGlobal", DataRowVersion.Current, False, ParameterDirection.Input))
            insertCmd.Parameters.Add(CreateParameter("@SecurityLevel", DbDataType.Int, 4, "SecurityLevel", DataRowVersion.Current, False, ParameterDirection.Input))
            insertCmd.Parameters.Add(CreateParameter("@LastUpdate", DbDataType.DateTime, 8, "LastUpdate", DataRowVersion.Current, False, ParameterDirection.Input))
            insertCmd.Parameters.Add(CreateParameter("@LastUpdateBy", DbDataType.UniqueIdentifier, 16, "LastUpdateBy", DataRowVersion.Current, False, ParameterDirection.Input))

            CreateOptionalFieldDataAdapter.InsertCommand = insertCmd

            updateCmd.CommandText = "UpdateOptionalField"
            updateCmd.CommandType = CommandType.StoredProcedure
            updateCmd.Parameters.Add(CreateParameter("@Name", DbDataType.NVarChar, 50, "Name", DataRowVersion.Current, False, ParameterDirection.Input))
            updateCmd.Parameters.Add(CreateParameter("@Type", DbDataType.NVarChar, 50, "Type", DataRowVersion.Current, False, ParameterDirection.Input))
            updateCmd.Parameters.Add(CreateParameter("@IsGlobal", DbDataType.Bit, 1, "IsGlobal", DataRowVersion.Current, False, ParameterDirection.Input))
            updateCmd.Parameters.Add(CreateParameter("@SecurityLevel", DbDataType.Int, 4, "SecurityLevel", DataRowVersion.Current, False, ParameterDirection.Input))
            updateCmd.Parameters.Add(CreateParameter("@LastUpdate", DbDataType.DateTime, 8, "LastUpdate", DataRowVersion.Current, False, ParameterDirection.Input))
            updateCmd.Parameters.Add(CreateParameter("@LastUpdateBy", DbDataType.UniqueIdentifier, 16, "LastUpdateBy", DataRowVersion.Current, False, ParameterDirection.Input))
            ' Edited columns bind to Current values, while the row is identified by its Original
            ' ID and Original RowVersion, so an ID changed locally is not what the procedure
            ' receives.
            updateCmd.Parameters.Add(CreateParameter("@Original_ID", DbDataType.UniqueIdentifier, 16, "ID", DataRowVersion.Original, False, ParameterDirection.Input))
            updateCmd.Parameters.Add(CreateParameter("@Original_RowVersion", DbDataType.Image, 8, "RowVersion", DataRowVersion.Original, False, ParameterDirection.Input))
            CreateOptionalFieldDataAdapter.UpdateCommand = updateCmd

            deleteCmd.CommandText = "sp_deleteOptionalField"
            deleteCmd.CommandType = CommandType.StoredProcedure
            ' Deleted rows only expose Original values, so the key must come from that version.
            deleteCmd.Parameters.Add(CreateParameter("@optFieldID", DbDataType.UniqueIdentifier, 16, "ID", DataRowVersion.Original, False, ParameterDirection.Input))
            CreateOptionalFieldDataAdapter.DeleteCommand = deleteCmd

        End Function
#End Region

#Region "Populate"
        ''' <summary>
        ''' With keepChanges, local edits survive a refresh. modifiedIDs names rows whose local
        ''' copies should be reported through ModifiedOptionalFieldRemoved if the server no longer
        ''' has them.
        ''' </summary>
        Public Shared Sub Populate(Optional ByVal keepChanges As Boolean = False, Optional ByVal modifiedIDs As List(Of Guid) = Nothing)
            ' A failed open below clears CanConnect, so later calls return at once until something
            ' sets it back.
            If Not DatabaseState.CanConnect Then Exit Sub
            Dim maxRowVersion As Long
            ' Retries loading the schema when the initial load left the table without columns.
            If table.Columns.Count = 0 Then
                If FillSchema(table, "OptionalField") = False Then
                    Exit Sub
                End If
            End If
            ' Clone copies columns and primary key but no rows, so Rows.Find works on tempTable.
            Dim tempTable As DataTable = ds.Tables(tableName).Clone
            SyncLock theAdapter.SelectCommand
                Try
                    theAdapter.SelectCommand.Connection.Open()
                Catch ex As Exception
                    ErrorManagement.LogError(ex.ToString)
                    DatabaseState.CanConnect = False
                    Exit Sub
                End Try
                Try
                    theAdapter.Fill(tempTable)
                Finally
                    theAdapter.SelectCommand.Connection.Close()
                End Try
            End SyncLock
            ' This query is deferred and re-runs on every enumeration. Rows removed in the loop
            ' below are therefore absent when it is used again for the max row version and the ID
            ' lookups.
            Dim allActiveRows = From r As DataRow In ds.Tables(tableName) Select r Where r.RowState <> DataRowState.Deleted
            If keepChanges AndAlso modifiedIDs IsNot Nothing AndAlso modifiedIDs.Count > 0 Then
                ' ToArray snapshots the rows first. For each locally modified row that the server
                ' no longer returns, its values are copied into a new row so handlers still see
                ' them after the loop below removes the original.
                For Each removed As DataRow In (From r As DataRow In allActiveRows Where modifiedIDs.Contains(CType(r("ID"), Guid))).ToArray
                    If tempTable.Rows.Find(removed("ID")) Is Nothing Then
                        Dim r As DataRow = ds.Tables(tableName).NewRow
                        For Each i In ds.Tables(tableName).Columns
                            r(i) = removed(i)
                        Next
                        RaiseEvent ModifiedOptionalFieldRemoved(r)
                    End If
                Next
            End If
            For Each removed As DataRow In allActiveRows.ToArray
                ' Rows added locally and not yet saved are not on the server yet, so they are kept
                ' rather than treated as deleted.
                If tempTable.Rows.Find(removed("ID")) Is Nothing And removed.RowState <> DataRowState.Added Then
                    RaiseEvent OptionalFieldDeleted(CType(removed("ID"), Guid), New EventArgs())
                    SyncLock ds.Tables(tableName)
                    ds.Tables(tableName).Rows.Remove(removed)
                    End SyncLock
                End If
            Next
            ' Only fetched rows with a RowVersion above the cache's highest are applied. For
            ' example, with a cached maximum of 500, a fetched row at 501 is merged and one at 500
            ' is skipped.
            maxRowVersion = Common.GetMaxRowVersion(allActiveRows)
            Dim tempRows = New List(Of DataRow)(From r In tempTable Where TimestampOperators.Compare(r("RowVersion"), maxRowVersion) > 0)
            Dim tempChangedRows = New List(Of DataRow)
            For Each row As DataRow In tempRows.ToArray
                Dim ID = row("ID")
                ' Compares with Object.Equals because both IDs are boxed values.
                Dim existingRow = allActiveRows.FirstOrDefault(Function(x) Object.Equals(x("ID"), ID))
                If existingRow Is Nothing Then
                    ' Raised with the fetched row while it still belongs to tempTable, before it
                    ' is merged into the cache.
                    RaiseEvent OptionalFieldAdded(row, New EventArgs())
                Else
                    ' Under keepChanges, server versions of rows with no local edits are split out
                    ' so they can overwrite the cache unconditionally.
                    If keepChanges AndAlso existingRow.RowState = DataRowState.Unchanged Then
                        tempChangedRows.Add(row)
                        tempRows.Remove(row)
                    End If
                End If
            Next
            SyncLock ds.Tables(tableName)
                ' preserveChanges False lets server values replace unchanged cached rows. The
                ' second merge preserves local edits only when keepChanges is True.
                If tempChangedRows.Count > 0 Then ds.Merge(tempChangedRows.ToArray, False, MissingSchemaAction.Ignore)
                If tempRows.Count > 0 Then ds.Merge(tempRows.ToArray, keepChanges, MissingSchemaAction.Ignore)
            End SyncLock

        End Sub

#End Region

#Region "GetOptionalFields"
        Public Shared Function GetOptionalFields() As IEnumerable(Of OptionalField)
            Populate()
            If table.Columns.Count = 0 Then Return Enumerable.Empty(Of OptionalField)()
            ' Refreshes first, then lazily wraps each cached row in a new OptionalField every time
            ' the result is enumerated.
            Return ds.Tables(tableName).Rows.Cast(Of Object).Select(Function(row) CType(row, DataRow)).Select(Function(row) New OptionalField(row))
        End Function

#End Region

#Region "GetCommonOptionalFields()"
        ''' <summary>
        ''' Runs its own query outside the cache. It returns Nothing when the database is flagged
        ''' unreachable or the connection fails, and an empty table when there are no global fields.
        ''' </summary>
        Public Shared Function GetCommonOptionalFields() As DataTable
            If Not DatabaseState.CanConnect Then Return Nothing
            Dim cmdText = "SELECT ID, Name FROM OptionalField WHERE IsGlobal = 1 ORDER BY Name"
            Dim dt As New DataTable
            Using dbConnection As DbConnection = GetNewConnection()
                If OpenConnection(dbConnection) = False Then Return Nothing
                Using dbCommand As DbCommand = GetNewCommand(cmdText, dbConnection)
                    Using dbDataAdapter As DbDataAdapter = GetNewDataAdapter(dbCommand)
                        dbDataAdapter.Fill(dt)
                        Return dt
                    End Using
                End Using
            End Using
        End Function
#End Region

#Region "Create"
        ''' <summary>
        ''' Pair with Add to place the new row into the cached table.
        ''' </summary>
        Public Shared Function Create() As DataRow
            Create = CreateRow(tableName)
        End Function

#End Region

#Region "Delete"
        Public Shared Sub Delete(ByVal row As DataRow)
            DeleteRow(row)
        End Sub

#End Region

#Region "Save"
        ''' <summary>
        ''' Both overloads write through the shared adapter within the caller's transaction.
        ''' Accepting the changes is a separate step, left to the AcceptChanges overloads.
        ''' </summary>
        Public Shared Sub Save(ByVal rows() As DataRow, ByVal transaction As DbTransaction)
            Common.Save(rows, theAdapter, transaction)
        End Sub

        Public Shared Sub Save(ByVal row As DataRow, ByVal transaction As DbTransaction)
            Common.Save(row, theAdapter, transaction)
        End Sub

        Public Shared Sub AcceptChanges(ByVal row As DataRow)
            Common.AcceptChanges(row)
        End Sub

        Public Shared Sub AcceptChanges(ByVal rows() As DataRow)
            Common.AcceptChanges(rows)
        End Sub

        ''' <summary>
        ''' Reads the Original ID because the rows are expected to be deleted, and Current values
        ''' cannot be read from deleted rows. Each row raises OptionalFieldDeleted so listeners can
        ''' drop references to it.
        ''' </summary>
        Public Shared Sub CleanUpReferences(ByVal rows() As DataRow)
            For Each row In rows
                Dim id As Guid = row.Item("ID", DataRowVersion.Original)
                RaiseEvent OptionalFieldDeleted(id, New EventArgs())
            Next
        End Sub


#End Region

#Region "Add"
        ''' <summary>
        ''' Rows already attached to a table are ignored, so calling Add twice on the same row does
        ''' nothing the second time.
        ''' </summary>
        Public Shared Sub Add(ByVal row As DataRow)
            If row.RowState = DataRowState.Detached Then
                ds.Tables(tableName).Rows.Add(row)
            End If
        End Sub
#End Region

#Region "Get Max Row Version"
        ''' <summary>
        ''' Returns the highest RowVersion in the cached table, the same baseline Populate uses to
        ''' pick newer server rows.
        ''' </summary>
        Public Shared Function GetMaxRowVersion() As Long

            GetMaxRowVersion = Common.GetMaxRowVersion(tableName)

        End Function
#End Region

#Region "Find"
        ''' <summary>
        ''' Relies on the table's primary key on ID. It returns Nothing when the table is absent or
        ''' no row matches.
        ''' </summary>
        Public Shared Function Find(ByVal ID As Guid) As DataRow
            If ds.Tables(tableName) Is Nothing Then Return Nothing
            Return ds.Tables(tableName).Rows.Find(ID)
        End Function
#End Region

    End Class
End Namespace
