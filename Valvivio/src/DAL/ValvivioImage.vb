Namespace DAL
''' <summary>
''' Images are linked to their owning objects only through ImageLookup rows. An image with no lookup
''' row is never loaded by Populate.
''' </summary>
Friend Class ValvivioImage

#Region " Type Adapters and DataTable "

    Private Shared theAdapter As System.Data.Common.DbDataAdapter
    Private Shared tableName As String = "ValvivioImage"
    Private Shared table As System.Data.DataTable

    Shared Sub New()

        ' DataAdapter must be created first because it defines the schema
        theAdapter = CreateDataAdapter()
        ' Table must be filled with schema after Adapter, but before accessing settings
        table = CreateTableAndFillSchema(tableName)

    End Sub

    ''' <summary>
    ''' Makes the ImageDataAdapter
    ''' </summary>
    Private Shared Function CreateDataAdapter() As System.Data.Common.DbDataAdapter

        'Create a new data adapter to fill this table
        Dim newDataAdapter As System.Data.Common.DbDataAdapter = GetNewDataAdapter()

        'Build the Select Command
        Dim selectCommand As System.Data.Common.DbCommand = GetNewCommand()
        selectCommand.CommandText = "SELECT ValvivioImage.* FROM ValvivioImage INNER JOIN ImageLookup ON ValvivioImage.ID = ImageLookup.ValvivioImage_ID WHERE ImageLookup.ObjectID = @ObjectID"
        selectCommand.Connection = GetNewConnection()
        selectCommand.Parameters.Add(CreateParameter("@ObjectID", DbDataType.UniqueIdentifier, 16, "ObjectID"))

        newDataAdapter.SelectCommand = selectCommand

        'Build the Insert Command
        Dim insertCommand As Data.Common.DbCommand = GetNewCommand()
        insertCommand.CommandText = "InsertValvivioImage"
        insertCommand.CommandType = CommandType.StoredProcedure

        insertCommand.Parameters.Add(CreateParameter("@ID", DbDataType.UniqueIdentifier, 16, "ID"))
        ' A size of -1 leaves the image contents unbounded.
        insertCommand.Parameters.Add(CreateParameter("@Contents", DbDataType.Image, -1, "Contents"))
        insertCommand.Parameters.Add(CreateParameter("@Type", DbDataType.Int, 4, "Type"))
        insertCommand.Parameters.Add(CreateParameter("@Extension", DbDataType.Int, 4, "Extension"))

        newDataAdapter.InsertCommand = insertCommand

        'Build the Update Command
        Dim updateCommand As Data.Common.DbCommand = GetNewCommand()
        updateCommand.CommandText = "UpdateValvivioImage"
        updateCommand.CommandType = CommandType.StoredProcedure

        updateCommand.Parameters.Add(CreateParameter("@ID", DbDataType.UniqueIdentifier, 16, "ID"))
        updateCommand.Parameters.Add(CreateParameter("@Contents", DbDataType.Image, -1, "Contents"))
        updateCommand.Parameters.Add(CreateParameter("@Type", DbDataType.Int, 4, "Type"))
        updateCommand.Parameters.Add(CreateParameter("@Extension", DbDataType.Int, 4, "Extension"))
        ' The procedure locates the row by its original ID, separate from the current @ID value.
        updateCommand.Parameters.Add(CreateParameter("@Original_ID", DbDataType.UniqueIdentifier, 16, "ID", DataRowVersion.Original))

        newDataAdapter.UpdateCommand = updateCommand

        Dim deleteCommand As Data.Common.DbCommand = GetNewCommand()
        ' Also removes every ImageLookup link to this image, for all owners, not just the current
        ' parent.
        deleteCommand.CommandText = "DELETE FROM ValvivioImage WHERE ID = @Original_ID; DELETE FROM ImageLookup WHERE ValvivioImage_ID = @Original_ID"
        deleteCommand.Parameters.Add(CreateParameter("@Original_ID", DbDataType.UniqueIdentifier, 16, "ID", DataRowVersion.Original))

        newDataAdapter.DeleteCommand = deleteCommand

        Return newDataAdapter

    End Function

    ''' <summary>
    ''' Populates the table with the rows having parent with the given guid
    ''' </summary>
    Public Overloads Shared Sub Populate(ByVal objectID As System.Guid, Optional ByVal keepChanges As Boolean = False, Optional ByVal workingDataSet As DataSet = Nothing)

        If DatabaseState.CanConnect = False Then Exit Sub

        If workingDataSet Is Nothing Then workingDataSet = ds

        Dim workingTable As DataTable = workingDataSet.Tables(tableName)
        Dim workingImageLookupTable As DataTable = workingDataSet.Tables("ImageLookup")
        If workingTable Is Nothing Then
            workingTable = New DataTable(tableName)
            workingDataSet.Tables.Add(workingTable)
        End If
        If workingImageLookupTable Is Nothing Then
            workingImageLookupTable = New DataTable("ImageLookup")
            workingDataSet.Tables.Add(workingImageLookupTable)
        End If


        'Check for table schema
        If workingTable.Columns.Count = 0 Then
            If FillSchema(workingTable) = False Then Return
        End If
        'Check for image lookup table schema
        If workingImageLookupTable.Columns.Count = 0 Then
            If FillSchema(workingImageLookupTable) = False Then Return
        End If

        Dim tempTable As DataTable = workingTable.Clone
        'Fill table
        SyncLock theAdapter.SelectCommand
            theAdapter.SelectCommand.Parameters("@ObjectID").Value = objectID
            Try
                theAdapter.SelectCommand.Connection.Open()
            Catch ex As Exception
                LogError(ex.ToString)
                'If the connection fails, we'll assume the database is unavailable
                DatabaseState.CanConnect = False
                Return
            End Try
            Try
                theAdapter.Fill(tempTable)
            Finally
                theAdapter.SelectCommand.Connection.Close()
            End Try
        End SyncLock
        'Remove any that may not be linked to the object any more
        Dim imageLookupRowsForObject = From imageLookupRow In workingDataSet.Tables("ImageLookup") Where Object.Equals(DirectCast(imageLookupRow("ObjectID", If(imageLookupRow.RowState = DataRowState.Deleted, DataRowVersion.Original, DataRowVersion.Current)), System.Guid), objectID)
        Dim valvivioImageIDsForImageLookupRows As New System.Collections.Generic.List(Of Guid)(From imageLookupRow In imageLookupRowsForObject
                                                                               Select DirectCast(imageLookupRow("ValvivioImage_ID", Common.LoadedVersion(imageLookupRow)), System.Guid))

        'Merge changes
        Dim tableChanges As System.Data.DataTable = workingTable.GetChanges
        ' Pending changes are kept only for images this object's lookup rows reference. When the
        ' object has no lookup rows, no local changes are merged at all.
        If (Not tableChanges Is Nothing) AndAlso (valvivioImageIDsForImageLookupRows.Count > 0) Then
            Dim rowsToBeRemoved As New List(Of DataRow)
            For Each iRow In tableChanges.Rows
                If valvivioImageIDsForImageLookupRows.Contains(DirectCast(iRow("ID", Common.LoadedVersion(iRow)), System.Guid)) = False Then
                    rowsToBeRemoved.Add(iRow)
                End If
            Next

            For Each changeRowToRemove As DataRow In rowsToBeRemoved
                tableChanges.Rows.Remove(changeRowToRemove)
            Next

            ' The flag is inverted here. keepChanges True lets local values overwrite the fresh
            ' database values, and False keeps the database values.
            tempTable.Merge(tableChanges, Not keepChanges)
        End If
        SyncLock workingTable
            workingTable.Merge(tempTable, False, System.Data.MissingSchemaAction.Ignore)
        End SyncLock

    End Sub

    ''' <summary>
    ''' Rows.Find needs a primary key on the table. A missing ID yields Nothing, which is passed to
    ''' the wrapper as is.
    ''' </summary>
    Public Overloads Shared Function GetValvivioImage(ByVal imageID As System.Guid, ByVal parentObject As Object, ByVal workingDataset As DataSet) As Valvivio.ValvivioImage

        Populate(parentObject.id, workingDataset:=workingDataset)

        Dim workingTable As DataTable = workingDataset.Tables(tableName)
        Return New Valvivio.ValvivioImage(If(workingTable Is Nothing, Nothing, workingTable.Rows.Find(imageID)), parentObject)

    End Function

    ''' <summary>
    ''' Creates a new image row in the given table.
    ''' </summary>
    Public Shared Function Create(ByVal contents() As Byte, ByVal imageType As Enums.ImageType, ByVal extension As Enums.ImageExtension, ByVal parentObjectIsValid As Boolean, ByVal workingTable As DataTable) As Data.DataRow

        If contents Is Nothing Then Throw New ArgumentNullException(Nothing, "Please provide an image")
        If Valvivio.ValvivioImage.IsContentValid(contents) = False Then Throw New ArgumentException(GetDataValidationResource("InvalidImage"), "objectImage")
        If parentObjectIsValid = False Then Throw New ArgumentNullException("parentObject", "Please provide the owner of the image")

        Dim newImage As DataRow

        If workingTable Is Nothing Then workingTable = table

        newImage = workingTable.NewRow()
        ' A new Guid on every call, so the same contents create distinct rows.
        newImage("ID") = System.Guid.NewGuid
        newImage("Contents") = contents
        newImage("Type") = imageType
        newImage("Extension") = extension

        newImage.Table.Rows.Add(newImage)

        Return newImage

    End Function

    Public Shared Sub Add(ByVal row As DataRow)

        AddRow(row, tableName)

    End Sub

    Public Shared Sub Delete(ByVal row As DataRow)

        DeleteRow(row)

    End Sub

    Public Overloads Shared Sub Save(ByVal row As DataRow, ByVal transaction As Data.Common.DbTransaction)

        'If a new row has been made but the end user has chosen not to fill details,
        'the row gets discarded before any actual data is put in.
        'Therefore, a new row (one that had not been created when the table was read from the DB) will need to be added back to the table.
        'Anything greater than a Detached row has an original version.
        If row.RowState = DataRowState.Detached AndAlso Not row.HasVersion(DataRowVersion.Original) Then
            ' A detached row still knows its table, so it is re-added where it was created.
            row.Table.Rows.Add(row)
        End If

        Common.Save(row, theAdapter, transaction)

    End Sub

    Public Overloads Shared Sub Save(ByVal rows() As DataRow, ByVal transaction As Data.Common.DbTransaction)

        'If a new row has been made but the end user has chosen not to fill details,
        'the row gets discarded before any actual data is put in.
        'Therefore, a new row (one that had not been created when the table was read from the DB) will need to be added back to the table.
        'Anything greater than a Detached row has an original version.
        For Each row As DataRow In rows
            If row.RowState = DataRowState.Detached AndAlso Not row.HasVersion(DataRowVersion.Original) Then
                row.Table.Rows.Add(row)
            End If
        Next

        Common.Save(rows, theAdapter, transaction)

    End Sub

    Public Overloads Shared Sub AcceptChanges(ByVal row As DataRow)

        Common.AcceptChanges(row)

    End Sub

    Public Overloads Shared Sub AcceptChanges(ByVal rows() As DataRow)

        Common.AcceptChanges(rows)

    End Sub

    Public Shared Function Find(ByVal ID As System.Guid, ByVal workingTable As DataTable) As DataRow

        If workingTable Is Nothing Then workingTable = table

        Return workingTable.Rows.Find(ID)

    End Function

    ''' <summary>
    ''' Removes the row from the table without marking it deleted, so the database row stays. Delete
    ''' does mark it.
    ''' </summary>
    Friend Shared Sub Remove(ByVal id As System.Guid, workingTable As DataTable)
        If workingTable Is Nothing Then workingTable = table

        Dim row = Find(id, workingTable)
        If Not row Is Nothing Then
            workingTable.Rows.Remove(row)
        End If
    End Sub

    ''' <summary>
    ''' this should be used with caution (only in situations where you're sure that there is no conflict in data).
    ''' This is used only when BULK inserting to the DB.
    ''' This will mark the row as 'added' in the table and so will do a SQL Insert, not an Update, when saved next.
    ''' </summary>
    Friend Shared Sub SetRowToAdded(ByVal row As DataRow)
        If Not row Is Nothing Then
            If row.RowState <> DataRowState.Added AndAlso row.RowState <> DataRowState.Deleted AndAlso row.RowState <> DataRowState.Unchanged Then
                ' The cloned table's row only buffers the current values. It is never added to any
                ' table.
                Dim newRow As DataRow = row.Table.Clone.NewRow
                For Each column As DataColumn In row.Table.Columns
                    newRow(column.ColumnName) = row(column.ColumnName)
                Next
                row.RejectChanges()
                row.SetAdded()
                For Each column As DataColumn In row.Table.Columns
                    row(column.ColumnName) = newRow(column.ColumnName)
                Next
            ElseIf row.RowState = DataRowState.Unchanged Then
                row.SetAdded()
            End If
        End If
    End Sub
#End Region

End Class
End Namespace
