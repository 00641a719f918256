' Caches and saves the links between a Present3 and intrusion partitions, each with its panel, in
' the shared dataset table named by tableName. One shared adapter, built once, selects rows by
' Present3_ID and writes them back through two stored procedures and a delete keyed on all three
' IDs. Populate loads the server's rows into a clone under a lock, reconciles them with the cached
' rows, merges them in and raises the added and removed events. GetPresent3IntrusionPartitions
' calls Populate and then maps cached rows to partition objects found on the site's ICU panels.
' ClearP3PartitionsFromDatabase deletes on the server directly, inside the caller's transaction.
Imports System.Collections.ObjectModel
Imports System.Data.Common

Namespace DAL
Friend Class JoinPresent3IntrusionPartitions

  Protected Shared tableName As String = "Present3IntrusionPartitions"
  Private Shared table As DataTable
  Protected Shared p3IDColumnName As String = "Present3_ID"
  Protected Shared partitionIDColumnName As String = "IntrusionPartition_ID"
  Protected Shared panelIDColumnName As String = "IntrusionPanel_ID"

  ''' <summary>
  ''' One adapter serves every caller, so Populate locks its select command while setting the
  ''' parameter and opening the connection.
  ''' </summary>
  Protected Shared theAdapter As DbDataAdapter = CreatePresent3IntrusionPartitionsDataAdapter()

  Shared Sub New()
    table = Common.CreateTableAndFillSchema(tableName)
  End Sub

  ''' <summary>
  ''' Insert and update take current column values; update also passes the original values, so the
  ''' procedure can find a row whose IDs were changed since it was loaded.
  ''' </summary>
  Private Shared Function CreatePresent3IntrusionPartitionsDataAdapter() As DbDataAdapter
    Dim newDataAdapter As DbDataAdapter = Common.GetNewDataAdapter()
    Dim selectCommand As DbCommand = Common.GetNewCommand
    Dim insertCommand As DbCommand = Common.GetNewCommand
    Dim updateCommand As DbCommand = Common.GetNewCommand
    Dim deleteCommand As DbCommand = Common.GetNewCommand

    selectCommand.CommandText = "SELECT * FROM Present3IntrusionPartitions WHERE Present3_ID = @Present3_ID"
    selectCommand.Connection = Common.GetNewConnection()
    selectCommand.Parameters.Add(Common.CreateParameter("@Present3_ID", Valvivio.Enums.DbDataType.UniqueIdentifier, 16, "Present3_ID", DataRowVersion.Current, False, ParameterDirection.Input))

    newDataAdapter.SelectCommand = selectCommand

    insertCommand.CommandText = "InsertPresent3IntrusionPartitions"
    insertCommand.CommandType = CommandType.StoredProcedure

    insertCommand.Parameters.Add(Common.CreateParameter("@Present3_ID", Valvivio.Enums.DbDataType.UniqueIdentifier, 16, "Present3_ID", DataRowVersion.Current, False, ParameterDirection.Input))
    insertCommand.Parameters.Add(Common.CreateParameter("@IntrusionPartition_ID", Valvivio.Enums.DbDataType.UniqueIdentifier, 16, "IntrusionPartition_ID", DataRowVersion.Current, False, ParameterDirection.Input))
    insertCommand.Parameters.Add(Common.CreateParameter("@IntrusionPanel_ID", Valvivio.Enums.DbDataType.UniqueIdentifier, 16, "IntrusionPanel_ID", DataRowVersion.Current, False, ParameterDirection.Input))

    newDataAdapter.InsertCommand = insertCommand

    updateCommand.CommandText = "UpdatePresent3IntrusionPartitions"
    updateCommand.CommandType = CommandType.StoredProcedure

    updateCommand.Parameters.Add(Common.CreateParameter("@Present3_ID", Valvivio.Enums.DbDataType.UniqueIdentifier, 16, "Present3_ID", DataRowVersion.Current, False, ParameterDirection.Input))
    updateCommand.Parameters.Add(Common.CreateParameter("@IntrusionPartition_ID", Valvivio.Enums.DbDataType.UniqueIdentifier, 16, "IntrusionPartition_ID", DataRowVersion.Current, False, ParameterDirection.Input))
    updateCommand.Parameters.Add(Common.CreateParameter("@IntrusionPanel_ID", Valvivio.Enums.DbDataType.UniqueIdentifier, 16, "IntrusionPanel_ID", DataRowVersion.Current, False, ParameterDirection.Input))
    updateCommand.Parameters.Add(Common.CreateParameter("@Original_Present3_ID", Valvivio.Enums.DbDataType.UniqueIdentifier, 16, "Present3_ID", DataRowVersion.Original, False, ParameterDirection.Input))
    updateCommand.Parameters.Add(Common.CreateParameter("@Original_IntrusionPartition_ID", Valvivio.Enums.DbDataType.UniqueIdentifier, 16, "IntrusionPartition_ID", DataRowVersion.Original, False, ParameterDirection.Input))
    updateCommand.Parameters.Add(Common.CreateParameter("@Original_IntrusionPanel_ID", Valvivio.Enums.DbDataType.UniqueIdentifier, 16, "IntrusionPanel_ID", DataRowVersion.Original, False, ParameterDirection.Input))

    newDataAdapter.UpdateCommand = updateCommand

    ' All three original values must match, so a row whose panel ID differs at the server deletes
    ' nothing.
    deleteCommand.CommandText = "DELETE FROM Present3IntrusionPartitions WHERE  Present3_ID = @Original_Present3_ID AND IntrusionPartition_ID = @Original_IntrusionPartition_ID AND IntrusionPanel_ID = @Original_IntrusionPanel_ID "
    deleteCommand.Parameters.Add(Common.CreateParameter("@Original_Present3_ID", Valvivio.Enums.DbDataType.UniqueIdentifier, 16, "Present3_ID", DataRowVersion.Original, False, ParameterDirection.Input))
    deleteCommand.Parameters.Add(Common.CreateParameter("@Original_IntrusionPartition_ID", Valvivio.Enums.DbDataType.UniqueIdentifier, 16, "IntrusionPartition_ID", DataRowVersion.Original, False, ParameterDirection.Input))
    deleteCommand.Parameters.Add(Common.CreateParameter("@Original_IntrusionPanel_ID", Valvivio.Enums.DbDataType.UniqueIdentifier, 16, "IntrusionPanel_ID", DataRowVersion.Original, False, ParameterDirection.Input))
    newDataAdapter.DeleteCommand = deleteCommand

    Return newDataAdapter

  End Function


  ''' <summary>
  ''' keepChanges is passed to Merge, so local edits survive. Together with wasModified it also
  ''' decides whether a cached row missing at the server is kept and re-marked for insert, or
  ''' removed with an event.
  ''' </summary>
  Public Shared Sub Populate(present3ID As Guid, keepChanges As Boolean, wasModified As Boolean)
    If DbExtensions.DatabaseState.CanConnect Then
      ' The schema can be empty if the shared constructor could not fill it; Populate retries the
      ' fill here and gives up quietly if that fails too.
      If table.Columns.Count = 0 Then
        If Not Common.FillSchema(table) Then
          Return
        End If
      End If



      ' Clone copies the schema and primary key but no rows, so Rows.Find on tableCopy can match
      ' the two-column key.
      Dim tableCopy As DataTable = Common.ds.Tables(tableName).Clone()

      SyncLock theAdapter.SelectCommand
        theAdapter.SelectCommand.Parameters("@Present3_ID").Value = present3ID

        Try
          ' If the open fails, the error is logged and the database is marked unreachable, so
          ' later calls skip all work; the cache is left untouched.
          theAdapter.SelectCommand.Connection.Open()
        Catch ex As Exception

          ErrorManagement.LogError(ex.ToString)
          DbExtensions.DatabaseState.CanConnect = False
          Return
        End Try

        Try
          theAdapter.Fill(tableCopy)
        Finally
          ' The connection is closed even if Fill throws, and the exception still propagates.
          theAdapter.SelectCommand.Connection.Close()
        End Try
      End SyncLock

      ' OriginalRows yields unchanged, modified and deleted rows but never Added ones. Adding the
      ' Deleted rows again can list a deleted row twice; after its first pass removes it, the row
      ' is Detached and the check below skips it.
      Dim match = New List(Of DataRow)(Common.ds.Tables(tableName).Select(String.Format("Present3_ID = '{0}' ", present3ID), Nothing, DataViewRowState.OriginalRows))
      match.AddRange(Common.ds.Tables(tableName).Select(String.Format("Present3_ID = '{0}' ", present3ID), Nothing, DataViewRowState.Deleted))

      For Each row As DataRow In match
        If row.RowState <> DataRowState.Detached Then
          ' Deleted rows have no current version, and modified rows may carry new keys, so the
          ' original values are used to match what the server held.
          Dim version As DataRowVersion = If((row.RowState = DataRowState.Deleted Or row.RowState = DataRowState.Modified), DataRowVersion.Original, DataRowVersion.Default)

          ' A cached, non-Added row absent from the server result was removed at the server.
          If tableCopy.Rows.Find({row.Item("Present3_ID", version), row.Item("IntrusionPartition_ID", version)}) Is Nothing And row.RowState <> DataRowState.Added Then
            ' Re-marking the row as Added makes the next save insert it again. For example, if
            ' partition P was dropped by another client while this Present3 was edited locally,
            ' P's link is kept.
            If keepChanges And wasModified And row.RowState = DataRowState.Unchanged Then
              ' if this row was deleted at the server and we are keeping changes, set the state to added
              Dim targetrow As DataRow = Common.ds.Tables(tableName).Rows.Find({row.Item("Present3_ID", version), row.Item("IntrusionPartition_ID", version)})

              If targetrow IsNot Nothing Then
                targetrow.SetAdded()
              End If

            Else
              ' Rows.Remove detaches the row instead of marking it deleted, so no delete reaches
              ' the server for it later.
              RaiseEvent P3PartitionAssignmentRemoved(present3ID, row.Item(partitionIDColumnName, version), row.Item(panelIDColumnName, version))

              SyncLock Common.ds.Tables(tableName)
              Common.ds.Tables(tableName).Rows.Remove(row) ' this will result in a RowDeleting event being raised
              End SyncLock
            End If
          End If
        End If
      Next

      ' Server rows with no cached counterpart for the same partition are new. For example, if the
      ' server has A and B and the cache has A, only B raises an added event.
      Dim newRows As New List(Of DataRow)
      For Each row In tableCopy.Rows
        If (From x In match
               Where x.RowState <> DataRowState.Detached AndAlso
                   (Equals(x.Item("Present3_ID", If((x.RowState = DataRowState.Deleted Or x.RowState = DataRowState.Modified), DataRowVersion.Original, DataRowVersion.Default)), present3ID) And
                   Equals(x.Item("IntrusionPartition_ID", If((x.RowState = DataRowState.Deleted Or x.RowState = DataRowState.Modified), DataRowVersion.Original, DataRowVersion.Default)), row("IntrusionPartition_ID")))).FirstOrDefault Is Nothing Then

          newRows.Add(row)
        End If
      Next

      SyncLock Common.ds.Tables(tableName)
        ' Unless changes are kept, server values replace the current values of matching cached
        ' rows. Columns missing from the cache are dropped.
        Common.ds.Tables(tableName).Merge(tableCopy, keepChanges, MissingSchemaAction.Ignore)
      End SyncLock

      ' Events fire after the merge, so handlers already find the new rows in the cache.
      For Each row As DataRow In newRows
        RaiseEvent P3PartitionAssignmentAdded(present3ID, row(partitionIDColumnName), row(panelIDColumnName))
      Next

    End If

  End Sub
  Friend Shared Event P3PartitionAssignmentAdded(present3ID As Guid, intrusionPartitionID As Guid, icuID As Guid)
  Friend Shared Event P3PartitionAssignmentRemoved(present3ID As Guid, intrusionPartitionID As Guid, icuID As Guid)

  ''' <summary>
  ''' The Present3 must sit under a Reader under an ACU under a Site, or the casts fail; cached
  ''' local changes are always kept.
  ''' </summary>
  Public Shared Function GetPresent3IntrusionPartitions(present3 As Global.Valvivio.Present3) As ObservableCollection(Of Global.Valvivio.IntrusionPartition)
    Populate(present3.ID, True, present3.WasModified)

    Dim IntrusionPanels = CType(CType(CType(present3.Parent, Global.Valvivio.Reader).Parent, Global.Valvivio.ACU).Parent, Global.Valvivio.Site).Panels.Where(Function(p) TypeOf p Is ICU).Select(Function(p) CType(p, ICU))

    Dim partitions As New ObservableCollection(Of Global.Valvivio.IntrusionPartition)

    ' Every cached row is scanned, including other Present3s' links; those are filtered out below
    ' by comparing p3id.
    For Each row As DataRow In Common.ds.Tables(tableName).Rows
      If row.RowState = DataRowState.Deleted Then Continue For
      Dim panelID, partitionID, p3id As Guid
      panelID = row.Item(panelIDColumnName)
      partitionID = row.Item(partitionIDColumnName)
      p3id = row.Item(p3IDColumnName)

      ' A row whose panel is not an ICU on this site, or whose partition is not on that panel, is
      ' left out without error.
      Dim panel = IntrusionPanels.FirstOrDefault(Function(p) Equals(p.ID, panelID))
      If panel IsNot Nothing Then
        Dim part As Global.Valvivio.IntrusionPartition = panel.Partitions.FirstOrDefault(Function(p) Equals(p.ID, partitionID) AndAlso Equals(present3.ID, p3id))
        If part IsNot Nothing Then
          partitions.Add(part)
        End If
      End If

    Next

    Return partitions
  End Function

  ''' <summary>
  ''' If a row for the key pair is already cached, it is returned with its panel ID unchanged;
  ''' otherwise a new row is built and added.
  ''' </summary>
  Public Shared Function Create(present3ID As Guid, intrusionPartitionID As Guid, intrusionPanelID As Guid) As DataRow
    Dim row As DataRow = Find(present3ID, intrusionPartitionID)
    If row Is Nothing Then
      row = Common.ds.Tables(tableName).NewRow()
      row(p3IDColumnName) = present3ID
      row(partitionIDColumnName) = intrusionPartitionID
      row(panelIDColumnName) = intrusionPanelID

      table.Rows.Add(row)

    End If

    Return row
  End Function
  ''' <summary>
  ''' Key values follow the table's primary key order, Present3_ID then IntrusionPartition_ID; the
  ''' result is Nothing when no row matches.
  ''' </summary>
  Public Shared Function Find(p3ID As Guid, partitionID As Guid) As DataRow
    Return Common.ds.Tables(tableName).Rows.Find({p3ID, partitionID})

  End Function

  Public Shared Sub Delete(row As DataRow)
    Common.DeleteRow(row)
  End Sub

  Public Shared Sub Save(row As DataRow, transaction As DbTransaction)
    Common.Save(row, theAdapter, transaction)
  End Sub
  Public Shared Sub Save(rows As DataRow(), transaction As DbTransaction)
    Common.Save(rows, theAdapter, transaction)
  End Sub
  Public Shared Sub AcceptChanges(rows As DataRow())
    Common.AcceptChanges(rows)
  End Sub

  ''' <summary>
  ''' Rows already attached to a table are left alone, so calling this twice does not add the row
  ''' twice.
  ''' </summary>
  Public Shared Sub Add(row As DataRow)
    If row.RowState = DataRowState.Detached Then
      Common.AddRow(row, tableName)
    End If

  End Sub

  ''' <summary>
  ''' Deletes every server row for this Present3 without touching the cache; nothing runs while the
  ''' database is marked unreachable. The command runs on the transaction's connection, so the
  ''' transaction must not be Nothing.
  ''' </summary>
  Public Shared Sub ClearP3PartitionsFromDatabase(p3id As Guid, transaction As DbTransaction)
    If DbExtensions.DatabaseState.CanConnect Then
      Dim cmdDel As DbCommand = transaction.Connection.CreateCommand()
      cmdDel.CommandText = "Delete From Present3IntrusionPartitions WHERE [Present3_ID] = @Present3_ID "
      cmdDel.Parameters.Add(Common.CreateParameter("@Present3_ID", Valvivio.Enums.DbDataType.UniqueIdentifier, 16, "Present3_ID", DataRowVersion.Current, False, ParameterDirection.Input))

      cmdDel.Parameters("@Present3_ID").Value = p3id
      cmdDel.Transaction = transaction

      cmdDel.ExecuteNonQuery()
    End If
  End Sub


End Class
End Namespace
