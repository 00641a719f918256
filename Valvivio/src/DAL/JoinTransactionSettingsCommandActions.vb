' Keeps an in-memory join table that links transaction settings to command actions inside the
' shared DataSet, and keeps it in step with the database. A single shared adapter is built once.
' It selects by settings ID, inserts and updates through stored procedures, and deletes by
' original key. Populate loads one settings ID's rows into a scratch table, drops in-memory rows
' the database no longer has, raises events for removals and additions, merges the new rows and
' then populates command actions. Create, Add and Save stage rows, and Save passes them to
' Common.Save with the adapter and a transaction.
Option Strict On
Option Explicit On
Imports System.Data.Common
Imports Valvivio.Enums

Namespace DAL


Friend Class JoinTransactionSettingsCommandActions

  ''' <summary>
  ''' Key into Common.ds.Tables; every member that touches rows goes through this name rather than
  ''' through the private table field.
  ''' </summary>
  Protected Shared tableName As String = "TransactionSettingsCommandActions"
  ''' <summary>
  ''' Only filled with schema; Populate checks its column count to decide whether the schema must be
  ''' fetched again.
  ''' </summary>
  Private Shared table As DataTable
  ''' <summary>
  ''' Created during type initialisation and shared by all callers, so Populate locks its
  ''' SelectCommand before changing the parameter value and the connection.
  ''' </summary>
  Protected Shared theAdapter As DbDataAdapter = CreateDataAdapter()

  ''' <summary>
  ''' Raised only by Populate, before the merge, so a handler that looks the row up in Common.ds
  ''' will not find it yet.
  ''' </summary>
  Friend Shared Event RowAddedEvent(transactionSettingsID As Guid, commandActionID As Guid)
  ''' <summary>
  ''' Raised only by Populate, just before the row is removed from memory.
  ''' </summary>
  Friend Shared Event RowDeletedEvent(transactionSettingsID As Guid, commandActionID As Guid)

  Shared Sub New()

    table = Common.CreateTableAndFillSchema(tableName)

  End Sub

  ''' <summary>
  ''' Only the select command gets a connection here; insert, update and delete get none.
  ''' </summary>
  Private Shared Function CreateDataAdapter() As DbDataAdapter
    Dim theAdapter As DbDataAdapter = Common.GetNewDataAdapter()
    Dim selectCommand As DbCommand = Common.GetNewCommand()
    Dim insertCommand As DbCommand = Common.GetNewCommand()
    Dim updateCommand As DbCommand = Common.GetNewCommand()
    Dim deleteCommand As DbCommand = Common.GetNewCommand()

    selectCommand.CommandText = "SELECT * FROM TransactionSettingsCommandActions WHERE TransactionSettings_ID = @TransactionSettings_ID"
    selectCommand.Connection = Common.GetNewConnection()
    selectCommand.Parameters.Add(Common.CreateParameter("@TransactionSettings_ID", DbDataType.UniqueIdentifier, 16, "TransactionSettings_ID", DataRowVersion.Current, False, ParameterDirection.Input))
    theAdapter.SelectCommand = selectCommand

    insertCommand.CommandText = "InsertTransactionSettingsCommandActions"
    insertCommand.CommandType = CommandType.StoredProcedure
    insertCommand.Parameters.Add(Common.CreateParameter("@TransactionSettings_ID", DbDataType.UniqueIdentifier, 16, "TransactionSettings_ID", DataRowVersion.Current, False, ParameterDirection.Input))
    insertCommand.Parameters.Add(Common.CreateParameter("@CommandAction_ID", DbDataType.UniqueIdentifier, 16, "CommandAction_ID", DataRowVersion.Current, False, ParameterDirection.Input))
    theAdapter.InsertCommand = insertCommand

    updateCommand.CommandText = "UpdateTransactionSettingsCommandActions"
    updateCommand.CommandType = CommandType.StoredProcedure
    updateCommand.Parameters.Add(Common.CreateParameter("@TransactionSettings_ID", DbDataType.UniqueIdentifier, 16, "TransactionSettings_ID", DataRowVersion.Current, False, ParameterDirection.Input))
    updateCommand.Parameters.Add(Common.CreateParameter("@CommandAction_ID", DbDataType.UniqueIdentifier, 16, "CommandAction_ID", DataRowVersion.Current, False, ParameterDirection.Input))
    ' Original-version values let the update procedure find the stored row even when one or both
    ' key columns have changed.
    updateCommand.Parameters.Add(Common.CreateParameter("@Original_TransactionSettings_ID", DbDataType.UniqueIdentifier, 16, "TransactionSettings_ID", DataRowVersion.Original, False, ParameterDirection.Input))
    updateCommand.Parameters.Add(Common.CreateParameter("@Original_CommandAction_ID", DbDataType.UniqueIdentifier, 16, "CommandAction_ID", DataRowVersion.Original, False, ParameterDirection.Input))
    theAdapter.UpdateCommand = updateCommand

    ' Uses Original versions because a Deleted row's Current values cannot be read.
    deleteCommand.CommandText = "DELETE FROM TransactionSettingsCommandActions WHERE TransactionSettings_ID = @Original_TransactionSettings_ID AND CommandAction_ID = @Original_CommandAction_ID"
    deleteCommand.Parameters.Add(Common.CreateParameter("@Original_TransactionSettings_ID", DbDataType.UniqueIdentifier, 16, "TransactionSettings_ID", DataRowVersion.Original, False, ParameterDirection.Input))
    deleteCommand.Parameters.Add(Common.CreateParameter("@Original_CommandAction_ID", DbDataType.UniqueIdentifier, 16, "CommandAction_ID", DataRowVersion.Original, False, ParameterDirection.Input))
    theAdapter.DeleteCommand = deleteCommand

    Return theAdapter
  End Function

  ''' <summary>
  ''' When keepChanges and wasModified are both True, the database refresh is skipped but command
  ''' actions are still populated.
  ''' </summary>
  Public Shared Sub Populate(transactionSettingsID As Guid, Optional keepChanges As Boolean = False, Optional wasModified As Boolean = False)
    If DbExtensions.DatabaseState.CanConnect = False Then Exit Sub
    ' A column count of zero means the schema load in the shared constructor did not succeed, so
    ' it is retried here.
    If table.Columns.Count = 0 AndAlso Common.FillSchema(table) = False Then Exit Sub

    If Not (keepChanges = True And wasModified = True) Then

      Dim tmp As DataTable
      ' Clone copies the schema, including the primary key, without rows, so tmp.Rows.Find below
      ' can search by the two-part key.
      tmp = Common.ds.Tables(tableName).Clone

      SyncLock theAdapter.SelectCommand
        theAdapter.SelectCommand.Parameters("@TransactionSettings_ID").Value = transactionSettingsID
        Try
          ' If the connection fails, the error is logged and the database is flagged unreachable,
          ' so later calls return at once; CommandAction.Populate is skipped too.
          theAdapter.SelectCommand.Connection.Open()
        Catch ex As Exception
          ErrorManagement.LogError(ex.ToString)
          DbExtensions.DatabaseState.CanConnect = False
          Exit Sub
        End Try
        Try
          theAdapter.Fill(tmp)
        Finally
          theAdapter.SelectCommand.Connection.Close()
        End Try
      End SyncLock

      ' The query is deferred. The loop below snapshots it with ToArray because removing rows
      ' changes the collection. When it is enumerated again later, it yields only the rows that
      ' survived.
      Dim rowsToMerge = From row As DataRow In Common.ds.Tables(tableName).AsEnumerable()
                        Where row.RowState <> DataRowState.Deleted AndAlso
                              Equals(row("TransactionSettings_ID"), transactionSettingsID)
                        Select row

      ' Delete pre-existing rows that are not included in latest db results
      For Each existingRow In rowsToMerge.ToArray
        ' Example: memory holds (S,A) and (S,B) and the database returns only (S,A), so (S,B)
        ' raises RowDeletedEvent and is removed.
        If tmp.Rows.Find(New Object() {existingRow("TransactionSettings_ID"),
                                        existingRow("CommandAction_ID")}) Is Nothing Then
          RaiseEvent RowDeletedEvent(CType(existingRow("TransactionSettings_ID"), Guid), CType(existingRow("CommandAction_ID"), Guid))
          SyncLock Common.ds.Tables(tableName)
          ' Rows.Remove drops the row without marking it Deleted, so no database delete is ever
          ' sent for it.
          Common.ds.Tables(tableName).Rows.Remove(existingRow)
          End SyncLock
        End If
      Next

      ' Gather rows that are in db but not yet in memory
      Dim rows As New List(Of DataRow)(From row As DataRow In tmp.AsEnumerable()
                                       Where rowsToMerge.FirstOrDefault(Function(x)
                                                                          ' Comparing only CommandAction_ID is enough because
                                                                          ' rowsToMerge is already filtered to this settings
                                                                          ' ID. With database rows (S,A) and (S,C) and
                                                                          ' surviving row (S,A), only (S,C) is gathered.
                                                                          Return Equals(x("CommandAction_ID"), row("CommandAction_ID"))
                                                                        End Function) Is Nothing
                                       Select row)

      ' See which rows were added since last time (useful for updating parent-child forms)
      For Each row In rows
        RaiseEvent RowAddedEvent(CType(row("TransactionSettings_ID"), Guid), CType(row("CommandAction_ID"), Guid))
      Next

      ' Merge tables
      SyncLock Common.ds.Tables(tableName)
        ' Only new rows are merged, so rows already in memory keep their values rather than being
        ' refreshed. Columns missing from the target are ignored.
        Common.ds.Merge(rows.ToArray, preserveChanges:=keepChanges, missingSchemaAction:=MissingSchemaAction.Ignore)
      End SyncLock

    End If

    CommandAction.Populate(transactionSettingsID, False, Nothing)
  End Sub

  ''' <summary>
  ''' Returns a detached row with the table's schema; nothing is stored until Add or Save.
  ''' </summary>
  Public Shared Function Create(transactionSettingsID As Guid, commandActionID As Guid) As DataRow
    Dim row As DataRow = Common.ds.Tables(tableName).NewRow
    row("TransactionSettings_ID") = transactionSettingsID
    row("CommandAction_ID") = commandActionID
    Return row
  End Function

  Public Shared Sub Add(row As DataRow)
    ' Rows that are already attached, or whose key already exists, are silently ignored.
    If row.RowState = DataRowState.Detached And
       Common.ds.Tables(tableName).Rows.Contains(New Object() {row("TransactionSettings_ID"),
                                                                row("CommandAction_ID")}) = False Then
      Common.ds.Tables(tableName).Rows.Add(row)
    End If
  End Sub

  Public Shared Sub Delete(row As DataRow)
    Common.DeleteRow(row)
  End Sub

  Public Shared Sub Save(row As DataRow, transaction As DbTransaction)
    ' A new detached row is attached first so the adapter sees it as Added and inserts it.
    If row.RowState = DataRowState.Detached AndAlso row.HasVersion(DataRowVersion.Original) = False Then Common.ds.Tables(tableName).Rows.Add(row)
    Common.Save(row, theAdapter, transaction)
  End Sub

  Public Shared Sub Save(rows() As DataRow, transaction As DbTransaction)
    For Each row As DataRow In rows
      If row.RowState = DataRowState.Detached AndAlso row.HasVersion(DataRowVersion.Original) = False Then Common.ds.Tables(tableName).Rows.Add(row)
    Next
    ' The whole batch goes to Common.Save under the one transaction.
    Common.Save(rows, theAdapter, transaction)
  End Sub

  Public Shared Sub AcceptChanges(row As DataRow)
    Common.AcceptChanges(row)
  End Sub

  Public Shared Sub AcceptChanges(rows As DataRow())
    Common.AcceptChanges(rows)
  End Sub

  Friend Shared Sub AcceptChanges(transactionSettingsID As Guid)
    ' Deleted rows are read through their Original version, because their Current values throw.
    ' ToArray is needed because accepting a deletion removes the row from the collection.
    For Each row In (From currentRow As DataRow In Common.ds.Tables(tableName) Where currentRow("TransactionSettings_ID", If(currentRow.RowState = DataRowState.Deleted, DataRowVersion.Original, DataRowVersion.Current)).Equals(transactionSettingsID)).ToArray
      Common.AcceptChanges(row)
    Next
  End Sub

  Public Shared Function Find(transactionSettingsID As Guid, commandActionID As Guid) As DataRow
    Return Common.ds.Tables(tableName).Rows.Find(New Object() {transactionSettingsID, commandActionID})
  End Function

  Public Shared Function Find(transactionSettingsID As Guid) As IEnumerable(Of DataRow)
    ' Deleted rows are excluded before the cast, because their Current values cannot be read; the
    ' query runs lazily on enumeration.
    Return From row As DataRow In Common.ds.Tables(tableName).AsEnumerable()
           Where row.RowState <> DataRowState.Deleted AndAlso CType(row("TransactionSettings_ID"), Guid) = transactionSettingsID
  End Function

  ''' <summary>
  ''' Does nothing when the key is absent; the row is not marked Deleted, so the database row stays.
  ''' </summary>
  Public Shared Sub RemoveRowFromMemory(transactionSettingsID As Guid, commandActionID As Guid)
    Dim row As DataRow = Find(transactionSettingsID, commandActionID)
    If row IsNot Nothing Then Common.ds.Tables(tableName).Rows.Remove(row)
  End Sub

End Class


End Namespace
