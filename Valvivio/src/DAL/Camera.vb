' Keeps a shared cached camera table in step with the database, one video device at a time. A
' single shared adapter is built once. It selects a device's cameras with a parameterized query,
' and stored procedures write inserts, updates and deletes. Populate fills a temporary clone,
' removes cached rows that vanished from the database, raises events for added and deleted rows,
' and merges rows whose RowVersion is newer than the cache's highest. GetCameras runs Populate
' before wrapping rows, while the row-level methods hand the table name or the shared adapter to
' common helpers.
Imports System.Data.Common
Imports Valvivio.Enums

Namespace DAL
Friend Class Camera
    Const tableName As String = "Camera"
    ''' <summary>
    ''' One adapter is shared by every caller, so Populate locks its select command while it sets
    ''' the per-call device parameter and uses the connection.
    ''' </summary>
    Shared theAdapter As DbDataAdapter = CreateDataAdapter()
    Shared table As DataTable = CreateTableAndFillSchema(tableName)

#Region "Table Adapter"

    Private Shared Function CreateDataAdapter() As DbDataAdapter
        Dim ad As DbDataAdapter = GetNewDataAdapter()
        Dim selectCmd As DbCommand = GetNewCommand()
        Dim insertCmd As DbCommand = GetNewCommand()
        Dim updateCmd As DbCommand = GetNewCommand()
        Dim deleteCmd As DbCommand = GetNewCommand()

        ' Ordering by Number here only orders the temporary table, because rows reach the cache
        ' through Merge.
        selectCMD.CommandText = "SELECT * FROM Camera WHERE VideoDevice_ID = @VideoDevice_ID Order By [Number] ASC"
        selectCMD.Connection = GetNewConnection()
        selectCmd.Parameters.Add(CreateParameter("@VideoDevice_ID", DbDataType.UniqueIdentifier, 16, "VideoDevice_ID", DataRowVersion.Current, False, ParameterDirection.Input))
        AD.SelectCommand = selectCmd

        InsertCMD.CommandText = "InsertCamera"
        InsertCMD.CommandType = CommandType.StoredProcedure
        InsertCmd.Parameters.Add(CreateParameter("@ID", DbDataType.UniqueIdentifier, 16, "ID", DataRowVersion.Current, False, ParameterDirection.Input))
        InsertCmd.Parameters.Add(CreateParameter("@VideoDevice_ID", DbDataType.UniqueIdentifier, 16, "VideoDevice_ID", DataRowVersion.Current, False, ParameterDirection.Input))
        insertCmd.Parameters.Add(CreateParameter("@Number", DbDataType.Int, 4, "Number", DataRowVersion.Current, False, ParameterDirection.Input))
        insertCmd.Parameters.Add(CreateParameter("@Name", DbDataType.NVarChar, 50, "Name", DataRowVersion.Current, False, ParameterDirection.Input))
        insertCmd.Parameters.Add(CreateParameter("@Location", DbDataType.NVarChar, 50, "Location", DataRowVersion.Current, False, ParameterDirection.Input))
        insertCmd.Parameters.Add(CreateParameter("@Type", DbDataType.Int, 4, "Type", DataRowVersion.Current, False, ParameterDirection.Input))
        insertCmd.Parameters.Add(CreateParameter("@SecurityLevel", DbDataType.Int, 4, "SecurityLevel", DataRowVersion.Current, False, ParameterDirection.Input))
        insertCmd.Parameters.Add(CreateParameter("@LastUpdate", DbDataType.DateTime, 8, "LastUpdate", DataRowVersion.Current, False, ParameterDirection.Input))
        insertCmd.Parameters.Add(CreateParameter("@LastUpdateBy", DbDataType.UniqueIdentifier, 16, "LastUpdateBy", DataRowVersion.Current, False, ParameterDirection.Input))
        AD.InsertCommand = insertCmd

        updateCMD.CommandText = "UpdateCamera"
        updateCMD.CommandType = CommandType.StoredProcedure
        ' Unlike the insert, the update passes no current ID. The row is identified by its
        ' Original ID and Original RowVersion, meaning the values held before local edits.
        updateCmd.Parameters.Add(CreateParameter("@VideoDevice_ID", DbDataType.UniqueIdentifier, 16, "VideoDevice_ID", DataRowVersion.Current, False, ParameterDirection.Input))
        updateCMD.Parameters.Add(CreateParameter("@Number", DbDataType.Int, 4, "Number", DataRowVersion.Current, False, ParameterDirection.Input))
        updateCMD.Parameters.Add(CreateParameter("@Name", DbDataType.NVarChar, 50, "Name", DataRowVersion.Current, False, ParameterDirection.Input))
        updateCMD.Parameters.Add(CreateParameter("@Location", DbDataType.NVarChar, 50, "Location", DataRowVersion.Current, False, ParameterDirection.Input))
        updateCMD.Parameters.Add(CreateParameter("@Type", DbDataType.Int, 4, "Type", DataRowVersion.Current, False, ParameterDirection.Input))
        updateCMD.Parameters.Add(CreateParameter("@SecurityLevel", DbDataType.Int, 4, "SecurityLevel", DataRowVersion.Current, False, ParameterDirection.Input))
        updateCMD.Parameters.Add(CreateParameter("@LastUpdate", DbDataType.DateTime, 8, "LastUpdate", DataRowVersion.Current, False, ParameterDirection.Input))
        updateCMD.Parameters.Add(CreateParameter("@LastUpdateBy", DbDataType.UniqueIdentifier, 16, "LastUpdateBy", DataRowVersion.Current, False, ParameterDirection.Input))
        updateCMD.Parameters.Add(CreateParameter("@Original_ID", DbDataType.UniqueIdentifier, 16, "ID", DataRowVersion.Original, False, ParameterDirection.Input))
        updateCMD.Parameters.Add(CreateParameter("@Original_RowVersion", DbDataType.Image, 8, "RowVersion", DataRowVersion.Original, False, ParameterDirection.Input))
        AD.UpdateCommand = updateCmd

        deleteCmd.CommandText = "sp_deleteCamera"
        deleteCMD.CommandType = CommandType.StoredProcedure
        ' Original is needed because a deleted DataRow's Current values cannot be read.
        deleteCmd.Parameters.Add(CreateParameter("@cameraID", DbDataType.UniqueIdentifier, 16, "ID", DataRowVersion.Original, False, ParameterDirection.Input))
        AD.DeleteCommand = deleteCmd

        Return ad
    End Function

#End Region
#Region "Populate"

    ''' <summary>
    ''' When keepChanges is set, locally edited rows are kept through Merge rather than overwritten,
    ''' and modifiedIDs names rows to report if the database no longer has them.
    ''' </summary>
    Public Shared Sub Populate(videoDeviceID As Guid, Optional keepChanges As Boolean = False, Optional modifiedIDs As List(Of Guid) = Nothing)
        If DatabaseState.CanConnect Then
            ' An empty column list means loading the schema failed, so it is retried here and the
            ' refresh is abandoned if it fails again.
            If table.Columns.Count = 0 Then
                'this should happen only in case of database structure change when the cached
                'schema is not matching current database
                If Not FillSchema(table) Then
                    Exit Sub
                End If
            End If

            ' Clone copies the structure and primary key but no rows, so tempTable.Rows.Find works
            ' on the fetched data alone.
            Dim tempTable As DataTable = ds.Tables(tableName).Clone
            SyncLock theAdapter.SelectCommand
                theAdapter.SelectCommand.Parameters("@VideoDevice_ID").Value = videoDeviceId
                Try
                    ' Clearing CanConnect makes GetCameras and later Populate calls return early
                    ' instead of retrying the connection every time.
                    theAdapter.SelectCommand.Connection.Open()
                Catch ex As Exception
                    ErrorManagement.LogError(ex.ToString)
                    DatabaseState.CanConnect = False
                    'So we skip all this until it's needed
                    Exit Sub
                End Try
                Try
                    theAdapter.Fill(tempTable)
                Finally
                    ' The connection is closed even when Fill throws, while the exception itself
                    ' still propagates.
                    theAdapter.SelectCommand.Connection.Close()
                End Try
            End SyncLock
            ' This query is deferred, so each later enumeration re-reads the cached table and sees
            ' the removals made below.
            Dim cameras As IEnumerable(Of DataRow) = (From row In ds.Tables(tableName) Where row.RowState <> DataRowState.Deleted AndAlso Equals(row("VideoDevice_ID"), videoDeviceId))
            ' Locally modified rows that the database no longer returns are copied into a new
            ' detached row, preserving their values for ModifiedRowDeletedEvent listeners before
            ' the removal loop drops them.
            If keepChanges AndAlso modifiedIDs IsNot Nothing AndAlso modifiedIDs.Count > 0 Then
                For Each row As DataRow In (From row1 In cameras Where modifiedIDs.Contains(CType(row1("ID"), Guid))).ToArray
                    If tempTable.Rows.Find(row("ID")) Is Nothing Then
                        Dim newRow As DataRow = ds.Tables(tableName).NewRow
                        For Each column As DataColumn In ds.Tables(tableName).Columns
                            newRow(column) = row(column)
                        Next
                        RaiseEvent ModifiedRowDeletedEvent(newRow)
                    End If
                Next
            End If
            ' Taking a snapshot is required, because removing rows while enumerating the deferred
            ' query would change the collection under the loop.
            Dim associatedRows As DataRow() =
                cameras.ToArray

            'end of search
            For Each row As DataRow In associatedRows
                ' Added rows exist only locally and have not been inserted yet, so their absence
                ' from the fetched set does not mean they were deleted.
                If tempTable.Rows.Find(row("ID")) Is Nothing And row.RowState <> DataRowState.Added Then
                    RaiseEvent RowDeletedEvent(CType(row("ID"), Guid), New EventArgs())
                    SyncLock ds.Tables(tableName)
                    ds.Tables(tableName).Rows.Remove(row)
                    End SyncLock
                End If
            Next
            'end of removal

            Dim maxVer As Long = Common.GetMaxRowVersion(cameras)


            '3. get the records that were added/updated and merge the list with the DataSet

            Dim newRows As New List(Of DataRow)((From r In tempTable Where TimestampOperators.Compare(r("RowVersion"), maxVer) > 0)) 'RowState should always be unchanged
            ' Holds fetched rows whose cached copy has no local edits. These are merged with
            ' preserveChanges False so that database values replace the cached ones.
            Dim mergedBack As New List(Of DataRow)
            ' The loop iterates a copy because newRows is changed inside it.
            For Each Row As DataRow In newRows.ToArray
                Dim rowID As Guid = CType(Row("ID"), Guid)
                Dim aLocalRow As DataRow = cameras.FirstOrDefault(Function(x) Equals(x("ID"), rowID))
                ' A row with no cached counterpart is announced before the merge below adds it to
                ' the table.
                If aLocalRow Is Nothing Then
                    RaiseEvent RowAddedEvent(Row, New EventArgs())
                ElseIf keepChanges AndAlso aLocalRow.RowState = DataRowState.Unchanged Then
                    mergedBack.Add(Row)
                    newRows.Remove(Row)
                End If
            Next

            'Merging with data is not Foolproof when we have renamings, we should not merge anything when the data grid serving the dataset is in edit mode (typing)
            SyncLock ds.Tables(tableName)
                If mergedBack.Count > 0 Then ds.Merge(mergedBack.ToArray, False, MissingSchemaAction.Ignore)
                ' Rows still here are new or have local edits. With keepChanges True, Merge keeps
                ' the local Current values and only refreshes their Original values. For example,
                ' a locally renamed camera that the database also changed keeps its local name.
                If newRows.Count > 0 Then ds.Merge(newRows.ToArray, keepChanges, MissingSchemaAction.Ignore)
            End SyncLock
        End If
    End Sub
#End Region

#Region "PublicInterface"

    ''' <summary>
    ''' Get cameras associated with a videodevice. The secondary storage will be queried if not cached.
    ''' </summary>
    ''' <param name="videoDevice">The videodevice</param>
    ''' <returns>An IEnumerable(Of Camera) for the cameras of the videodevice</returns>

    Shared Function GetCameras(videoDevice As Valvivio.VideoDevice) As IEnumerable(Of Valvivio.Camera)
        ' No query is attempted while the database is marked unreachable.
        If Not DatabaseState.CanConnect Then Return Enumerable.Empty(Of Valvivio.Camera)()
        Populate(videoDevice.ID)
        ' Populate may have given up on loading the schema, leaving a table with no columns to
        ' read.
        If table.Columns.Count = 0 Then Return Enumerable.Empty(Of Valvivio.Camera)()
        ' The result is deferred, so every enumeration builds new Camera objects from the table as
        ' it is at that moment.
        Return (From row In ds.Tables(tableName) Where row.RowState <> DataRowState.Deleted AndAlso CType(row("VideoDevice_ID"), Guid) = videodevice.ID Select New Valvivio.Camera(row, videoDevice))
    End Function

#End Region

#Region "New"
    Shared Function Create() As DataRow
        Return CreateRow(tableName)
    End Function
#End Region
#Region "Add"
    Shared Sub Add(ByVal row As DataRow)
        AddRow(row, tableName)
    End Sub
#End Region

#Region "Delete"
    Shared Sub Delete(ByVal row As DataRow)
        DeleteRow(row)
    End Sub
#End Region
#Region "Save (Insert, Update, Delete)"
    Public Shared Sub Save(ByVal row As DataRow, ByVal transaction As DbTransaction)
        ' Passing the shared adapter makes Common.Save use the insert, update and delete commands
        ' configured above.
        Common.Save(row, theAdapter, transaction)
    End Sub

    Public Shared Sub Save(ByVal rows() As DataRow, Byval transaction As DbTransaction)
        Common.Save(rows, theAdapter, Transaction)
    End Sub

#End Region
#Region "Cancel (RejectChanges)"
    ''' <summary>
    ''' Both overloads only hand the rows to the common helper and do not touch the adapter or the
    ''' database.
    ''' </summary>
    Public Shared Sub AcceptChanges(ByVal row As DataRow)
        Common.AcceptChanges(row)
    End Sub

    Public Shared Sub AcceptChanges(ByVal rows() As DataRow)
        Common.AcceptChanges(rows)
    End Sub

#End Region
#Region "Find"
    Public Shared Function Find(ByVal id As Guid) As DataRow
        ' Rows.Find needs a primary key on the table and returns Nothing when no row has this ID.
        Return ds.Tables(tableName).Rows.Find(id)
    End Function
#End Region
#Region "Max Row Version"
    Public Shared Function GetMaxRowVersion(videodeviceID As Guid) As Long
        ' The device column and ID are passed so the helper considers only this device's rows in
        ' the named table.
        Return Common.GetMaxRowVersion(tableName, "VideoDevice_ID", videodeviceID)
    End Function

#End Region
#Region "Events"
    ''' <summary>
    ''' These events are shared and raised only by Populate, so handlers receive notifications for
    ''' every video device.
    ''' </summary>
    Public Shared Event RowAddedEvent(ByVal row As DataRow, ByVal e As EventArgs)
    Public Shared Event RowDeletedEvent(ByVal id As Guid, ByVal e As EventArgs)
    Public Shared Event ModifiedRowDeletedEvent(ByVal row As DataRow)
#End Region
End Class
End Namespace
