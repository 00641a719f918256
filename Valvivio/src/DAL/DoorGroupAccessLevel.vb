' Keeps door/group access-level rows in a shared DataSet table, one site at a time, and writes
' them back to the database. The shared constructor builds one adapter whose select returns only
' rows for active groups. Populate refreshes a site in steps: it drops cached rows whose reader
' has no records left, fills a cloned table, reapplies pending local edits if asked, and merges
' the result under a lock. The save paths send rows through a new adapter, or bulk-insert a full
' reader-by-group grid. The delete helpers run SQL directly in the caller's transaction.
Imports GenuineChannels.Logging
Imports Valvivio.DAL.Common
Imports System.Data.SqlClient
Imports System.Threading.Tasks
Imports Valvivio.Extensions
Imports System.Collections.Concurrent

Namespace DAL
Friend Class DoorGroupAccessLevel

   ''' <summary>
   ''' Shared by every Populate call, which locks its SelectCommand because the Site_ID parameter
   ''' and the connection are reused between calls.
   ''' </summary>
   Private Shared ReadOnly theAdapter As Data.Common.DbDataAdapter
   Private Shared ReadOnly tableName As String
   Private Shared ReadOnly table As DataTable

   ''' <summary>
   ''' Raised from Row_Changed when the table reports a Delete action.
   ''' </summary>
   Public Shared Event DoorGroupAccessLevelRemoved(ByVal row As DataRow)
   ''' <summary>
   ''' Raised from Row_Changed only for added rows that already carry an Original version.
   ''' </summary>
   Public Shared Event DoorGroupAccessLevelAdded(ByVal row As DataRow)

   ''' <summary>
   ''' Runs once, before the class is first used; both table events go to one handler, which tells
   ''' them apart by the row action.
   ''' </summary>
   Shared Sub New()
      tableName = "DoorGroupAccessLevel"
      theAdapter = CreateDoorGroupAccessLevelDataAdapter()

      table = CreateTableAndFillSchema(tableName)
      AddHandler table.RowChanged, AddressOf Row_Changed
      AddHandler table.RowDeleted, AddressOf Row_Changed
   End Sub

   ''' <summary>
   ''' Builds a new adapter on each call, so Save can bind its own transaction without touching the
   ''' shared theAdapter used for filling.
   ''' </summary>
   Private Shared Function CreateDoorGroupAccessLevelDataAdapter() As Data.Common.DbDataAdapter
      CreateDoorGroupAccessLevelDataAdapter = GetNewDataAdapter()

      Dim selectCommand As Data.Common.DbCommand = GetNewCommand()
      Dim insertCommand As Data.Common.DbCommand = GetNewCommand()
      Dim updateCommand As Data.Common.DbCommand = GetNewCommand()
      Dim deleteCommand As Data.Common.DbCommand = GetNewCommand()

      ' Joining Group with Active = 1 keeps rows of inactive groups out of the cache, even though
      ' they stay in the database.
      selectCommand.CommandText = "SELECT dgal.* " &
                                  "FROM   [DoorGroupAccessLevel] dgal " &
                                  "       JOIN [Group] dg ON dgal.[Group_ID] = dg.[ID] AND dg.[Active] = 1 " &
                                  "WHERE  dgal.[Site_ID] = @Site_ID "
      selectCommand.Parameters.Add(CreateParameter("@Site_ID", Enums.DbDataType.UniqueIdentifier, 16, "Site_ID", DataRowVersion.Current, False, ParameterDirection.Input))
      selectCommand.Connection = GetNewConnection()
      CreateDoorGroupAccessLevelDataAdapter.SelectCommand = selectCommand

      insertCommand.CommandText = "InsertDoorGroupAccessLevel"
      insertCommand.CommandType = CommandType.StoredProcedure
      insertCommand.Parameters.Add(CreateParameter("@Site_ID", Enums.DbDataType.UniqueIdentifier, 16, "Site_ID", DataRowVersion.Current, False, ParameterDirection.Input))
      insertCommand.Parameters.Add(CreateParameter("@Reader_ID", Enums.DbDataType.UniqueIdentifier, 16, "Reader_ID", DataRowVersion.Current, False, ParameterDirection.Input))
      insertCommand.Parameters.Add(CreateParameter("@Group_ID", Enums.DbDataType.UniqueIdentifier, 16, "Group_ID", DataRowVersion.Current, False, ParameterDirection.Input))
      insertCommand.Parameters.Add(CreateParameter("@TimeZone_ID", Enums.DbDataType.UniqueIdentifier, 16, "TimeZone_ID", DataRowVersion.Current, False, ParameterDirection.Input))
      insertCommand.Parameters.Add(CreateParameter("@SecurityLevel", Enums.DbDataType.Int, 4, "SecurityLevel", DataRowVersion.Current, False, ParameterDirection.Input))
      insertCommand.Parameters.Add(CreateParameter("@LastUpdate", Enums.DbDataType.DateTime, 8, "LastUpdate", DataRowVersion.Current, False, ParameterDirection.Input))
      insertCommand.Parameters.Add(CreateParameter("@LastUpdateBy", Enums.DbDataType.UniqueIdentifier, 16, "LastUpdateBy", DataRowVersion.Current, False, ParameterDirection.Input))
      CreateDoorGroupAccessLevelDataAdapter.InsertCommand = insertCommand

      updateCommand.CommandText = "UpdateDoorGroupAccessLevel"
      updateCommand.CommandType = CommandType.StoredProcedure
      updateCommand.Parameters.Add(CreateParameter("@TimeZone_ID", Enums.DbDataType.UniqueIdentifier, 16, "TimeZone_ID", DataRowVersion.Current, False, ParameterDirection.Input))
      updateCommand.Parameters.Add(CreateParameter("@SecurityLevel", Enums.DbDataType.Int, 4, "SecurityLevel", DataRowVersion.Current, False, ParameterDirection.Input))
      updateCommand.Parameters.Add(CreateParameter("@LastUpdate", Enums.DbDataType.DateTime, 8, "LastUpdate", DataRowVersion.Current, False, ParameterDirection.Input))
      updateCommand.Parameters.Add(CreateParameter("@LastUpdateBy", Enums.DbDataType.UniqueIdentifier, 16, "LastUpdateBy", DataRowVersion.Current, False, ParameterDirection.Input))
      ' Reader_ID and Group_ID are bound to their Original versions, so the procedure locates the
      ' row by the key it was loaded with; the original RowVersion is passed along with them.
      updateCommand.Parameters.Add(CreateParameter("@Reader_ID", Enums.DbDataType.UniqueIdentifier, 16, "Reader_ID", DataRowVersion.Original, False, ParameterDirection.Input))
      updateCommand.Parameters.Add(CreateParameter("@Group_ID", Enums.DbDataType.UniqueIdentifier, 16, "Group_ID", DataRowVersion.Original, False, ParameterDirection.Input))
      updateCommand.Parameters.Add(CreateParameter("@RowVersion", Enums.DbDataType.Image, 8, "RowVersion", DataRowVersion.Original, False, ParameterDirection.Input))
      CreateDoorGroupAccessLevelDataAdapter.UpdateCommand = updateCommand

      ' Matching on RowVersion means that if the row changed in the database after it was loaded,
      ' nothing matches and zero rows are affected, which a DataAdapter update normally reports as
      ' a concurrency violation.
      deleteCommand.CommandText = "DELETE FROM DoorGroupAccessLevel WHERE Reader_ID = @Reader_ID AND Group_ID = @Group_ID AND [RowVersion] = @RowVersion"
      deleteCommand.Parameters.Add(CreateParameter("@Reader_ID", Enums.DbDataType.UniqueIdentifier, 16, "Reader_ID", DataRowVersion.Original, False, ParameterDirection.Input))
      deleteCommand.Parameters.Add(CreateParameter("@Group_ID", Enums.DbDataType.UniqueIdentifier, 16, "Group_ID", DataRowVersion.Original, False, ParameterDirection.Input))
      deleteCommand.Parameters.Add(CreateParameter("@RowVersion", Enums.DbDataType.Image, 8, "RowVersion", DataRowVersion.Original, False, ParameterDirection.Input))
      CreateDoorGroupAccessLevelDataAdapter.DeleteCommand = deleteCommand
   End Function

   ''' <summary>
   ''' The three steps must run in this order: removal, refill, then merge. The final merge is the
   ''' only step that updates rows still in the database.
   ''' </summary>
   Public Shared Sub Populate(ByVal site As Valvivio.Site, ByVal preserveChanges As Boolean, Optional ByVal readers As ReaderList = Nothing)
      'If it is not possible to connect then exit the sub.
      If DatabaseState.CanConnect = False Then Exit Sub

      'If the table has not been created then try to create it.
      If table.Columns.Count = 0 AndAlso FillSchema(table) = False Then Exit Sub

      'gets the records for the site that the user is logged into
      Dim tmpTable As DataTable = ds.Tables(tableName).Clone
      ' Holds the distinct Reader_IDs that still have active-group records for the site. The
      ' primary key is what makes Rows.Find work below.
      Dim readersToKeep As DataTable

      readersToKeep = New DataTable("ReadersToKeep")
      readersToKeep.Columns.Add("Reader_ID", GetType(Guid))
      readersToKeep.PrimaryKey = {readersToKeep.Columns("Reader_ID")}
      Using newConn = GetNewConnection()
         Try
            ' A failed open clears CanConnect, so later Populate calls exit at the first check
            ' instead of retrying.
            newConn.Open()
         Catch ex As Exception
            LogError(ex.ToString)
            DatabaseState.CanConnect = False
            Exit Sub
         End Try
         Using cmd = GetNewCommand("SELECT dgal.[Reader_ID] " &
                  "FROM   [DoorGroupAccessLevel] dgal " &
                  "       JOIN [Group] dg ON dgal.[Group_ID] = dg.[ID] AND dg.[Active] = 1 " &
                  "WHERE  dgal.[Site_ID] = @Site_ID " &
                  "GROUP BY dgal.[Reader_ID]",
                                newConn)
            cmd.Parameters.Add(CreateParameterWithValue("@Site_ID", Enums.DbDataType.UniqueIdentifier, 16, "Site_ID", site.ID))
            Using da = GetNewDataAdapter(cmd)
               da.Fill(readersToKeep)
            End Using
         End Using
      End Using
      ' This query is lazy, so it is evaluated while Parallel.ForEach enumerates it.
      Dim rowsToRemove = (From r In ds.Tables(tableName) Where r.RowState <> DataRowState.Deleted AndAlso Equals(r("Site_ID"), site.ID))
      Dim lstDeletables As List(Of DataRow) = New List(Of DataRow)
      Parallel.ForEach(rowsToRemove, Sub(row As DataRow)
                                        ' A cached row is dropped when its reader no longer
                                        ' appears in the database, unless preserveChanges is set
                                        ' and the row is a local insert. Example: reader R has two
                                        ' cached rows but no database rows, so both rows are
                                        ' collected.
                                        If Not (preserveChanges AndAlso row.RowState = DataRowState.Added) AndAlso readersToKeep.Rows.Find(CObj(row("Reader_ID"))) Is Nothing Then
                                           ' List(Of T) is not thread-safe, so concurrent adds
                                           ' from the parallel loop must be serialized.
                                           SyncLock lstDeletables
                                              lstDeletables.Add(row)
                                           End SyncLock
                                        End If

                                     End Sub)

      SyncLock ds.Tables(tableName)
      For index = lstDeletables.Count - 1 To 0 Step -1
         ' Delete followed by AcceptChanges takes the row out of the table completely, so a later
         ' Save sends no DELETE for it.
         lstDeletables(index).Delete()
         lstDeletables(index).AcceptChanges()

      Next
      End SyncLock
      readersToKeep.Dispose()

      'gets the records for the site that the user is logged into
      SyncLock theAdapter.SelectCommand
         ' This lock stops two concurrent populates from overwriting each other's Site_ID or
         ' opening the shared connection twice.
         theAdapter.SelectCommand.Parameters("@Site_ID").Value = site.ID
         Try
            theAdapter.SelectCommand.Connection.Open()
         Catch ex As Exception
            LogError(ex.ToString)
            DatabaseState.CanConnect = False
            Exit Sub
         End Try
         Try
            theAdapter.Fill(tmpTable)
         Finally
            ' Closing in Finally ensures a failed Fill does not leave the shared connection open
            ' for the next caller.
            theAdapter.SelectCommand.Connection.Close()
         End Try
      End SyncLock

      'if user changes aren't to be preserved then clear them
      Dim changes As DataTable = ds.Tables(tableName).GetChanges()

      If preserveChanges And Not changes Is Nothing Then
         'get the changes so that they can be merged back into the data cache
         Parallel.ForEach(changes.AsEnumerable(), Sub(row As DataRow)
                                      ' Added rows are not handled here. Only edits and deletions
                                      ' need to be carried over onto the freshly filled rows.
                                      If row.RowState = DataRowState.Modified Or row.RowState = DataRowState.Deleted Then
                                         'set the original values for each table row
                                         Dim version = If(row.RowState = DataRowState.Deleted, DataRowVersion.Original, DataRowVersion.Current)
                                         SyncLock tmpTable
                                         ' This assumes the cloned table's primary key is
                                         ' Reader_ID plus Group_ID, in that order; the clone
                                         ' copies the key from the cached table.
                                         Dim newRow As DataRow = tmpTable.Rows.Find(New Object() {row("Reader_ID", version), row("Group_ID", version)})
                                         If newRow IsNot Nothing Then
                                            If row.RowState = DataRowState.Modified Then
                                               For index = 0 To row.ItemArray.Count - 1
                                                  ' Writing the local values onto the freshly filled
                                                  ' row makes it Modified, with the database values as
                                                  ' original. After the merge, the user's edit is
                                                  ' therefore still pending. Read-only columns keep
                                                  ' their database values.
                                                  If row.Table.Columns(index).ReadOnly = False Then newRow(index) = row(index)
                                               Next
                                            Else
                                               ' Removing the fresh copy stops the merge from
                                               ' reviving a row the user has deleted locally.
                                               tmpTable.Rows.Remove(newRow)
                                            End If
                                         End If
                                         End SyncLock
                                      End If
                                   End Sub)
      End If

      'only one thread can merge at a time.  If a more complex populate routine
      'is needed then use a locking mechanism.
      SyncLock ds.Tables(tableName)
         ' With preserveChanges False, incoming values replace the cached values of rows with
         ' matching keys, and incoming rows with no match are added.
         ds.Tables(tableName).Merge(tmpTable, False)
      End SyncLock

   End Sub


   ''' <summary>
   ''' Always repopulates with preserveChanges False. Pending local edits on rows that still exist
   ''' in the database are therefore overwritten first. The returned query is lazy, so it reads the
   ''' table when enumerated and builds new wrapper objects each time.
   ''' </summary>
   Public Shared Function GetDoorGroupAccessLevels(ByVal site As Valvivio.Site) As IEnumerable(Of Valvivio.DoorGroupAccessLevel)
      Dim dalType = Function(row As DataRow) New Valvivio.DoorGroupAccessLevel(row, site)

      Dim boolFunc = Function(row As DataRow) row.RowState <> DataRowState.Deleted AndAlso Equals(row.Item("Site_ID"), site.ID)

      'populate the data table
      Populate(site, False)

      ' Without a schema there are no Site_ID values to filter on. If Populate exited early
      ' because there was no connection, the rows already cached are returned instead.
      If table.Columns.Count = 0 Then Return Enumerable.Empty(Of Valvivio.DoorGroupAccessLevel)()
      Return (From row As DataRow In table.Rows).Where(boolFunc).Select(dalType)

   End Function

   ''' <summary>
   ''' A row added by code before any AcceptChanges has only a Current version, so it raises no
   ''' Added event. Rows that enter the table already accepted do raise it.
   ''' </summary>
   Private Shared Sub Row_Changed(ByVal sender As Object, ByVal e As DataRowChangeEventArgs)
      Select Case e.Action
         Case DataRowAction.Add
            If e.Row.HasVersion(DataRowVersion.Original) Then RaiseEvent DoorGroupAccessLevelAdded(e.Row)
         Case DataRowAction.Delete
            RaiseEvent DoorGroupAccessLevelRemoved(e.Row)
      End Select
   End Sub

    ''' <summary>
    ''' The row is returned detached. Save attaches it if it has never been accepted.
    ''' </summary>
    Public Shared Function Create() As DataRow
        Return ds.Tables.Item(tableName).NewRow
    End Function

   ''' <summary>
   ''' Detached rows with no Original version are attached as Added rows, so the adapter inserts
   ''' them. A detached row that was accepted earlier is left out of the table.
   ''' </summary>
   Public Shared Sub Save(ByVal rows As DataRow(), ByVal transaction As Data.Common.DbTransaction)
      For Each row In rows
         If row.RowState = DataRowState.Detached AndAlso row.HasVersion(DataRowVersion.Original) = False _
            Then ds.Tables(tableName).Rows.Add(row)
      Next
      Using da = CreateDoorGroupAccessLevelDataAdapter()
         Common.Save(rows, da, transaction)
      End Using
   End Sub

   ''' <summary>
   ''' Writes one row per reader for each group of the panel's parent site. For example, 4 readers
   ''' and 3 groups give 12 rows, all with SecurityLevel 0 and the site's default time zone. The
   ''' rows go straight to the database, not to the cached table. In the same transaction, a server
   ''' package is then queued for the panel.
   ''' </summary>
   Public Shared Sub NewDGALSave(ByVal panel As Valvivio.ACU, ByVal transaction As Data.Common.DbTransaction)
      Dim table As DataTable = New DataTable()
      table = ds.Tables(tableName).Clone 'Use a new structure to bulk insert
      Dim row As DataRow
      For Each reader As Valvivio.Reader In panel.Readers
         If panel.Parent.Groups IsNot Nothing Then
            For Each g As Valvivio.Group In panel.Parent.Groups
               row = table.NewRow
               ' panel.Parent must be a Site; otherwise TryCast yields Nothing and reading ID
               ' fails.
               row("Site_ID") = TryCast(panel.Parent, Valvivio.Site).ID
               row("Reader_ID") = reader.ID
               row("Group_ID") = g.ID
               row("TimeZone_ID") = TryCast(panel.Parent, Valvivio.Site).DefaultTimeZoneID
               row("LastUpdate") = ConvertDateToUTCDate(Now)
               ' The current principal must be a ValvivioPrincipal, otherwise CType throws.
               row("LastUpdateBy") = CType(System.Threading.Thread.CurrentPrincipal, Global.Valvivio.ValvivioPrincipal).ID
               row("SecurityLevel") = 0
               table.Rows.Add(row)
            Next
         End If
      Next
      'Add the data
      Using bcp As SqlClient.SqlBulkCopy = New SqlClient.SqlBulkCopy(CType(transaction.Connection, SqlClient.SqlConnection), SqlClient.SqlBulkCopyOptions.TableLock, CType(transaction, SqlClient.SqlTransaction))
         ' Rows are sent to the server in batches of 512.
         bcp.BatchSize = 512
         bcp.DestinationTableName = "DoorGroupAccessLevel"
         bcp.WriteToServer(table)
      End Using
      'Creates Server Package
      Using cmd As Data.Common.DbCommand = GetNewCommand("[InsertServerPackage]", transaction.Connection)
         cmd.Parameters.Add(CreateParameterWithValue("@ID", Enums.DbDataType.UniqueIdentifier, 16, Guid.NewGuid))
         cmd.Parameters.Add(CreateParameterWithValue("@Site_ID", Enums.DbDataType.UniqueIdentifier, panel.Parent.ID))
         cmd.Parameters.Add(CreateParameterWithValue("@Panel_ID", Enums.DbDataType.UniqueIdentifier, 16, panel.ID))
         cmd.Parameters.Add(CreateParameterWithValue("@RequestedAction", Enums.DbDataType.Int, 4, Enums.PackageType.GroupAccessLevels))
         cmd.CommandType = System.Data.CommandType.StoredProcedure
         cmd.Transaction = transaction
         cmd.ExecuteNonQuery()
      End Using
   End Sub

   ''' <summary>
   ''' Selects every changed row of the site. Deleted rows have no Current version, so their Site_ID
   ''' is read from Original.
   ''' </summary>
   Public Shared Sub Save(ByVal siteID As Guid, ByVal transaction As Data.Common.DbTransaction)
      Save((From dr As DataRow In ds.Tables(tableName) Where Equals(dr.Item("Site_ID", If(dr.RowState = DataRowState.Deleted, DataRowVersion.Original, DataRowVersion.Current)), siteID) And Not dr.RowState = DataRowState.Unchanged).ToArray, transaction)
   End Sub

   ''' <summary>
   ''' Rows of the given readers are marked Added, so the next Save inserts them again. A Modified
   ''' row is accepted first because SetAdded works only on Unchanged rows. Added and Deleted rows
   ''' are left as they are.
   ''' </summary>
   Public Shared Sub ResetModifiedRowsThatWereDeleted(ByVal readers As ReaderList)
      Parallel.ForEach((From row In ds.Tables(tableName) Join reader In readers On row.Item("Reader_ID") Equals reader.ID Select row),
                       Sub(row As DataRow)
                          ' DataTable writes are not thread-safe, so state changes from the
                          ' parallel loop are serialized on the table.
                          SyncLock ds.Tables(tableName)
                          Select Case row.RowState
                             Case DataRowState.Unchanged
                                row.SetAdded()
                             Case DataRowState.Modified
                                row.AcceptChanges()
                                row.SetAdded()
                          End Select
                          End SyncLock
                       End Sub)
   End Sub

   Public Shared Sub AcceptChanges(ByVal readers As ReaderList)
      ' Selects cached rows by joining their Reader_ID to the IDs in the given reader list.
      AcceptChanges((From row In ds.Tables(tableName) Join reader In readers On row.Item("Reader_ID") Equals reader.ID Select row).ToArray)
   End Sub

   Public Shared Sub AcceptChanges(ByVal rows As Data.DataRow())
      Common.AcceptChanges(rows)
   End Sub

   Public Shared Sub AcceptChanges(ByVal siteID As Guid)
      ' Accepts every cached row whose current Site_ID matches.
      Common.AcceptChanges((From r As DataRow In ds.Tables(tableName) Where Equals(r.Item("Site_ID"), siteID)).ToArray)
   End Sub

   Public Shared Sub Delete(ByVal row As DataRow)
      DeleteRow(row)
   End Sub

   Public Shared Sub DeleteByPanel(ByVal panelID As Guid, ByVal transaction As Data.Common.DbTransaction)
      ' Deletes in the database only, finding the panel's rows through the Reader table. The
      ' cached table is not changed.
      Using cmd As Data.Common.DbCommand = GetNewCommand("DELETE FROM DoorGroupAccessLevel FROM DoorGroupAccessLevel JOIN Reader ON DoorGroupAccessLevel.Reader_ID = Reader.ID WHERE Reader.Panel_ID = @Panel_ID", transaction.Connection)
         cmd.Parameters.Add(CreateParameterWithValue("@Panel_ID", Enums.DbDataType.UniqueIdentifier, 16, "Panel_ID", panelID))
         cmd.Transaction = transaction
         cmd.ExecuteNonQuery()
      End Using
   End Sub

   Public Shared Sub DeleteBySite(ByVal siteID As Guid, ByVal transaction As Data.Common.DbTransaction)
      ' Deletes in the database only; cached rows for the site stay until they are removed or
      ' repopulated.
      Using cmd As System.Data.Common.DbCommand = GetNewCommand("DELETE FROM DoorGroupAccessLevel WHERE Site_ID = @Site_ID", transaction.Connection)
         cmd.Parameters.Add(CreateParameterWithValue("@Site_ID", Enums.DbDataType.UniqueIdentifier, 16, "Site_ID", siteID))
         cmd.Transaction = transaction
         cmd.ExecuteNonQuery()
      End Using
   End Sub

   Private Shared Sub Add(ByVal row As DataRow)
      AddRow(row, tableName)
   End Sub

   Friend Shared Function GetMaxRowVersionByPanel(ByVal panelID As Guid) As Long
      ' Uses the cached Readers table to map each row's Reader_ID to a panel, so only readers
      ' present in the cache count.
      Return GetMaxRowVersion(From row In ds.Tables(tableName)
                              Join jRow In ds.Tables("Readers") On row.Item("Reader_ID") Equals jRow.Item("ID")
                              Where Equals(jRow("Panel_ID"), panelID)
                              Select row)
   End Function

   Friend Shared Function GetMaxRowVersionBySite(ByVal siteID As Guid) As Long
      Return GetMaxRowVersion(tableName, "Site_ID", siteID)
   End Function

End Class
End Namespace
