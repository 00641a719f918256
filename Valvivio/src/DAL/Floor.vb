Imports System.Data.Common
Imports Valvivio.Enums

Namespace DAL
''' <summary>
''' Keeps one shared cache of floors, in the dataset table "Floor", for every bank and every caller.
''' It raises shared events when a bank's floors appear in or vanish from that cache.
''' </summary>
Friend Class Floor

    Private Const tableName As String = "Floor"

    Public Shared Event RowAddedEvent(ByVal row As DataRow, ByVal bankID As Guid, ByVal e As EventArgs)

    Public Shared Event RowDeletedEvent(ByVal id As Guid, ByVal bankID As Guid, ByVal e As EventArgs)

    Private Shared table As DataTable

    Private Shared theAdapter As DbDataAdapter = CreateDataAdapter()

    ' Create a shared empty version of the Table
    Shared Sub New()
        table = CreateTableAndFillSchema(tableName)
    End Sub

#Region "Public Shared Properties/Methods"

    Private Shared Function CreateDataAdapter() As DbDataAdapter

        ' Create the adapter
        Dim newAdapter As DbDataAdapter = GetNewDataAdapter()

        ' Create the SelectCommand
        Dim selectCommand As DbCommand = GetNewCommand()
        Dim insertCommand As DbCommand = GetNewCommand()
        Dim updateCommand As DbCommand = GetNewCommand()
        Dim deleteCommand As DbCommand = Common.GetNewCommand

        ' Set up the select command
        selectCommand.CommandText = "SELECT [Floor].* " & _
            "FROM   [Floor] " & _
            "       INNER JOIN BankFloors ON [Floor].ID = BankFloors.Floor_ID " & _
            "WHERE  BankFloors.Bank_ID = @Bank_ID " & _
            "AND [Floor].Deleted = 0 " & _
            "ORDER BY [Floor].Number"

        ' Set the connection
        selectCommand.Connection = GetNewConnection()

        selectCommand.Parameters.Add(CreateParameter("@Bank_ID", DbDataType.UniqueIdentifier, 16, "Bank_ID", DataRowVersion.Current, False, ParameterDirection.Input))

        ' Assign the SelectCommand
        newAdapter.SelectCommand = selectCommand

        insertCommand.CommandText = "InsertFloor"
        insertCommand.CommandType = CommandType.StoredProcedure
        insertCommand.Parameters.Add(CreateParameter("@ID", DbDataType.UniqueIdentifier, 16, "ID", DataRowVersion.Current, False, ParameterDirection.Input))
        insertCommand.Parameters.Add(CreateParameter("@Number", DbDataType.Int, 4, "Number", DataRowVersion.Current, False, ParameterDirection.Input))
        insertCommand.Parameters.Add(CreateParameter("@Name", DbDataType.NVarChar, 50, "Name", DataRowVersion.Current, False, ParameterDirection.Input))
        insertCommand.Parameters.Add(CreateParameter("@Location", DbDataType.NVarChar, 255, "Location", DataRowVersion.Current, True, ParameterDirection.Input))
        insertCommand.Parameters.Add(CreateParameter("@TimeZone_ID", DbDataType.UniqueIdentifier, 16, "TimeZone_ID", DataRowVersion.Current, True, ParameterDirection.Input))
        insertCommand.Parameters.Add(CreateParameter("@PhysicalFloorNumber", DbDataType.Int, 4, "PhysicalFloorNumber", DataRowVersion.Current, False, ParameterDirection.Input))
        insertCommand.Parameters.Add(CreateParameter("@DestinationFrontOnMode", DbDataType.Bit, 1, "DestinationFrontOnMode", DataRowVersion.Current, False, ParameterDirection.Input))
        insertCommand.Parameters.Add(CreateParameter("@DestinationRearOnMode", DbDataType.Bit, 1, "DestinationRearOnMode", DataRowVersion.Current, False, ParameterDirection.Input))
        insertCommand.Parameters.Add(CreateParameter("@DestinationFrontOffMode", DbDataType.Bit, 1, "DestinationFrontOffMode", DataRowVersion.Current, False, ParameterDirection.Input))
        insertCommand.Parameters.Add(CreateParameter("@DestinationRearOffMode", DbDataType.Bit, 1, "DestinationRearOffMode", DataRowVersion.Current, False, ParameterDirection.Input))
        insertCommand.Parameters.Add(CreateParameter("@SecurityLevel", DbDataType.Int, 4, "SecurityLevel", DataRowVersion.Current, False, ParameterDirection.Input))
        insertCommand.Parameters.Add(CreateParameter("@LastUpdate", DbDataType.DateTime, 8, "LastUpdate", DataRowVersion.Current, False, ParameterDirection.Input))
        insertCommand.Parameters.Add(CreateParameter("@LastUpdateBy", DbDataType.UniqueIdentifier, 16, "LastUpdateBy", DataRowVersion.Current, False, ParameterDirection.Input))
        insertCommand.Parameters.Add(CreateParameter("@Deleted", DbDataType.Bit, 1, "Deleted", DataRowVersion.Current, False, ParameterDirection.Input))
        newAdapter.InsertCommand = insertCommand

        updateCommand.CommandText = "UpdateFloor"
        updateCommand.CommandType = CommandType.StoredProcedure
        updateCommand.Parameters.Add(CreateParameter("@ID", DbDataType.UniqueIdentifier, 16, "ID", DataRowVersion.Current, False, ParameterDirection.Input))
        updateCommand.Parameters.Add(CreateParameter("@Number", DbDataType.Int, 4, "Number", DataRowVersion.Current, False, ParameterDirection.Input))
        updateCommand.Parameters.Add(CreateParameter("@Name", DbDataType.NVarChar, 50, "Name", DataRowVersion.Current, False, ParameterDirection.Input))
        updateCommand.Parameters.Add(CreateParameter("@Location", DbDataType.NVarChar, 255, "Location", DataRowVersion.Current, True, ParameterDirection.Input))
        updateCommand.Parameters.Add(CreateParameter("@TimeZone_ID", DbDataType.UniqueIdentifier, 16, "TimeZone_ID", DataRowVersion.Current, True, ParameterDirection.Input))
        updateCommand.Parameters.Add(CreateParameter("@PhysicalFloorNumber", DbDataType.Int, 4, "PhysicalFloorNumber", DataRowVersion.Current, False, ParameterDirection.Input))
        updateCommand.Parameters.Add(CreateParameter("@DestinationFrontOnMode", DbDataType.Bit, 1, "DestinationFrontOnMode", DataRowVersion.Current, False, ParameterDirection.Input))
        updateCommand.Parameters.Add(CreateParameter("@DestinationRearOnMode", DbDataType.Bit, 1, "DestinationRearOnMode", DataRowVersion.Current, False, ParameterDirection.Input))
        updateCommand.Parameters.Add(CreateParameter("@DestinationFrontOffMode", DbDataType.Bit, 1, "DestinationFrontOffMode", DataRowVersion.Current, False, ParameterDirection.Input))
        updateCommand.Parameters.Add(CreateParameter("@DestinationRearOffMode", DbDataType.Bit, 1, "DestinationRearOffMode", DataRowVersion.Current, False, ParameterDirection.Input))
        updateCommand.Parameters.Add(CreateParameter("@SecurityLevel", DbDataType.Int, 4, "SecurityLevel", DataRowVersion.Current, False, ParameterDirection.Input))
        updateCommand.Parameters.Add(CreateParameter("@LastUpdate", DbDataType.DateTime, 8, "LastUpdate", DataRowVersion.Current, False, ParameterDirection.Input))
        updateCommand.Parameters.Add(CreateParameter("@LastUpdateBy", DbDataType.UniqueIdentifier, 16, "LastUpdateBy", DataRowVersion.Current, False, ParameterDirection.Input))
        updateCommand.Parameters.Add(CreateParameter("@Deleted", DbDataType.Bit, 1, "Deleted", DataRowVersion.Current, False, ParameterDirection.Input))
        ' These two parameters read the Original row version. They identify the row as it was
        ' loaded, not as edited. RowVersion is sent as 8 bytes.
        updateCommand.Parameters.Add(CreateParameter("@Original_ID", DbDataType.UniqueIdentifier, 16, "ID", DataRowVersion.Original, False, ParameterDirection.Input))
        updateCommand.Parameters.Add(CreateParameter("@Original_RowVersion", DbDataType.Image, 8, "RowVersion", DataRowVersion.Original, False, ParameterDirection.Input))
        newAdapter.UpdateCommand = updateCommand

        deleteCommand.CommandText = "sp_deleteFloor"
        deleteCommand.CommandType = CommandType.StoredProcedure
        ' Timeout is in seconds, so 300 allows five minutes for the delete procedure.
        deleteCommand.CommandTimeout = 300

        ' A deleted DataRow has no Current version, so the ID must come from Original.
        deleteCommand.Parameters.Add(CreateParameter("@floorID", DbDataType.UniqueIdentifier, 16, "ID", DataRowVersion.Original, False, ParameterDirection.Input))
        ' This parameter has no source column. Delete and Save set its value before each delete, and
        ' the value stays on the shared command until the next of these calls.
        deleteCommand.Parameters.Add(CreateParameter("@principalID", DbDataType.UniqueIdentifier, 16))

        newAdapter.DeleteCommand = deleteCommand

        Return newAdapter

    End Function

    ''' <summary>
    ''' Populates the floor table with the rows for a bank.
    ''' </summary>
    ''' <param name="bankID">Bank to populate.</param>
    ''' <param name="keepChanges">Optional. 
    ''' Flag indicating if changes that have not been persited to the
    ''' database should be kept or overwriten.
    ''' </param>
    ''' <param name="modifiedIDs">
    ''' Optional. When keepChanges is true this list will be used to preserve only
    ''' the specified modified rows. All other modified rows will be reset to their original state.
    ''' This parameter will be ignored is keepChanges is false.
    ''' </param>
    Public Shared Sub Populate(bankID As Guid, Optional ByVal keepChanges As Boolean = False, Optional ByVal modifiedIDs As List(Of Guid) = Nothing)
        Dim maxRowVersion As Long

        ' Once an open fails, CanConnect is set False and every later Populate returns at once,
        ' leaving the cache as it is.
        If Not DatabaseState.CanConnect Then
            Exit Sub
        End If

        If table.Columns.Count = 0 Then

            If Not Common.FillSchema(table) Then
                ' Error filling schema
                Exit Sub
            End If

        End If

        ' Create a new empty table based on the main table.
        ' This is necessary to avoid populating the real data table.
        Dim newTable As DataTable = ds.Tables(tableName).Clone

        ' Without this lock, two concurrent calls could overwrite each other's @Bank_ID or open
        ' the shared connection twice.
        SyncLock theAdapter.SelectCommand
            theAdapter.SelectCommand.Parameters("@Bank_ID").Value = bankID
            Try
                theAdapter.SelectCommand.Connection.Open()
            Catch ex As Exception
                LogError(ex.ToString)
                DatabaseState.CanConnect = False
                Exit Sub
            End Try
            Try
                theAdapter.Fill(newTable)
            Finally
                theAdapter.SelectCommand.Connection.Close()
            End Try
        End SyncLock

        ' Get the local rows that belong to the bank
        Dim existingRows = From row In ds.Tables(tableName)
                           Join bfRow In ds.Tables("BankFloors")
                           On row.Item("ID", If(row.RowState = DataRowState.Deleted, DataRowVersion.Original, DataRowVersion.Current)) Equals bfRow.Item("Floor_ID", If(bfRow.RowState = DataRowState.Deleted, DataRowVersion.Original, DataRowVersion.Current))
                           Where Object.Equals(bfRow.Item("Bank_ID", If(bfRow.RowState = DataRowState.Deleted, DataRowVersion.Original, DataRowVersion.Current)), bankID)
                           Select row


        ' Check if we should keep changes
        If keepChanges AndAlso Not modifiedIDs Is Nothing AndAlso modifiedIDs.Count > 0 Then
            ' Builds a quoted ID list, e.g. two IDs give "'id1','id2'" once the trailing comma is
            ' removed. Only Guid.ToString output goes into the SQL text.
            Dim idBuilder As New System.Text.StringBuilder

            ' Check for Added rows.
            ' When a client attempts to add new rows and it is rejected
            ' due to a concurrency violation the new rows will be removed from the table. 
            ' However, after the local DB is updated with the new row from the server
            ' the changes should be rejected since the new row is not expecte anymore.
            For Each id As Guid In modifiedIDs
                ' A modified ID missing from the bank query is no longer linked to the bank, or is
                ' flagged Deleted. It is fetched by ID below so that the row stays in newTable and
                ' the removal loop keeps it.
                If newTable.Rows.Find(id) Is Nothing Then
                    ' Row was removed from db
                    idBuilder.Append(String.Format("'{0}',", id.ToString))
                End If
            Next

            ' Check if there are any rows that were removed from DB that need to be deleted locally
            If idBuilder.Length > 0 Then
                ' Remove trailing comma
                idBuilder.Remove(idBuilder.Length - 1, 1)

                ' Uses its own connection, so it does not need the lock on the shared select
                ' command.
                Using connection As DbConnection = GetNewConnection(),
                    adapter As DbDataAdapter = GetNewDataAdapter(String.Format("SELECT * FROM Floor WHERE ID IN ({0})", idBuilder.ToString), connection)

                    Try
                        connection.Open()
                    Catch ex As Exception
                        LogError(ex.ToString)
                        DatabaseState.CanConnect = False
                        Exit Sub
                    End Try

                    ' This query has no Deleted filter, so rows flagged deleted on the server come
                    ' back too. They are un-flagged at the end of Populate.
                    adapter.Fill(newTable)

                End Using
            End If
        End If

        ' Remove rows that no longer exists
        For Each existingRow As DataRow In existingRows.ToArray
            ' Any local row of this bank that is not in newTable is dropped from the cache.
            ' Listeners get its ID first.
            If newTable.Rows.Find(existingRow.Item("ID", If(existingRow.RowState = DataRowState.Deleted, DataRowVersion.Original, DataRowVersion.Current))) Is Nothing Then
                RaiseEvent RowDeletedEvent(CType(existingRow.Item("ID", If(existingRow.RowState = DataRowState.Deleted, DataRowVersion.Original, DataRowVersion.Current)), Guid), bankID, New EventArgs)

                SyncLock ds.Tables(tableName)
                ds.Tables(tableName).Rows.Remove(existingRow)
                End SyncLock
            End If
        Next

        ' Get the maximum row version
        maxRowVersion = GetMaxRowVersion(existingRows)

        ' Get the updated rows
        Dim updatedRows As New List(Of DataRow)(From r In newTable Where TimestampOperators.Compare(r("RowVersion"), maxRowVersion) > 0)
        ' updatedRows holds only server rows whose RowVersion is above the highest local one for
        ' this bank. For example, with a local maximum of 2000, a row at 2001 is copied and a row
        ' at 1999 is skipped. Rows that have not changed are never touched.
        Dim newRows As DataTable = ds.Tables(tableName).Clone
        Dim rowsToUpdate As DataTable = ds.Tables(tableName).Clone

        ' Separate the existing rows from the new rows
        For Each updatedRow In updatedRows.ToArray

            ' existingRows is a deferred query, so it is re-evaluated here and no longer includes
            ' the rows removed above.
            Dim existingLocalRow = existingRows.FirstOrDefault(Function(x) Object.Equals(x("ID", If(x.RowState = DataRowState.Deleted, DataRowVersion.Original, DataRowVersion.Current)), updatedRow("ID")))
            If existingLocalRow Is Nothing Then

                ' This is a new row.
                ' Raise event
                RaiseEvent RowAddedEvent(updatedRow, bankID, New EventArgs)

                ' Remove the row from the update list and add it to the new rows table


                newRows.ImportRow(updatedRow)
                ' The loop runs over a ToArray copy, so removing from updatedRows does not break
                ' it.
                updatedRows.Remove(updatedRow)

            Else 'if keepchanges 
                'check existing rows
                If keepChanges AndAlso existingLocalRow.RowState = DataRowState.Unchanged Then
                    rowsToUpdate.ImportRow(updatedRow)
                Else
                    newRows.ImportRow(updatedRow)
                End If
            End If

        Next

        ' Other code that reads or changes this table must lock the same object to be serialized
        ' with these merges.
        SyncLock ds.Tables(tableName)

            ' Merge the new rows. This prevents duplicate row errors.
            If rowsToUpdate.Rows.Count > 0 Then
                ' MissingSchemaAction.Ignore drops any column that the cache table lacks.
                ds.Tables(tableName).Merge(rowsToUpdate, False, MissingSchemaAction.Ignore)
            End If


            If newRows.Rows.Count > 0 Then
                ' Merge updated rows.
                ' Perserve Changes only if keepChanges is True. When keepChanges is True then modified Rows are managed in a special way.
                ds.Tables(tableName).Merge(newRows, keepChanges, MissingSchemaAction.Ignore)
            End If

        End SyncLock

        ' If keep changes is true then force the deleted flag to false for all rows that are listed in ModifiedIDs.
        If keepChanges AndAlso Not modifiedIDs Is Nothing AndAlso modifiedIDs.Count > 0 Then
            ' The rows are late-bound through Cast(Of Object), so the ID and Deleted lookups
            ' resolve at run time.
            Dim flaggedAsDeleted = From row In ds.Tables(tableName).Rows.Cast(Of Object)()
                                   Where row.RowState <> DataRowState.Deleted AndAlso modifiedIDs.Contains(CType(row("ID"), Guid)) AndAlso row("Deleted") = True


            SyncLock ds.Tables(tableName)
            For Each deletedRow As DataRow In flaggedAsDeleted
                ' This sets the row Modified, so the next Save writes Deleted = 0 for rows the
                ' caller still edits.
                deletedRow.Item("Deleted") = False
            Next
            End SyncLock

        End If
    End Sub

#End Region

#Region " Data Access Methods "

#Region " Public Shared Methods "

    ''' <summary>
    ''' Creates a new row for client tables.
    ''' This method do not work on tables that have columns that do not allow null values.
    ''' </summary>
    ''' <remarks>The created row has not been added to the main table yet.</remarks>
    ''' <returns>DataRow</returns>
    Public Shared Function Create() As DataRow
        Return CreateRow(tableName)
    End Function

    ''' <summary>
    ''' Adds a new row to the main table.
    ''' </summary>
    ''' <param name="row">Row to be added to the main table.</param>
    Public Shared Sub Add(ByVal row As DataRow)
        ' The True flag is passed through to Common.AddRow unchanged.
        AddRow(row, tableName, True)
    End Sub

    ''' <summary>
    ''' Marks the row as deleted if it is in the main table.
    ''' </summary>
    Public Shared Sub Delete(ByVal row As DataRow)
        ' The current principal must be a ValvivioPrincipal, or the cast throws before anything is
        ' deleted. This must run before the Save that sends the delete.
        theAdapter.DeleteCommand.Parameters("@principalID").Value = CType(Threading.Thread.CurrentPrincipal, Valvivio.ValvivioPrincipal).ID
        DeleteRow(row)
    End Sub

    Private Shared Sub SetPrincipal()
        Dim principal As Valvivio.ValvivioPrincipal = TryCast(Threading.Thread.CurrentPrincipal, Valvivio.ValvivioPrincipal)
        If principal IsNot Nothing Then
            theAdapter.DeleteCommand.Parameters("@principalID").Value = principal.ID
        End If
    End Sub

    ''' <summary>
    ''' Saves the row to the data source.
    ''' </summary>
    Public Shared Sub Save(ByVal row As DataRow, ByVal transaction As DbTransaction)
        SyncLock theAdapter.DeleteCommand
            SetPrincipal()
            Common.Save(row, theAdapter, transaction)
        End SyncLock
    End Sub

    ''' <summary>
    ''' Saves the array of rows to the data source.
    ''' </summary>
    Public Shared Sub Save(ByVal rows() As DataRow, ByVal transaction As DbTransaction)
        SyncLock theAdapter.DeleteCommand
            SetPrincipal()
            Common.Save(rows, theAdapter, transaction)
        End SyncLock
    End Sub

    ''' <summary>
    ''' Accepts changes to the specified row in the data table.
    ''' </summary>
    Public Shared Sub AcceptChanges(ByVal row As DataRow)

        Common.AcceptChanges(row)

    End Sub

    ''' <summary>
    ''' Accepts changes to the specified array of rows in the data table.
    ''' </summary>
    Public Shared Sub AcceptChanges(ByVal rows() As DataRow)

        Common.AcceptChanges(rows)

    End Sub

    Public Shared Function Find(ByVal ID As Guid) As DataRow
        ' Looks only in the local cache. It returns Nothing for floors of banks not yet populated.
        Return ds.Tables(tableName).Rows.Find(ID)
    End Function

    Public Shared Function GetName(ByVal id As Guid, ByVal connection As DbConnection) As String
        ' The caller must supply an already open connection. If no row matches, String.Empty is
        ' returned. If several rows match, the last one read wins.
        Dim result As String = String.Empty

        Using command As DbCommand = GetNewCommand()

            command.CommandText = "SELECT [Name] FROM Floor WHERE ID = @ID"
            command.Parameters.Add(CreateParameterWithValue("@ID", DbDataType.UniqueIdentifier, 16, id))
            command.Connection = connection

            Using reader As DbDataReader = command.ExecuteReader

                If reader.HasRows Then

                    While reader.Read

                        result = CType(reader("Name"), String)

                    End While

                End If

            End Using

        End Using

        Return result
    End Function

    ''' <summary>
    ''' Returns String.Empty both when no row matches and when the database cannot be reached.
    ''' Callers cannot tell the two apart.
    ''' </summary>
    Public Shared Function GetFloorName(ByVal Floor_ID As Guid) As String

        If Not DatabaseState.CanConnect Then
            Return String.Empty
        End If

        Using connection As DbConnection = GetNewConnection(),
            command As DbCommand = GetNewCommand("SELECT [Name] FROM [Floor] WHERE [ID] = @ID", connection)

            command.Parameters.Add(CreateParameterWithValue("@ID", DbDataType.UniqueIdentifier, 16, "ID", Floor_ID))

            Try
                connection.Open()
            Catch ex As Exception
                LogError(ex.ToString)
                DatabaseState.CanConnect = False
                Return String.Empty
            End Try

            ' CloseConnection closes the connection when the reader is disposed. SingleRow limits
            ' the read to one row.
            Using reader As DbDataReader = command.ExecuteReader(CommandBehavior.SingleRow Or CommandBehavior.CloseConnection)

                If reader.Read Then
                    Return CType(reader("Name"), String)
                End If

                Return String.Empty

            End Using

        End Using
    End Function
#End Region

#End Region

End Class
End Namespace
