' Keeps an in-memory ECU DataTable in step with the database and sends local edits back to it. A
' shared adapter, built once by the shared constructor, holds a site-filtered select plus
' stored-procedure insert, update and delete commands. Populate, RefreshBankPanels and
' RefreshPanel each fill a scratch clone of the table, remove local rows missing from the fetch,
' and merge fetched rows in, raising the shared events so listeners can follow additions and
' removals. Rows are keyed by Panel_ID, so every Rows.Find here takes a panel ID. Delete sets the
' principal ID on the shared delete command, so it has to run before Save sends a deletion.
Imports System.Data.Common

Namespace DAL
Friend Class ECU
    Private Const tableName As String = "ECU"
    ''' <summary>
    ''' Shared by every caller, so the table and adapter exist once for the whole application.
    ''' </summary>
    Private Shared table As DataTable
    Private Shared theAdapter As DbDataAdapter

    ''' <summary>
    ''' Raised with the fetched row before it is imported into the local table, so the row passed is
    ''' the scratch copy.
    ''' </summary>
    Public Shared Event RowAddedEvent(row As DataRow, e As EventArgs)
    ''' <summary>
    ''' Carries the Panel_ID of a local row that is about to be removed because the database no
    ''' longer returned it.
    ''' </summary>
    Public Shared Event RowDeletedEvent(id As Guid, e As EventArgs)
    ''' <summary>
    ''' Raised for each modified panel ID that a refresh did not find among the normally fetched
    ''' rows.
    ''' </summary>
    Public Shared Event ModifiedRowDeletedEvent(panelID As Guid)

    ''' <summary>
    ''' Runs once, before first use of the class. The adapter is built before the table is created.
    ''' </summary>
    Shared Sub New()
        theAdapter = CreateDataAdapter()
        table = CreateTableAndFillSchema(tableName)
    End Sub

    Private Shared Function CreateDataAdapter() As DbDataAdapter
        Dim adapter As DbDataAdapter = GetNewDataAdapter()

        Dim selectCommand As DbCommand = GetNewCommand()
        Dim insertCommand As DbCommand = GetNewCommand()
        Dim updateCommand As DbCommand = GetNewCommand()
        Dim deleteCommand As DbCommand = GetNewCommand()

        ' The Panel join lets ECU rows be filtered by site, and ECU.Deleted = 0 leaves
        ' soft-deleted rows out. Site_ID has no ECU column to bind to, so its value is set by hand
        ' in Populate.
        selectCommand.CommandText = "SELECT ECU.* FROM ECU INNER JOIN Panel ON ECU.Panel_ID = Panel.ID WHERE Panel.Site_ID = @Site_ID AND ECU.Deleted = 0"
        ' Only the select command gets a connection here. The other three commands are left
        ' without one.
        selectCommand.Connection = GetNewConnection()
        selectCommand.Parameters.Add(CreateParameter("@Site_ID", Enums.DbDataType.UniqueIdentifier, 16, "Site_ID", DataRowVersion.Current, False, ParameterDirection.Input))
        adapter.SelectCommand = selectCommand

        insertCommand.CommandText = "InsertECU"
        insertCommand.CommandType = CommandType.StoredProcedure
        insertCommand.Parameters.Add(CreateParameter("@Panel_ID", Enums.DbDataType.UniqueIdentifier, 16, "Panel_ID", DataRowVersion.Current, False, ParameterDirection.Input))
        insertCommand.Parameters.Add(CreateParameter("@Bank_ID", Enums.DbDataType.UniqueIdentifier, 16, "Bank_ID", DataRowVersion.Current, False, ParameterDirection.Input))
        insertCommand.Parameters.Add(CreateParameter("@FloorSelectionTime", Enums.DbDataType.Int, 4, "FloorSelectionTime", DataRowVersion.Current, False, ParameterDirection.Input))
        insertCommand.Parameters.Add(CreateParameter("@TelephoneSelectionTime", Enums.DbDataType.Int, 4, "TelephoneSelectionTime", DataRowVersion.Current, False, ParameterDirection.Input))
        insertCommand.Parameters.Add(CreateParameter("@SubType", Enums.DbDataType.Int, 4, "SubType", DataRowVersion.Current, False, ParameterDirection.Input))
        insertCommand.Parameters.Add(CreateParameter("@Kiosk", Enums.DbDataType.Int, 4, "Kiosk", DataRowVersion.Current, False, ParameterDirection.Input))
        insertCommand.Parameters.Add(CreateParameter("@Floor_Number", Enums.DbDataType.Int, 4, "Floor_Number", DataRowVersion.Current, False, ParameterDirection.Input))
        insertCommand.Parameters.Add(CreateParameter("@Sides", Enums.DbDataType.Int, 4, "Sides", DataRowVersion.Current, False, ParameterDirection.Input))
        insertCommand.Parameters.Add(CreateParameter("@GroupNumber", Enums.DbDataType.Int, 4, "GroupNumber", DataRowVersion.Current, False, ParameterDirection.Input))
        insertCommand.Parameters.Add(CreateParameter("@Deleted", Enums.DbDataType.Bit, 1, "Deleted", DataRowVersion.Current, False, ParameterDirection.Input))
        adapter.InsertCommand = insertCommand

        updateCommand.CommandText = "UpdateECU"
        updateCommand.CommandType = CommandType.StoredProcedure
        updateCommand.Parameters.Add(CreateParameter("@Panel_ID", Enums.DbDataType.UniqueIdentifier, 16, "Panel_ID", DataRowVersion.Current, False, ParameterDirection.Input))
        updateCommand.Parameters.Add(CreateParameter("@Bank_ID", Enums.DbDataType.UniqueIdentifier, 16, "Bank_ID", DataRowVersion.Current, False, ParameterDirection.Input))
        updateCommand.Parameters.Add(CreateParameter("@FloorSelectionTime", Enums.DbDataType.Int, 4, "FloorSelectionTime", DataRowVersion.Current, False, ParameterDirection.Input))
        updateCommand.Parameters.Add(CreateParameter("@TelephoneSelectionTime", Enums.DbDataType.Int, 4, "TelephoneSelectionTime", DataRowVersion.Current, False, ParameterDirection.Input))
        updateCommand.Parameters.Add(CreateParameter("@SubType", Enums.DbDataType.Int, 4, "SubType", DataRowVersion.Current, False, ParameterDirection.Input))
        updateCommand.Parameters.Add(CreateParameter("@Kiosk", Enums.DbDataType.Int, 4, "Kiosk", DataRowVersion.Current, False, ParameterDirection.Input))
        updateCommand.Parameters.Add(CreateParameter("@Floor_Number", Enums.DbDataType.Int, 4, "Floor_Number", DataRowVersion.Current, False, ParameterDirection.Input))
        updateCommand.Parameters.Add(CreateParameter("@Sides", Enums.DbDataType.Int, 4, "Sides", DataRowVersion.Current, False, ParameterDirection.Input))
        updateCommand.Parameters.Add(CreateParameter("@GroupNumber", Enums.DbDataType.Int, 4, "GroupNumber", DataRowVersion.Current, False, ParameterDirection.Input))
        updateCommand.Parameters.Add(CreateParameter("@Deleted", Enums.DbDataType.Bit, 1, "Deleted", DataRowVersion.Current, False, ParameterDirection.Input))
        ' Alongside the current values, the update sends Panel_ID and RowVersion from the Original
        ' row version, which is the state as loaded and not any local edit.
        updateCommand.Parameters.Add(CreateParameter("@Original_Panel_ID", Enums.DbDataType.UniqueIdentifier, 16, "Panel_ID", DataRowVersion.Original, False, ParameterDirection.Input))
        updateCommand.Parameters.Add(CreateParameter("@Original_RowVersion", Enums.DbDataType.Image, 8, "RowVersion", DataRowVersion.Original, False, ParameterDirection.Input))
        adapter.UpdateCommand = updateCommand

        deleteCommand.CommandText = "sp_deleteECU"
        deleteCommand.CommandType = CommandType.StoredProcedure
        deleteCommand.CommandTimeout = 300  'Default was 30 - seems slow for ECU
        ' Deleted rows expose only their Original version, so the key has to be read from
        ' DataRowVersion.Original.
        deleteCommand.Parameters.Add(CreateParameter("@panelID", Enums.DbDataType.UniqueIdentifier, 16, "Panel_ID", DataRowVersion.Original, False, ParameterDirection.Input))
        ' This parameter has no source column. It keeps whatever value Delete last assigned, for
        ' every row the adapter deletes until the next assignment.
        deleteCommand.Parameters.Add(CreateParameter("@principalID", Enums.DbDataType.UniqueIdentifier, 16))
        adapter.DeleteCommand = deleteCommand

        Return adapter
    End Function

    Public Shared Sub Populate(siteID As Guid, Optional keepChanges As Boolean = False, Optional modifiedIDs As List(Of Guid) = Nothing)
        If Not DatabaseState.CanConnect Then Exit Sub

        ' An empty column set means the schema was never loaded, so loading it is retried here,
        ' and the method gives up if that fails.
        If table.Columns.Count = 0 Then
            If Not FillSchema(table) Then Exit Sub
        End If

        ' The join below needs the Panel table to exist in ds, even if it is still empty.
        If ds.Tables("Panel") Is Nothing Then CreateTableAndFillSchema("Panel")

        ' Clone copies only the schema, so the fetch lands in an empty scratch table with the same
        ' key.
        Dim tempTable As DataTable = ds.Tables(tableName).Clone()

        ' The select command and its connection are shared, so setting the parameter, opening,
        ' filling and closing must not interleave with another caller.
        SyncLock theAdapter.SelectCommand
            theAdapter.SelectCommand.Parameters("@Site_ID").Value = siteID

            Try
                theAdapter.SelectCommand.Connection.Open()
            Catch ex As Exception
                ErrorManagement.LogError(ex.ToString)
                ' Clearing CanConnect makes later calls leave at their first line instead of
                ' retrying the connection.
                DatabaseState.CanConnect = False
                Exit Sub
            End Try

            Try
                theAdapter.Fill(tempTable)
            Finally
                theAdapter.SelectCommand.Connection.Close()
            End Try
        End SyncLock

        ' A deferred query: it is evaluated again each time it is enumerated. The removal loop,
        ' GetMaxRowVersion and FirstOrDefault below therefore see only the rows still present at
        ' that moment.
        Dim rowsToDelete = From row In ds.Tables(tableName).AsEnumerable
                    Join panelRow In ds.Tables("Panel").AsEnumerable On row("Panel_ID", Common.LoadedVersion(row)) Equals panelRow("ID", Common.LoadedVersion(panelRow))
                    Where row.RowState <> DataRowState.Deleted AndAlso Object.Equals(panelRow("Site_ID"), siteID)
                    Select row

        ' The select skips soft-deleted rows. Locally modified panels that came back missing are
        ' fetched again here without that filter, so their rows still reach tempTable.
        If keepChanges AndAlso modifiedIDs IsNot Nothing AndAlso modifiedIDs.Count > 0 Then
            Dim deletedIDs As New Text.StringBuilder()

            For Each id In modifiedIDs
                If tempTable.Rows.Find(id) Is Nothing Then
                    deletedIDs.Append(String.Format("'{0}',", id.ToString))
                    RaiseEvent ModifiedRowDeletedEvent(id)
                End If
            Next

            If deletedIDs.Length > 0 Then
                ' Trims the trailing comma. For example, modified IDs A and B with only B missing
                ' give "'B'," and then "'B'".
                deletedIDs.Remove(deletedIDs.Length - 1, 1)

                Using tempConnection As DbConnection = GetNewConnection
                    Using tempAdapter As DbDataAdapter = GetNewDataAdapter(String.Format("SELECT * FROM ECU WHERE Panel_ID IN ({0})", deletedIDs.ToString), tempConnection)
                        Try
                            tempConnection.Open()
                        Catch ex As Exception
                            ErrorManagement.LogError(ex.ToString)
                            DatabaseState.CanConnect = False
                            Exit Sub
                        End Try

                        tempAdapter.Fill(tempTable)
                    End Using
                End Using
            End If
        End If

        For Each row In rowsToDelete.ToArray()
            ' A local row is dropped only if the fetch lacks its Panel_ID and it is not a new
            ' unsaved row. Rows.Remove takes the row out of the collection rather than marking it
            ' deleted, so no delete is sent for it later.
            If tempTable.Rows.Find(row("Panel_ID")) Is Nothing AndAlso row.RowState <> DataRowState.Added Then
                RaiseEvent RowDeletedEvent(row("Panel_ID"), New EventArgs())
                SyncLock ds.Tables(tableName)
                ds.Tables(tableName).Rows.Remove(row)
                End SyncLock
            End If
        Next

        ' The mark is computed from the local rows that survived the removal loop.
        Dim maxRowVersion As Long = Common.GetMaxRowVersion(rowsToDelete)
        ' Only fetched rows newer than that mark count as changes. If the mark is 500, fetched
        ' rows at 480 and 520 leave just the 520 row.
        Dim rowsToAdd As New List(Of DataRow)(tempTable.AsEnumerable.Where(Function(r) TimestampOperators.Compare(r("RowVersion"), maxRowVersion) > 0))
        Dim addTable As DataTable = ds.Tables(tableName).Clone()
        Dim addTable2 As DataTable = ds.Tables(tableName).Clone()

        For Each row In rowsToAdd.ToArray
            Dim panelID As Object = row("Panel_ID")
            Dim currentRow = rowsToDelete.FirstOrDefault(Function(x) Object.Equals(x("Panel_ID"), panelID))

            ' With no local counterpart the row is new: listeners are told, and it is merged like
            ' an ordinary fetched row.
            If currentRow Is Nothing Then
                RaiseEvent RowAddedEvent(row, New EventArgs())
                addTable.ImportRow(row)
                rowsToAdd.Remove(row)
            Else
                ' When the caller asked to keep changes but this local row has none, the database
                ' values can overwrite it safely, so it goes to the table that is merged without
                ' preserving changes.
                If keepChanges AndAlso currentRow.RowState = DataRowState.Unchanged Then
                    addTable2.ImportRow(row)
                Else
                    addTable.ImportRow(row)
                End If
            End If
        Next

        SyncLock ds.Tables(tableName)
            ' addTable2 is merged with preserveChanges False, so its rows replace local values.
            ' addTable uses the caller's keepChanges, so local edits survive there when asked.
            If addTable2.Rows.Count > 0 Then ds.Tables(tableName).Merge(addTable2, False, MissingSchemaAction.Ignore)
            If addTable.Rows.Count > 0 Then ds.Tables(tableName).Merge(addTable, keepChanges, MissingSchemaAction.Ignore)
        End SyncLock

        ' Rows for modified panels that came back soft-deleted are revived locally. Setting the
        ' column marks an unchanged row as Modified, so the change is saved later.
        If keepChanges AndAlso modifiedIDs IsNot Nothing AndAlso modifiedIDs.Count > 0 Then
            Dim ends = From row In ds.Tables(tableName).Rows Where row.RowState <> DataRowState.Deleted AndAlso (modifiedIDs.Contains(row("Panel_ID")) And row("Deleted") = True)

            For Each row As DataRow In ends
                row("Deleted") = False
            Next
        End If
    End Sub

    Public Shared Sub RefreshBankPanels(bankID As Guid, Optional keepChanges As Boolean = False, Optional modifiedIDs As List(Of Guid) = Nothing)
        If Not DatabaseState.CanConnect Then Exit Sub

        If table.Columns.Count = 0 Then
            If Not FillSchema(table) Then Exit Sub
        End If

        ' Deferred as well. Panel.RefreshBankPanels and the loops below each enumerate it against
        ' the table as it stands at that time.
        Dim rowsToRefresh = (From row In ds.Tables(tableName) Where row.RowState <> DataRowState.Deleted AndAlso Object.Equals(row("Bank_ID"), bankID) Select row)
        Panel.RefreshBankPanels(bankID, rowsToRefresh, keepChanges, modifiedIDs)

        Dim tempTable As DataTable = ds.Tables(tableName).Clone()

        Using tempConnection As DbConnection = GetNewConnection
            ' Unlike Populate's select, this query does not filter on Deleted, so soft-deleted
            ' rows of the bank come back too.
            Using tempCommand As DbCommand = GetNewCommand("SELECT * FROM ECU WHERE Bank_ID = @Bank_ID", tempConnection)
                tempCommand.Parameters.Add(CreateParameterWithValue("@Bank_ID", Enums.DbDataType.UniqueIdentifier, 16, "Bank_ID", bankID))
                Using tempAdapter As DbDataAdapter = GetNewDataAdapter(tempCommand)
                    Try
                        tempConnection.Open()
                    Catch ex As Exception
                        ErrorManagement.LogError(ex.ToString)
                        DatabaseState.CanConnect = False
                        Exit Sub
                    End Try

                    tempAdapter.Fill(tempTable)
                End Using
            End Using
        End Using

        If keepChanges AndAlso modifiedIDs IsNot Nothing AndAlso modifiedIDs.Count > 0 Then
            Dim deletedIDs As New Text.StringBuilder()

            For Each id In modifiedIDs
                ' Same recovery as in Populate, limited to this bank: missing modified IDs are
                ' reported and fetched again by Panel_ID.
                If tempTable.Rows.Find(id) Is Nothing Then
                    deletedIDs.Append(String.Format("'{0}',", id.ToString))
                    RaiseEvent ModifiedRowDeletedEvent(id)
                End If
            Next

            If deletedIDs.Length > 0 Then
                deletedIDs.Remove(deletedIDs.Length - 1, 1)

                Using tempConnection As DbConnection = GetNewConnection
                    Using tempAdapter As DbDataAdapter = GetNewDataAdapter(String.Format("SELECT * FROM ECU WHERE Bank_ID = '{0}' AND Panel_ID IN ({1})", bankID, deletedIDs.ToString), tempConnection)
                        Try
                            tempConnection.Open()
                        Catch ex As Exception
                            ErrorManagement.LogError(ex.ToString)
                            DatabaseState.CanConnect = False
                            Exit Sub
                        End Try

                        tempAdapter.Fill(tempTable)
                    End Using
                End Using
            End If
        End If

        For Each row In rowsToRefresh.ToArray()
            ' Every local row of the bank whose Panel_ID is absent from the fetch is removed,
            ' whatever its row state.
            If tempTable.Rows.Find(row("Panel_ID")) Is Nothing Then
                RaiseEvent RowDeletedEvent(row("Panel_ID"), New EventArgs())
                SyncLock ds.Tables(tableName)
                ds.Tables(tableName).Rows.Remove(row)
                End SyncLock
            End If
        Next

        Dim maxRowVersion As Long = Common.GetMaxRowVersion(rowsToRefresh)
        ' Here any RowVersion different from the mark counts. If the mark is 500, fetched rows at
        ' 480 and 520 are both kept, and a row at exactly 500 is skipped.
        Dim rowsToAdd As New List(Of DataRow)(tempTable.AsEnumerable.Where(Function(r) TimestampOperators.Compare(r("RowVersion"), maxRowVersion) <> 0))
        Dim addTable As List(Of DataRow) = New List(Of DataRow)

        For Each row In rowsToAdd.ToArray
            Dim panelID As Guid = row("Panel_ID")
            Dim currentRow = rowsToRefresh.FirstOrDefault(Function(x) Object.Equals(x("Panel_ID"), panelID))

            ' New rows only raise the event. They stay in rowsToAdd and are merged in the second
            ' pass below.
            If currentRow Is Nothing Then
                RaiseEvent RowAddedEvent(row, New EventArgs())
            Else
                ' Unchanged local rows under keepChanges move to addTable, which is merged with
                ' overwrite. Everything left in rowsToAdd is merged with preserveChanges set to
                ' keepChanges.
                If keepChanges AndAlso currentRow.RowState = DataRowState.Unchanged Then
                    addTable.Add(row)
                    rowsToAdd.Remove(row)
                End If
            End If
        Next

        SyncLock ds.Tables(tableName)
            ' DataSet.Merge with a row array routes each row to the table of the same name, ECU,
            ' and matches rows by primary key.
            If addTable.Count > 0 Then ds.Merge(addTable.ToArray, False, MissingSchemaAction.Ignore)
            If rowsToAdd.Count > 0 Then ds.Merge(rowsToAdd.ToArray, keepChanges, MissingSchemaAction.Ignore)
        End SyncLock

        If keepChanges AndAlso modifiedIDs IsNot Nothing AndAlso modifiedIDs.Count > 0 Then
            Dim ends = From row In ds.Tables(tableName).Rows Where row.RowState <> DataRowState.Deleted AndAlso (modifiedIDs.Contains(row("Panel_ID")) And row("Deleted") = True)

            For Each row As DataRow In ends
                row("Deleted") = False
            Next
        End If
    End Sub

    Public Shared Sub RefreshPanel(panelID As Guid)
        If Not DatabaseState.CanConnect Then Exit Sub

        If table.Columns.Count = 0 Then
            If Not FillSchema(table) Then Exit Sub
        End If

        ' Fetches the single ECU row for this panel, including a soft-deleted one, since the query
        ' has no Deleted filter.
        Dim tempTable As DataTable = ds.Tables(tableName).Clone()

        Using tempConnection As DbConnection = GetNewConnection
            Try
                tempConnection.Open()
            Catch ex As Exception
                ErrorManagement.LogError(ex.ToString)
                DatabaseState.CanConnect = False
                Exit Sub
            End Try

            Using tempCommand As DbCommand = GetNewCommand("SELECT * FROM ECU WHERE Panel_ID = @ID", tempConnection)
                tempCommand.Parameters.Add(CreateParameterWithValue("@ID", Enums.DbDataType.UniqueIdentifier, 16, "Panel_ID", panelID))

                Using tempAdapter As DbDataAdapter = GetNewDataAdapter(tempCommand)
                    tempAdapter.Fill(tempTable)
                End Using
            End Using
        End Using

        Dim row = ds.Tables(tableName).Rows.Find(panelID)
        Dim row2 = tempTable.Rows.Find(panelID)

        ' A row missing from the database raises RowDeletedEvent even when there is no local row
        ' to remove.
        If row2 Is Nothing Then
            RaiseEvent RowDeletedEvent(panelID, New EventArgs())
            SyncLock ds.Tables(tableName)
            If row IsNot Nothing Then ds.Tables(tableName).Rows.Remove(row)
            End SyncLock
        Else
            SyncLock ds.Tables(tableName)
                ' An existing row is overwritten with the database values (preserveChanges False),
                ' and a new one is added.
                ds.Merge(New DataRow() {row2}, False, MissingSchemaAction.Ignore)
            End SyncLock
        End If
    End Sub

    ''' <summary>
    ''' Populate is called with bank.Parent.ID as its site ID, so the whole site is refreshed first.
    ''' The returned query is deferred and reads ds only when it is enumerated.
    ''' </summary>
    Public Shared Function GetECUs(bank As Valvivio.Bank) As IEnumerable(Of Valvivio.ECU)
        Populate(bank.Parent.ID, False, Nothing)
        Return From row In ds.Tables(tableName) Where row.RowState <> DataRowState.Deleted AndAlso CType(row("Bank_ID"), Guid) = bank.ID Select New Valvivio.ECU(row, bank.Parent)
    End Function

    Public Shared Function GetECURow(panel As Valvivio.Panel) As DataRow
        ' Because the key is Panel_ID, a panel has at most one ECU row.
        Return ds.Tables(tableName).Rows.Find(panel.ID)
    End Function

    Public Shared Function Create(panelID As Guid) As DataRow
        Return CreateRow(tableName, "Panel_ID", panelID)
    End Function

    Public Shared Sub Add(row As DataRow)
        AddRow(row, tableName, True)
    End Sub

    ''' <summary>
    ''' The principal ID set here stays on the shared delete command and is what the later Save
    ''' sends with each deletion.
    ''' </summary>
    Public Shared Sub Delete(row As DataRow)
        ' The cast requires the thread principal to be a ValvivioPrincipal.
        theAdapter.DeleteCommand.Parameters("@principalID").Value = CType(Threading.Thread.CurrentPrincipal, Global.Valvivio.ValvivioPrincipal).ID
        DeleteRow(row)
    End Sub

    Public Shared Sub Save(row As DataRow, transaction As DbTransaction)
        Common.Save(row, theAdapter, transaction)
    End Sub

    Public Shared Sub Save(rows() As DataRow, transaction As DbTransaction)
        Common.Save(rows, theAdapter, transaction)
    End Sub

    Public Shared Sub AcceptChanges(row As DataRow)
        Common.AcceptChanges(row)
    End Sub

    Public Shared Sub AcceptChanges(rows() As DataRow)
        Common.AcceptChanges(rows)
    End Sub

    Public Shared Function Find(ID As Guid) As DataRow
        Return ds.Tables(tableName).Rows.Find(ID)
    End Function

    Public Shared Function GetMaxRowVersion(bankID As Guid) As Long
        Return Common.GetMaxRowVersion(tableName, "Bank_ID", bankID)
    End Function

    ''' <summary>
    ''' Looks for any non-deleted Panel row of the given panel type enum value. When the database is
    ''' already marked unreachable, it returns False without querying.
    ''' </summary>
    Public Shared Function HasKONEPanel() As Boolean
        If DatabaseState.CanConnect Then
            Using cmd As DbCommand = GetNewCommand("SELECT TOP 1 * FROM Panel WHERE Type = @KONEType AND Deleted = 0", GetNewConnection())
                cmd.Parameters.Add(CreateParameterWithValue("@KONEType", Enums.DbDataType.Int, 4, Enums.PanelType.CA150EVKX))

                Try
                    cmd.Connection.Open()
                Catch ex As Exception
                    ErrorManagement.LogError(ex.ToString)
                    DatabaseState.CanConnect = False
                    Return True
                End Try

                Using reader As DbDataReader = cmd.ExecuteReader
                    ' HasRows answers the question without reading any column, and TOP 1 keeps the
                    ' result to a single row.
                    Return reader.HasRows
                End Using
            End Using
        End If

        Return False
    End Function
End Class
End Namespace
