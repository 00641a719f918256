Imports System.Data.Common
Imports Valvivio.Enums
Imports Valvivio.Extensions
Imports Valvivio.BaseClassLibrary

Namespace DAL
''' <summary>
''' Defines the image that belongs to a name (AlternateName).
''' </summary>
''' <remarks>
''' Population of image related data (JoinImageLookup, ValvivioImage, ImageLookup)
''' is done by a specific namespace's LPanel_Click event. This is done to allow
''' custom loading of data for forms.
''' </remarks>
''' <example>
''' Once you load an image you can use the LPanel_Click event and the following
''' text to handle adding a new image for an Alt.Name.
''' <code>
''' joinImages.Clear()
'''				
''' ' Create new JoinImage row.
''' Dim imageLookupRow As DataRow = JoinImageLookup.Create(TheAltName.ID, ImageID, joinImages.Table)
'''	
''' ' Insert as the new default image:
''' JoinImageLookup.SetDefault(TheAltName.ID, ImageID, joinImages.Table)
'''	
''' ' Add row to the datatable
''' Dim imageRow As DataRow = ValvivioImage.Create(ImageID, PhotoFileName, TheAltName.ID, Me.datTemp.Get(TheAlternateName.Name), tmAltName.imageTable)
''' imageRow("Image") = My.Resources.Blank
'''	
''' ' Update the picturebox
''' Try
'''		UpdatePictureBox(New Bitmap(frmMain.m_photoTempDir &amp; "\~temp.jpg"))
'''		fNewImage = True
''' Catch
''' End Try
''' </code>
''' </example>
Friend Class JoinImageLookup

#Region "Declarations"

	Protected Shared tableName As String = "ImageLookup"
	Friend Shared Event ImageRemoved(ByVal row As DataRow)
	Friend Shared Event ImageAdded(ByVal e As DataRowChangeEventArgs)

	Private Shared table As DataTable
	Protected Shared theAdapter As DbDataAdapter = CreateDataAdapter()

#End Region

#Region "Constructors"

	Public Sub New()

	End Sub

	Shared Sub New()
		' This runs once for the shared table, so the handler is attached only once.
		table = CreateTableAndFillSchema(tableName)
		AddHandler table.RowChanged, AddressOf Row_Changed
	End Sub
#End Region

#Region "Generic Data Adapter"
	Private Shared Function CreateDataAdapter() As DbDataAdapter
		Dim da As DbDataAdapter = GetNewDataAdapter()
		Dim selcmd As DbCommand = GetNewCommand()
		Dim inscmd As DbCommand = GetNewCommand()
		Dim updcmd As DbCommand = GetNewCommand()
		Dim delcmd As DbCommand = GetNewCommand()

		' SELECT SQL statement
		selcmd.CommandText = "SELECT * FROM ImageLookup WHERE ObjectID = @ObjectID"
		selcmd.Connection = GetNewConnection()
		selcmd.Parameters.Add(CreateParameter("@ObjectID", DbDataType.UniqueIdentifier, 16, "ObjectID",  _
			DataRowVersion.Current, False, ParameterDirection.Input))
		da.SelectCommand = selcmd

		' Stored Procedure
		inscmd.CommandText = "InsertImageLookup"
		inscmd.CommandType = CommandType.StoredProcedure
		inscmd.Parameters.Add(CreateParameter("@ObjectID", DbDataType.UniqueIdentifier, 16, "ObjectID", _
			DataRowVersion.Current, False, ParameterDirection.Input))
		inscmd.Parameters.Add(CreateParameter("@ValvivioImage_ID", DbDataType.UniqueIdentifier, 16, "ValvivioImage_ID", _
		DataRowVersion.Current, False, ParameterDirection.Input))
		inscmd.Parameters.Add(CreateParameter("@Default", DbDataType.Bit, 1, "Default", _
		DataRowVersion.Current, False, ParameterDirection.Input))
		da.InsertCommand = inscmd

		' Stored Procedure
		updcmd.CommandText = "UpdateImageLookup"
		updcmd.CommandType = CommandType.StoredProcedure
		updcmd.Parameters.Add(CreateParameter("@Default", DbDataType.Bit, 1, "Default", _
			DataRowVersion.Current, False, ParameterDirection.Input))
		' Rows are matched by their original key values, so an update changes only Default.
		updcmd.Parameters.Add(CreateParameter("@Original_ObjectID", DbDataType.UniqueIdentifier, 16, "ObjectID", _
		DataRowVersion.Original, False, ParameterDirection.Input))
		updcmd.Parameters.Add(CreateParameter("@Original_ValvivioImage_ID", DbDataType.UniqueIdentifier, 16, "ValvivioImage_ID", _
		DataRowVersion.Original, False, ParameterDirection.Input))
		da.UpdateCommand = updcmd

		' SQL Statement
		delcmd.CommandText = "DELETE FROM ImageLookup WHERE ObjectID = @Original_ObjectID AND ValvivioImage_ID = @Original_ValvivioImage_ID"
		delcmd.Parameters.Add(CreateParameter("@Original_ObjectID", DbDataType.UniqueIdentifier, 16, "ObjectID",  _
			DataRowVersion.Original, False, ParameterDirection.Input))
		delcmd.Parameters.Add(CreateParameter("@Original_ValvivioImage_ID", DbDataType.UniqueIdentifier, 16, "ValvivioImage_ID", _
			DataRowVersion.Original, False, ParameterDirection.Input))
		da.DeleteCommand = delcmd

		Return da
	End Function

#End Region

	''' <summary>
	''' Queries the database for all images (ValvivioImage, ImageLookup) for the specified ObjectID.
	''' </summary>
	''' <param name="objectID">The ID for the object (name, person) to load the information for.</param>
	''' <param name="keepChanges">A value indicating whether changes should be kept. Defaults to False.</param>
	''' <param name="wasModified">A value indicating whether the data was modified.</param>
	''' <remarks>This is public because it can be used to populate the data without
	''' loading an object.</remarks>
	Public Shared Sub Populate(ByVal objectID As Guid, Optional ByVal keepChanges As Boolean = False, _
		Optional ByVal wasModified As Boolean = False, Optional workingTable As DataTable = Nothing)
		If DatabaseState.CanConnect = False Then Exit Sub

		If workingTable Is Nothing Then
			workingTable = table
		End If

		If workingTable.Columns.Count = 0 Then
			If FillSchema(workingTable) = False Then Exit Sub
		End If

		' workingTable must belong to a DataSet that also holds a ValvivioImage table.
		Dim valvivioImageTable As DataTable = workingTable.DataSet.Tables("ValvivioImage")

		' Clone copies the schema and key but no rows, so it holds only the database's current
		' rows.
		Dim tempTable As DataTable = workingTable.Clone()

		' Fill the datatable.
		SyncLock theAdapter.SelectCommand
			' Callers share one select command and connection. The lock stops the parameter value
			' and the open/close from interleaving between callers.
			theAdapter.SelectCommand.Parameters("@ObjectID").Value = objectID
			Try
				theAdapter.SelectCommand.Connection.Open()
			Catch ex As System.Exception
				ErrorManagement.LogError(ex.ToString)
				' After a failed open the database is marked unreachable, and later Populate calls
				' return at once.
				DatabaseState.CanConnect = False
				Exit Sub
			End Try
			Try
				theAdapter.Fill(tempTable)
			Finally
				theAdapter.SelectCommand.Connection.Close()
			End Try
		End SyncLock

		' A Deleted row throws if its Current version is read, so ObjectID comes from the Original
		' version for those rows.
		Dim AllRows = From r As DataRow In workingTable.AsEnumerable() Where DirectCast(r("ObjectID", If(r.RowState = DataRowState.Deleted, DataRowVersion.Original, DataRowVersion.Current)), Guid) = objectID

		Dim rowsInNeed As New List(Of DataRow)

		' The loop body runs on several threads, so additions to rowsInNeed are locked. The order
		' of rowsInNeed is not fixed.
		Parallel.ForEach(AllRows.AsEnumerable(),
			Sub(row)
				Dim Version As DataRowVersion = If(row.RowState = DataRowState.Deleted, DataRowVersion.Original, DataRowVersion.Current)
				' Rows.Find needs the two-column key (ObjectID, ValvivioImage_ID), which Clone
				' copies from workingTable.
				If tempTable.Rows.Find(New Object() {row("ObjectID", Version), row("ValvivioImage_ID", Version)}) Is Nothing Then
					SyncLock rowsInNeed
						rowsInNeed.Add(row)
					End SyncLock
				End If
			End Sub)

		' Rows missing from the database are dropped unless they were added locally and not yet
		' saved.
		If Not keepChanges Then
			For Each dRow In rowsInNeed
				If dRow.RowState <> DataRowState.Added Then
					RaiseEvent ImageRemoved(dRow)
					SyncLock workingTable
					workingTable.Rows.Remove(dRow)
					End SyncLock
					ValvivioImage.Remove(objectID, valvivioImageTable)
				End If
			Next
		Else ' keepchanges - compare tables and leave alone rows that have modifications
			For Each dRow In rowsInNeed
				If dRow.RowState = DataRowState.Unchanged Then
					' Find the corresponding valvivioImage record.
					Dim valvivioImageRow As DataRow = ValvivioImage.Find(dRow("ValvivioImage_ID"), valvivioImageTable)
					If valvivioImageRow Is Nothing OrElse valvivioImageRow.RowState = DataRowState.Unchanged Then
						' This row is to be removed.
						RaiseEvent ImageRemoved(dRow)
						SyncLock workingTable
						workingTable.Rows.Remove(dRow)
						End SyncLock
						ValvivioImage.Remove(objectID, valvivioImageTable)
					ElseIf valvivioImageRow IsNot Nothing And valvivioImageRow.RowState = DataRowState.Deleted Then
						' The image is already deleted locally and the link is gone from the
						' database, so the image delete is accepted and no DELETE is issued.
						RaiseEvent ImageRemoved(dRow)
						SyncLock workingTable
						workingTable.Rows.Remove(dRow)
						End SyncLock
						valvivioImageRow.AcceptChanges()
					ElseIf valvivioImageRow IsNot Nothing Then
						' If there is another client that has modified the record, let it know that it needs to be saved:
						dRow.SetAdded()
						' The link was removed elsewhere, but its image has local edits, so both
						' rows are marked Added and the next save re-inserts them.
						ValvivioImage.SetRowToAdded(valvivioImageRow)
					End If
				ElseIf dRow.RowState = DataRowState.Deleted Then
					' The row is deleted locally and already gone from the database. AcceptChanges
					' removes it without sending a DELETE.
					RaiseEvent ImageRemoved(dRow)
					ValvivioImage.Remove(objectID, valvivioImageTable)
					dRow.AcceptChanges()
				ElseIf dRow.RowState <> DataRowState.Added Then
					' This is a Modified row that no longer exists in the database. It is kept
					' only if it is the default or its image has pending changes; otherwise it is
					' reverted and dropped.
					Dim valvivioImageRow As DataRow = ValvivioImage.Find(dRow("ValvivioImage_ID"), valvivioImageTable)
					If dRow("Default") = True OrElse (valvivioImageRow IsNot Nothing AndAlso valvivioImageRow.RowState <> DataRowState.Unchanged AndAlso valvivioImageRow.RowState <> DataRowState.Deleted) Then
						Dim newRow As DataRow = workingTable.Clone().NewRow()
						For Each col As DataColumn In workingTable.Columns
							newRow(col.ColumnName) = dRow(col.ColumnName)
						Next
						' SetAdded only works on an Unchanged row, so the edits are copied into
						' newRow, RejectChanges returns the row to Unchanged, and the edits are
						' then written back onto the now Added row so it is re-inserted on save.
						dRow.RejectChanges()
						dRow.SetAdded()
						For Each col As DataColumn In workingTable.Columns
							dRow(col.ColumnName) = newRow(col.ColumnName)
						Next
						ValvivioImage.SetRowToAdded(valvivioImageRow)
						' The local default wins, so defaults read from the database are cleared
						' before the merge; otherwise the object could end up with two defaults.
						If dRow("Default") = True Then
							For Each dr As DataRow In tempTable.Select("Default = True")
								dr("Default") = False
							Next
						End If
					Else
						RaiseEvent ImageRemoved(dRow)
						dRow.RejectChanges()
						SyncLock workingTable
						workingTable.Rows.Remove(dRow)
						End SyncLock
						ValvivioImage.Remove(objectID, valvivioImageTable)
					End If
				End If
			Next
		End If

		' Merge it back with the main table.
		Dim defaultObjectImage As Guid = Guid.Empty
		' GetChanges returns Nothing when there are no pending changes, so the merge of local
		' changes is skipped.
		Dim changesTable As DataTable = workingTable.GetChanges
		If changesTable IsNot Nothing Then
			' Remove any rows that are not for this objectid
			' At this point, if the changes table belongs to a different object,
			' then we must have deleted this object and begun adding a new one.  And for some reason,
			' we dont want to save these changes back out to the db.  So, change the state
			' of the row so that they dont get saved back out to the db.
			Dim invalidRows() As DataRow = changesTable.Select(String.Format("ObjectID<>'{0}'", objectID.ToString))
			' The filter compares against the Guid's standard hyphenated text.
			If invalidRows.Count > 0 Then
				For Each dr As DataRow In invalidRows
					changesTable.Rows.Remove(dr)
				Next
			End If

			' Find what the default image was.
			Dim defaultImage() As DataRow = changesTable.Select("Default = True")
			' If several rows are marked as default, only the first is remembered.
			If defaultImage.Count > 0 Then
				' There should only be one:
				defaultObjectImage = CType(defaultImage(0)("ValvivioImage_ID"), Guid)
			End If

			' The second argument is preserveChanges. With keepChanges False, the database values
			' in tempTable are kept over the local edits.
			tempTable.Merge(changesTable, Not keepChanges)
		End If

		SyncLock workingTable
			' MissingSchemaAction.Ignore drops any extra columns. The lock keeps other users of
			' the shared table out during the merge.
			workingTable.Merge(tempTable, False, MissingSchemaAction.Ignore)
		End SyncLock

		' look for another default in the table if the default was removed by another client
		If keepChanges AndAlso Not defaultObjectImage.Equals(Guid.Empty) Then
			' The merge can leave two defaults, for example the local image A and image B set by
			' another client. Every default except the one remembered from the local changes is
			' cleared.
			Dim defaultImages() As DataRow = workingTable.Select(String.Format("Default = True AND ObjectID='{0}'", objectID))
			If defaultImages.Count > 1 Then
				For Each defaultImage As DataRow In defaultImages
					If Not CType(defaultImage("ValvivioImage_ID"), Guid).Equals(defaultObjectImage) Then
						defaultImage("Default") = False
					End If
				Next
			End If
		End If

	End Sub

	Public Shared Function GetImageLookup(ByVal imageObject As Object) As IEnumerable(Of Valvivio.ValvivioImage)
		Dim afObjectDataSet As DataSet = Nothing
		' if this is a detached BO then populate the data into a seperate dataset
		If TypeOf imageObject Is Global.Valvivio.Person AndAlso DirectCast(imageObject, Global.Valvivio.Person).IsDetached Then
			If afObjectDataSet Is Nothing Then
				afObjectDataSet = New DataSet()
				afObjectDataSet.Tables.Add("ValvivioImage")
				afObjectDataSet.Tables.Add("ImageLookup")
			End If
		End If
		If afObjectDataSet Is Nothing Then
			ValvivioImage.Populate(imageObject.id, , Nothing)
			Populate(imageObject.id, , , Nothing)

			' No columns means the schema could not be loaded, so an empty result is returned.
			If table.Columns.Count = 0 OrElse ds.Tables("ValvivioImage").Columns.Count = 0 Then Return Enumerable.Empty(Of Valvivio.ValvivioImage)()

			' The query is lazy. It reads the tables when it is enumerated, not when it is
			' returned.
			Return From imageRow As DataRow In ds.Tables("ValvivioImage").AsEnumerable() Join imageLookupRow As DataRow In ds.Tables(tableName).AsEnumerable() _
				 On imageRow("ID") Equals imageLookupRow("ValvivioImage_ID") _
				 Where Object.Equals(imageLookupRow("ObjectID"), imageObject.id) _
				 Select New Valvivio.ValvivioImage(imageRow, imageObject)

		End If
		ValvivioImage.Populate(imageObject.id, , afObjectDataSet)
		Populate(imageObject.id, , , afObjectDataSet.Tables("ImageLookup"))

		If afObjectDataSet.Tables("ImageLookup").Columns.Count = 0 OrElse afObjectDataSet.Tables("ValvivioImage").Columns.Count = 0 Then Return Enumerable.Empty(Of Valvivio.ValvivioImage)()

		Return From imageRow As DataRow In afObjectDataSet.Tables("ValvivioImage").AsEnumerable() Join imageLookupRow As DataRow In afObjectDataSet.Tables(tableName).AsEnumerable() _
		 On imageRow("ID") Equals imageLookupRow("ValvivioImage_ID") _
		 Where Object.Equals(imageLookupRow("ObjectID"), imageObject.id) _
		 Select New Valvivio.ValvivioImage(imageRow, imageObject)
	End Function

	Public Shared Function Create(ByVal objectID As Guid, ByVal valvivioImageID As Guid, ByVal workingTable As DataTable) As DataRow
		If workingTable Is Nothing Then
			workingTable = table
		End If
		Dim row As DataRow = workingTable.NewRow
		row("ObjectID") = objectID
		row("ValvivioImage_ID") = valvivioImageID
		row("Default") = False
		' A second link for the same object and image breaks the two-column key that Find relies
		' on.
		workingTable.Rows.Add(row)
		Return row
	End Function

	Public Shared Sub Add(ByVal row As DataRow, ByVal workingTable As DataTable)
		If workingTable Is Nothing Then
			AddRow(row, tableName)
		Else
			' Rows already in a table are left where they are.
			If row.RowState = DataRowState.Detached Then
				workingTable.Rows.Add(row)
			End If
		End If
	End Sub

	''' <summary>
	''' Deletes the specified row.
	''' </summary>
	''' <param name="row">The datarow to delete.</param>
	Public Shared Sub Delete(ByVal row As DataRow)
		DeleteRow(row)
	End Sub

	''' <summary>
	''' Saves the specified <see cref="DataRow" /> to the database.
	''' </summary>
	''' <param name="row">A datarow to save to the database.</param>
	''' <param name="transaction">The transaction to save this object under.</param>
	Public Shared Sub Save(ByVal row As DataRow, _
		ByVal transaction As DbTransaction)

		' Add the row to the table.
		If row.RowState = DataRowState.Detached AndAlso Not row.HasVersion(DataRowVersion.Original) Then
			' Only a brand-new detached row is attached so the adapter sees it as Added. Other
			' rows pass through unchanged.
			row.Table.Rows.Add(row)
		End If

		' Update the row in the database
		Common.Save(row, theAdapter, transaction)
	End Sub

	Public Shared Sub Save(ByVal rows() As DataRow, ByVal transaction As DbTransaction)
		' Add the row to the table.
		For Each row As DataRow In rows
			If row.RowState = DataRowState.Detached AndAlso Not row.HasVersion(DataRowVersion.Original) Then
				row.Table.Rows.Add(row)
			End If
		Next

		' Update the row in the database
		Common.Save(rows, theAdapter, transaction)

	End Sub

	Public Shared Sub Save(ByVal objectID As Guid, ByVal transaction As DbTransaction, ByVal workingTable As DataTable)
		If workingTable Is Nothing Then
			workingTable = table
		End If
		' Only modified rows are saved here. Added rows go through SaveAdded.
		Common.Save(workingTable.Select(String.Format("ObjectID='{0}'", objectID), Nothing, DataViewRowState.ModifiedCurrent), theAdapter, transaction)
	End Sub

	Public Shared Sub AcceptChanges(ByVal objectID As Guid, ByVal workingTable As DataTable)
		If workingTable Is Nothing Then
			workingTable = table
		End If
		Common.AcceptChanges(workingTable.Select(String.Format("ObjectID='{0}'", objectID), Nothing))
	End Sub

	Public Shared Sub SaveAdded(ByVal objectID As Guid, ByVal transaction As DbTransaction, ByVal workingTable As DataTable)
		If workingTable Is Nothing Then
			workingTable = table
		End If
		Common.Save(workingTable.Select(String.Format("ObjectID='{0}'", objectID), Nothing, DataViewRowState.Added), theAdapter, transaction)
	End Sub

	Public Shared Sub AcceptChanges(ByVal row As DataRow)
		Common.AcceptChanges(row)
	End Sub

	Public Shared Sub AcceptChanges(ByVal rows() As DataRow)
		Common.AcceptChanges(rows)
	End Sub

	Public Shared Function Find(ByVal objectID As Guid, ByVal valvivioImageID As Guid, ByVal workingTable As DataTable) As DataRow
		If workingTable Is Nothing Then
			workingTable = table
		End If
		Return workingTable.Rows.Find(New Object() {objectID, valvivioImageID})
	End Function

	Public Shared Function GetDefault(ByVal objectID As Guid, ByVal workingTable As DataTable) As Guid
		If workingTable Is Nothing Then
			workingTable = table
		End If

		Dim Rows = From r As DataRow In workingTable.Rows Where Not r.RowState = DataRowState.Deleted AndAlso Object.Equals(r("ObjectID"), objectID)

		Dim defaultRows As New List(Of DataRow)(From row As DataRow In Rows)

		Dim defaultImage As DataRow = Nothing
		If defaultRows.Count > 0 Then
			' If no row is marked as default, the first linked row in table order is used.
			' Guid.Empty is returned when the object has no links.
			defaultImage = defaultRows.FirstOrDefault(Function(r) r("Default") = True)
			If defaultImage Is Nothing Then
				defaultImage = defaultRows(0)
			End If

			' There should only be one:
			Return defaultImage.Field(Of Guid)("ValvivioImage_ID")
		Else
			Return Guid.Empty
		End If
	End Function

	Public Shared Function SetDefault(ByVal objectID As Guid, ByVal imageID As Guid, ByVal workingTable As DataTable) As Boolean
		If workingTable Is Nothing Then
			workingTable = table
		End If

		' Clear any other default for this object.
		ClearDefault(objectID, workingTable)

		Dim DefaultRow = (From r As DataRow In workingTable.Rows Where r.RowState <> DataRowState.Deleted AndAlso (Object.Equals(r("ObjectID"), objectID) And Object.Equals(r("ValvivioImage_ID"), imageID))).FirstOrDefault

		If DefaultRow IsNot Nothing Then
			DefaultRow("Default") = True
			Return True
		End If

		Return False
	End Function

	Public Shared Sub ClearDefault(ByVal objectID As Guid, ByVal workingTable As DataTable)
		If workingTable Is Nothing Then
			workingTable = table
		End If

		Dim DefaultRows = From r As DataRow In workingTable.Rows Where r.RowState <> DataRowState.Deleted AndAlso (Object.Equals(r("ObjectID"), objectID) And r("Default") = True)

		If DefaultRows IsNot Nothing Then
			For Each row As DataRow In DefaultRows
				row("Default") = False
			Next
		End If

	End Sub

	Public Shared Function GetImage(ByVal ObjectID As Guid,
									ByVal workingDataSet As DataSet) As Valvivio.ValvivioImage

		If workingDataSet Is Nothing Then
			workingDataSet = ds
		End If
		ValvivioImage.Populate(ObjectID, , workingDataSet)
		Populate(ObjectID, , , workingDataSet.Tables(tableName))
		' No columns means the schema could not be loaded.
		If workingDataSet.Tables(tableName).Columns.Count = 0 Then Return Nothing
		Dim defaultImageID As Guid = GetDefault(ObjectID, workingDataSet.Tables(tableName))
		If Not defaultImageID.Equals(Guid.Empty) Then

			Dim Rows = From imageRow As DataRow In workingDataSet.Tables("ValvivioImage").Rows Where Object.Equals(imageRow("ID"), defaultImageID)

			If Rows.Count > 0 Then
				Return New Valvivio.ValvivioImage(Rows(0))
			End If
		End If
		Return Nothing

	End Function

	Friend Shared Sub RejectChanges(ByVal objectID As Guid, ByVal workingTable As DataTable)
		If workingTable Is Nothing Then
			workingTable = table
		End If

		Dim Rows = From r As DataRow In workingTable.AsEnumerable Where Object.Equals(If(r.RowState = DataRowState.Deleted, r("ObjectID", DataRowVersion.Original), r("ObjectID")), objectID)

		For Each row In Rows.ToList()
			' RejectChanges detaches rows that were added, and restores deleted or modified rows
			' to their original values.
			row.RejectChanges()
		Next
	End Sub

#Region "Event handlers"
	Private Shared Sub Row_Changed(ByVal sender As Object, ByVal e As DataRowChangeEventArgs)
		Select Case e.Action
			Case DataRowAction.Add
				' Rows added with Rows.Add stay Added, so ImageAdded fires only for rows that
				' arrive already accepted.
				If e.Row.RowState = DataRowState.Unchanged Then
					RaiseEvent ImageAdded(e)
				End If
		End Select

	End Sub
#End Region

	''' <summary>
	''' Clear all image data attached to this ObjectID except the excluded image.
	''' </summary>
	Friend Shared Sub ClearImages(ByVal objectID As Guid, ByVal excludePhotoID As Guid, ByVal transaction As DbTransaction)
		Using command As DbCommand = GetNewCommand()
			' Images are deleted before their links because the join needs the links to find them.
			' Both deletes run in the caller's transaction and keep the excluded image and its
			' link.
			command.CommandText = "DELETE " & _
			"FROM [ValvivioImage] " & _
			"FROM   [ValvivioImage] ki " & _
					"       JOIN [ImageLookup] il ON ki.[ID] = il.[ValvivioImage_ID] " & _
			"WHERE  il.[ObjectID] = @ObjectID " & _
					"       AND ki.[ID] <> @ImageID"
			command.Parameters.Add(CreateParameterWithValue("@ObjectID", DbDataType.UniqueIdentifier, 16, "ObjectID", objectID))
			command.Parameters.Add(CreateParameterWithValue("@ImageID", DbDataType.UniqueIdentifier, 16, "ID", excludePhotoID))
			command.Connection = transaction.Connection
			command.Transaction = transaction

			command.ExecuteNonQuery()
		End Using

		Using command As DbCommand = GetNewCommand()
			command.CommandText = "DELETE FROM [ImageLookup] WHERE [ObjectID] = @ObjectID AND [ValvivioImage_ID] <> @ImageID"
			command.Parameters.Add(CreateParameterWithValue("@ObjectID", DbDataType.UniqueIdentifier, 16, "ObjectID", objectID))
			command.Parameters.Add(CreateParameterWithValue("@ImageID", DbDataType.UniqueIdentifier, 16, "ValvivioImage_ID", excludePhotoID))
			command.Connection = transaction.Connection
			command.Transaction = transaction

			command.ExecuteNonQuery()
		End Using
	End Sub
End Class
End Namespace
