' Loads, refreshes and saves anti-passback rows held in the table named by tableName inside the
' shared data set ds, one row per ID. The shared constructor builds one data adapter and the table
' schema once. Populate reads one ID from the database into a scratch copy and merges only rows
' whose RowVersion is newer than what ds holds. GetAntiPassback wraps a freshly populated row in a
' Valvivio.AntiPassback. Create, Add, Delete, Save and AcceptChanges hand rows to shared helpers,
' and Save pushes them through this adapter inside the caller's transaction.
Imports Valvivio.Enums
Imports System.Data.SqlClient
Imports System.Data.Common
Imports Valvivio.Extensions
Imports System.Runtime.CompilerServices

Namespace DAL
Friend Class AntiPassback
  Private Shared theAdapter As DbDataAdapter
  Private Shared tableName As String = "AntiPassback"
  Private Shared table As DataTable

  ''' <summary>
  ''' Raised by Populate for each local row listed as modified but missing from the database read;
  ''' the argument is a new detached copy made with NewRow, so handlers do not touch the row still
  ''' in ds.
  ''' </summary>
  Public Shared Event ModifiedAntiPassbackeRemoved(row As DataRow)

  ''' <summary>
  ''' Runs once before any shared member is first used, so theAdapter and table exist before
  ''' Populate or Save run.
  ''' </summary>
  Shared Sub New()
    theAdapter = CreateAntiPassbackDataAdapter()
    table = CreateTableAndFillSchema(tableName)
  End Sub

  Private Shared Function CreateAntiPassbackDataAdapter() As DbDataAdapter
    Dim da As DbDataAdapter = GetNewDataAdapter()

    Dim SelectCommand As DbCommand = GetNewCommand()
    Dim InsertCommand As DbCommand = GetNewCommand()
    Dim UpdateCommand As DbCommand = GetNewCommand()
    Dim DeleteCommand As DbCommand = GetNewCommand()

    SelectCommand.CommandText = "SELECT * FROM AntiPassback WHERE ID = @ID"
    SelectCommand.Connection = GetNewConnection()
    SelectCommand.Parameters.Add(CreateParameter("@ID", DbDataType.UniqueIdentifier, 16, "ID", DataRowVersion.Current, False, ParameterDirection.Input))
    da.SelectCommand = SelectCommand

    InsertCommand.CommandText = "InsertAntiPassback"
    InsertCommand.CommandType = CommandType.StoredProcedure
    InsertCommand.Parameters.Add(CreateParameter("@ID", DbDataType.UniqueIdentifier, 16, "ID", DataRowVersion.Current, False, ParameterDirection.Input))
    InsertCommand.Parameters.Add(CreateParameter("@AntiPassbackMode", DbDataType.Int, 4, "AntiPassbackMode", DataRowVersion.Current, False, ParameterDirection.Input))
    InsertCommand.Parameters.Add(CreateParameter("@AntiPassbackTimedMinutes", DbDataType.Int, 4, "AntiPassbackTimedMinutes", DataRowVersion.Current, True, ParameterDirection.Input))
    InsertCommand.Parameters.Add(CreateParameter("@AntiPassbackGlobalExecutive", DbDataType.Bit, 1, "AntiPassbackGlobalExecutive", DataRowVersion.Current, True, ParameterDirection.Input))
    da.InsertCommand = InsertCommand

    UpdateCommand.CommandText = "UpdateAntiPassback"
    UpdateCommand.CommandType = CommandType.StoredProcedure
    UpdateCommand.Parameters.Add(CreateParameter("@AntiPassbackMode", DbDataType.Int, 4, "AntiPassbackMode", DataRowVersion.Current, False, ParameterDirection.Input))
    UpdateCommand.Parameters.Add(CreateParameter("@AntiPassbackTimedMinutes", DbDataType.Int, 4, "AntiPassbackTimedMinutes", DataRowVersion.Current, True, ParameterDirection.Input))
    UpdateCommand.Parameters.Add(CreateParameter("@AntiPassbackGlobalExecutive", DbDataType.Bit, 1, "AntiPassbackGlobalExecutive", DataRowVersion.Current, True, ParameterDirection.Input))
    ' The update parameters read the Original row version, so the stored procedure receives the ID
    ' and RowVersion as they were when the row was loaded, not as edited.
    UpdateCommand.Parameters.Add(CreateParameter("@Original_ID", DbDataType.UniqueIdentifier, 16, "ID", DataRowVersion.Original, False, ParameterDirection.Input))
    UpdateCommand.Parameters.Add(CreateParameter("@Original_RowVersion", DbDataType.Image, 8, "RowVersion", DataRowVersion.Original, False, ParameterDirection.Input))
    da.UpdateCommand = UpdateCommand

    ' Deleted rows have no Current version, which is why the delete keys on the Original ID.
    DeleteCommand.CommandText = "DELETE FROM AntiPassback WHERE ID = @Original_ID"
    DeleteCommand.Parameters.Add(CreateParameter("@Original_ID", DbDataType.UniqueIdentifier, 16, "ID", DataRowVersion.Original, False, ParameterDirection.Input))
    da.DeleteCommand = DeleteCommand

    Return da
  End Function

  ''' <summary>
  ''' Refreshes one ID from the database into ds. With keepChanges, local edits on refreshed rows
  ''' survive the merge, and modifiedIDs names the rows whose absence from the database is reported
  ''' through ModifiedAntiPassbackeRemoved. Returns without doing anything when the database is
  ''' marked unreachable or the schema cannot be loaded.
  ''' </summary>
  Public Shared Sub Populate(antiPassbackID As Guid, Optional keepChanges As Boolean = False, Optional modifiedIDs As List(Of Guid) = Nothing)
    If DatabaseState.CanConnect Then
      If Not (table.Columns.Count <> 0 OrElse FillSchema(table)) Then Exit Sub

      'Fill a temporary table so we have something to compare to
      Dim temp As DataTable = ds.Tables(tableName).Clone
      SyncLock theAdapter.SelectCommand
        theAdapter.SelectCommand.Parameters("@ID").Value = antiPassbackID
        Try
          ' An open failure marks the whole database unreachable, so later Populate calls return
          ' at once until something sets CanConnect again.
          theAdapter.SelectCommand.Connection.Open()
        Catch ex As Exception
          LogError(ex.ToString)
          DatabaseState.CanConnect = False
          Exit Sub
        End Try

        Try
          theAdapter.Fill(temp)
        Finally
          theAdapter.SelectCommand.Connection.Close()
        End Try
      End SyncLock

      ' The query is deferred, so each use below rereads ds and sees the table as it is at that
      ' moment.
      Dim items = From r As DataRow In ds.Tables(tableName) Where r.RowState <> DataRowState.Deleted AndAlso Equals(r("ID"), antiPassbackID)
      If keepChanges AndAlso modifiedIDs IsNot Nothing AndAlso modifiedIDs.Count > 0 Then
        'If the transaction was committed (but the acu was offline) then removeModified item from datasource
        Dim removed = From item In items Where modifiedIDs.Contains(item("ID"))
        For Each row In removed.ToArray
          ' Find works on temp because Clone copies the primary key; Nothing here means the
          ' database no longer has that row.
          If temp.Rows.Find(row("ID")) Is Nothing Then
            Dim remove As DataRow = ds.Tables(tableName).NewRow
            For Each column In ds.Tables(tableName).Columns
              remove(column) = row(column)
            Next
            RaiseEvent ModifiedAntiPassbackeRemoved(remove)
          End If
        Next
      End If

      Dim maxRowVersion = Common.GetMaxRowVersion(items)

      ' Only database rows newer than the local copy are merged. For example, if the local highest
      ' RowVersion is 5, a fetched row at 7 is taken, and a fetched row still at 5 is skipped.
      Dim updates As New List(Of DataRow)(From r As DataRow In temp Where TimestampOperators.Compare(r("RowVersion"), maxRowVersion) > 0)
      Dim preserve As New List(Of DataRow)
      For Each r In updates.ToArray
        Dim version = r("ID")
        Dim cur = items.FirstOrDefault(Function(x) Equals(x("ID"), version))
        ' An Unchanged local row has no edits to protect, so its newer database version is merged
        ' with preserveChanges False and replaces it. Rows with pending edits go through the
        ' second merge, which keeps those edits when keepChanges is True.
        If cur IsNot Nothing AndAlso keepChanges AndAlso cur.RowState = DataRowState.Unchanged Then
          preserve.Add(r)
          updates.Remove(r)
        End If
      Next

      SyncLock ds.Tables(tableName)
        If preserve.Count > 0 Then
          ds.Merge(preserve.ToArray, False, MissingSchemaAction.Ignore)
        End If
        If updates.Count > 0 Then
          ds.Merge(updates.ToArray, keepChanges, MissingSchemaAction.Ignore)
        End If
      End SyncLock
    End If
  End Sub

  Public Shared Function GetAntiPassback(antiPassbackID As Guid, parent As Global.Valvivio.ACU) As Global.Valvivio.AntiPassback
    Populate(antiPassbackID, False, Nothing)
    If table.Columns.Count = 0 Then Return Nothing
    ' Rows.Find uses the table's primary key; the row it finds is wrapped together with the owning
    ' ACU.
    Return New Global.Valvivio.AntiPassback(Common.ds.Tables(tableName).Rows.Find(antiPassbackID), parent)
  End Function

  Public Shared Function GetMaxRowVersion(antipassbackID As Guid) As Long
    Return Common.GetMaxRowVersion(tableName, "ID", antipassbackID)
  End Function

  Public Shared Function Create() As DataRow
    Return CreateRow(tableName)
  End Function

  Public Shared Sub Delete(row As DataRow)
    DeleteRow(row)
  End Sub

  Public Shared Sub Save(row As DataRow, transaction As DbTransaction)
    ' A new row that was rejected is Detached and has no Original version; adding it back marks it
    ' Added, so the adapter's insert command runs for it.
    If row.RowState = DataRowState.Detached AndAlso row.HasVersion(DataRowVersion.Original) = False Then
      'row has been created and then rejected
      ds.Tables(tableName).Rows.Add(row)
    End If

    Common.Save(row, theAdapter, transaction)
  End Sub

  Public Shared Sub Add(row As DataRow)
    AddRow(row, tableName, False)
  End Sub

  Public Shared Sub AcceptChanges(row As DataRow)
    Common.AcceptChanges(row)
  End Sub
End Class
End Namespace
