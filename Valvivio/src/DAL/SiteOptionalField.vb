' Keeps a shared in-memory table of the non-global optional field rows in step with the
' OptionalField database table, and writes local edits back through one data adapter. The adapter
' is built once when the class initializes: a SELECT filtered on IsGlobal=0, parameterized INSERT
' and UPDATE commands, and a stored-procedure DELETE. Populate fetches a fresh copy and raises
' events for rows that vanished or appeared. It then merges only rows whose RowVersion is newer
' than the highest one held locally. The row wrappers pass create, add, delete, save and accept
' calls to the shared Common helpers, against the table named by tableName in ds.
Imports System.Data.Common

Namespace DAL
Friend Class SiteOptionalField

#Region " Instance Variables "
    ''' <summary>
    ''' Raised with a row's ID when Populate finds it gone from the database, and by
    ''' CleanUpReferences for each row handed to it.
    ''' </summary>
    Public Shared Event SiteOptionalFieldDeleted(ByVal id As Guid, ByVal e As System.EventArgs)
    ''' <summary>
    ''' Despite the parameter name, this carries the fetched DataRow for a row not yet held locally,
    ''' and is raised before that row is merged.
    ''' </summary>
    Public Shared Event SiteOptionalFieldAdded(ByVal id As DataRow, ByVal e As System.EventArgs)
    ''' <summary>
    ''' Raised with a detached copy of a locally held row, listed as modified, that the database no
    ''' longer returns.
    ''' </summary>
    Public Shared Event ModifiedSiteOptionalFieldRemoved(ByVal row As DataRow)

    Private Shared tableName As String = "SiteOptionalField"
    ''' <summary>
    ''' Shared initializers run in textual order, so the adapter exists before the table is created.
    ''' </summary>
    Private Shared theAdapter As DbDataAdapter = CreateOptionalFieldDataAdapter()
    ''' <summary>
    ''' If this leaves the table without columns, Populate retries FillSchema and GetOptionalFields
    ''' returns an empty sequence.
    ''' </summary>
    Private Shared table As DataTable = CreateTableAndFillSchema(tableName, "OptionalField")

#End Region

#Region " constructor "
    Private Shared Function CreateOptionalFieldDataAdapter() As System.Data.Common.DbDataAdapter

        Dim OptionalFieldDataAdapter As DbDataAdapter = GetNewDataAdapter()

        Dim selectCommand As DbCommand = GetNewCommand()
        Dim insertCommand As DbCommand = GetNewCommand()
        Dim updateCommand As DbCommand = GetNewCommand()
        Dim deleteCommand As DbCommand = GetNewCommand()


        '
        'OptionalFieldSelectCommand
        '
        selectCommand.CommandText = "SELECT * FROM OptionalField Where IsGlobal=0 ORDER BY Name"
        ' The select command owns its own connection, which Populate opens and closes around each
        ' fill while holding a lock on the command.
        selectCommand.Connection = GetNewConnection()

        OptionalFieldDataAdapter.SelectCommand = selectCommand

        '
        'OptionalFieldInsertCommand
        '
        insertCommand.CommandText = "INSERT INTO OptionalField (ID, Name, Type, IsGlobal, SecurityLevel," & _
        " LastUpdate, LastUpdateBy) VALUES (@ID, @Name, @Type, @IsGlobal, @SecurityLevel, @LastUpdate, @LastUpdateBy)"

        insertCommand.Parameters.Add(CreateParameter("@ID", Enums.DbDataType.UniqueIdentifier, 16, "ID"))
        insertCommand.Parameters.Add(CreateParameter("@Name", Enums.DbDataType.NVarChar, 50, "Name"))
        insertCommand.Parameters.Add(CreateParameter("@Type", Enums.DbDataType.NVarChar, 50, "Type"))
        insertCommand.Parameters.Add(CreateParameter("@IsGlobal", Enums.DbDataType.Bit, 1, "IsGlobal"))
        insertCommand.Parameters.Add(CreateParameter("@SecurityLevel", Enums.DbDataType.Int, 4, "SecurityLevel"))
        insertCommand.Parameters.Add(CreateParameter("@LastUpdate", Enums.DbDataType.DateTime, 8, "LastUpdate"))
        insertCommand.Parameters.Add(CreateParameter("@LastUpdateBy", Enums.DbDataType.UniqueIdentifier, 16, "LastUpdateBy"))

        OptionalFieldDataAdapter.InsertCommand = insertCommand

        '
        'OptionalFieldUpdateCommand
        '
        updateCommand.CommandText = "UPDATE OptionalField SET " & _
        "   Name = @Name, " & _
        "Type = @Type, " & _
        "IsGlobal = @IsGlobal, " & _
        "SecurityLevel = @SecurityLevel, " & _
        "LastUpdate = @LastUpdate, " & _
        "LastUpdateBy = @LastUpdateBy" & _
        " WHERE  ID = @Original_ID" & _
        " AND [RowVersion] = @Original_RowVersion"

        updateCommand.Parameters.Add(CreateParameter("@Name", Enums.DbDataType.NVarChar, 50, "Name"))
        updateCommand.Parameters.Add(CreateParameter("@Type", Enums.DbDataType.NVarChar, 50, "Type"))
        updateCommand.Parameters.Add(CreateParameter("@IsGlobal", Enums.DbDataType.Bit, 1, "IsGlobal"))
        updateCommand.Parameters.Add(CreateParameter("@SecurityLevel", Enums.DbDataType.Int, 4, "SecurityLevel"))
        updateCommand.Parameters.Add(CreateParameter("@LastUpdate", Enums.DbDataType.DateTime, 8, "LastUpdate"))
        updateCommand.Parameters.Add(CreateParameter("@LastUpdateBy", Enums.DbDataType.UniqueIdentifier, 16, "LastUpdateBy"))
        ' The WHERE clause matches on the original ID and RowVersion. If another writer changed
        ' the row after it was loaded, no row is updated and the adapter reports a concurrency
        ' failure.
        updateCommand.Parameters.Add(CreateParameter("@Original_ID", Enums.DbDataType.UniqueIdentifier, 16, "ID", DataRowVersion.Original))
        updateCommand.Parameters.Add(CreateParameter("@Original_RowVersion", Enums.DbDataType.Image, 8, "RowVersion", DataRowVersion.Original))

        OptionalFieldDataAdapter.UpdateCommand = updateCommand

        '
        'OptionalFieldDeleteCommand
        '
        deleteCommand.CommandText = "sp_deleteOptionalField"
        deleteCommand.CommandType = CommandType.StoredProcedure
        ' Only the original ID is bound, so a row already marked Deleted, whose current values
        ' cannot be read, can still be deleted.
        deleteCommand.Parameters.Add(CreateParameter("@optFieldID", Enums.DbDataType.UniqueIdentifier, 16, "ID", DataRowVersion.Original))

        OptionalFieldDataAdapter.DeleteCommand = deleteCommand

        Return OptionalFieldDataAdapter

    End Function

#End Region

    Public Shared Sub Populate(Optional ByVal keepChanges As Boolean = False, Optional ByVal modifiedIDs As List(Of Guid) = Nothing)
        ' The flag is cleared below when opening fails, so later calls skip the fetch until it is
        ' set again.
        If DatabaseState.CanConnect = False Then
            Exit Sub
        End If

        If table.Columns.Count = 0 Then
            If FillSchema(table, "OptionalField") = False Then
                Exit Sub
            End If
        End If

        ' Clone copies the structure, including the primary key, but no rows. Rows.Find therefore
        ' works on the fetched copy, and the fetch leaves live data untouched.
        Dim populateTable As DataTable = ds.Tables(tableName).Clone

        ' Serializes concurrent fetches that share the one connection.
        SyncLock theAdapter.SelectCommand
            Try
                theAdapter.SelectCommand.Connection.Open()
            Catch ex As Exception
                LogError(ex.ToString)
                DatabaseState.CanConnect = False
                Exit Sub
            End Try
            Try
                ' Finally closes the connection even if Fill throws; that exception reaches the
                ' caller, whereas a failed Open is logged and swallowed.
                theAdapter.Fill(populateTable)
            Finally
                theAdapter.SelectCommand.Connection.Close()
            End Try
        End SyncLock

        ' The query is deferred and re-evaluated on each use, so rows removed below no longer
        ' appear when it is read for maxRowVer and the ID lookup.
        Dim oDataRows As IEnumerable(Of DataRow) = (From r In ds.Tables(tableName) Where r.RowState <> DataRowState.Deleted)

        '	Update the tables for any records that were modified and are not sill present.
        If keepChanges AndAlso modifiedIDs IsNot Nothing AndAlso modifiedIDs.Count > 0 Then
            ' Example: with modifiedIDs {A, B} and a fetch returning only A, B is copied and
            ' reported here. The loop below then removes the original B row unless it is Added.
            Dim modifiedRows() As DataRow = (From r In oDataRows Where modifiedIDs.Contains(CType(r.Item("ID"), Guid))).ToArray
            For Each modifiedRow As DataRow In modifiedRows
                If populateTable.Rows.Find(modifiedRow.Item("ID")) Is Nothing Then
                    ' The copy is never added to the table, so it stays detached and remains
                    ' readable after the original row is removed.
                    Dim newRow As DataRow = ds.Tables(tableName).NewRow()
                    For Each col As Object In ds.Tables(tableName).Columns
                        newRow.Item(col) = modifiedRow.Item(col)
                    Next
                    RaiseEvent ModifiedSiteOptionalFieldRemoved(newRow)
                End If
            Next
        End If

        '	find all rows that have been deleted since the last update.  
        For Each r As DataRow In oDataRows.ToArray
            ' Added rows exist only locally, so their absence from the fetch is expected.
            ' A concurrent Populate may already have removed the row.
            SyncLock ds.Tables(tableName)
            If r.RowState <> DataRowState.Detached AndAlso populateTable.Rows.Find(r("ID")) Is Nothing And r.RowState <> DataRowState.Added Then
                RaiseEvent SiteOptionalFieldDeleted(r("ID"), New EventArgs)
                ' Rows.Remove detaches the row rather than marking it Deleted, so no delete is
                ' later sent to the database.
                ds.Tables(tableName).Rows.Remove(r)
            End If
            End SyncLock
        Next

        ' Example: if the highest local RowVersion is 1000 and the fetch holds rows at 998 and
        ' 1005, only the 1005 row goes on to be merged.
        Dim maxRowVer As Long = Common.GetMaxRowVersion(oDataRows)
        Dim rows As New List(Of DataRow)(From r In populateTable Where TimestampOperators.Compare(r("RowVersion"), maxRowVer) > 0)
        Dim mergeadd As New List(Of DataRow)
        Dim mergekeep As New List(Of DataRow)
        For Each nRow As DataRow In rows.ToArray
            Dim nID = nRow.Item("ID")
            Dim oRow = oDataRows.FirstOrDefault(Function(x) Object.Equals(x.Item("ID"), nID))
            If oRow Is Nothing Then
                ' Rows unknown locally stay in rows and are merged below after this event.
                RaiseEvent SiteOptionalFieldAdded(nRow, New EventArgs)
            Else
                ' With keepChanges, a fetched row whose local copy is unchanged is merged without
                ' preserving changes, so database values overwrite it. Rows with local edits stay
                ' in rows and merge with changes preserved.
                If keepChanges AndAlso oRow.RowState = DataRowState.Unchanged Then
                    mergekeep.Add(nRow)
                    ' Removing from rows is allowed here because the loop walks a ToArray copy.
                    rows.Remove(nRow)
                End If
            End If
        Next

        ' Merging under the same lock as the removals keeps a concurrent Populate from
        ' interleaving with it.
        SyncLock ds.Tables(tableName)
            If mergekeep.Count > 0 Then
                ' MissingSchemaAction.Ignore drops any fetched column the local table lacks,
                ' rather than adding it.
                ds.Merge(mergekeep.ToArray, False, MissingSchemaAction.Ignore)
            End If

            If rows.Count > 0 Then
                ds.Merge(rows.ToArray, keepChanges, MissingSchemaAction.Ignore)
            End If
        End SyncLock

    End Sub

    Public Shared Function GetOptionalFields() As IEnumerable(Of OptionalField)

        ' Each call re-queries the database before reading local rows.
        Populate()

        If table.Columns.Count = 0 Then
            Return Enumerable.Empty(Of OptionalField)
        End If

        ' The projection is deferred, and rows are wrapped whatever their RowState.
        Return (From row As DataRow In ds.Tables(tableName).Rows Select New OptionalField(row))

    End Function

    Public Shared Function GetMaxRowVersion() As Long
        Return Common.GetMaxRowVersion(tableName)
    End Function

#Region " SiteOptionalField Row Functions "

    Public Shared Function Create() As DataRow
        Return CreateRow(tableName)
    End Function

    Public Shared Sub Delete(ByVal row As DataRow)
        Common.DeleteRow(row)
    End Sub

    Public Shared Sub Save(ByVal row As DataRow, transaction As DbTransaction)
        Common.Save(row, theAdapter, transaction)
    End Sub

    Public Shared Sub Save(ByVal rows() As DataRow, transaction As DbTransaction)
        Common.Save(rows, theAdapter, transaction)
    End Sub

    Public Shared Sub AcceptChanges(ByVal row As DataRow)
        Common.AcceptChanges(row)
    End Sub
    Public Shared Sub AcceptChanges(ByVal rows() As DataRow)
        Common.AcceptChanges(rows)
    End Sub


    Public Shared Sub CleanUpReferences(ByVal rows() As DataRow)
        For Each row In rows
            ' The Original version is read so the ID is available even for rows already marked
            ' Deleted, whose current values cannot be read.
            Dim id As Guid = row.Item("ID", DataRowVersion.Original)
            RaiseEvent SiteOptionalFieldDeleted(id, New EventArgs)
        Next
    End Sub

    Public Shared Sub Add(ByVal row As DataRow)
        ' Rows already belonging to a table are left as they are, so a repeated Add does nothing.
        If row.RowState <> DataRowState.Detached Then Return
        ds.Tables(tableName).Rows.Add(row)
    End Sub

    Public Shared Function Find(ByVal ID As Guid) As DataRow
        ' Returns Nothing when the table is missing or no row has that key.
        If ds.Tables.Item(tableName) Is Nothing Then Return Nothing
        Return ds.Tables.Item(tableName).Rows.Find(ID)
    End Function

#End Region

End Class
End Namespace
