' Keeps the shared dataset's ACU table in step with the database, either for a whole site or for
' one panel, and sends saves and deletes through one shared adapter that is built once. Populate
' and RefreshPanel fill a scratch clone from the server and raise ACURemovedFromDatabase for local
' rows the server no longer returns. They then merge only server rows whose RowVersion is newer
' than the highest one held locally. Rows are found by Panel_ID, so a panel maps to at most one
' ACU row. Delete must run before the row is handed on, because it stamps the caller's principal
' onto the shared delete command.
Imports System.Data.Common
Imports System.Threading
Imports Valvivio.Enums

Namespace DAL
Class ACU
    Private Shared tableName As String = "ACU"
    ''' <summary>
    ''' One adapter shared by every caller; its select command's parameter and connection are
    ''' reused, which is why Populate locks it.
    ''' </summary>
    Private Shared theAdapter As DbDataAdapter = CreateACUDataAdapter()
    ''' <summary>
    ''' Populate and RefreshPanel retry FillSchema whenever this still has no columns, so a failed
    ''' first schema load is not permanent.
    ''' </summary>
    Private Shared table As DataTable = Common.CreateTableAndFillSchema(tableName)

    ''' <summary>
    ''' The select joins Panel so that one Site_ID returns every ACU of that site. Insert and update
    ''' run stored procedures with column-mapped parameters. Update also passes the Original
    ''' versions of Panel_ID and RowVersion alongside the current values.
    ''' </summary>
    Private Shared Function CreateACUDataAdapter() As DbDataAdapter

        Dim dataAdapter As DbDataAdapter = Common.GetNewDataAdapter()
        Dim selectCommand As DbCommand = Common.GetNewCommand()
        Dim insertCommand As DbCommand = Common.GetNewCommand()
        Dim updateCommand As DbCommand = Common.GetNewCommand()
        Dim deleteCommand As DbCommand = Common.GetNewCommand()

        selectCommand.CommandText =
            "SELECT ACU.* " &
            "FROM ACU INNER JOIN Panel " &
            "ON ACU.Panel_ID = Panel.ID " &
            "WHERE Panel.Site_ID = @Site_ID"
        selectCommand.Connection = Common.GetNewConnection()
        ' Mapped to a Site_ID column, but Populate sets the value explicitly before each fill.
        selectCommand.Parameters.Add(Common.CreateParameter("@Site_ID", DbDataType.UniqueIdentifier, 16, "Site_ID"))
        dataAdapter.SelectCommand = selectCommand

        insertCommand.CommandText = "InsertACU"
        insertCommand.CommandType = CommandType.StoredProcedure
        insertCommand.Parameters.Add(Common.CreateParameter("@Panel_ID", DbDataType.UniqueIdentifier, 16, "Panel_ID"))
        insertCommand.Parameters.Add(Common.CreateParameter("@PowerFailureOutput_ID", DbDataType.UniqueIdentifier, 16, "PowerFailureOutput_ID", Nothing, True))
        insertCommand.Parameters.Add(Common.CreateParameter("@InvalidCredentialOutput_ID", DbDataType.UniqueIdentifier, 16, "InvalidCredentialOutput_ID", Nothing, True))
        insertCommand.Parameters.Add(Common.CreateParameter("@KeypadDuressOutput_ID", DbDataType.UniqueIdentifier, 16, "KeypadDuressOutput_ID", Nothing, True))
        insertCommand.Parameters.Add(Common.CreateParameter("@TamperOutput_ID", DbDataType.UniqueIdentifier, 16, "TamperOutput_ID", Nothing, True))
        insertCommand.Parameters.Add(Common.CreateParameter("@PowerFailureDelay", DbDataType.Int, 4, "PowerFailureDelay", Nothing, True))
        insertCommand.Parameters.Add(Common.CreateParameter("@GlobalIODoorHeldOpen", DbDataType.Bit, 1, "GlobalIODoorHeldOpen"))
        insertCommand.Parameters.Add(Common.CreateParameter("@GlobalIODoorAlarmTripped", DbDataType.Bit, 1, "GlobalIODoorAlarmTripped"))
        insertCommand.Parameters.Add(Common.CreateParameter("@AntiPassback_ID", DbDataType.UniqueIdentifier, 16, "AntiPassback_ID"))
        dataAdapter.InsertCommand = insertCommand

        updateCommand.CommandText = "UpdateACU"
        updateCommand.CommandType = CommandType.StoredProcedure
        updateCommand.Parameters.Add(Common.CreateParameter("@Panel_ID", DbDataType.UniqueIdentifier, 16, "Panel_ID"))
        updateCommand.Parameters.Add(Common.CreateParameter("@PowerFailureOutput_ID", DbDataType.UniqueIdentifier, 16, "PowerFailureOutput_ID", Nothing, True))
        updateCommand.Parameters.Add(Common.CreateParameter("@InvalidCredentialOutput_ID", DbDataType.UniqueIdentifier, 16, "InvalidCredentialOutput_ID", Nothing, True))
        updateCommand.Parameters.Add(Common.CreateParameter("@KeypadDuressOutput_ID", DbDataType.UniqueIdentifier, 16, "KeypadDuressOutput_ID", Nothing, True))
        updateCommand.Parameters.Add(Common.CreateParameter("@TamperOutput_ID", DbDataType.UniqueIdentifier, 16, "TamperOutput_ID", Nothing, True))
        updateCommand.Parameters.Add(Common.CreateParameter("@PowerFailureDelay", DbDataType.Int, 4, "PowerFailureDelay", Nothing, True))
        updateCommand.Parameters.Add(Common.CreateParameter("@GlobalIODoorHeldOpen", DbDataType.Bit, 1, "GlobalIODoorHeldOpen"))
        updateCommand.Parameters.Add(Common.CreateParameter("@GlobalIODoorAlarmTripped", DbDataType.Bit, 1, "GlobalIODoorAlarmTripped"))
        updateCommand.Parameters.Add(Common.CreateParameter("@AntiPassback_ID", DbDataType.UniqueIdentifier, 16, "AntiPassback_ID"))
        updateCommand.Parameters.Add(Common.CreateParameter("@InputAccessDenied", DbDataType.Bit, 1, "InputAccessDenied"))
        updateCommand.Parameters.Add(Common.CreateParameter("@Original_Panel_ID", DbDataType.UniqueIdentifier, 16, "Panel_ID", DataRowVersion.Original))
        ' RowVersion travels as 8 raw bytes and is read from the row's Original version, i.e. as
        ' it was last loaded.
        updateCommand.Parameters.Add(Common.CreateParameter("@Original_RowVersion", DbDataType.Image, 8, "RowVersion", DataRowVersion.Original))
        dataAdapter.UpdateCommand = updateCommand

        deleteCommand.CommandText = "sp_deleteACU"
        deleteCommand.CommandType = CommandType.StoredProcedure
        ' Gives the delete procedure up to 300 seconds before the command times out.
        deleteCommand.CommandTimeout = 300
        deleteCommand.Parameters.Add(
            Common.CreateParameter(
                "@panelID",
                DbDataType.UniqueIdentifier,
                16,
                "Panel_ID",
                DataRowVersion.Original))
        ' No source column, so nothing fills this from the row; Delete sets it before each delete.
        deleteCommand.Parameters.Add(Common.CreateParameter("@principalID", DbDataType.UniqueIdentifier, 16))
        dataAdapter.DeleteCommand = deleteCommand

        Return dataAdapter

    End Function

    ''' <summary>
    ''' Looks up by the table's primary key using the panel's ID and returns Nothing when that panel
    ''' has no ACU row.
    ''' </summary>
    Public Shared Function GetACURow(panel As Valvivio.Panel) As DataRow
        Return Common.ds.Tables(tableName).Rows.Find(panel.ID)
    End Function

    ''' <summary>
    ''' Reloads one site's ACU rows. It removes local rows the server dropped, then merges only rows
    ''' the server changed since the newest local RowVersion. With keepChanges True, local edits
    ''' survive the merge.
    ''' </summary>
    Public Shared Sub Populate(
        siteID As Guid,
        Optional keepChanges As Boolean = False,
        Optional modifiedIDs As List(Of Guid) = Nothing)

        ' Returns quietly once an earlier failure has marked the database unreachable.
        If Not DbExtensions.DatabaseState.CanConnect Then
            Return
        End If

        If table.Columns.Count = 0 AndAlso Not Common.FillSchema(table) Then
            Return
        End If

        ' Clone copies the schema, including the primary key, so Rows.Find works on the scratch
        ' table.
        Dim tempTable As DataTable = Common.ds.Tables(tableName).Clone()

        ' The shared select command holds the parameter value and connection, so two concurrent
        ' Populate calls would otherwise overwrite each other's Site_ID or close each other's
        ' connection.
        SyncLock theAdapter.SelectCommand
            theAdapter.SelectCommand.Parameters("@Site_ID").Value = siteID
            Try
                theAdapter.SelectCommand.Connection.Open()
            Catch ex As Exception
                ErrorManagement.LogError(ex.ToString())
                ' Clearing the flag makes every later Populate and RefreshPanel call return early.
                DbExtensions.DatabaseState.CanConnect = False
                Return
            End Try
            Try
                theAdapter.Fill(tempTable)
            Finally
                theAdapter.SelectCommand.Connection.Close()
            End Try
        End SyncLock

        ' Deferred query, re-run on each enumeration. It joins on Original values, or Current
        ' values for added rows, so rows whose keys were edited locally still match their loaded
        ' site. Callers take ToArray before removing rows.
        Dim acuRows = From r As DataRow In Common.ds.Tables(tableName)
                      Join panelRow As DataRow
                           In Common.ds.Tables("Panel")
                          On r("Panel_ID", Common.LoadedVersion(r)) Equals _
                             panelRow("ID", Common.LoadedVersion(panelRow))
                         Where _
                             r.RowState <> DataRowState.Deleted AndAlso _
                             Equals( _
                                 panelRow("Site_ID", _
                                          Common.LoadedVersion(panelRow)), _
                                 siteID)
                         Select r

        ' Only modified panels that the server no longer returns are reported here. The removal
        ' loop below then drops them like any other missing row.
        If keepChanges AndAlso modifiedIDs IsNot Nothing AndAlso _
            modifiedIDs.Count > 0 Then

            ' loop over deleted ids that are not in the temp table
            ' as these have been deleted from the database
            ' (and merge doesn't delete these by design to allow for
            ' outdated data in clients cache)
            For Each row As DataRow In _
                acuRows.Where(
                    Function(r As DataRow) _
                        modifiedIDs.Contains(r("Panel_ID"))).ToArray()

                If tempTable.Rows.Find(
                    row("Panel_ID")) Is Nothing Then

                    ' this row represents a deleted record

                    ' create new row and fill it from pending changed row in
                    ' 'table'

                    Dim tmpRow As DataRow = _
                        Common.ds.Tables(tableName).NewRow()

                    ' Copies every column into a detached row, so event handlers keep the values
                    ' after the original row is removed below.
                    For Each column In Common.ds.Tables(tableName).Columns
                        tmpRow(column) = row(column)
                    Next

                    RaiseEvent ACURemovedFromDatabase(tmpRow)

                End If

            Next row

        End If

        SyncLock Common.ds.Tables(tableName)
        For Each row As DataRow In acuRows.ToArray()

            ' Added rows were never on the server, so their absence from the server results is
            ' expected and they are kept.
            If tempTable.Rows.Find(row("Panel_ID")) Is Nothing And row.RowState <> DataRowState.Added Then
                ' remove row if it exists on client but not on server 
                ' (i.e. has been removed on the server).
                Common.ds.Tables(tableName).Rows.Remove(row)

            End If

        Next row
        End SyncLock

        ' Example: if local rows hold 480 and 500, the maximum is 500. A server row at 520 is
        ' picked up, while one still at 500 is skipped as already current.
        Dim maxRowVersion As Long =
            Common.GetMaxRowVersion(acuRows)

        Dim changedRows As New List(Of DataRow)(
            From row As DataRow
                In tempTable
                Where TimestampOperators.Compare(row("RowVersion"), maxRowVersion) > 0)

        Dim tableToMerge As DataTable =
            Common.ds.Tables(tableName).Clone()
        Dim tableForUnchangedRows As DataTable =
            Common.ds.Tables(tableName).Clone()

        ' Iterates a copy because new rows are removed from changedRows inside the loop.
        For Each row As DataRow In changedRows.ToArray()

            Dim id As Object = row("Panel_ID")

            Dim existingRowClient As DataRow =
                acuRows.FirstOrDefault(
                    Function(x) _
                        Equals(
                            x(
                                "Panel_ID"),
                                id))

            ' A server row with no local match is new. Under keepChanges, a local row that is
            ' still Unchanged goes to a separate table so server values can overwrite it. Anything
            ' else goes to the main merge table.
            If existingRowClient Is Nothing Then

                ' New row on server so import into merge table
                tableToMerge.ImportRow(row)
                ' The row was already imported into tableToMerge above.
                changedRows.Remove(row)

            ElseIf keepChanges AndAlso _
                existingRowClient.RowState = DataRowState.Unchanged Then

                ' Unchanged row on client and on server so update
                tableForUnchangedRows.ImportRow(row)

            Else

                ' the row had been both changed on client and on server, 
                ' or just changed on server, so update
                tableToMerge.ImportRow(row)

            End If

        Next row

        ' DataTable.Merge isn't thread safe
        SyncLock Common.ds.Tables(tableName)
            If tableForUnchangedRows.Rows.Count > 0 Then
                ' Merges with preserveChanges False because these local rows had no edits, so
                ' server values simply replace them.
                Common.ds.Tables(tableName).Merge(tableForUnchangedRows, False, MissingSchemaAction.Ignore)
            End If
            If tableToMerge.Rows.Count > 0 Then
                ' With keepChanges True, locally edited rows keep their current values, while
                ' their original values still come from the server.
                Common.ds.Tables(tableName).Merge(tableToMerge, keepChanges, MissingSchemaAction.Ignore)
            End If
        End SyncLock

    End Sub

    ''' <summary>
    ''' Reloads the single ACU of one panel, using its own connection and adapter, so no lock on the
    ''' shared adapter is needed.
    ''' </summary>
    Public Shared Sub RefreshPanel(panelID As Guid, Optional keepChanges As Boolean = False)

        If Not DbExtensions.DatabaseState.CanConnect Then
            Exit Sub
        End If

        If table.Columns.Count = 0 AndAlso Not Common.FillSchema(table) Then
            Return
        End If

        Dim tempTable As DataTable = Common.ds.Tables(tableName).Clone()

        Using connection As DbConnection = Common.GetNewConnection()
            Using adapter As DbDataAdapter =
                Common.GetNewDataAdapter(
                    String.Format(
                        "SELECT * FROM {0} WHERE Panel_ID = @Panel_ID",
                        tableName),
                    connection)
                ' The parameter is created without a source column because its value is set
                ' directly on the next line.
                adapter.SelectCommand.Parameters.Add(Common.CreateParameter("@Panel_ID", DbDataType.UniqueIdentifier, 16))
                adapter.SelectCommand.Parameters("@Panel_ID").Value = panelID
                Try
                    connection.Open()
                Catch ex As Exception
                    ErrorManagement.LogError(ex.ToString())
                    DbExtensions.DatabaseState.CanConnect = False
                    Return
                End Try
                ' Both Using blocks close and dispose the connection once the fill ends or throws.
                adapter.Fill(tempTable)
            End Using
        End Using

        Dim acuRows =
            From x As DataRow In Common.ds.Tables(tableName)
            Where x.RowState <> DataRowState.Deleted AndAlso Equals( _
                x("Panel_ID"), _
                panelID)
            Select x

        ' Unlike Populate, this raises the event for any missing local row regardless of
        ' keepChanges, and it removes nothing from the table.
        For Each row As DataRow In acuRows.ToArray()
            If tempTable.Rows.Find(row("Panel_ID")) Is Nothing Then

                ' this row represents a deleted record

                ' create new row and fill it from pending changed row in
                ' 'table'

                Dim tmpRow As DataRow = _
                    Common.ds.Tables(tableName).NewRow()

                For Each column In Common.ds.Tables(tableName).Columns
                    tmpRow(column) = row(column)
                Next

                RaiseEvent ACURemovedFromDatabase(tmpRow)
            End If
        Next row

        Dim maxRowVersion As Long =
            Common.GetMaxRowVersion(acuRows)

        Dim changedRows As New List(Of DataRow)(
            From row As DataRow
                In tempTable
                Where TimestampOperators.Compare(row("RowVersion"), maxRowVersion) > 0)

        SyncLock Common.ds.Tables(tableName)
            ' DataSet.Merge of rows matches them to the ACU table by table name. An empty array
            ' changes nothing.
            Common.ds.Merge(changedRows.ToArray(), keepChanges, MissingSchemaAction.Ignore)
        End SyncLock

    End Sub

    ''' <summary>
    ''' Creates a row with Panel_ID set to the given panel, the column that GetACURow and both
    ''' refresh methods use to find it.
    ''' </summary>
    Public Shared Function Create(panelID As Guid) As DataRow
        Return Common.CreateRow(tableName, "Panel_ID", panelID)
    End Function

    ''' <summary>
    ''' The principal ID stays on the shared delete command until the next Delete overwrites it, so
    ''' the row must be deleted through this method.
    ''' </summary>
    Public Shared Sub Delete(row As DataRow)
        ' Throws InvalidCastException if the current principal is not a ValvivioPrincipal.
        theAdapter.DeleteCommand.Parameters("@principalID").Value = _
            CType(Thread.CurrentPrincipal, Global.Valvivio.ValvivioPrincipal).ID
        Common.DeleteRow(row)
    End Sub

    Public Shared Sub Save(row As DataRow, transaction As DbTransaction)
        ' Goes through the shared adapter, so the stored procedures configured above are used.
        Common.Save(row, theAdapter, transaction)
    End Sub

    Public Shared Sub Add(row As DataRow)
        ' Adds the row to the ACU table through Common.AddRow, passing False for its last
        ' argument.
        Common.AddRow(row, tableName, False)
    End Sub

    Public Shared Sub AcceptChanges(row As DataRow)
        Common.AcceptChanges(row)
    End Sub

    ''' <summary>
    ''' Handlers receive a detached copy of the vanished row, not the row held in the table.
    ''' </summary>
    Public Shared Event ACURemovedFromDatabase(row As DataRow)

End Class
End Namespace
