Imports System.Data.Common

Namespace DAL
''' <summary>
''' Shared local copy of the Escalation rows, kept per transaction settings through the
''' TransactionSettingsEscalations link table. All members are shared, so every caller uses the same
''' table, adapter and events.
''' </summary>
Friend Class Escalation

    Public Delegate Sub RowAddedEventEventHandler(ByVal row As System.Data.DataRow, ByVal transactionSettingsID As Guid, ByVal e As System.EventArgs)
    Public Delegate Sub RowDeletedEventEventHandler(ByVal id As Guid, ByVal transactionSettingsID As Guid, ByVal e As System.EventArgs)
    ''' <summary>
    ''' Handlers get a detached copy of a locally modified row whose database row is gone, so its
    ''' pending values outlive the removal of the local row.
    ''' </summary>
    Public Delegate Sub ModifiedRowDeletedEventEventHandler(ByVal row As System.Data.DataRow, ByVal transactionSettingsID As Guid)

    Public Shared Event ModifiedRowDeletedEvent As ModifiedRowDeletedEventEventHandler
    Public Shared Event RowAddedEvent As RowAddedEventEventHandler
    Public Shared Event RowDeletedEvent As RowDeletedEventEventHandler

    Private Shared tableName As String = "Escalation"
    Private Shared table As DataTable
    ''' <summary>
    ''' The adapter is built once and reused. Populate locks the select command because its
    ''' parameter value and connection are shared by every call.
    ''' </summary>
    Private Shared theAdapter As DbDataAdapter = CreateDataAdapter()

    Shared Sub New()
        table = CreateTableAndFillSchema(tableName)
    End Sub

    Private Shared Function CreateDataAdapter() As DbDataAdapter

        'Get a new data adapter
        Dim theAdapter = GetNewDataAdapter()

        'Get a new command for the SELECT query
        Dim selectCommand = GetNewCommand()
        ' The join loads only escalations linked to one transaction settings row. Rows linked only
        ' to other settings never reach the temporary table.
        selectCommand.CommandText = "SELECT Escalation.* FROM Escalation INNER JOIN TransactionSettingsEscalations ON Escalation.ID = TransactionSettingsEscalations.Escalation_ID WHERE TransactionSettingsEscalations.TransactionSettings_ID = @TransactionSettings_ID"
        selectCommand.Connection = GetNewConnection()
        selectCommand.Parameters.Add(CreateParameter("@TransactionSettings_ID", Enums.DbDataType.UniqueIdentifier, 16, "TransactionSettings_ID"))

        'Get a new command for the INSERT stored procedure
        Dim insertCommand = GetNewCommand()
        insertCommand.CommandType = CommandType.StoredProcedure
        insertCommand.CommandText = "InsertEscalation"
        ' The ID is sent on insert but not on update, so the key is set before the first save and
        ' cannot change afterwards.
        insertCommand.Parameters.Add(CreateParameter("@ID", Enums.DbDataType.UniqueIdentifier, 16, "ID"))
        insertCommand.Parameters.Add(CreateParameter("@TimeZone_ID", Enums.DbDataType.UniqueIdentifier, 16, "TimeZone_ID"))
        insertCommand.Parameters.Add(CreateParameter("@DuringTimeZone", Enums.DbDataType.Bit, 1, "DuringTimeZone"))
        insertCommand.Parameters.Add(CreateParameter("@AuxiliaryOutputTime", Enums.DbDataType.Int, 4, "AuxiliaryOutputTime", , True))
        insertCommand.Parameters.Add(CreateParameter("@EmailTime", Enums.DbDataType.Int, 4, "EmailTime", , True))
        insertCommand.Parameters.Add(CreateParameter("@Email", Enums.DbDataType.NVarChar, -1, "Email", , True))

        'Get a new command for the UPDATE stored procedure
        Dim updateCommand = GetNewCommand()
        updateCommand.CommandType = CommandType.StoredProcedure
        updateCommand.CommandText = "UpdateEscalation"
        updateCommand.Parameters.Add(CreateParameter("@TimeZone_ID", Enums.DbDataType.UniqueIdentifier, 16, "TimeZone_ID"))
        updateCommand.Parameters.Add(CreateParameter("@DuringTimeZone", Enums.DbDataType.Bit, 1, "DuringTimeZone"))
        updateCommand.Parameters.Add(CreateParameter("@AuxiliaryOutputTime", Enums.DbDataType.Int, 4, "AuxiliaryOutputTime", , True))
        updateCommand.Parameters.Add(CreateParameter("@EmailTime", Enums.DbDataType.Int, 4, "EmailTime", , True))
        updateCommand.Parameters.Add(CreateParameter("@Email", Enums.DbDataType.NVarChar, -1, "Email", , True))
        ' Update matches on the ID and RowVersion as they were loaded, not their current values.
        ' This lets a row changed in the database since loading be told apart.
        updateCommand.Parameters.Add(CreateParameter("@Original_ID", Enums.DbDataType.UniqueIdentifier, 16, "ID", DataRowVersion.Original, False, ParameterDirection.Input))
        updateCommand.Parameters.Add(CreateParameter("@Original_RowVersion", Enums.DbDataType.Image, 8, "RowVersion", DataRowVersion.Original, False, ParameterDirection.Input))

        'Get a new command for the DELETE query
        Dim deleteCommand = GetNewCommand()
        ' Rows in EscalationStatus and EscalationOutputs that refer to the escalation are deleted
        ' before the escalation row, in the same batch.
        deleteCommand.CommandText = "DELETE FROM EscalationStatus WHERE Escalation_ID = @Original_ID; DELETE FROM EscalationOutputs WHERE Escalation_ID = @Original_ID; DELETE FROM Escalation WHERE ID = @Original_ID"
        deleteCommand.Parameters.Add(CreateParameter("@Original_ID", Enums.DbDataType.UniqueIdentifier, 16, "ID", DataRowVersion.Original, False, ParameterDirection.Input))

        'Set the commands for the adapter
        theAdapter.SelectCommand = selectCommand
        theAdapter.InsertCommand = insertCommand
        theAdapter.UpdateCommand = updateCommand
        theAdapter.DeleteCommand = deleteCommand

        Return theAdapter

    End Function

    ''' <summary>
    ''' Brings the local rows for one transaction settings ID in line with the database. Rows gone
    ''' from the database are removed locally and reported. Database rows with a RowVersion above
    ''' the local maximum are merged. With keepChanges, edits to rows listed in modifiedIDs are
    ''' reported if their database row is gone.
    ''' </summary>
    Public Shared Sub Populate(ByVal transactionSettingsID As Guid, Optional keepChanges As Boolean = False, Optional modifiedIDs As List(Of Guid) = Nothing)

        ' When the database is flagged unreachable, nothing is loaded and the local rows stay as
        ' they are.
        If DatabaseState.CanConnect Then

            ' The schema is filled again only when the table has no columns. If that fails, the
            ' load is skipped.
            If table.Columns.Count <> 0 OrElse FillSchema(table) Then

                'Create a temporary table for loading the data from the database
                Dim tempTable As DataTable = ds.Tables(tableName).Clone

                'Lock the adapter
                SyncLock theAdapter.SelectCommand

                    'Set the parameters for the select query
                    theAdapter.SelectCommand.Parameters("@TransactionSettings_ID").Value = transactionSettingsID

                    ' If the connection fails to open, the error is logged, the database is
                    ' flagged unreachable and the method returns. Leaving the SyncLock this way
                    ' still releases the lock, and later calls do nothing until the flag is set
                    ' back.
                    Try

                        'Open the connection
                        theAdapter.SelectCommand.Connection.Open()

                    Catch ex As Exception

                        'Log the error
                        LogError(ex.ToString)

                        'Flag that the computer cannot connect to the database
                        DatabaseState.CanConnect = False

                        'Exit the procedure 
                        Exit Sub

                    End Try

                    'Load the data
                    Try
                        theAdapter.Fill(tempTable)
                    Finally
                        'Close the connection
                        theAdapter.SelectCommand.Connection.Close()
                    End Try

                End SyncLock

                'Get the Escalations in the dataset related to the transaction
                Dim escalationRows As IEnumerable(Of DataRow) = From row In ds.Tables(tableName).AsEnumerable().Where(Function(r) r.RowState <> DataRowState.Deleted) Join tsRow In ds.Tables("TransactionSettingsEscalations").AsEnumerable().Where(Function(r) r.RowState <> DataRowState.Deleted) On row!ID Equals tsRow!Escalation_ID Where Object.Equals(tsRow!TransactionSettings_ID, transactionSettingsID) Select row

                'If we are keeping changes to modified rows 
                If keepChanges AndAlso modifiedIDs IsNot Nothing AndAlso modifiedIDs.Count > 0 Then

                    'Get all of the modified rows
                    Dim modifiedRows As DataRow() = (From row In escalationRows Where modifiedIDs.Contains(row("ID"))).ToArray

                    'Go through each modified row
                    For Each modifiedRow As DataRow In modifiedRows

                        'If the row was deleted
                        If tempTable.Rows.Find(modifiedRow("ID")) Is Nothing Then

                            'Create a new row
                            Dim newRow = ds.Tables(tableName).NewRow

                            'Go through each column
                            For Each column As DataColumn In ds.Tables(tableName).Columns

                                'Copy the value for the column
                                newRow(column) = modifiedRow(column)

                            Next

                            'Raise the modified row deleted event
                            RaiseEvent ModifiedRowDeletedEvent(newRow, transactionSettingsID)

                        End If

                    Next

                End If

                'Go through each row in the dataset for Escalations related to the transaction
                For Each ordersRow In escalationRows.ToArray

                    'If the row does not exist in the temp table and is not new
                    If tempTable.Rows.Find(ordersRow("ID")) Is Nothing And ordersRow.RowState <> DataRowState.Added Then

                        'Delete the row and raise the RowDeletedEvent
                        RaiseEvent RowDeletedEvent(ordersRow("ID"), transactionSettingsID, New EventArgs)

                        'Remove the row from the dataset
                        SyncLock ds.Tables("TransactionSettingsEscalations")
                        ds.Tables("TransactionSettingsEscalations").Rows.Remove(JoinTransactionSettingsEscalations.Find(transactionSettingsID, ordersRow("ID")))
                        End SyncLock
                        ' Rows.Remove drops the row without marking it deleted, so no delete is
                        ' sent for a row the database no longer has. Rows in the Added state are
                        ' kept above because they have not been saved yet.
                        SyncLock ds.Tables(tableName)
                        ds.Tables(tableName).Rows.Remove(ordersRow)
                        End SyncLock

                    End If

                Next

                'Set the MaxRowVersion to the highest RowVersion of the Escalations in the dataset
                Dim MaxRowVersion As Long = Common.GetMaxRowVersion(escalationRows)

                'Get all of the rows which have been updated
                Dim updatedRows As New List(Of DataRow)(From r In tempTable Where TimestampOperators.Compare(r("RowVersion"), MaxRowVersion) > 0)

                'Create a list of unchanged rows to merge
                Dim rowsToAdd As New List(Of DataRow)

                'Go through each updated row
                For Each updatedRow In updatedRows.ToArray

                    'Find the row in the dataset
                    Dim id As Guid = updatedRow("ID")
                    ' escalationRows is a deferred query, so this search runs over the rows left
                    ' after the removals above.
                    Dim existingRow As DataRow = escalationRows.FirstOrDefault(Function(x) Object.Equals(x("ID"), id))

                    'If the row does not exist in the dataset
                    If existingRow Is Nothing Then

                        'Raise the row added event
                        RaiseEvent RowAddedEvent(updatedRow, transactionSettingsID, New EventArgs)

                    ElseIf keepChanges AndAlso existingRow.RowState = DataRowState.Unchanged Then

                        'Add the row to the list of rows to merge
                        rowsToAdd.Add(updatedRow)
                        ' The loop runs over a copy, so removing from updatedRows here is allowed.
                        ' Unchanged local rows are merged without preserving changes. The rest,
                        ' including rows just reported as added, are merged with preserveChanges
                        ' set by keepChanges.
                        updatedRows.Remove(updatedRow)

                    End If

                Next

                'Lock the table 
                SyncLock ds.Tables(tableName)

                    'If there are rows to merge
                    If rowsToAdd.Count > 0 Then

                        'Merge the rows with the dataset
                        ds.Merge(rowsToAdd.ToArray, False, MissingSchemaAction.Ignore)

                    End If

                    'If there are rows to update
                    If updatedRows.Count > 0 Then

                        'Merge the rows with the dataset
                        ds.Merge(updatedRows.ToArray, keepChanges, MissingSchemaAction.Ignore)

                    End If

                End SyncLock

            End If

        End If

    End Sub

    Public Shared Function Create() As DataRow
        Return CreateRow(tableName)
    End Function

    Public Shared Sub Add(ByVal row As DataRow)
        AddRow(row, tableName)
    End Sub

    Public Shared Sub Delete(ByVal row As DataRow)
        DeleteRow(row)
    End Sub

    ''' <summary>
    ''' Saves a row to the database.
    ''' </summary>
    ''' <param name="row">The row to save.</param>
    ''' <param name="transaction">The transaction to use for saving the row or Nothing to save the row outside of a transaction.</param>
    Public Shared Sub Save(ByVal row As System.Data.DataRow, ByVal transaction As System.Data.Common.DbTransaction)

        'If the row is detached, has not been added to a table and is not a deleted row
        If row.RowState = DataRowState.Detached AndAlso
           Not row.HasVersion(DataRowVersion.Original) Then

            'Add the row to the table
            ds.Tables(tableName).Rows.Add(row)

        End If

        'Save the row
        Common.Save(row, theAdapter, transaction)

    End Sub

    ''' <summary>
    ''' Saves the rows to the database.
    ''' </summary>
    ''' <param name="rows">The rows to save.</param>
    ''' <param name="transaction">The transaction to use for saving the row or Nothing to save the row outside of a transaction.</param>
    Public Shared Sub Save(ByVal rows As DataRow(), ByVal transaction As System.Data.Common.DbTransaction)

        'Go through each row
        For Each row In rows

            'If the row is detached, has not been added to a table and is not a deleted row
            If row.RowState = DataRowState.Detached AndAlso
               Not row.HasVersion(DataRowVersion.Original) Then

                'Add the row to the table
                ds.Tables(tableName).Rows.Add(row)

            End If

        Next

        'Save the rows
        Common.Save(rows, theAdapter, transaction)

    End Sub

    Public Shared Sub AcceptChanges(ByVal row As DataRow)
        Common.AcceptChanges(row)
    End Sub

    Public Shared Sub AcceptChanges(ByVal rows As DataRow())
        Common.AcceptChanges(rows)
    End Sub

    ''' <summary>
    ''' Searches by primary key across all loaded escalations, not only those of one transaction
    ''' settings row. Returns Nothing when the ID is not loaded.
    ''' </summary>
    Public Shared Function Find(ByVal id As System.Guid) As System.Data.DataRow

        Return ds.Tables(tableName).Rows.Find(id)

    End Function

    ''' <summary>
    ''' This is the same threshold Populate uses. With local rows at 1000 and 1200, a database row
    ''' at 1205 is merged and one at 1100 is not.
    ''' </summary>
    Public Shared Function GetMaxRowVersion(ByVal transactionSettingsID As Guid) As Long
        Return Common.GetMaxRowVersion(From row In ds.Tables(tableName) Join tsRow In ds.Tables("TransactionSettingsEscalations") On row!ID Equals tsRow!Escalation_ID Where Object.Equals(tsRow!TransactionSettings_ID, transactionSettingsID) Select row)
    End Function

End Class
End Namespace
