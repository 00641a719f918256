Imports System.Collections.ObjectModel
Imports System.Data.Common
Imports Valvivio.Enums

Namespace DAL

''' <summary>
''' a class that contains EmergencyContact table information
''' </summary>
Friend Class EmergencyContact

#Region " Data and Events "

    Public Shared Event RowAddedEvent(ByVal row As DataRow, ByVal e As EventArgs)
    Public Shared Event RowDeletedEvent(ByVal id As Guid, ByVal e As EventArgs)
    Public Shared Event ModifiedRowDeletedEvent(ByVal row As DataRow)
    Private Shared tableName As String = "EmergencyContact"
    Private Shared table As DataTable
    Private Shared theAdapter As DbDataAdapter

#End Region

    ''' <summary>
    ''' Runs once, before any shared member is first used. The adapter and table are shared by all
    ''' callers.
    ''' </summary>
    Shared Sub New()
        ' Create theAdapter
        theAdapter = CreateDataAdapter()
        ' Create the Table information
        table = CreateTableAndFillSchema(tableName)
    End Sub

    Private Shared Function CreateDataAdapter() As DbDataAdapter
        CreateDataAdapter = GetNewDataAdapter()
        Dim SelectCommand As DbCommand = GetNewCommand()
        Dim InsertCommand As DbCommand = GetNewCommand()
        Dim UpdateCommand As DbCommand = GetNewCommand()
        Dim DeleteCommand As DbCommand = GetNewCommand()

        '*** Select command
        SelectCommand.CommandText = "SELECT * FROM EmergencyContact WHERE ResponseInstruction_ID = @ResponseInstruction_ID ORDER BY Number"
        SelectCommand.Connection = GetNewConnection()
        ' This one parameter object is shared by every Populate call; its value is only set while
        ' holding the lock on SelectCommand.
        SelectCommand.Parameters.Add(CreateParameter("@ResponseInstruction_ID", DbDataType.UniqueIdentifier, 16, "ResponseInstruction_ID", DataRowVersion.Current, False, ParameterDirection.Input))
        CreateDataAdapter.SelectCommand = SelectCommand

        '*** Insert command
        InsertCommand.CommandText = "InsertEmergencyContact"
        InsertCommand.CommandType = CommandType.StoredProcedure
        InsertCommand.Parameters.Add(CreateParameter("@ID", DbDataType.UniqueIdentifier, 16, "ID", DataRowVersion.Current, False, ParameterDirection.Input))
        InsertCommand.Parameters.Add(CreateParameter("@ResponseInstruction_ID", DbDataType.UniqueIdentifier, 16, "ResponseInstruction_ID", DataRowVersion.Current, False, ParameterDirection.Input))
        InsertCommand.Parameters.Add(CreateParameter("@Number", DbDataType.Int, 4, "Number", DataRowVersion.Current, False, ParameterDirection.Input))
        InsertCommand.Parameters.Add(CreateParameter("@Details", DbDataType.NVarChar, 255, "Details", DataRowVersion.Current, False, ParameterDirection.Input))
        CreateDataAdapter.InsertCommand = InsertCommand

        '*** Update command
        UpdateCommand.CommandText = "UpdateEmergencyContact"
        UpdateCommand.CommandType = CommandType.StoredProcedure
        UpdateCommand.Parameters.Add(CreateParameter("@ID", DbDataType.UniqueIdentifier, 16, "ID", DataRowVersion.Current, False, ParameterDirection.Input))
        UpdateCommand.Parameters.Add(CreateParameter("@ResponseInstruction_ID", DbDataType.UniqueIdentifier, 16, "ResponseInstruction_ID", DataRowVersion.Current, False, ParameterDirection.Input))
        UpdateCommand.Parameters.Add(CreateParameter("@Number", DbDataType.Int, 4, "Number", DataRowVersion.Current, False, ParameterDirection.Input))
        UpdateCommand.Parameters.Add(CreateParameter("@Details", DbDataType.NVarChar, 255, "Details", DataRowVersion.Current, False, ParameterDirection.Input))
        ' The update gets the RowVersion as it was when the row was loaded, not the current value.
        UpdateCommand.Parameters.Add(CreateParameter("@Original_ID", DbDataType.UniqueIdentifier, 16, "ID", DataRowVersion.Original, False, ParameterDirection.Input))
        UpdateCommand.Parameters.Add(CreateParameter("@Original_RowVersion", DbDataType.Image, 8, "RowVersion", DataRowVersion.Original, False, ParameterDirection.Input))
        CreateDataAdapter.UpdateCommand = UpdateCommand

        '*** Delete Command
        DeleteCommand.CommandText = "DELETE FROM EmergencyContact WHERE ID = @Original_ID AND [RowVersion] = @Original_RowVersion"
        ' The delete matches on the original ID and RowVersion, so a row changed in the database
        ' since it was loaded is not deleted.
        DeleteCommand.Parameters.Add(CreateParameter("@Original_ID", DbDataType.UniqueIdentifier, 16, "ID", DataRowVersion.Original, False, ParameterDirection.Input))
        DeleteCommand.Parameters.Add(CreateParameter("@Original_RowVersion", DbDataType.Image, 8, "RowVersion", DataRowVersion.Original, False, ParameterDirection.Input))
        CreateDataAdapter.DeleteCommand = DeleteCommand
    End Function

    ' Populates the data for the passed response instruction.
    Public Shared Sub Populate(ByVal responseInstructionID As Guid, Optional ByVal keepChanges As Boolean = False, Optional ByVal modifiedIDs As List(Of Guid) = Nothing)

        ' If we cannot connect to the database then exit.
        If Not DatabaseState.CanConnect Then Exit Sub

        ' Fill schema if necessary.
        If table.Columns.Count = 0 AndAlso Not FillSchema(table) Then Exit Sub

        ' Create new datatable.
        Dim newTable As DataTable = ds.Tables(tableName).Clone()

        ' Fill the table.
        SyncLock theAdapter.SelectCommand
            ' Set parameters
            theAdapter.SelectCommand.Parameters("@ResponseInstruction_ID").Value = responseInstructionID
            ' On a failed open, CanConnect is set to False, so later Populate calls exit at the
            ' top check. Exit Sub releases the SyncLock.
            Try
                theAdapter.SelectCommand.Connection.Open()
            Catch ex As Exception
                ' Log exception and inform the system we cannot connect.
                LogError(ex.ToString)
                DatabaseState.CanConnect = False
                Exit Sub
            End Try
            ' Populate the table.
            Try
                theAdapter.Fill(newTable)
            Finally
                ' The connection is opened explicitly before Fill, and Fill leaves an already open
                ' connection open, so it must be closed here.
                theAdapter.SelectCommand.Connection.Close()
            End Try
        End SyncLock

        ' Get the expired/current rows.
        Dim currentRows As IEnumerable(Of DataRow) = ds.Tables(tableName).AsEnumerable().Where(Function(row)
                                                                                                   ' Equals compares the boxed column value, so a
                                                                                                   ' DBNull parent ID simply does not match.
                                                                                                   Return row.RowState <> DataRowState.Deleted AndAlso Equals(row("ResponseInstruction_ID"), responseInstructionID)
                                                                                               End Function)
        ' Delete all modified rows that have been deleted from database. 
        If keepChanges AndAlso modifiedIDs IsNot Nothing AndAlso modifiedIDs.Count > 0 Then
            ' The copy to an array fixes the set of rows before any events are raised.
            For Each currentRow As DataRow In currentRows.Where(Function(row)
                                                                    Return modifiedIDs.Contains(CType(row("ID"), Guid))
                                                                End Function).ToArray()
                ' Look to see if database table contains modified row -> if not then add to modified to remove it from modified list.
                If newTable.Rows.Find(currentRow("ID")) Is Nothing Then
                    ' The event gets a detached copy because the original row may be removed from
                    ' the table by the loop that follows.
                    Dim row As DataRow = ds.Tables(tableName).NewRow
                    For Each column As DataColumn In ds.Tables(tableName).Columns
                        row(column) = currentRow(column)
                    Next
                    RaiseEvent ModifiedRowDeletedEvent(row)
                End If
            Next
        End If

        ' Delete all rows that have been deleted from the database table.
        For Each currentRow As DataRow In currentRows.ToArray
            ' Look to see if database table contains row -> if not then remove.
            If newTable.Rows.Find(currentRow("ID")) Is Nothing And currentRow.RowState <> DataRowState.Added Then
                ' Raised while the row is still in the table.
                RaiseEvent RowDeletedEvent(currentRow("ID"), New EventArgs)
                SyncLock ds.Tables(tableName)
                ds.Tables(tableName).Rows.Remove(currentRow)
                End SyncLock
            End If
        Next
        ' Set the current max row version.
        Dim rowVersion As Long = Common.GetMaxRowVersion(currentRows)

        ' Get the rows that are newer than the current max row version.
        Dim toMerge As New List(Of DataRow)(newTable.AsEnumerable().Where(Function(r)
                                                                              ' Compare rowversions.
                                                                              Return TimestampOperators.Compare(r("RowVersion"), rowVersion) > 0
                                                                          End Function))

        ' Merge rows from new table -> do not alter any changes to existing rows as these changes should be up to date with the Database.
        Dim unchangedRows As New List(Of DataRow)
        ' Iterates over a copy because toMerge.Remove is called inside the loop.
        For Each row As DataRow In toMerge.ToArray
            ' Look to see if we contain the row
            Dim rowID As Guid = CType(row("ID"), Guid)
            Dim currentRow As DataRow = currentRows.FirstOrDefault(Function(x)
                                                                       Return Equals(x("ID"), rowID)
                                                                   End Function)
            ' Rows not held locally are reported as added before they are merged, and the event
            ' receives the row from newTable.
            If currentRow Is Nothing Then
                ' add row.
                RaiseEvent RowAddedEvent(row, New EventArgs)
            ElseIf keepChanges AndAlso currentRow.RowState = DataRowState.Unchanged Then
                unchangedRows.Add(row)
                toMerge.Remove(row)
            End If
        Next
        ' Lock the datatable so that we cannot merge and read from it at the same time.
        SyncLock ds.Tables(tableName)
            ' Merge rows that contain changes that could not be resolved.
            If unchangedRows.Count > 0 Then ds.Merge(unchangedRows.ToArray, False, MissingSchemaAction.Ignore)
            ' keepChanges decides whether local edits on these rows survive the merge.
            If toMerge.Count > 0 Then ds.Merge(toMerge.ToArray, keepChanges, MissingSchemaAction.Ignore)
        End SyncLock

    End Sub

    ''' <summary>
    ''' Every call runs Populate against the database. The returned sequence is lazy and builds new
    ''' EmergencyContact objects each time it is enumerated.
    ''' </summary>
    Public Shared Function GetEmergencyContacts(ByVal responseInstruction As Valvivio.ResponseInstruction) As IEnumerable(Of Valvivio.EmergencyContact)
        ' Ensure that the data table has been populated with the children of this parent before
        ' trying to return children of that parent.
        Populate(responseInstruction.ID)
        ' If the columns are 0, then the schema could not be retrieved most likely because we
        ' could not connect to the database, so just return nothing.
        If table.Columns.Count = 0 Then Return Enumerable.Empty(Of Valvivio.EmergencyContact)()
        ' Return all rows with the passed parent id.
        Return ds.Tables(tableName).AsEnumerable().Where(Function(row)
                                                             If row.RowState = DataRowState.Deleted Then Return False
                                                             Dim rowParentID As Guid = CType(row("ResponseInstruction_ID"), Guid)
                                                             Return rowParentID = responseInstruction.ID
                                                         End Function).Select(Function(row)
                                                                                  Return New Valvivio.EmergencyContact(row, responseInstruction)
                                                                              End Function)

    End Function

    Public Shared Function Create() As DataRow
        Return CreateRow(tableName)
    End Function

    Public Shared Sub Add(ByVal row As DataRow)
        AddRow(row, tableName)
    End Sub

    Public Shared Sub Delete(ByVal row As DataRow)
        DeleteRow(row)
    End Sub

    ' Saves the passed row using the passed transaction (if any).
    Public Shared Sub Save(ByVal row As DataRow, ByVal transaction As DbTransaction)
        ' In the event that we are saving a completely detached row then we will
        ' call the Add method instead before saving.
        If row.RowState = DataRowState.Detached AndAlso Not row.HasVersion(DataRowVersion.Original) Then
            ds.Tables(tableName).Rows.Add(row)
        End If
        Common.Save(row, theAdapter, transaction)
    End Sub

    ' Saves the passed rows using the passed transaction (if any).
    Public Shared Sub Save(ByVal rows() As DataRow, ByVal transaction As DbTransaction)
        For Each row As DataRow In rows
            ' In the event that we are saving a completely detached row then we will
            ' call the Add method instead before saving.
            If row.RowState = DataRowState.Detached AndAlso Not row.HasVersion(DataRowVersion.Original) Then
                ' The same rule as the single-row Save applies to each row before the batch save.
                ds.Tables(tableName).Rows.Add(row)
            End If
        Next
        Common.Save(rows, theAdapter, transaction)
    End Sub

    Public Shared Sub AcceptChanges(ByVal row As DataRow)
        Common.AcceptChanges(row)
    End Sub

    Public Shared Sub AcceptChanges(ByVal rows() As DataRow)
        Common.AcceptChanges(rows)
    End Sub

    ''' <summary>
    ''' Returns Nothing when no row has this key. Rows.Find requires the table to have a primary
    ''' key.
    ''' </summary>
    Public Shared Function Find(ByVal id As Guid) As DataRow
        Return ds.Tables(tableName).Rows.Find(id)
    End Function

    Public Shared Function GetMaxRowVersion(ByVal responseinstructionID As Guid) As Long
        Return Common.GetMaxRowVersion(tableName, "ResponseInstruction_ID", responseinstructionID)
    End Function

    Public Shared Function GetDetails(ByVal principal As Global.Valvivio.ValvivioPrincipal) As ObservableCollection(Of String)
        Dim returnData As New ObservableCollection(Of String)
        ' DISTINCT removes the duplicate Details values that the joins produce across contacts and
        ' working-site rows.
        Dim sql As String = "SELECT DISTINCT Details FROM EmergencyContact " & _
           "JOIN ResponseInstruction ON ResponseInstruction.ID = EmergencyContact.ResponseInstruction_ID " & _
           "JOIN TransactionSettings ON TransactionSettings.ID = ResponseInstruction.TransactionSettings_ID " & _
           "JOIN ValvivioPrincipalWorkingSites ON ValvivioPrincipalWorkingSites.ValvivioPrincipal_ID = @PrincipalID " & _
           "WHERE TransactionSettings.Site_ID IN (SELECT Site_ID FROM ValvivioPrincipalWorkingSites " & _
            " WHERE ValvivioPrincipalWorkingSites.ValvivioPrincipal_ID = @PrincipalID" & _
            " AND ValvivioPrincipalWorkingSites.Session_ID = @SessionID)"
        Using cn As DbConnection = GetNewConnection()
            Using cmd As DbCommand = GetNewCommand(sql, cn)
                ' When the connection cannot be opened, an empty collection is returned instead of
                ' an exception.
                If OpenConnection(cn) = False Then Return returnData
                cmd.Parameters.Add(CreateParameterWithValue("@PrincipalID", DbDataType.UniqueIdentifier, principal.ID))
                cmd.Parameters.Add(CreateParameterWithValue("@SessionID", DbDataType.UniqueIdentifier, principal.SessionID))

                Using reader As DbDataReader = cmd.ExecuteReader()
                    If reader.HasRows Then
                        While reader.Read()
                            returnData.Add(CStr(reader("Details")))
                        End While
                    End If
                End Using
            End Using
        End Using
        Return returnData
    End Function

End Class

End Namespace
