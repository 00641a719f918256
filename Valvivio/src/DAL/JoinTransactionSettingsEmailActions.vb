' Keeps the rows that link transaction settings to email actions, held in the shared DataSet table
' TransactionSettingsEmailActions, in step with the database. Populate loads one settings ID's
' rows through the shared adapter. It then drops local rows the database no longer has and merges
' in the rows it lacks, raising RowDeletedEvent or RowAddedEvent for each. Create, Add, Delete and
' Save work on single rows, and Save attaches new detached rows before passing them to Common.Save
' with the shared adapter and the caller's transaction. Find, AcceptChanges and
' RemoveRowFromMemory read or settle rows already in memory.
Option Explicit On
Option Strict On

Imports Valvivio.Enums
Imports System.Data
Imports System.Data.Common
Imports System.Collections.Generic
Imports System.Linq


Namespace DAL
Friend Class JoinTransactionSettingsEmailActions

    Protected Shared tableName As String = "TransactionSettingsEmailActions"
    ''' <summary>
    ''' Private schema copy, used by Populate only to check whether the schema has been loaded (it
    ''' has columns).
    ''' </summary>
    Private Shared table As DataTable
    ''' <summary>
    ''' One adapter shared by every caller, so Populate locks its select command while setting the
    ''' parameter and filling.
    ''' </summary>
    Protected Shared theAdapter As DbDataAdapter = CreateDataAdapter()

    ''' <summary>
    ''' Raised by Populate only, before the matching row is merged or removed, so a handler that
    ''' calls Find sees the table as it was before the change.
    ''' </summary>
    Friend Shared Event RowAddedEvent(transactionSettingsID As Guid, emailActionID As Guid)
    Friend Shared Event RowDeletedEvent(transactionSettingsID As Guid, emailActionID As Guid)

    ''' <summary>
    ''' Shared field initializers run before this body, so the adapter exists before the schema
    ''' table is built.
    ''' </summary>
    Shared Sub New()
        table = Common.CreateTableAndFillSchema(tableName)
    End Sub


#Region " Create Data Adapter "

    ''' <summary>
    ''' Select and delete are inline SQL, while insert and update call stored procedures. Each GUID
    ''' parameter is sized 16, the byte length of a uniqueidentifier.
    ''' </summary>
    Private Shared Function CreateDataAdapter() As DbDataAdapter
        Dim adapter As DbDataAdapter = Common.GetNewDataAdapter
        Dim selectCommand As DbCommand = Common.GetNewCommand
        Dim insertCommand As DbCommand = Common.GetNewCommand
        Dim updateCommand As DbCommand = Common.GetNewCommand
        Dim deleteCommand As DbCommand = Common.GetNewCommand

        selectCommand.CommandText = "SELECT *" & _
           " FROM TransactionSettingsEmailActions WHERE TransactionSettings_ID = @TransactionSettings_ID"
        ' Only the select command gets its own connection here, and Populate opens and closes that
        ' connection itself.
        selectCommand.Connection = Common.GetNewConnection
        selectCommand.Parameters.Add(Common.CreateParameter("@TransactionSettings_ID", DbDataType.UniqueIdentifier, 16, "TransactionSettings_ID", DataRowVersion.Current, False, ParameterDirection.Input))
        adapter.SelectCommand = selectCommand


        insertCommand.CommandText = "InsertTransactionSettingsEmailActions"
        insertCommand.CommandType = CommandType.StoredProcedure
        insertCommand.Parameters.Add(Common.CreateParameter("@TransactionSettings_ID", DbDataType.UniqueIdentifier, 16, "TransactionSettings_ID", DataRowVersion.Current, False, ParameterDirection.Input))
        insertCommand.Parameters.Add(Common.CreateParameter("@EmailAction_ID", DbDataType.UniqueIdentifier, 16, "EmailAction_ID", DataRowVersion.Current, False, ParameterDirection.Input))
        adapter.InsertCommand = insertCommand

        updateCommand.CommandText = "UpdateTransactionSettingsEmailActions"
        updateCommand.CommandType = CommandType.StoredProcedure
        updateCommand.Parameters.Add(Common.CreateParameter("@TransactionSettings_ID", DbDataType.UniqueIdentifier, 16, "TransactionSettings_ID", DataRowVersion.Current, False, ParameterDirection.Input))
        updateCommand.Parameters.Add(Common.CreateParameter("@EmailAction_ID", DbDataType.UniqueIdentifier, 16, "EmailAction_ID", DataRowVersion.Current, False, ParameterDirection.Input))
        ' The update sends both current and original key values, so a row whose key columns were
        ' edited can still be matched to its stored pair.
        updateCommand.Parameters.Add(Common.CreateParameter("@Original_TransactionSettings_ID", DbDataType.UniqueIdentifier, 16, "TransactionSettings_ID", DataRowVersion.Original, False, ParameterDirection.Input))
        updateCommand.Parameters.Add(Common.CreateParameter("@Original_EmailAction_ID", DbDataType.UniqueIdentifier, 16, "EmailAction_ID", DataRowVersion.Original, False, ParameterDirection.Input))
        adapter.UpdateCommand = updateCommand

        ' Deletes match on Original values because a deleted row's Current version is no longer
        ' readable.
        deleteCommand.CommandText = "DELETE FROM TransactionSettingsEmailActions WHERE TransactionSettings_ID = @Original_TransactionSettings_ID AND EmailAction_ID = @Original_EmailAction_ID"
        deleteCommand.Parameters.Add(Common.CreateParameter("@Original_TransactionSettings_ID", DbDataType.UniqueIdentifier, 16, "TransactionSettings_ID", DataRowVersion.Original, False, ParameterDirection.Input))
        deleteCommand.Parameters.Add(Common.CreateParameter("@Original_EmailAction_ID", DbDataType.UniqueIdentifier, 16, "EmailAction_ID", DataRowVersion.Original, False, ParameterDirection.Input))
        adapter.DeleteCommand = deleteCommand

        Return adapter
    End Function

#End Region

#Region " Populate "

    Public Shared Sub Populate(transactionSettingsID As Guid,
                               Optional ByVal keepChanges As Boolean = False,
                               Optional ByVal wasModified As Boolean = False)
        If DbExtensions.DatabaseState.CanConnect Then
            ' If the schema never loaded, one more attempt is made here, and nothing runs if that
            ' fails too.
            If Not table.Columns.Count = 0 OrElse Common.FillSchema(table) Then
                ' The refresh is skipped only when keepChanges and wasModified are both True.
                ' EmailAction.Populate below still runs in that case.
                If Not (keepChanges And wasModified) Then


                    ' The clone has the live table's schema and primary key but no rows, so the
                    ' fill cannot disturb in-memory data, and Rows.Find can be used on it below.
                    Dim theTable As DataTable = Common.ds.Tables(tableName).Clone
                    ' Setting the parameter value and filling must happen under the same lock, or
                    ' two callers could fill with each other's ID.
                    SyncLock theAdapter.SelectCommand
                        theAdapter.SelectCommand.Parameters("@TransactionSettings_ID").Value = transactionSettingsID
                        Try
                            theAdapter.SelectCommand.Connection.Open()
                        Catch ex As Exception
                            ErrorManagement.LogError(ex.ToString)
                            ' With CanConnect now False, later Populate calls do nothing until
                            ' something resets the flag. EmailAction.Populate is also skipped by
                            ' this Return.
                            DbExtensions.DatabaseState.CanConnect = False
                            Return
                        End Try
                        ' Fill leaves an explicitly opened connection open, so it is closed here
                        ' even when Fill throws.
                        Try
                            theAdapter.Fill(theTable)
                        Finally
                            theAdapter.SelectCommand.Connection.Close()
                        End Try
                    End SyncLock


                    ' This query is deferred. It is enumerated once into toDelete and again inside
                    ' newRows, which by then sees the table after removals.
                    Dim allRows = From row In Common.ds.Tables(tableName)
                                  Where row.RowState <> DataRowState.Deleted AndAlso
                                  Object.Equals(row("TransactionSettings_ID"), transactionSettingsID)
                                  Select row

                    ' Copied to an array because removing rows while enumerating the live table
                    ' would break the enumeration.
                    Dim toDelete() As DataRow = allRows.ToArray()

                    For Each row In toDelete
                        ' Any local pair missing from the fetched rows is dropped. Rows.Remove
                        ' detaches the row outright, so no delete is sent to the database later.
                        If theTable.Rows.Find(New Object() {row("TransactionSettings_ID"), row("EmailAction_ID")}) Is Nothing Then
                            RaiseEvent RowDeletedEvent(CType(row("TransactionSettings_ID"), System.Guid), CType(row("EmailAction_ID"), System.Guid))
                            SyncLock Common.ds.Tables(tableName)
                            Common.ds.Tables(tableName).Rows.Remove(row)
                            End SyncLock
                        End If
                    Next

                    ' Example: local pairs {A, B} and database pairs {B, C}. A was removed above,
                    ' C is selected here, and B is left as it is in memory.
                    Dim newRows = From row As DataRow In theTable.AsEnumerable()
                                  Where (From x In allRows
                                         Where Object.Equals(x("EmailAction_ID"), row("EmailAction_ID"))).FirstOrDefault Is Nothing
                                  Select row

                    ' Building the list runs the query once, so the events and the merge use the
                    ' same rows.
                    Dim results As New List(Of DataRow)(newRows)


                    For Each row In results
                        RaiseEvent RowAddedEvent(CType(row("TransactionSettings_ID"), System.Guid), CType(row("EmailAction_ID"), System.Guid))
                    Next

                    SyncLock Common.ds.Tables(tableName)
                        ' preserveChanges is keepChanges, and database columns absent from the
                        ' local schema are ignored.
                        Common.ds.Merge(results.ToArray, keepChanges, MissingSchemaAction.Ignore)
                    End SyncLock

                End If

                EmailAction.Populate(transactionSettingsID, False, Nothing)
            End If
        End If
    End Sub

#End Region

#Region " Create "

    ''' <summary>
    ''' Creates a new TransactionSettingsEmailActions DataRow
    ''' </summary>
    Public Shared Function Create(transactionSettingsID As Guid, emailActionID As Guid) As DataRow

        ' NewRow returns a detached row with the table's schema and defaults. It stays out of the
        ' table until Add or Save attaches it.
        Dim row As DataRow = Common.ds.Tables(tableName).NewRow()

        row("TransactionSettings_ID") = transactionSettingsID
        row("EmailAction_ID") = emailActionID

        Return row
    End Function

#End Region

#Region " Add "

    ''' <summary>
    ''' Adds a DataRow to the ds
    ''' </summary>
    Public Shared Sub Add(ByVal row As DataRow)

        ' Both conditions are always evaluated. A row already attached, or a duplicate
        ' settings/action pair, is ignored without any error.
        If row.RowState = DataRowState.Detached And Common.ds.Tables(tableName).Rows.Contains(New Object() {row("TransactionSettings_ID"), row("EmailAction_ID")}) = False Then
            Common.ds.Tables(tableName).Rows.Add(row)
        End If

    End Sub

#End Region

#Region " Delete "

    ''' <summary>
    ''' Deletes the row
    ''' </summary>
    Public Shared Sub Delete(row As DataRow)
        Common.DeleteRow(row)
    End Sub

#End Region

#Region " Save "

    ''' <summary>
    ''' Saves the row to the database.
    ''' </summary>
    ''' <param name="row"></param>
    Public Shared Sub Save(row As DataRow, transaction As DbTransaction)

        ' A detached row with no Original version has never been in the table. Adding it gives it
        ' the Added state, so the adapter inserts it.
        If row.RowState = DataRowState.Detached AndAlso Not row.HasVersion(DataRowVersion.Original) Then
            Common.ds.Tables(tableName).Rows.Add(row)
        End If

        Common.Save(row, theAdapter, transaction)

    End Sub

    ''' <summary>
    ''' Saves the rows to the database.
    ''' </summary>
    ''' <param name="rows"></param>
    Public Shared Sub Save(rows As DataRow(), transaction As DbTransaction)

        ' All new rows are attached first, so the whole set reaches Common.Save in a single call.
        For Each row As DataRow In rows
            If row.RowState = DataRowState.Detached AndAlso Not row.HasVersion(DataRowVersion.Original) Then
                Common.ds.Tables(tableName).Rows.Add(row)
            End If
        Next

        Common.Save(rows, theAdapter, transaction)

    End Sub

#End Region

#Region " BulkApplyChanges "
    ''' <summary>
    ''' Accept the Changes to a Row.
    ''' </summary>
    ''' <param name="row">This Row</param>
    ''' <remarks></remarks>
    Public Shared Sub AcceptChanges(row As DataRow)

        Common.AcceptChanges(row)

    End Sub

    ''' <summary>
    ''' AcceptChanges on the Rows.
    ''' </summary>
    ''' <param name="rows">These Rows</param>
    ''' <remarks></remarks>
    Public Shared Sub AcceptChanges(rows As DataRow())

        Common.AcceptChanges(rows)

    End Sub

    ' AcceptChanges on a single foreign key field:
    Friend Shared Sub AcceptChanges(transactionSettingsID As Guid)

        ' Every row for this transactionSettingsID has its changes accepted, whatever its
        ' EmailAction_ID. A deleted row is matched on its original value, and the rows are copied
        ' first because accepting a deletion removes the row from the table.
        Dim childRows = (From row In Common.ds.Tables(tableName)
                         Where row("TransactionSettings_ID", If(row.RowState = DataRowState.Deleted, DataRowVersion.Original, DataRowVersion.Current)).Equals(transactionSettingsID)).ToArray

        ' Iterates the array copy, since accepting a deletion removes that row from the table.
        For Each row In childRows
            Common.AcceptChanges(row)
        Next

    End Sub

#End Region

#Region " Find "

    ''' <summary>
    ''' Finds the row based on its primary key
    ''' </summary>
    ''' <remarks></remarks>
    Public Shared Function Find(transactionSettingsID As Guid, emailActionID As Guid) As DataRow
        ' Returns Nothing when the pair is not in memory.
        Return Common.ds.Tables(tableName).Rows.Find(New Object() {transactionSettingsID, emailActionID})
    End Function

    ''' <summary>
    ''' Returns all rows that has transactionSettingsID
    ''' </summary>
    ''' <remarks></remarks>
    Public Shared Function Find(transactionSettingsID As Guid) As IEnumerable(Of DataRow)
        ' Deferred, so the result reflects the table when it is enumerated, not when Find is
        ' called.
        Return From row As DataRow In Common.ds.Tables(tableName).AsEnumerable() Where row.RowState <> DataRowState.Deleted AndAlso CType(row("TransactionSettings_ID"), System.Guid) = transactionSettingsID
    End Function

#End Region


#Region "RemoveRowFromMemory"

    ''' <summary>
    ''' Unlike Delete, this drops the row from memory without marking it deleted, so a later save
    ''' sends nothing for it.
    ''' </summary>
    Public Shared Sub RemoveRowFromMemory(transactionSettingsID As Guid, emailActionID As Guid)
        Dim row As DataRow = Find(transactionSettingsID, emailActionID)

        If row IsNot Nothing Then
            Common.ds.Tables(tableName).Rows.Remove(row)
        End If

    End Sub

#End Region

End Class
End Namespace
