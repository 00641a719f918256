' Loads, reconciles and saves rows of the Present3 table through one shared data adapter whose
' select, insert, update and delete commands are built once when the class is first used. Populate
' fetches a single row by ID into a cloned table, reconciles it with the rows already held in the
' shared data set (optionally keeping local edits), merges it in, and raises Present3Removed or
' Present3Added. GetPresent3 runs Populate before wrapping the row in a Valvivio.Present3. Create,
' Add, Delete, Save and AcceptChanges pass rows to common helpers that use the same adapter. The
' adapter's select parameter and the data set table are guarded by SyncLock because every caller
' shares them.
Imports System.Data.Common
Imports Valvivio.Enums

Namespace DAL
Friend Class Present3
    Private Shared theAdapter As DbDataAdapter
    Private Shared tableName As String = "Present3"
    ''' <summary>
    ''' Target of the merge in Populate. Its column count shows whether the schema was ever loaded;
    ''' GetPresent3 treats zero columns as "no data".
    ''' </summary>
    Private Shared table As DataTable

    ''' <summary>
    ''' Raised with the row's ID just before a locally held row is dropped because the database no
    ''' longer returns it.
    ''' </summary>
    Public Shared Event Present3Removed(ByVal id As Guid, ByVal e As System.EventArgs)
    Public Shared Event Present3Added(ByVal row As DataRow, ByVal e As System.EventArgs)
    Public Shared Event ModifiedPresent3Removed(ByVal row As DataRow)

    ''' <summary>
    ''' Runs once, before any shared member is first used, so the adapter and table exist before
    ''' Populate or Save touch them.
    ''' </summary>
    Shared Sub New()
        theAdapter = CreatePresent3DataAdapter()
        table = CreateTableAndFillSchema(tableName)
    End Sub

    ''' <summary>
    ''' Each parameter maps a stored procedure or SQL parameter to a row column. Current makes the
    ''' adapter read the edited value, and Original makes it read the value as it was loaded.
    ''' </summary>
    Private Shared Function CreatePresent3DataAdapter() As DbDataAdapter

        Dim theNewAdapter As DbDataAdapter = GetNewDataAdapter()
        Dim theSelectCommand As DbCommand = GetNewCommand()
        Dim theInsertCommand As DbCommand = GetNewCommand()
        Dim theUpdateCommand As DbCommand = GetNewCommand()
        Dim theDeleteCommand As DbCommand = GetNewCommand()

        'SELECT command 
        theSelectCommand.CommandText = "SELECT * FROM Present3 WHERE ID = @ID"
        ' Only the select command gets its own connection here; Populate opens and closes it
        ' around Fill.
        theSelectCommand.Connection = GetNewConnection()

        'Add parameters to the newly created SELECT command. 
        theSelectCommand.Parameters.Add(CreateParameter("@ID",
                                                        DbDataType.UniqueIdentifier,
                                                        16,
                                                        "ID",
                                                        DataRowVersion.Current,
                                                        False,
                                                        ParameterDirection.Input))

        theNewAdapter.SelectCommand = theSelectCommand

        ' Initialize the insert command
        theInsertCommand.CommandText = "InsertPresent3"
        theInsertCommand.CommandType = CommandType.StoredProcedure

        ' Add parameters to our new command.
        theInsertCommand.Parameters.Add(CreateParameter("@ID",
                                                        DbDataType.UniqueIdentifier,
                                                        16,
                                                        "ID",
                                                        DataRowVersion.Current,
                                                        False,
                                                        ParameterDirection.Input))

        theInsertCommand.Parameters.Add(CreateParameter("@Name",
                                                        DbDataType.NVarChar,
                                                        50,
                                                        "Name",
                                                        DataRowVersion.Current,
                                                        False,
                                                        ParameterDirection.Input))

        theInsertCommand.Parameters.Add(CreateParameter("@Mode",
                                                        DbDataType.Int,
                                                        4,
                                                        "Mode",
                                                        DataRowVersion.Current,
                                                        False,
                                                        ParameterDirection.Input))

        theInsertCommand.Parameters.Add(CreateParameter("@SecurityLevel",
                                                        DbDataType.Int,
                                                        4,
                                                        "SecurityLevel",
                                                        DataRowVersion.Current,
                                                        False,
                                                        ParameterDirection.Input))

        theInsertCommand.Parameters.Add(CreateParameter("@LastUpdate",
                                                        DbDataType.DateTime,
                                                        8,
                                                        "LastUpdate",
                                                        DataRowVersion.Current,
                                                        False,
                                                        ParameterDirection.Input))

        theInsertCommand.Parameters.Add(CreateParameter("@LastUpdateBy",
                                                        DbDataType.UniqueIdentifier,
                                                        16,
                                                        "LastUpdateBy",
                                                        DataRowVersion.Current,
                                                        False,
                                                        ParameterDirection.Input))

        ' The insert sends no RowVersion parameter, so the procedure receives only the six listed
        ' columns.
        theNewAdapter.InsertCommand = theInsertCommand

        ' Initialize the update command
        theUpdateCommand.CommandText = "UpdatePresent3"
        theUpdateCommand.CommandType = CommandType.StoredProcedure

        ' Add parameters to our new command.
        theUpdateCommand.Parameters.Add(CreateParameter("@Name",
                                                        DbDataType.NVarChar,
                                                        50,
                                                        "Name",
                                                        DataRowVersion.Current,
                                                        False,
                                                        ParameterDirection.Input))

        theUpdateCommand.Parameters.Add(CreateParameter("@Mode",
                                                        DbDataType.Int,
                                                        4,
                                                        "Mode",
                                                        DataRowVersion.Current,
                                                        False,
                                                        ParameterDirection.Input))

        theUpdateCommand.Parameters.Add(CreateParameter("@SecurityLevel",
                                                        DbDataType.Int,
                                                        4,
                                                        "SecurityLevel",
                                                        DataRowVersion.Current,
                                                        False,
                                                        ParameterDirection.Input))

        theUpdateCommand.Parameters.Add(CreateParameter("@LastUpdate",
                                                        DbDataType.DateTime,
                                                        8,
                                                        "LastUpdate",
                                                        DataRowVersion.Current,
                                                        False,
                                                        ParameterDirection.Input))

        theUpdateCommand.Parameters.Add(CreateParameter("@LastUpdateBy",
                                                        DbDataType.UniqueIdentifier,
                                                        16,
                                                        "LastUpdateBy",
                                                        DataRowVersion.Current,
                                                        False,
                                                        ParameterDirection.Input))

        ' Uses the Original version so the row is located by the key it was loaded with, even if
        ' ID was edited in memory.
        theUpdateCommand.Parameters.Add(CreateParameter("@Original_ID",
                                                        DbDataType.UniqueIdentifier,
                                                        16,
                                                        "ID",
                                                        DataRowVersion.Original,
                                                        False,
                                                        ParameterDirection.Input))


        ' Passes the RowVersion as it was when the row was read, not any later value, to the
        ' update procedure.
        theUpdateCommand.Parameters.Add(CreateParameter("@Original_RowVersion",
                                                        DbDataType.Image,
                                                        8,
                                                        "RowVersion",
                                                        DataRowVersion.Original,
                                                        False,
                                                        ParameterDirection.Input))

        theNewAdapter.UpdateCommand = theUpdateCommand

        ' Initialize the delete command
        theDeleteCommand.CommandText = "DELETE FROM Present3 WHERE ID = @Original_ID"

        ' Add parameters to our new command.
        theDeleteCommand.Parameters.Add(CreateParameter("@Original_ID",
                                                        DbDataType.UniqueIdentifier,
                                                        16,
                                                        "ID",
                                                        DataRowVersion.Original,
                                                        False,
                                                        ParameterDirection.Input))


        theNewAdapter.DeleteCommand = theDeleteCommand

        Return theNewAdapter
    End Function


    Public Shared Sub Populate(ByVal p3ID As Guid,
                               Optional ByVal keepChanges As Boolean = False,
                               Optional ByVal modifiedIDs As List(Of Guid) = Nothing)

        ' Once an open has failed, CanConnect is False, so later calls return here without
        ' touching the database.
        If Not DatabaseState.CanConnect Then Return

        ' IMPORTANT: first get the table schema to ensure the presets table creation.
        If table.Columns.Count = 0 AndAlso Not FillSchema(table) Then
            Return
        End If


        ' Clone copies the schema, including the primary key that Rows.Find needs, but no rows.
        ' Fetched data therefore stays apart from the live table until the merge.
        Dim theDataTable As DataTable = Common.ds.Tables(tableName).Clone()

        ' Locking the command keeps another caller from changing @ID between setting it and Fill
        ' completing.
        SyncLock theAdapter.SelectCommand
            theAdapter.SelectCommand.Parameters("@ID").Value = p3ID

            Try
                theAdapter.SelectCommand.Connection.Open()
            Catch ex As Exception
                LogError(ex.ToString)
                ' Clears the connect flag so this failure short-circuits every later Populate
                ' call.
                DatabaseState.CanConnect = False
                Return
            End Try

            Try
                theAdapter.Fill(theDataTable)
            Finally
                ' Closes in Finally so a failing Fill does not leave the shared connection open.
                theAdapter.SelectCommand.Connection.Close()
            End Try
        End SyncLock

        ' Deferred query: it is re-evaluated each time it is enumerated, so later loops see rows
        ' changed by earlier steps. Deleted rows are filtered out because reading their current
        ' values throws.
        Dim theRowsInTableToInsert = From row In Common.ds.Tables(tableName)
                                     Where row.RowState <> DataRowState.Deleted AndAlso
                                           Object.Equals(row.Item("ID"), p3ID)

        SyncLock ds.Tables(tableName)
        ' Local edits are only protected when keepChanges is set and modifiedIDs is non-empty.
        If keepChanges AndAlso Not modifiedIDs Is Nothing AndAlso modifiedIDs.Count > 0 Then
            Dim modifiedRows = (From row In theRowsInTableToInsert
                                Where modifiedIDs.Contains(CType(row.Item("ID"), Guid))).ToArray()

            For Each theRow In modifiedRows
                ' A row missing from the fetched table no longer exists in the database; it is
                ' turned into a new row so that saving inserts it again.
                If theDataTable.Rows.Find(theRow.Item("ID")) Is Nothing Then
                    If theRow.RowState <> DataRowState.Added Then
                        ' Keeps a copy of the edited values because RejectChanges below discards
                        ' them.
                        Dim theNewRow As DataRow = Common.ds.Tables(tableName).NewRow()

                        For Each col In Common.ds.Tables(tableName).Columns
                            theNewRow.Item(col) = theRow.Item(col)
                        Next

                        ' SetAdded only works on Unchanged rows, so the row is first reverted to
                        ' its original values and then marked Added.
                        theRow.RejectChanges()
                        theRow.SetAdded()

                        For Each col As DataColumn In Common.ds.Tables(tableName).Columns
                            ' Read-only columns are skipped because assigning to them throws.
                            If Not col.[ReadOnly] Then
                                theRow.Item(col) = theNewRow.Item(col)
                            End If
                        Next

                    End If
                End If
            Next
        End If
        End SyncLock


        ' ToArray takes a snapshot so removing rows inside the loop does not alter the collection
        ' being enumerated. Added rows, including those converted above, are kept.
        For Each theRow In theRowsInTableToInsert.ToArray
            If theDataTable.Rows.Find(theRow.Item("ID")) Is Nothing And theRow.RowState <> DataRowState.Added Then

                ' Raised before removal so handlers can still find the row in the table.
                RaiseEvent Present3Removed(theRow.Item("ID"), New EventArgs())
                SyncLock ds.Tables(tableName)
                ' Rows.Remove detaches the row instead of marking it Deleted, so a later Save
                ' sends no DELETE for it.
                ds.Tables(tableName).Rows.Remove(theRow)
                End SyncLock
            End If
        Next


        Dim added As Boolean = False

        Dim theRowFromNewDataTable As DataRow = theDataTable.Rows.Find(p3ID)
        If Not theRowFromNewDataTable Is Nothing Then
            ' If the row was not changed or keepChanges is false then set the value
            ' normaly.
            Dim p3RowFromMainTable As DataRow = Nothing
            ' Looks in the merge target, not the data set table, to decide between keeping edits
            ' and reporting an addition.
            p3RowFromMainTable = table.Rows.Find(p3ID)

            If Not p3RowFromMainTable Is Nothing AndAlso _
               keepChanges AndAlso Not modifiedIDs Is Nothing AndAlso _
               modifiedIDs.Contains(p3ID) Then

                ' Copies each locally changed, writable column onto the fetched row. The merge
                ' below overwrites target values, so this is what carries local edits through it.
                For Each theColumnFromMainTable As DataColumn In table.Columns
                    If Not theColumnFromMainTable.[ReadOnly] Then
                        If (Not theColumnFromMainTable.[ReadOnly] AndAlso ColumnWasChanged(p3RowFromMainTable, theColumnFromMainTable)) Then
                            theRowFromNewDataTable.Item(theColumnFromMainTable.ColumnName) = p3RowFromMainTable.Item(theColumnFromMainTable.ColumnName)
                        End If
                    End If
                Next

            ElseIf p3RowFromMainTable Is Nothing Then
                ' If the select row return no rows means that this row was removed or not inserted
                ' into the main data table
                added = True
            End If
        End If


        SyncLock ds.Tables(tableName)
            ' preserveChanges False lets fetched values replace current ones, and
            ' MissingSchemaAction.Ignore drops any fetched column the target lacks.
            table.Merge(theDataTable, False, MissingSchemaAction.Ignore)
        End SyncLock


        If added Then
            RaiseEvent Present3Added(table.Rows.Find(p3ID), New EventArgs())
        End If

    End Sub


    Public Shared Function GetMaxRowVersion(ByVal p3ID As Guid) As Long
        ' Delegates to the common helper with this table's name and its ID column.
        Return Common.GetMaxRowVersion(tableName, "ID", p3ID)
    End Function


    Public Shared Function GetPresent3(ByVal p3ID As Guid, ByVal reader As Valvivio.Reader) As Valvivio.Present3
        ' Always refreshes from the database first, with local edits not kept.
        Populate(p3ID)

        ' If the table has no columns means that the table has 
        ' not been filled in the schema
        If table.Columns.Count = 0 Then
            Return Nothing
        End If


        ' Bind row(s)       
        Dim result As Valvivio.Present3 = Nothing
        Dim p3Rows = From row In ds.Tables(tableName)
                     Where row.RowState <> DataRowState.Deleted AndAlso row.Field(Of Guid)("ID") = p3ID

        ' Zero matches, or more than one, returns Nothing rather than choosing a row.
        If p3Rows.Count = 1 Then
            result = New Valvivio.Present3(p3Rows(0), reader, reader._propertyHistory)
        End If

        Return result
    End Function

    ''' <summary>
    ''' Fills in default values and attaches the new row to the data set table, so it reaches the
    ''' database as an insert on the next Save.
    ''' </summary>
    Public Shared Function Create(ByVal name As String) As DataRow
        Dim row As DataRow = CreateRow(tableName)

        row("Name") = name
        row("SecurityLevel") = 0
        row("Mode") = Valvivio.Enums.Present3Mode.NotUsed
        ' DirectCast throws InvalidCastException when the thread principal is not a
        ' ValvivioPrincipal.
        row("LastUpdateBy") = DirectCast(System.Threading.Thread.CurrentPrincipal, Global.Valvivio.ValvivioPrincipal).ID
        ' Local Now is passed through ConvertDateToUTCDate before storing.
        row("LastUpdate") = ConvertDateToUTCDate(Now)

        Add(row)

        Return row
    End Function

    Public Shared Sub Delete(ByVal row As DataRow)
        ' Delegates to the common DeleteRow helper with the row as given.
        DeleteRow(row)
    End Sub


    ''' <summary>
    ''' Both Save overloads pass the shared adapter, so the insert, update and delete commands built
    ''' above decide what is sent.
    ''' </summary>
    Public Shared Sub Save(ByVal rows() As DataRow, ByVal transaction As DbTransaction)
        Common.Save(rows, theAdapter, transaction)
    End Sub

    Public Shared Sub Save(ByVal row As DataRow, ByVal transaction As DbTransaction)
        Common.Save(row, theAdapter, transaction)
    End Sub

    Public Shared Sub Add(ByVal row As DataRow)
        ' Adding a row that already belongs to a table throws, so only detached rows are added;
        ' repeated calls are harmless.
        If row.RowState = DataRowState.Detached Then
            ds.Tables(tableName).Rows.Add(row)
        End If
    End Sub

    Public Shared Sub AcceptChanges(ByVal rows As DataRow)
        ' Delegates to the common AcceptChanges helper for the single row passed in.
        Common.AcceptChanges(rows)
    End Sub

End Class
End Namespace
