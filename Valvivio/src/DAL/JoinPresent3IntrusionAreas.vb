' Keeps an in-memory table of links between a Present3, an intrusion area and that area's panel in
' step with the database table Present3IntrusionAreas. One shared adapter is built when the type
' loads. It selects the rows of a single Present3 by ID and writes changes through two stored
' procedures and a delete keyed on all three original columns. Populate fetches a fresh copy for
' one Present3, drops local rows that the database no longer holds, merges the rest into the
' shared data set table, and raises added and removed events for the differences.
' GetPresent3IntrusionAreas runs Populate first, then maps the rows to IntrusionArea objects under
' the site's ICU panels.
Imports System.Collections.ObjectModel
Imports System.Data.Common
Imports Valvivio.Enums

Namespace DAL
Friend Class JoinPresent3IntrusionAreas

    Protected Shared tableName As String = "Present3IntrusionAreas"
    ''' <summary>
    ''' Gets its schema in the shared constructor; Populate fetches the schema again whenever this
    ''' table still has no columns.
    ''' </summary>
    Private Shared table As DataTable
    Protected Shared p3IDColumnName As String = "Present3_ID"
    Protected Shared areaIDColumnName As String = "IntrusionArea_ID"
    Protected Shared panelIDColumnName As String = "IntrusionPanel_ID"
    ''' <summary>
    ''' One adapter serves every caller, so its select parameter and connection are shared state;
    ''' Populate guards them with SyncLock.
    ''' </summary>
    Protected Shared theAdapter As DbDataAdapter = CreatePresent3IntrusionAreasDataAdapter()

    Shared Sub New()
        table = Common.CreateTableAndFillSchema(tableName)
    End Sub

    ''' <summary>
    ''' Only the select command is given a connection here; the insert, update and delete commands
    ''' get none, so any connection they use must be set elsewhere.
    ''' </summary>
    Private Shared Function CreatePresent3IntrusionAreasDataAdapter() As DbDataAdapter

        Dim adapter As DbDataAdapter = GetNewDataAdapter
        Dim selectCommand As DbCommand = GetNewCommand()
        Dim insertCommand As DbCommand = GetNewCommand()
        Dim updateCommand As DbCommand = GetNewCommand()
        Dim deleteCommand As DbCommand = GetNewCommand()

        ' Create SelectCommand
        selectCommand.CommandText = "SELECT * FROM Present3IntrusionAreas " & _
                                    "WHERE Present3_ID = @Present3_ID"
        selectCommand.Connection = GetNewConnection()
        ' Size 16 is the byte length of a uniqueidentifier (Guid).
        selectCommand.Parameters.Add(CreateParameter("@Present3_ID", DbDataType.UniqueIdentifier, 16, "Present3_ID", DataRowVersion.Current, False, ParameterDirection.Input))
        adapter.SelectCommand = selectCommand

        ' Create InsertCommand
        insertCommand.CommandText = "InsertPresent3IntrusionAreas"
        insertCommand.CommandType = CommandType.StoredProcedure
        insertCommand.Parameters.Add(CreateParameter("@Present3_ID", DbDataType.UniqueIdentifier, 16, "Present3_ID", DataRowVersion.Current, False, ParameterDirection.Input))
        insertCommand.Parameters.Add(CreateParameter("@IntrusionArea_ID", DbDataType.UniqueIdentifier, 16, "IntrusionArea_ID", DataRowVersion.Current, False, ParameterDirection.Input))
        insertCommand.Parameters.Add(CreateParameter("@IntrusionPanel_ID", DbDataType.UniqueIdentifier, 16, "IntrusionPanel_ID", DataRowVersion.Current, False, ParameterDirection.Input))
        adapter.InsertCommand = insertCommand

        ' Create UpdateCommand
        updateCommand.CommandText = "UpdatePresent3IntrusionAreas"
        updateCommand.CommandType = CommandType.StoredProcedure
        updateCommand.Parameters.Add(CreateParameter("@Present3_ID", DbDataType.UniqueIdentifier, 16, "Present3_ID", DataRowVersion.Current, False, ParameterDirection.Input))
        updateCommand.Parameters.Add(CreateParameter("@IntrusionArea_ID", DbDataType.UniqueIdentifier, 16, "IntrusionArea_ID", DataRowVersion.Current, False, ParameterDirection.Input))
        updateCommand.Parameters.Add(CreateParameter("@IntrusionPanel_ID", DbDataType.UniqueIdentifier, 16, "IntrusionPanel_ID", DataRowVersion.Current, False, ParameterDirection.Input))
        ' The Original-version parameters carry the key values the row had when it was loaded, so
        ' the update can match the stored row even after its key columns were edited locally.
        updateCommand.Parameters.Add(CreateParameter("@Original_Present3_ID", DbDataType.UniqueIdentifier, 16, "Present3_ID", DataRowVersion.Original, False, ParameterDirection.Input))
        updateCommand.Parameters.Add(CreateParameter("@Original_IntrusionArea_ID", DbDataType.UniqueIdentifier, 16, "IntrusionArea_ID", DataRowVersion.Original, False, ParameterDirection.Input))
        updateCommand.Parameters.Add(CreateParameter("@Original_IntrusionPanel_ID", DbDataType.UniqueIdentifier, 16, "IntrusionPanel_ID", DataRowVersion.Original, False, ParameterDirection.Input))

        adapter.UpdateCommand = updateCommand

        ' Create the DeleteCommand
        deleteCommand.CommandText = "DELETE FROM Present3IntrusionAreas WHERE " & _
                                    " Present3_ID = @Original_Present3_ID AND " & _
                                    "IntrusionArea_ID = @Original_IntrusionArea_ID AND " & _
                                    "IntrusionPanel_ID = @Original_IntrusionPanel_ID "

        deleteCommand.Parameters.Add(CreateParameter("@Original_Present3_ID", DbDataType.UniqueIdentifier, 16, "Present3_ID", DataRowVersion.Original, False, ParameterDirection.Input))
        deleteCommand.Parameters.Add(CreateParameter("@Original_IntrusionArea_ID", DbDataType.UniqueIdentifier, 16, "IntrusionArea_ID", DataRowVersion.Original, False, ParameterDirection.Input))
        deleteCommand.Parameters.Add(CreateParameter("@Original_IntrusionPanel_ID", DbDataType.UniqueIdentifier, 16, "IntrusionPanel_ID", DataRowVersion.Original, False, ParameterDirection.Input))

        adapter.DeleteCommand = deleteCommand

        Return adapter
    End Function

#Region "Public shared Methods"

    ''' <summary>
    ''' keepChanges is passed to Merge as preserveChanges; wasModified matters only together with
    ''' keepChanges, where it keeps unchanged rows that vanished from the database instead of
    ''' removing them.
    ''' </summary>
    Public Shared Sub Populate(present3ID As Guid, keepChanges As Boolean, wasModified As Boolean)
        Const METHOD_NAME = "JoinPresent3IntrusionAreas.Populate"

        If DatabaseState.CanConnect Then

            ' If the schema is still missing, the Find calls below have no key to work with.
            If table.Columns.Count = 0 Then
                Dim fillSchemaOK As Boolean = FillSchema(table)
                ' If we failed to get the schema from the database then return.  The POPULATE attempt has failed.
                If Not fillSchemaOK Then Exit Sub
            End If

            ' Clone copies the columns and constraints but no rows, so incomingData keeps the
            ' primary key that Rows.Find needs and starts empty.
            Dim incomingData As DataTable = ds.Tables(tableName).Clone
            'Get the rows from the database so that we can compare them.

            SyncLock theAdapter.SelectCommand

                ' The value is set inside the lock so that a concurrent Populate cannot replace it
                ' before Fill runs.
                theAdapter.SelectCommand.Parameters("@Present3_ID").Value = present3ID

                Try
                    ' If the connection fails to open, CanConnect is cleared and later calls to
                    ' Populate and ClearP3AreasFromDatabase do nothing.
                    theAdapter.SelectCommand.Connection.Open()
                Catch ex As Exception
                    ErrorManagement.LogError(ex.ToString)
                    DatabaseState.CanConnect = False
                    Exit Sub
                End Try

                Try
                    ' Finally closes the connection even when Fill throws; the exception still
                    ' reaches the caller.
                    theAdapter.Fill(incomingData)
                Finally
                    theAdapter.SelectCommand.Connection.Close()
                End Try
            End SyncLock

            'Get all the rows in the table that match the supplied Present3 ID
            'or were deleted.
            Dim grantExitRows As New List(Of DataRow)(ds.Tables(tableName).Select($"Present3_ID = '{present3ID}' ", Nothing, DataViewRowState.OriginalRows))
            ' OriginalRows already includes deleted rows, so a deleted row can appear twice in
            ' this list; after its first removal it is Detached, and the check below skips the
            ' second entry.
            grantExitRows.AddRange(ds.Tables(tableName).Select($"Present3_ID = '{present3ID}' ", Nothing, DataViewRowState.Deleted))

            'Remove rows from the current data set that were either deleted or
            'are not present in the data coming back from the database.
            'This removes the rows that were deleted or destroyed in the database.
            For Each theRow As DataRow In grantExitRows

                If theRow.RowState <> DataRowState.Detached Then
                    ' Deleted rows have no Current version, and Modified rows are compared by the
                    ' key the database last saw, so both read the Original version.
                    Dim theDataRowVersion As DataRowVersion = If(theRow.RowState = DataRowState.Deleted Or theRow.RowState = DataRowState.Modified,
                                                             DataRowVersion.Original,
                                                             DataRowVersion.Default)


                    'Delete the relation ID the database does not have it
                    If incomingData.Rows.Find({theRow("Present3_ID", theDataRowVersion), theRow("IntrusionArea_ID", theDataRowVersion)}) Is Nothing And
                        theRow.RowState <> DataRowState.Added Then
                        ' A row still unchanged locally but gone from the database is marked Added
                        ' when local changes are kept, so a later save inserts it again; in every
                        ' other case the row is removed.
                        If keepChanges And wasModified And theRow.RowState = DataRowState.Unchanged Then
                            Dim unchangedRow As DataRow = ds.Tables(tableName).Rows.Find({theRow("Present3_ID", theDataRowVersion), theRow("IntrusionArea_ID", theDataRowVersion)})
                            If Not unchangedRow Is Nothing Then unchangedRow.SetAdded()
                        Else
                            ' The event is raised before removal, while the row's values can still
                            ' be read in the chosen version.
                            RaiseEvent P3AreaAssignmentRemoved(present3ID, theRow(areaIDColumnName, theDataRowVersion), theRow(panelIDColumnName, theDataRowVersion))
                            SyncLock ds.Tables(tableName)
                            ds.Tables(tableName).Rows.Remove(theRow)
                            End SyncLock
                        End If

                    ElseIf theRow.RowState <> DataRowState.Added Then
                        ' In this case the data has been retrieved from the database, but
                        ' The tableadapter's row reader has not yet reached the row that corresponds to theRow
                        ' All other conditons have been excluded.

                    End If
                End If
            Next

            ' Collects incoming rows that have no local counterpart for this Present3 and area.
            ' Example: the local table holds areas A and B and the database returns B and C; A is
            ' removed above, C lands here, and B is only merged.
            Dim newRows As New List(Of DataRow)

            ' theRow here is a row of incomingData, so its Current area ID is compared with each
            ' local row's key in the version chosen the same way as above.
            For Each theRow In incomingData.Rows
                If grantExitRows.FirstOrDefault(
                    Function(x)
                        Dim theDataRowVersion As DataRowVersion = If(x.RowState = DataRowState.Deleted Or x.RowState = DataRowState.Modified,
                                                             DataRowVersion.Original,
                                                                         DataRowVersion.Default)
                        Return x.RowState <> DataRowState.Detached AndAlso (Object.Equals(x("Present3_ID", theDataRowVersion), present3ID) And Object.Equals(x("IntrusionArea_ID", theDataRowVersion), theRow("IntrusionArea_ID")))
                    End Function) Is Nothing Then

                    ' Not neccessary to set row.AcceptChanges because the row is not yet added to the table.

                    newRows.Add(theRow)
                End If
            Next

            ' Locks the same object as the removal above, so merges and removals on the shared
            ' table do not interleave.
            SyncLock ds.Tables(tableName)
                ' Unless changes are kept, database values override local values for rows with
                ' the same key. Columns the local table lacks are dropped.
                ds.Tables(tableName).Merge(incomingData, keepChanges, MissingSchemaAction.Ignore)
            End SyncLock

            ' Added events fire after the merge, so handlers find the new rows already in the
            ' table.
            For Each newRow As DataRow In newRows
                RaiseEvent P3AreaAssignmentAdded(present3ID, newRow(areaIDColumnName), newRow(panelIDColumnName))
            Next
        End If
    End Sub

    ''' <summary>
    ''' Walks the parent chain Present3, Reader, ACU, Site; CType throws InvalidCastException if any
    ''' parent has another type. Every row in the table is scanned, and the present3 ID test below
    ''' limits the result to this Present3; rows whose panel or area cannot be found are skipped.
    ''' Each call returns a new collection.
    ''' </summary>
    Public Shared Function GetPresent3IntrusionAreas(present3 As Global.Valvivio.Present3) As ObservableCollection(Of Valvivio.IntrusionArea)
        Populate(present3.ID, True, present3.WasModified)
        Dim thePanels As IEnumerable(Of ICU) = CType(CType(CType(present3.Parent, Global.Valvivio.Reader).Parent, Global.Valvivio.ACU).Parent, Global.Valvivio.Site).Panels.Where(Function(p) TypeOf p Is ICU).Select(Function(p) CType(p, ICU))
        Dim theResult As New ObservableCollection(Of Global.Valvivio.IntrusionArea)
        For Each row As DataRow In ds.Tables(tableName).Rows
            If row.RowState = DataRowState.Deleted Then Continue For
            ' The row's panel ID picks the ICU, and only that panel's Areas are searched for the
            ' area ID.
            Dim theCorrectPanel As ICU = thePanels.FirstOrDefault(Function(p) Object.Equals(p.ID, CType(row(panelIDColumnName), Guid)))
            If theCorrectPanel IsNot Nothing Then
                Dim theArea As Global.Valvivio.IntrusionArea = theCorrectPanel.Areas.FirstOrDefault(Function(part) Object.Equals(part.ID, CType(row(areaIDColumnName), Guid)) AndAlso Object.Equals(present3.ID, CType(row(p3IDColumnName), Guid)))
                If theArea IsNot Nothing Then theResult.Add(theArea)
            End If
        Next
        Return theResult
    End Function

    ''' <summary>
    ''' If a row already exists for this Present3 and area, it is returned unchanged and
    ''' intrusionPanelID is ignored, so the same pair is never added twice.
    ''' </summary>
    Public Shared Function Create(present3ID As Guid, intrusionAreaID As Guid, intrusionPanelID As Guid) As DataRow
        Dim row As DataRow = Find(present3ID, intrusionAreaID)
        If row Is Nothing Then
            row = ds.Tables(tableName).NewRow
            row(p3IDColumnName) = present3ID
            row(areaIDColumnName) = intrusionAreaID
            row(panelIDColumnName) = intrusionPanelID
            table.Rows.Add(row)
        End If
        Return row
    End Function

    ''' <summary>
    ''' Looks the row up by its two-column primary key and returns Nothing when no such row exists.
    ''' </summary>
    Public Shared Function Find(p3ID As Guid, areaID As Guid) As DataRow
        Return ds.Tables(tableName).Rows.Find(New Object() {p3ID, areaID})
    End Function

    Public Shared Sub Delete(row As DataRow)
        DeleteRow(row)
    End Sub

    Public Shared Sub Save(row As DataRow, transaction As DbTransaction)
        Common.Save(row, theAdapter, transaction)
    End Sub

    Public Shared Sub Save(rows() As DataRow, transaction As DbTransaction)
        Common.Save(rows, theAdapter, transaction)
    End Sub

    Public Shared Sub AcceptChanges(rows As DataRow())
        Common.AcceptChanges(rows)
    End Sub

    ''' <summary>
    ''' Rows that already belong to a table are left as they are.
    ''' </summary>
    Public Shared Sub Add(row As DataRow)
        If row.RowState = DataRowState.Detached Then
            AddRow(row, tableName)
        End If
    End Sub

#End Region

    ''' <summary>
    ''' Raised by Populate when the database shows a link that the local table did not have.
    ''' </summary>
    Friend Shared Event P3AreaAssignmentAdded(present3ID As Guid, intrusionAreaID As Guid, icuID As Guid)
    ''' <summary>
    ''' Raised by Populate just before it removes a local link that the database no longer holds.
    ''' </summary>
    Friend Shared Event P3AreaAssignmentRemoved(present3ID As Guid, intrusionAreaID As Guid, icuID As Guid)

    ''' <summary>
    ''' Deletes every database row for the given Present3 inside the caller's transaction; the
    ''' in-memory table is not touched, and nothing runs while CanConnect is False.
    ''' </summary>
    Public Shared Sub ClearP3AreasFromDatabase(p3id As Guid, transaction As DbTransaction)
        If DatabaseState.CanConnect Then
            ' The command is created on the transaction's own connection, so transaction must not
            ' be Nothing and its connection must already be open.
            Dim cmd As DbCommand = transaction.Connection.CreateCommand
            cmd.CommandText = "Delete From Present3IntrusionAreas WHERE [Present3_ID] = @Present3_ID "
            cmd.Parameters.Add(CreateParameter("@Present3_ID", DbDataType.UniqueIdentifier, 16, "Present3_ID", DataRowVersion.Current, False, ParameterDirection.Input))
            cmd.Parameters("@Present3_ID").Value = p3id
            cmd.Transaction = transaction
            cmd.ExecuteNonQuery()
        End If

    End Sub

End Class

End Namespace
