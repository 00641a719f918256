' Keeps the shared dataset's IORule table in step with the database for one panel, and saves,
' adds, deletes and accepts changes on its rows. A single shared adapter holds the select, insert,
' update and delete commands that every Populate and Save call uses. Populate fetches the panel's
' rules into a scratch table, then removes local rows the server no longer returns and merges in
' rows whose RowVersion is newer. It raises shared events so listeners can react to removed, added
' or locally modified rules that vanished. The two Get functions at the end query the database
' directly and leave the dataset untouched.
Imports System.Collections.ObjectModel
Imports Valvivio.Enums
Imports System.Data.Common

Namespace DAL

''' <summary>
''' Class in DBTables for storing a collection of data in a Microsoft dataset collection of type IORule
''' </summary>
Friend Class IORule

#Region " Class level variables "

    ''' <summary>
    ''' Raised by Populate once per local rule the server no longer returns, just before that row is
    ''' removed from the dataset.
    ''' </summary>
    Public Shared Event IORuleDeleted(ByVal id As Guid, ByVal e As EventArgs)
    ''' <summary>
    ''' Raised by Populate with the fetched row, not a dataset row, for each rule that is new to the
    ''' local table.
    ''' </summary>
    Public Shared Event IORuleAdded(ByVal row As DataRow, ByVal e As EventArgs)

    ''' <summary>
    ''' Carries a detached copy of a locally modified row, built before Populate removes the
    ''' original, so unsaved edits can still be read.
    ''' </summary>
    Public Shared Event ModifiedIORuleRemoved(ByVal row As DataRow)

    ''' <summary>
    ''' Shared field initializers run in source order, so this must stay above the table initializer
    ''' that reads it.
    ''' </summary>
    Private Shared ReadOnly tableName As String = "IORule"
    ''' <summary>
    ''' Built once for the whole class; Populate and both Save overloads share this one adapter and
    ''' its command objects.
    ''' </summary>
    Private Shared ReadOnly theAdapter As DbDataAdapter = CreateIORuleDataAdapter()
    Private Shared ReadOnly table As DataTable = Common.CreateTableAndFillSchema(tableName)

#End Region

    Private Shared Function CreateIORuleDataAdapter() As DbDataAdapter
        Dim RetVal As DbDataAdapter = GetNewDataAdapter()
        Dim selectCommand As DbCommand = GetNewCommand()
        Dim insertCommand As DbCommand = GetNewCommand()
        Dim updateCommand As DbCommand = GetNewCommand()
        Dim deleteCommand As DbCommand = GetNewCommand()
        ' 
        ' selectCommand
        ' 
        selectCommand.CommandText = "SELECT IORule.* FROM IORule INNER JOIN Panel ON Panel.ID = IORule.OutputPanel_ID INNER JOIN ValvivioPrincipalWorkingSites KPS ON Panel.Site_ID = KPS.Site_ID WHERE KPS.ValvivioPrincipal_ID = @ValvivioPrincipal_ID AND KPS.Session_ID = @Session_ID AND Panel_ID = @Panel_ID "
        ' Only the select command gets its own connection here; Populate opens and closes it
        ' around each Fill.
        selectCommand.Connection = GetNewConnection()
        ' The query only returns rules on panels at sites recorded for the current principal and
        ' session, joined through OutputPanel_ID.
        selectCommand.Parameters.Add(CreateParameter("@Panel_ID", DbDataType.UniqueIdentifier, 16, "Panel_ID", DataRowVersion.Current, False, ParameterDirection.Input))
        selectCommand.Parameters.Add(CreateParameter("@ValvivioPrincipal_ID", DbDataType.UniqueIdentifier, 16, "ValvivioPrincipal_ID", DataRowVersion.Current, False, ParameterDirection.Input))
        selectCommand.Parameters.Add(CreateParameter("@Session_ID", DbDataType.UniqueIdentifier, 16, "Session_ID", DataRowVersion.Current, False, ParameterDirection.Input))

        RetVal.SelectCommand = selectCommand
        ' 
        ' insertCommand
        ' 
        insertCommand.CommandText = "InsertIORule"
        insertCommand.CommandType = CommandType.StoredProcedure
        insertCommand.Parameters.Add(CreateParameter("@ID", DbDataType.UniqueIdentifier, 16, "ID", DataRowVersion.Current, False, ParameterDirection.Input))
        insertCommand.Parameters.Add(CreateParameter("@Panel_ID", DbDataType.UniqueIdentifier, 16, "Panel_ID", DataRowVersion.Current, False, ParameterDirection.Input))
        insertCommand.Parameters.Add(CreateParameter("@Input_ID", DbDataType.UniqueIdentifier, 16, "Input_ID", DataRowVersion.Current, False, ParameterDirection.Input))
        insertCommand.Parameters.Add(CreateParameter("@Output_ID", DbDataType.UniqueIdentifier, 16, "Output_ID", DataRowVersion.Current, False, ParameterDirection.Input))
        insertCommand.Parameters.Add(CreateParameter("@OutputPanel_ID", DbDataType.UniqueIdentifier, 16, "OutputPanel_ID", DataRowVersion.Current, False, ParameterDirection.Input))
        insertCommand.Parameters.Add(CreateParameter("@SecurityLevel", DbDataType.Int, 4, "SecurityLevel", DataRowVersion.Current, False, ParameterDirection.Input))
        insertCommand.Parameters.Add(CreateParameter("@LastUpdate", DbDataType.DateTime, 8, "LastUpdate", DataRowVersion.Current, False, ParameterDirection.Input))
        insertCommand.Parameters.Add(CreateParameter("@LastUpdateBy", DbDataType.UniqueIdentifier, 16, "LastUpdateBy", DataRowVersion.Current, False, ParameterDirection.Input))

        RetVal.InsertCommand = insertCommand
        ' 
        ' updateCommand
        ' 
        updateCommand.CommandText = "UpdateIORule"
        updateCommand.CommandType = CommandType.StoredProcedure
        updateCommand.Parameters.Add(CreateParameter("@Panel_ID", DbDataType.UniqueIdentifier, 16, "Panel_ID", DataRowVersion.Current, False, ParameterDirection.Input))
        updateCommand.Parameters.Add(CreateParameter("@Input_ID", DbDataType.UniqueIdentifier, 16, "Input_ID", DataRowVersion.Current, False, ParameterDirection.Input))
        updateCommand.Parameters.Add(CreateParameter("@OutputPanel_ID", DbDataType.UniqueIdentifier, 16, "OutputPanel_ID", DataRowVersion.Current, False, ParameterDirection.Input))
        updateCommand.Parameters.Add(CreateParameter("@Output_ID", DbDataType.UniqueIdentifier, 16, "Output_ID", DataRowVersion.Current, False, ParameterDirection.Input))
        updateCommand.Parameters.Add(CreateParameter("@SecurityLevel", DbDataType.Int, 4, "SecurityLevel", DataRowVersion.Current, False, ParameterDirection.Input))
        updateCommand.Parameters.Add(CreateParameter("@LastUpdate", DbDataType.DateTime, 8, "LastUpdate", DataRowVersion.Current, False, ParameterDirection.Input))
        updateCommand.Parameters.Add(CreateParameter("@LastUpdateBy", DbDataType.UniqueIdentifier, 16, "LastUpdateBy", DataRowVersion.Current, False, ParameterDirection.Input))
        ' Update matches on the ID and RowVersion loaded from the database, not on any edited
        ' values.
        updateCommand.Parameters.Add(CreateParameter("@Original_ID", DbDataType.UniqueIdentifier, 16, "ID", DataRowVersion.Original, False, ParameterDirection.Input))
        updateCommand.Parameters.Add(CreateParameter("@Original_RowVersion", DbDataType.Image, 8, "RowVersion", DataRowVersion.Original, False, ParameterDirection.Input))

        RetVal.UpdateCommand = updateCommand
        ' 
        ' deleteCommand
        ' 
        deleteCommand.CommandText = "DELETE FROM IORule WHERE ID = @Original_ID"
        ' Delete matches on ID alone; no row version is passed.
        deleteCommand.Parameters.Add(CreateParameter("@Original_ID", DbDataType.UniqueIdentifier, 16, "ID", DataRowVersion.Original, False, ParameterDirection.Input))

        RetVal.DeleteCommand = deleteCommand

        Return RetVal
    End Function

#Region " Populate Function "

    ''' <summary>
    ''' keepChanges protects unsaved local edits from being overwritten. modifiedIDs lets callers
    ''' pass extra IDs to treat as modified, and the list is extended in place.
    ''' </summary>
    Public Shared Sub Populate(ByVal acuID As Guid, Optional ByVal keepChanges As Boolean = False, Optional ByVal modifiedIDs As List(Of Guid) = Nothing)
        ' Once a failed open clears CanConnect, every later Populate returns here without touching
        ' the table.
        If Not DatabaseState.CanConnect Then Exit Sub
        If table.Columns.Count = 0 Then
            If Not FillSchema(table) Then
                Exit Sub
            End If
        End If
        ' The clone copies the dataset table's schema and primary key, which the Rows.Find calls
        ' below depend on.
        Dim tempTable As DataTable = ds.Tables(tableName).Clone
        ' The shared select command's parameter values are set and then used by Fill, so this lock
        ' stops two threads from interleaving those steps.
        SyncLock theAdapter.SelectCommand
            theAdapter.SelectCommand.Parameters("@Panel_ID").Value = acuID
            ' DirectCast throws if the thread principal is not a ValvivioPrincipal, so Populate
            ' must run under a signed-in principal.
            theAdapter.SelectCommand.Parameters("@ValvivioPrincipal_ID").Value = DirectCast(Threading.Thread.CurrentPrincipal, Global.Valvivio.ValvivioPrincipal).ID
            theAdapter.SelectCommand.Parameters("@Session_ID").Value = DirectCast(Threading.Thread.CurrentPrincipal, Global.Valvivio.ValvivioPrincipal).SessionID
            Try
                ' On open failure the error is logged, the database is marked unreachable and the
                ' local table is left as it was.
                theAdapter.SelectCommand.Connection.Open()
            Catch ex As Exception
                ErrorManagement.LogError(ex.ToString())
                DatabaseState.CanConnect = False
                Exit Sub
            End Try
            Try
                theAdapter.Fill(tempTable)
            Finally
                theAdapter.SelectCommand.Connection.Close()
            End Try
        End SyncLock

        ' This query is deferred and runs again each time it is enumerated, so later uses see rows
        ' removed by the delete loop.
        Dim rows = From r As DataRow In ds.Tables(tableName) _
                               Where (r.RowState <> DataRowState.Deleted) AndAlso _
                                     Equals(r("Panel_ID"), acuID)

        ' Only rows that are modified and not already listed are added, so an ID is never listed
        ' twice.
        If keepChanges Then
            If modifiedIDs Is Nothing Then
                modifiedIDs = New System.Collections.Generic.List(Of Guid)
            End If
            modifiedIDs.AddRange((From r As DataRow In rows _
                                   Where r.RowState = DataRowState.Modified _
                                     And Not modifiedIDs.Contains(r("ID"))).Select(Function(r)
                                                                                       Return DirectCast(r("ID"), Guid)
                                                                                   End Function))
        End If

        If keepChanges AndAlso modifiedIDs IsNot Nothing AndAlso modifiedIDs.Count > 0 Then
            For Each row As DataRow In (From r As DataRow In rows _
                                   Where modifiedIDs.Contains(r("ID"))).ToArray
                ' For example, if a modified rule B is missing from the server result, listeners
                ' get a copy of B here, and the next loop removes B itself.
                If tempTable.Rows.Find(row("ID")) Is Nothing Then
                    Dim newRow As DataRow = ds.Tables(tableName).NewRow
                    For Each col In ds.Tables(tableName).Columns
                        newRow(col) = row(col)
                    Next
                    RaiseEvent ModifiedIORuleRemoved(newRow)
                End If
            Next
        End If

        ' ToArray takes a snapshot first, because removing rows from the table while the live
        ' query enumerates it would fail.
        For Each row As DataRow In rows.ToArray
            ' Rows that are Added exist only locally and are not yet saved, so their absence from
            ' the server result does not remove them.
            If (tempTable.Rows.Find(row("ID")) Is Nothing) And (row.RowState <> DataRowState.Added) Then
                RaiseEvent IORuleDeleted(row("ID"), New EventArgs)
                SyncLock ds.Tables(tableName)
                ds.Tables(tableName).Rows.Remove(row)
                End SyncLock
            End If
        Next

        ' This runs after the removals, so the maximum only covers surviving local rows.
        Dim maxRowVersion As Long = Common.GetMaxRowVersion(rows)

        ' Only fetched rows newer than anything held locally are kept. For example, with a local
        ' maximum of 500, fetched versions 480 and 520 keep only 520.
        Dim tempRows As New System.Collections.Generic.List(Of DataRow)((From r As DataRow In tempTable
                               Where TimestampOperators.Compare(r("RowVersion"), maxRowVersion) > 0))

        Dim addedRows = ds.Tables(tableName).Clone
        Dim existingRows = ds.Tables(tableName).Clone

        For Each row As DataRow In tempRows.ToArray
            Dim rowID As Object = row("ID")
            ' Local rows are matched by ID against the filtered table.
            Dim existingRow As DataRow = rows.FirstOrDefault(Function(x) Equals(x("ID"), rowID))
            If existingRow Is Nothing Then
                RaiseEvent IORuleAdded(row, New EventArgs)
                addedRows.ImportRow(row)
                tempRows.Remove(row)
            ElseIf keepChanges AndAlso existingRow.RowState = DataRowState.Unchanged Then
                existingRows.ImportRow(row)
            Else
                ' A modified local row, or any row when keepChanges is False, goes through the
                ' second merge. There, preserveChanges equal to keepChanges keeps local current
                ' values and only refreshes their originals.
                addedRows.ImportRow(row)
            End If
        Next
        SyncLock ds.Tables(tableName)
            ' Merge writes into the shared table, so it is locked as the delete loop does.
            If existingRows.Rows.Count > 0 Then ds.Tables(tableName).Merge(existingRows, False, MissingSchemaAction.Ignore)
            If addedRows.Rows.Count > 0 Then ds.Tables(tableName).Merge(addedRows, keepChanges, MissingSchemaAction.Ignore)
        End SyncLock
    End Sub

#End Region

#Region " GetMaxRowVersion Function "

    ''' <summary>
    ''' Reads the highest RowVersion held for the panel, using the same helper that Populate uses on
    ''' its filtered rows.
    ''' </summary>
    Public Shared Function GetMaxRowVersion(ByVal panelID As Guid) As Long
        Return Common.GetMaxRowVersion(tableName, "Panel_ID", panelID)
    End Function

#End Region
#Region " Get Function "

    ''' <summary>
    ''' Refreshes the panel's rules from the database first, then wraps every non-deleted row for
    ''' that panel in a Valvivio.IORule. The query runs when the collection copies it.
    ''' </summary>
    Public Shared Function GetIORules(ByVal panel As Valvivio.ACU) As ObservableCollection(Of Valvivio.IORule)
        Populate(panel.ID)
        Dim IORules = From row As DataRow In ds.Tables(tableName) _
                      Where (row.RowState <> DataRowState.Deleted) AndAlso _
                            Equals(row("Panel_ID"), panel.ID) _
                      Select New Valvivio.IORule(row, panel)

        Return New ObservableCollection(Of Valvivio.IORule)(IORules)

    End Function

#End Region

#Region " Create Function "

    ''' <summary>
    ''' Returns a new row for the IORule table; Add puts it into the dataset.
    ''' </summary>
    Public Shared Function Create() As DataRow
        Return CreateRow(tableName)
    End Function

#End Region

#Region " Delete Sub "

    Public Shared Sub Delete(ByVal row As DataRow)
        DeleteRow(row)
    End Sub

#End Region

#Region " Save Sub "

    ''' <summary>
    ''' Both overloads push changes through the shared adapter within the caller's transaction.
    ''' AcceptChanges is a separate call.
    ''' </summary>
    Public Shared Sub Save(ByVal row As DataRow, ByVal transaction As DbTransaction)
        Common.Save(row, theAdapter, transaction)
    End Sub

    Public Shared Sub Save(ByVal rows As DataRow(), ByVal transaction As DbTransaction)
        Common.Save(rows, theAdapter, transaction)
    End Sub

#End Region

#Region " Add Sub "

    Public Shared Sub Add(ByVal row As DataRow)
        AddRow(row, tableName)
    End Sub

#End Region

#Region " AcceptChanges Subs "

    Public Shared Sub AcceptChanges(ByVal row As DataRow)
        Common.AcceptChanges(row)
    End Sub

    Public Shared Sub AcceptChanges(ByVal rows As DataRow())
        Common.AcceptChanges(rows)
    End Sub

#End Region

    ''' <summary>
    ''' Returns the IDs of every rule stored for the panel, read straight from the database. There
    ''' is no principal or session filter, and the dataset is not used. A connection failure gives
    ''' the same empty collection as a panel with no rules.
    ''' </summary>
    Public Shared Function GetDBCountForPanel(ByVal Panel_ID As Guid) As ObservableCollection(Of System.Guid)
        Dim errorDt As New DataTable
        Using cnn As DbConnection = GetNewConnection()
            If Not OpenConnection(cnn) Then
                Return New ObservableCollection(Of System.Guid)
            End If
            Using cmd As DbCommand = GetNewCommand("SELECT ID FROM IORule WHERE Panel_ID = @Panel_ID", cnn)
                cmd.Parameters.Add(CreateParameterWithValue("@Panel_ID", DbDataType.UniqueIdentifier, Panel_ID))
                Using adp As DbDataAdapter = GetNewDataAdapter(cmd)
                    adp.Fill(errorDt)
                End Using
            End Using
        End Using
        Return New ObservableCollection(Of System.Guid)(From r As DataRow In errorDt Select DirectCast(r("ID"), System.Guid))
    End Function

    ''' <summary>
    ''' Fills a table from the IORulePanelInformation stored procedure. On connection failure it
    ''' returns an empty table with no columns.
    ''' </summary>
    Public Shared Function GetPackageInformation(ByVal Panel_ID As Guid) As DataTable
        Dim errorDt As New DataTable
        Using cnn As DbConnection = GetNewConnection()
            If Not OpenConnection(cnn) Then
                Return errorDt
            End If
            Using cmd As DbCommand = GetNewCommand("[IORulePanelInformation]", cnn)
                cmd.CommandType = System.Data.CommandType.StoredProcedure
                cmd.Parameters.Add(CreateParameterWithValue("@Panel_ID", DbDataType.UniqueIdentifier, Panel_ID))
                Using adp As DbDataAdapter = GetNewDataAdapter(cmd)
                    adp.Fill(errorDt)
                End Using
            End Using
        End Using
        Return errorDt
    End Function

End Class

End Namespace
