' Keeps an in-memory License table in step with the database through one shared data adapter that
' is built when the class is first used. Populate fills a schema-only clone from the database and
' compares it with the rows held in the dataset. It raises events for rows that vanished or
' appeared, then merges the fresh rows in while keeping local pending edits. GetLicenses and
' GetAdditionalLicenses refresh first and then wrap rows of chosen license types. Create adds rows
' locally, and Save writes a row through the adapter inside the caller's transaction.
Imports System.Data.Common
Namespace DAL
Friend Class License

#Region "Events"
  ''' <summary>
  ''' Raised by Populate for each ID that was in the database but not in the local table, after the
  ''' merge has put that row into the dataset.
  ''' </summary>
  Public Shared Event LicenseAdded(ByVal row As DataRow)
  ''' <summary>
  ''' Raised with the row's ID just before an unregistered row missing from the database is removed
  ''' from the dataset table.
  ''' </summary>
  Public Shared Event LicenseRemoved(ByVal id As Guid)
  ''' <summary>
  ''' Carries a detached copy of a row that is missing from the database but is kept locally, so
  ''' handlers can read the values without touching the live row.
  ''' </summary>
  Public Shared Event ModifiedLicenseRemoved(ByVal id As DataRow)
#End Region

#Region "Parameters"
    Private Shared tableName As String = "License"
#End Region

#Region "Shared Members"
  ''' <summary>
  ''' Shared field initializers run in textual order, so tableName is already set when the table
  ''' initializer below uses it.
  ''' </summary>
  Private Shared theAdapter As DbDataAdapter = CreateLicenseDataAdapter()
  Private Shared table As DataTable = Common.CreateTableAndFillSchema(tableName)
#End Region

#Region "Shared Functions"
  ''' <summary>
  ''' Update and delete both match on the original ID and RowVersion, so a row changed elsewhere
  ''' since it was loaded matches nothing. Delete also only removes rows whose IsRegistered is 0.
  ''' </summary>
  Private Shared Function CreateLicenseDataAdapter() As DbDataAdapter
    Dim lda As DbDataAdapter = Common.GetNewDataAdapter()
    Dim selectCmd As DbCommand = Common.GetNewCommand()
    Dim updateCmd As DbCommand = Common.GetNewCommand()
    Dim insertCmd As DbCommand = Common.GetNewCommand()
    Dim deleteCmd As DbCommand = Common.GetNewCommand()

#Region "Select Command"
    ' Select
    selectCmd.CommandText = "SELECT * FROM License Order By [LicenseType]"
    selectCmd.Connection = Common.GetNewConnectionNoSQLServerCheck

    lda.SelectCommand = selectCmd
#End Region

#Region "Insert Command"
    ' Insert
    insertCmd.CommandText = "InsertLicense"
    insertCmd.CommandType = CommandType.StoredProcedure

    ' The client-generated ID is inserted with the other Current values; RowVersion is not sent
    ' because the database supplies it.
    insertCmd.Parameters.Add(Common.CreateParameter("@ID", Enums.DbDataType.UniqueIdentifier, 16, "ID", DataRowVersion.Current, False, ParameterDirection.Input))
    insertCmd.Parameters.Add(Common.CreateParameter("@LicenseValue", Enums.DbDataType.NVarChar, 50, "LicenseValue", DataRowVersion.Current, False, ParameterDirection.Input))
    insertCmd.Parameters.Add(Common.CreateParameter("@IsRegistered", Enums.DbDataType.Bit, 1, "IsRegistered", DataRowVersion.Current, False, ParameterDirection.Input))
    insertCmd.Parameters.Add(Common.CreateParameter("@LicenseType", Enums.DbDataType.Int, 4, "LicenseType", DataRowVersion.Current, False, ParameterDirection.Input))
    insertCmd.Parameters.Add(Common.CreateParameter("@SecurityLevel", Enums.DbDataType.Int, 4, "SecurityLevel", DataRowVersion.Current, False, ParameterDirection.Input))
    insertCmd.Parameters.Add(Common.CreateParameter("@DateCreated", Enums.DbDataType.DateTime, 8, "DateCreated", DataRowVersion.Current, False, ParameterDirection.Input))
    insertCmd.Parameters.Add(Common.CreateParameter("@LastUpdate", Enums.DbDataType.DateTime, 8, "LastUpdate", DataRowVersion.Current, False, ParameterDirection.Input))
      insertCmd.Parameters.Add(Common.CreateParameter("@LastUpdateBy", Enums.DbDataType.UniqueIdentifier, 16, "LastUpdateBy", DataRowVersion.Current, False, ParameterDirection.Input))

      insertCmd.Connection = Common.GetNewConnectionNoSQLServerCheck

    lda.InsertCommand = insertCmd
#End Region

#Region "Update Command"
    'Update
    updateCmd.CommandText = "UpdateLicense"
    updateCmd.CommandType = CommandType.StoredProcedure

    ' Only LicenseValue, IsRegistered and the two audit columns are sent, so LicenseType,
    ' SecurityLevel and DateCreated cannot be changed through this command.
    updateCmd.Parameters.Add(Common.CreateParameter("@LicenseValue", Enums.DbDataType.NVarChar, 50, "LicenseValue", DataRowVersion.Current, False, ParameterDirection.Input))
    updateCmd.Parameters.Add(Common.CreateParameter("@IsRegistered", Enums.DbDataType.Bit, 1, "IsRegistered", DataRowVersion.Current, False, ParameterDirection.Input))
    updateCmd.Parameters.Add(Common.CreateParameter("@LastUpdate", Enums.DbDataType.DateTime, 8, "LastUpdate", DataRowVersion.Current, False, ParameterDirection.Input))
      updateCmd.Parameters.Add(Common.CreateParameter("@LastUpdateBy", Enums.DbDataType.UniqueIdentifier, 16, "LastUpdateBy", DataRowVersion.Current, False, ParameterDirection.Input))

      ' The Original version keeps the WHERE clause matching the row as it was loaded, even if the
      ' in-memory values were edited since.
      updateCmd.Parameters.Add(Common.CreateParameter("@Original_ID", Enums.DbDataType.UniqueIdentifier, 16, "ID", DataRowVersion.Original, False, ParameterDirection.Input))
    updateCmd.Parameters.Add(Common.CreateParameter("@Original_RowVersion", Enums.DbDataType.Image, 8, "RowVersion", DataRowVersion.Original, False, ParameterDirection.Input))
    lda.UpdateCommand = updateCmd
#End Region

#Region "Delete Command"
    '' Delete
    deleteCmd.CommandText = "Delete FROM License " & _
      "WHERE  [ID] = @Original_ID AND [RowVersion] = @Original_RowVersion AND [IsRegistered] = 0"

    deleteCmd.Parameters.Add(Common.CreateParameter("@Original_ID", Enums.DbDataType.UniqueIdentifier, 16, "ID", DataRowVersion.Original, False, ParameterDirection.Input))
    deleteCmd.Parameters.Add(Common.CreateParameter("@Original_RowVersion", Enums.DbDataType.Image, 8, "RowVersion", DataRowVersion.Original, False, ParameterDirection.Input))

    deleteCmd.Connection = Common.GetNewConnectionNoSQLServerCheck

    lda.DeleteCommand = deleteCmd
#End Region

    Return lda
  End Function

  ''' <summary>
  ''' keepChanges decides whether pending local edits survive the refresh, and modifiedIDs names
  ''' rows whose disappearance is reported instead of silently ignored.
  ''' </summary>
  Friend Shared Sub Populate(Optional ByVal keepChanges As Boolean = False, Optional ByVal modifiedIDs As List(Of Guid) = Nothing)
    If DatabaseState.CanConnect Then
      ' Exit sub if table exists yet there's no columns.
      ' Try fill schema if the table is empty. Quit sub if we fail.
      If table.Columns.Count = 0 AndAlso Not Common.FillSchema(table) Then Exit Sub

      ' Clone copies structure and the primary key but no rows, so Fill loads fresh database rows
      ' without disturbing the live table, and Rows.Find works on the clone.
      Dim clone As DataTable = Common.ds.Tables(tableName).Clone

      ' The adapter and its connection are shared, so concurrent callers are serialised on the
      ' select command. If the connection fails to open, the error is logged, CanConnect is
      ' cleared and nothing is merged.
      SyncLock theAdapter.SelectCommand
        Try
          theAdapter.SelectCommand.Connection.Open()
        Catch ex As Exception
          ErrorManagement.LogError(ex.ToString)
          DatabaseState.CanConnect = False
          Exit Sub
        End Try
        Try
          theAdapter.Fill(clone)
        Finally
          theAdapter.SelectCommand.Connection.Close()
        End Try
      End SyncLock

      ' This query is deferred and re-reads the live table each time it is enumerated, which is
      ' why the loops below take ToArray snapshots before removing rows.
      Dim allRows = From r In Common.ds.Tables(tableName)
      If keepChanges AndAlso modifiedIDs IsNot Nothing AndAlso modifiedIDs.Count > 0 Then
        ' For example, if modifiedIDs holds ID A and the fresh data has no A, handlers get a copy
        ' of the local A row.
        For Each modifiedRow In (From r In allRows Where modifiedIDs.Contains(r("ID"))).ToArray
          If clone.Rows.Find(modifiedRow.Item("ID")) Is Nothing Then
            Dim newRow = Common.ds.Tables(tableName).NewRow
            For Each col In Common.ds.Tables(tableName).Columns
              newRow(col) = modifiedRow(col)
            Next
            RaiseEvent ModifiedLicenseRemoved(newRow)
          End If
        Next
      End If

      For Each deletedRow In allRows.ToArray
        ' Rows in the Added state exist only locally until saved, so their absence from the
        ' database is expected and they are left alone.
        If clone.Rows.Find(deletedRow.Item("ID")) Is Nothing And deletedRow.RowState <> DataRowState.Added Then
          ' Unregistered rows are reported and then dropped. Registered rows stay in the table and
          ' are only reported as a copy.
          If Not deletedRow.Item("IsRegistered") Then
            RaiseEvent LicenseRemoved(deletedRow.Item("ID"))
            SyncLock Common.ds.Tables(tableName)
            Common.ds.Tables(tableName).Rows.Remove(deletedRow)
            End SyncLock
          Else
            Dim newRow = Common.ds.Tables(tableName).NewRow
            For Each col In Common.ds.Tables(tableName).Columns
              newRow(col) = deletedRow(col)
            Next
            RaiseEvent ModifiedLicenseRemoved(newRow)
          End If
        End If
      Next

            Dim changedRows = New List(Of DataRow)(clone.AsEnumerable())
            Dim addedRows = New List(Of DataRow)
            Dim addedRowIDs = New List(Of Guid)

            ' IDs present in the database but not yet local are collected before the merge,
            ' because afterwards they would already be in the table.
            For Each addedRow In changedRows.ToArray
                Dim addedRowID As Guid = addedRow("ID")
                If (From x In allRows Where Equals(x("ID"), addedRowID)).FirstOrDefault Is Nothing Then
                    addedRowIDs.Add(addedRowID)
                End If
            Next

            ' GetChanges returns Nothing when there are no pending edits. When keepChanges is
            ' True, the first merge keeps the pending current values and takes the fresh values as
            ' originals. Copying that back into the clone lets the final merge bring in fresh data
            ' without losing those edits.
            Dim changes As DataTable = table.GetChanges
            If changes IsNot Nothing Then
                changes.Merge(clone, keepChanges)
                clone.Merge(changes)
            End If

            SyncLock Common.ds.Tables(tableName)
                ' Ignore drops any column in the fresh data that the local table lacks, instead of
                ' adding it to the schema.
                table.Merge(clone, False, MissingSchemaAction.Ignore)
            End SyncLock

            ' Events are raised only after the merge, so handlers find the row in the dataset; IDs
            ' not found there are skipped.
            For Each rowId In addedRowIDs
                Dim loadedRow = Common.ds.Tables(tableName).Rows.Find(rowId)
                If loadedRow IsNot Nothing Then
                    RaiseEvent LicenseAdded(loadedRow)
                End If
            Next
    End If
  End Sub

  ''' <summary>
  ''' An empty column collection means the schema never loaded. The query is deferred, so rows are
  ''' filtered and License objects are built only when the caller enumerates the result.
  ''' </summary>
  Public Shared Function GetLicenses() As IEnumerable(Of Valvivio.License)
    Populate()

    If table.Columns.Count = 0 Then Return Enumerable.Empty(Of Valvivio.License)()

    Dim licenseRows = From row In Common.ds.Tables(tableName) Where row("LicenseType") = Enums.LicenseType.Basic Or _
                                                row("LicenseType") = Enums.LicenseType.Enterprise Or _
                                                row("LicenseType") = Enums.LicenseType.Web Or _
                                                row("LicenseType") = Enums.LicenseType.Video Or _
                                                row("LicenseType") = Enums.LicenseType.SDK Or _
                                                row("LicenseType") = Enums.LicenseType.ActiveDirectory Or _
                                                row("LicenseType") = Enums.LicenseType.Intrusion Or _
                                                row("LicenseType") = Enums.LicenseType.CardScanning Or _
                                                row("LicenseType") = Enums.LicenseType.FullSQL Or _
                                                row("LicenseType") = Enums.LicenseType.EnhancedLockdown Or _
                                                row("LicenseType") = Enums.LicenseType.VirtualElevator
                                        Select New Valvivio.License(row)

    Return licenseRows
  End Function

  ''' <summary>
  ''' Same refresh and deferral as GetLicenses, but matching the nine additional, enterprise and
  ''' reverse-network client pack types.
  ''' </summary>
  Public Shared Function GetAdditionalLicenses() As IEnumerable(Of Valvivio.License)
    Populate()

    If table.Columns.Count = 0 Then Return Enumerable.Empty(Of Valvivio.License)()

    Dim licenseRows = From row In Common.ds.Tables(tableName) Where row("LicenseType") = Enums.LicenseType.AdditionalSingleClient Or _
                                                row("LicenseType") = Enums.LicenseType.AdditionalFivePackClient Or _
                                                row("LicenseType") = Enums.LicenseType.AdditionalTenPackClient Or _
                                                row("LicenseType") = Enums.LicenseType.EnterpriseSingleClient Or _
                                                row("LicenseType") = Enums.LicenseType.EnterpriseFivePackClient Or _
                                                row("LicenseType") = Enums.LicenseType.EnterpriseTenPackClient Or _
                                                row("LicenseType") = Enums.LicenseType.ReverseNetworkSingle Or _
                                                row("LicenseType") = Enums.LicenseType.ReverseNetworkFivePack Or _
                                                row("LicenseType") = Enums.LicenseType.ReverseNetworkTenPack
                                        Select New Valvivio.License(row)

    Return licenseRows
  End Function

  ''' <summary>
  ''' The new row is in the Added state, so Populate keeps it even though the database lacks it, and
  ''' a later Save inserts it.
  ''' </summary>
  Public Shared Function Create(ByVal type As Enums.LicenseType) As DataRow
    Dim newRow As DataRow = Common.CreateRow(tableName)

    newRow("IsRegistered") = False
    newRow("LicenseValue") = String.Empty
    newRow("LicenseType") = type
    newRow("SecurityLevel") = 0
    newRow("LicenseType") = type
    ' Both timestamps come from the current local time, converted to UTC by the helper before
    ' storing.
    newRow("DateCreated") = Utils.ConvertDateToUTCDate(Now)
    newRow("LastUpdateBy") = Guid.Empty
    newRow("LastUpdate") = Utils.ConvertDateToUTCDate(Now)

    table.Rows.Add(newRow)

    Return newRow
  End Function

  ''' <summary>
  ''' A detached row with no Original version has never been loaded, so it is attached first to
  ''' reach the Added state. Rows that are already attached go straight to the shared save.
  ''' </summary>
  Public Shared Sub Save(ByVal row As DataRow, ByVal transaction As DbTransaction)
    If row.RowState = DataRowState.Detached AndAlso _
        Not row.HasVersion(DataRowVersion.Original) Then
      Common.ds.Tables(tableName).Rows.Add(row)
    End If
    Common.Save(row, theAdapter, transaction)
  End Sub

  Friend Shared Function GetMaxRowVersion() As Long
    Return Common.GetMaxRowVersion(tableName)
  End Function

  ''' <summary>
  ''' Uses its own connection rather than the adapter, so the in-memory table shows the new
  ''' DateCreated only after the next Populate.
  ''' </summary>
  Friend Shared Sub UpdateBasicLicenseCreateDate()
    Try
      Using cn = Common.GetNewConnection()
        cn.Open()

        Using cmd = Common.GetNewCommand("UPDATE License SET DateCreated = @DateCreated WHERE LicenseValue LIKE 'AUR150%' ", cn)
          ' Every row whose LicenseValue matches the LIKE prefix gets this fixed DateCreated.
          cmd.Parameters.Add(Common.CreateParameterWithValue("@DateCreated", Enums.DbDataType.DateTime, 8, New DateTime(1990, 1, 1)))
          cmd.ExecuteNonQuery()
        End Using

        cn.Close()
      End Using
    Catch ex As Exception
      ' Failures are handled as in Populate: the error is logged and CanConnect is cleared, so
      ' callers see no exception.
      ErrorManagement.LogError(ex.ToString)
      DatabaseState.CanConnect = False
    End Try
  End Sub
#End Region
End Class
End Namespace
