' Loads, caches and saves intrusion zone rows for one panel at a time through a shared data
' adapter, and raises ZoneChanged when cached rows are committed, rolled back, deleted or arrive
' already unchanged. Populate fetches a panel's rows from the server, drops cached rows the server
' no longer returns, and merges in only rows whose RowVersion is newer than the newest cached one.
' GetIntrusionZones calls Populate first, so callers get a fresh view, or the cached rows when the
' database is unreachable. Save and AcceptChanges pass rows to Common helpers together with the
' adapter built in the shared constructor.
Imports System.Data.SqlClient
Imports System.Windows

Namespace DAL
  Class IntrusionZone

    ''' <summary>
    ''' One adapter is shared by every caller, so the select parameter and its connection are
    ''' guarded by SyncLock in Populate.
    ''' </summary>
    Private Shared theAdapter As DbDataAdapter
    Private Shared tableName As String
    Private Shared table As DataTable

    ''' <summary>
    ''' Shared, so handlers stay attached for the life of the process and hear about changes for
    ''' every panel.
    ''' </summary>
    Friend Shared Event ZoneChanged As EventHandler(Of DataRowChangeEventArgs)

    ''' <summary>
    ''' Runs once before any shared member is used, so the adapter and row event handlers exist
    ''' before the first Populate or Save.
    ''' </summary>
    Shared Sub New()
      tableName = "IntrusionZone"
      theAdapter = CreateIntrusionZoneDataAdapter()
      table = Common.CreateTableAndFillSchema(tableName)
      AddHandler table.RowChanged, AddressOf OnRowChanged
      ' Deletions reach OnRowChanged through RowDeleted, because deleting a row raises RowDeleted
      ' rather than RowChanged.
      AddHandler table.RowDeleted, AddressOf OnRowChanged
    End Sub

    Private Shared Function CreateIntrusionZoneDataAdapter() As DbDataAdapter

      Dim theAdapter As DbDataAdapter = GetNewDataAdapter()

      Dim selectCmd As DbCommand = GetNewCommand()
      Dim insertCmd As DbCommand = GetNewCommand()
      Dim updateCmd As DbCommand = GetNewCommand()
      Dim deleteCmd As DbCommand = GetNewCommand()

      'SELECT COMMAND
      selectCmd.CommandText = "SELECT * FROM IntrusionZone WHERE Panel_ID = @Panel_ID AND Deleted = 0 ORDER BY Number"
      ' Only the select command gets a connection here; Populate opens it just before Fill and
      ' closes it afterwards.
      selectCmd.Connection = GetNewConnection()
      selectCmd.Parameters.Add(CreateParameter("@Panel_ID", Enums.DbDataType.UniqueIdentifier, 16, "Panel_ID", DataRowVersion.Current, False, ParameterDirection.Input))

      theAdapter.SelectCommand = selectCmd

      'INSERT COMMAND
      insertCmd.CommandText = "InsertIntrusionZone"
      insertCmd.CommandType = CommandType.StoredProcedure
      insertCmd.Parameters.Add(CreateParameter("@ID", Enums.DbDataType.UniqueIdentifier, 16, "ID", DataRowVersion.Current, False, ParameterDirection.Input))
      insertCmd.Parameters.Add(CreateParameter("@Panel_ID", Enums.DbDataType.UniqueIdentifier, 16, "Panel_ID", DataRowVersion.Current, False, ParameterDirection.Input))
      insertCmd.Parameters.Add(CreateParameter("@Number", Enums.DbDataType.Int, 4, "Number", DataRowVersion.Current, False, ParameterDirection.Input))
      insertCmd.Parameters.Add(CreateParameter("@Name", Enums.DbDataType.NVarChar, 50, "Name", DataRowVersion.Current, False, ParameterDirection.Input))
      insertCmd.Parameters.Add(CreateParameter("@Location", Enums.DbDataType.NVarChar, 255, "Location", DataRowVersion.Current, False, ParameterDirection.Input))
      insertCmd.Parameters.Add(CreateParameter("@IsActive", Enums.DbDataType.Bit, 1, "IsActive", DataRowVersion.Current, False, ParameterDirection.Input))
      insertCmd.Parameters.Add(CreateParameter("@SecurityLevel", Enums.DbDataType.Int, 4, "SecurityLevel", DataRowVersion.Current, False, ParameterDirection.Input))
      insertCmd.Parameters.Add(CreateParameter("@LastUpdate", Enums.DbDataType.DateTime, 8, "LastUpdate", DataRowVersion.Current, False, ParameterDirection.Input))
      insertCmd.Parameters.Add(CreateParameter("@LastUpdateBy", Enums.DbDataType.UniqueIdentifier, 16, "LastUpdateBy", DataRowVersion.Current, False, ParameterDirection.Input))
      insertCmd.Parameters.Add(CreateParameter("@Deleted", Enums.DbDataType.Bit, 1, "Deleted", DataRowVersion.Current, False, ParameterDirection.Input))

      theAdapter.InsertCommand = insertCmd

      'UPDATE COMMAND
      updateCmd.CommandText = "UpdateIntrusionZone"
      updateCmd.CommandType = CommandType.StoredProcedure
      updateCmd.Parameters.Add(CreateParameter("@Panel_ID", Enums.DbDataType.UniqueIdentifier, 16, "Panel_ID", DataRowVersion.Current, False, ParameterDirection.Input))
      updateCmd.Parameters.Add(CreateParameter("@Number", Enums.DbDataType.Int, 4, "Number", DataRowVersion.Current, False, ParameterDirection.Input))
      updateCmd.Parameters.Add(CreateParameter("@Name", Enums.DbDataType.NVarChar, 50, "Name", DataRowVersion.Current, False, ParameterDirection.Input))
      updateCmd.Parameters.Add(CreateParameter("@Location", Enums.DbDataType.NVarChar, 255, "Location", DataRowVersion.Current, False, ParameterDirection.Input))
      updateCmd.Parameters.Add(CreateParameter("@IsActive", Enums.DbDataType.Bit, 1, "IsActive", DataRowVersion.Current, False, ParameterDirection.Input))
      updateCmd.Parameters.Add(CreateParameter("@SecurityLevel", Enums.DbDataType.Int, 4, "SecurityLevel", DataRowVersion.Current, False, ParameterDirection.Input))
      updateCmd.Parameters.Add(CreateParameter("@LastUpdate", Enums.DbDataType.DateTime, 8, "LastUpdate", DataRowVersion.Current, False, ParameterDirection.Input))
      updateCmd.Parameters.Add(CreateParameter("@LastUpdateBy", Enums.DbDataType.UniqueIdentifier, 16, "LastUpdateBy", DataRowVersion.Current, False, ParameterDirection.Input))
      updateCmd.Parameters.Add(CreateParameter("@Deleted", Enums.DbDataType.Bit, 1, "Deleted", DataRowVersion.Current, False, ParameterDirection.Input))
      ' ID and RowVersion are bound to the Original row version, so the procedure receives the
      ' values as last loaded or accepted, not any edited ones.
      updateCmd.Parameters.Add(CreateParameter("@Original_ID", Enums.DbDataType.UniqueIdentifier, 16, "ID", DataRowVersion.Original, False, ParameterDirection.Input))
      updateCmd.Parameters.Add(CreateParameter("@Original_RowVersion", Enums.DbDataType.Image, 8, "RowVersion", DataRowVersion.Original, False, ParameterDirection.Input))

      theAdapter.UpdateCommand = updateCmd

      'DELETE COMMAND
      deleteCmd.CommandText = "Update IntrusionZone Set Deleted = 1 WHERE ID = @Original_ID"
      deleteCmd.Parameters.Add(CreateParameter("@Original_ID", Enums.DbDataType.UniqueIdentifier, 16, "ID", DataRowVersion.Original, False, ParameterDirection.Input))

      theAdapter.DeleteCommand = deleteCmd

      Return theAdapter
    End Function

    ''' <summary>
    ''' Builds a new collection on each call; every wrapper gets the same panel object along with
    ''' its row.
    ''' </summary>
    Public Shared Function GetIntrusionZones(ByVal panel As ICU) As ObjectModel.ObservableCollection(Of Valvivio.IntrusionZone)

      Populate(panel.ID)

      Dim results As New ObjectModel.ObservableCollection(Of Valvivio.IntrusionZone)

      ' Rows marked Deleted are skipped, so a pending local delete already hides the zone before
      ' it is saved.
      For Each row As DataRow In ds.Tables(tableName).AsEnumerable.Where(Function(r) r.RowState <> DataRowState.Deleted AndAlso r.Field(Of System.Guid)("Panel_ID") = panel.ID)

        results.Add(New Valvivio.IntrusionZone(row, panel))

      Next

      Return results
    End Function

    Public Shared Function Create() As DataRow
      Return DAL.Common.CreateRow(tableName)
    End Function

    Public Shared Sub Delete(ByVal row As DataRow)
      DAL.Common.DeleteRow(row)
    End Sub

    Public Shared Sub Save(ByVal row As DataRow, ByVal transaction As DbTransaction)

      ' The shared adapter chooses insert, update or delete from the row state; the caller owns
      ' the transaction.
      DAL.Common.Save(row, theAdapter, transaction)

    End Sub

    Public Shared Sub Save(ByVal rows() As DataRow, ByVal transaction As DbTransaction)

      DAL.Common.Save(rows, theAdapter, transaction)

    End Sub

    Public Shared Sub Add(ByVal row As DataRow)

      DAL.Common.AddRow(row, tableName, True)

    End Sub

    Public Shared Sub AcceptChanges(ByVal row As DataRow)

      DAL.Common.AcceptChanges(row)

    End Sub

    Public Shared Sub AcceptChanges(ByVal rows() As DataRow)

      DAL.Common.AcceptChanges(rows)

    End Sub

    Public Shared Sub Populate(ByVal panelID As Guid, Optional ByVal keepChanges As Boolean = False, Optional ByVal modifiedIDs As List(Of Guid) = Nothing)

      ' Once a connection attempt has failed, CanConnect stays False and every later call returns
      ' here without touching the cache.
      If Not DatabaseState.CanConnect Then
        Exit Sub
      End If

      If table.Columns.Count = 0 AndAlso Not FillSchema(table) Then
        Exit Sub
      End If

      ' Clone copies only the schema, so server rows land in a separate table before anything in
      ' the cache is changed.
      Dim tempData As DataTable = ds.Tables(tableName).Clone
      SyncLock (theAdapter.SelectCommand)
        theAdapter.SelectCommand.Parameters("@Panel_ID").Value = panelID

        Try

          theAdapter.SelectCommand.Connection.Open()

        Catch ex As Exception
          ErrorManagement.LogError(ex.ToString)

          ' Marking the database unreachable makes later Populate and GetZoneName calls return at
          ' once instead of retrying.
          DatabaseState.CanConnect = False

          Exit Sub

        End Try

        Try
          theAdapter.Fill(tempData)
        Finally
          theAdapter.SelectCommand.Connection.Close()
        End Try

      End SyncLock

      ' This LINQ query is deferred and runs again on every use, so the later FirstOrDefault and
      ' GetMaxRowVersion calls see the rows removed below.
      Dim query = From z As DataRow In ds.Tables(tableName) Where z.RowState <> DataRowState.Deleted AndAlso Object.Equals(z("Panel_ID"), panelID)

      If keepChanges AndAlso modifiedIDs IsNot Nothing AndAlso modifiedIDs.Count > 0 Then
        For Each row As DataRow In query.Where(Function(r) modifiedIDs.Contains(r("ID"))).ToArray

          If tempData.Rows.Find(row("ID")) Is Nothing Then
            Dim newRow As DataRow = ds.Tables(tableName).NewRow()
            For Each item In ds.Tables(tableName).Columns
              newRow(item) = row(item)
            Next
          End If

        Next
      End If

      SyncLock (ds.Tables(tableName))
      For Each row As DataRow In query.ToArray

        ' Rows.Find looks up the primary key. A cached row missing from the server result has been
        ' deleted or soft-deleted there and is removed, unless it is a local insert that has not
        ' been saved yet (Added).
        If tempData.Rows.Find(row("ID")) Is Nothing And row.RowState <> DataRowState.Added Then
          ds.Tables(tableName).Rows.Remove(row)
        End If

      Next
      End SyncLock

      ' Only server rows newer than the newest cached row are merged. For example, if the cached
      ' maximum is 500 and the server returns rows with 498 and 503, only the 503 row goes on.
      Dim serverRowVersion As Long = DAL.Common.GetMaxRowVersion(query)
      Dim sourceRows = New List(Of DataRow)(tempData.AsEnumerable.Where(Function(r) TimestampOperators.Compare(r("RowVersion"), serverRowVersion) > 0))

      Dim data As DataTable = ds.Tables(tableName).Clone
      Dim keepData As DataTable = ds.Tables(tableName).Clone

      For Each row As DataRow In sourceRows.ToArray

        Dim rID = row("ID")

        Dim exists = query.FirstOrDefault(Function(r) Object.Equals(r("ID"), rID))
        ' A server row with no cached counterpart is always merged as new data.
        If exists Is Nothing Then
          data.ImportRow(row)

          sourceRows.Remove(row)

        Else
          ' With keepChanges, a cached row that is still unchanged goes to keepData so the server
          ' values overwrite it. A locally edited row goes to data instead, where the merge below
          ' keeps its edits.
          If keepChanges AndAlso exists.RowState = DataRowState.Unchanged Then
            keepData.ImportRow(row)
          Else
            data.ImportRow(row)
          End If
        End If

      Next

      SyncLock (ds.Tables(tableName))

        If keepData.Rows.Count > 0 Then
          ' preserveChanges False makes the incoming server values replace the current values of
          ' the matching cached rows.
          ds.Tables(tableName).Merge(keepData, False, MissingSchemaAction.Ignore)
        End If

        If data.Rows.Count > 0 Then
          ' When keepChanges is True, Merge keeps local current values of modified rows and takes
          ' only the server values as their original version. When it is False, the server values
          ' win.
          ds.Tables(tableName).Merge(data, keepChanges, MissingSchemaAction.Ignore)
        End If

      End SyncLock

    End Sub

    Public Shared Function GetMaxRowVersion(ByVal panelID As Guid) As Long
      Return DAL.Common.GetMaxRowVersion(tableName, "Panel_ID", panelID)
    End Function

    ''' <summary>
    ''' Returns an empty string when the database is unreachable, when the connection fails to open,
    ''' or when no row has that ID.
    ''' </summary>
    Public Shared Function GetZoneName(ByVal Zone_ID As Guid) As String

      If Not DatabaseState.CanConnect Then
        Return String.Empty
      End If

      Using dbConnection As DbConnection = GetNewConnection()

        Using dbCommand As DbCommand = GetNewCommand("SELECT [Name] FROM [IntrusionZone] WHERE [ID] = @ID", dbConnection)

          dbCommand.Parameters.Add(CreateParameterWithValue("@ID", Enums.DbDataType.UniqueIdentifier, 16, "ID", Zone_ID))

          Try

            dbConnection.Open()

          Catch ex As Exception
            ErrorManagement.LogError(ex.ToString)

            DatabaseState.CanConnect = False

            Return String.Empty

          End Try

          ' CloseConnection closes the connection together with the reader; SingleRow fits a
          ' lookup on a single ID.
          Using dbReader As DbDataReader = dbCommand.ExecuteReader(CommandBehavior.SingleRow Or CommandBehavior.CloseConnection)

            If dbReader.Read Then
              Return dbReader("Name")
            Else
              Return String.Empty
            End If

          End Using

        End Using

      End Using

    End Function

    Private Shared Sub OnRowChanged(ByVal sender As Object, ByVal e As DataRowChangeEventArgs)
      ' An Add is passed on only when the row is already Unchanged, such as a row arriving from a
      ' load or merge, not one a user has just created. Commit and Rollback cover AcceptChanges
      ' and RejectChanges. Plain edits (Change) raise nothing.
      If (e.Action = DataRowAction.Add And e.Row.RowState = DataRowState.Unchanged) OrElse _
          e.Action = DataRowAction.Delete OrElse _
          e.Action = DataRowAction.Rollback OrElse _
          e.Action = DataRowAction.Commit Then

        RaiseEvent ZoneChanged(sender, e)

      End If
    End Sub
  End Class
End Namespace
