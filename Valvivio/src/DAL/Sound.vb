' Keeps the shared dataset's Sound table for one site in step with the database, using one shared
' adapter whose select query filters by site and whose insert, update and delete commands call
' stored procedures. Populate fetches a site's rows into an empty clone under a lock, drops local
' rows the database no longer has, and merges rows whose RowVersion is above the highest one held
' locally. Events report rows that were added, deleted, or deleted while edited locally. GetSounds
' refreshes through Populate before wrapping rows, and the other methods pass this table name and
' adapter to shared helpers.
Option Explicit On

Imports Valvivio.Enums
Imports System.Data.Common
Imports System.Data.SqlClient
Imports System.Collections.Generic

Namespace DAL
Friend Class Sound
    Private Shared tableName As String = "Sound"

    ''' <summary>
    ''' Shared fields initialise in declaration order, so tableName must stay above table, whose
    ''' initialiser reads it.
    ''' </summary>
    Private Shared theAdapter As DbDataAdapter = CreateDataAdapter()
    Private Shared table As DataTable = CreateTableAndFillSchema(tableName)

    Private Shared Function CreateDataAdapter() As DbDataAdapter
        Dim theAdapter As DbDataAdapter = GetNewDataAdapter

        Dim selectCommand As DbCommand = GetNewCommand
        Dim insertCommand As DbCommand = GetNewCommand
        Dim updateCommand As DbCommand = GetNewCommand
        Dim deleteCommand As DbCommand = GetNewCommand

        selectCommand.CommandText = "SELECT * FROM Sound WHERE Site_ID = @Site_ID ORDER BY Name"
        selectCommand.Connection = GetNewConnection

        ' Only the parameter's shape is set here; Populate assigns its value before each fill.
        selectCommand.Parameters.Add(CreateParameter("@Site_ID", DbDataType.UniqueIdentifier, 16, "Site_ID", DataRowVersion.Current, False, ParameterDirection.Input))


        theAdapter.SelectCommand = selectCommand

        insertCommand.CommandText = "InsertSound"
        insertCommand.CommandType = CommandType.StoredProcedure

        ' The client supplies the ID, so new rows need their GUID set before saving.
        insertCommand.Parameters.Add(CreateParameter("@ID", DbDataType.UniqueIdentifier, 16, "ID", DataRowVersion.Current, False, ParameterDirection.Input))
        insertCommand.Parameters.Add(CreateParameter("@Name", DbDataType.NVarChar, 50, "Name", DataRowVersion.Current, False, ParameterDirection.Input))
        insertCommand.Parameters.Add(CreateParameter("@Contents", DbDataType.Image, -1, "Contents", DataRowVersion.Current, False, ParameterDirection.Input))
        insertCommand.Parameters.Add(CreateParameter("@Site_ID", DbDataType.UniqueIdentifier, 16, "Site_ID", DataRowVersion.Current, False, ParameterDirection.Input))
        insertCommand.Parameters.Add(CreateParameter("@SecurityLevel", DbDataType.Int, 4, "SecurityLevel", DataRowVersion.Current, False, ParameterDirection.Input))
        insertCommand.Parameters.Add(CreateParameter("@LastUpdate", DbDataType.DateTime, 8, "LastUpdate", DataRowVersion.Current, False, ParameterDirection.Input))
        insertCommand.Parameters.Add(CreateParameter("@LastUpdateBy", DbDataType.UniqueIdentifier, 16, "LastUpdateBy", DataRowVersion.Current, False, ParameterDirection.Input))

        theAdapter.InsertCommand = insertCommand

        updateCommand.CommandText = "UpdateSound"
        updateCommand.CommandType = CommandType.StoredProcedure

        updateCommand.Parameters.Add(CreateParameter("@Name", DbDataType.NVarChar, 50, "Name", DataRowVersion.Current, False, ParameterDirection.Input))
        updateCommand.Parameters.Add(CreateParameter("@Contents", DbDataType.Image, -1, "Contents", DataRowVersion.Current, False, ParameterDirection.Input))
        updateCommand.Parameters.Add(CreateParameter("@Site_ID", DbDataType.UniqueIdentifier, 16, "Site_ID", DataRowVersion.Current, False, ParameterDirection.Input))
        updateCommand.Parameters.Add(CreateParameter("@SecurityLevel", DbDataType.Int, 4, "SecurityLevel", DataRowVersion.Current, False, ParameterDirection.Input))
        updateCommand.Parameters.Add(CreateParameter("@LastUpdate", DbDataType.DateTime, 8, "LastUpdate", DataRowVersion.Current, False, ParameterDirection.Input))
        updateCommand.Parameters.Add(CreateParameter("@LastUpdateBy", DbDataType.UniqueIdentifier, 16, "LastUpdateBy", DataRowVersion.Current, False, ParameterDirection.Input))

        ' The update targets the row by the ID and RowVersion values it had when loaded, not by
        ' its current values.
        updateCommand.Parameters.Add(CreateParameter("@Original_ID", DbDataType.UniqueIdentifier, 16, "ID", DataRowVersion.Original, False, ParameterDirection.Input))
        updateCommand.Parameters.Add(CreateParameter("@Original_RowVersion", DbDataType.Image, 8, "RowVersion", DataRowVersion.Original, False, ParameterDirection.Input))

        theAdapter.UpdateCommand = updateCommand

        deleteCommand.CommandText = "sp_deleteSound"
        deleteCommand.CommandType = CommandType.StoredProcedure

        ' Uses the Original version because a deleted DataRow has no Current version to read.
        deleteCommand.Parameters.Add(CreateParameter("@soundID", DbDataType.UniqueIdentifier, 16, "ID", DataRowVersion.Original, False, ParameterDirection.Input))

        theAdapter.DeleteCommand = deleteCommand

        Return theAdapter
    End Function


    Public Shared Sub Populate(ByVal siteID As System.Guid, Optional ByVal keepChanges As Boolean = False, Optional ByVal modifiedIDs As List(Of System.Guid) = Nothing)
        ' When the database is marked unreachable, nothing is refreshed and the cached rows stay
        ' as they are.
        If Not DatabaseState.CanConnect Then
            Exit Sub
        End If

        ' The schema is loaded on demand if it is still missing, and without it nothing can be
        ' compared.
        If table.Columns.Count = 0 Then
            If Not FillSchema(table) Then
                Exit Sub
            End If
        End If

        ' The clone has the table's schema but no rows, so Rows.Find below looks only at freshly
        ' fetched data.
        Dim originalTable As DataTable = ds.Tables(tableName).Clone

        ' The command, its parameter and its connection are shared, so concurrent calls are
        ' serialised on the command object.
        SyncLock theAdapter.SelectCommand

            theAdapter.SelectCommand.Parameters("@Site_ID").Value = siteID

            Try
                theAdapter.SelectCommand.Connection.Open()
            Catch ex As Exception
                ' The unreachable flag makes later Populate and IsAssigned calls skip the database
                ' until something resets it.
                LogError(ex.ToString)
                ' Unable to connect to the database
                DatabaseState.CanConnect = False
                Exit Sub
            End Try
            Try
                theAdapter.Fill(originalTable)
            Finally
                ' The connection is closed even if Fill throws, and the exception still goes to
                ' the caller.
                theAdapter.SelectCommand.Connection.Close()
            End Try

        End SyncLock


        Dim rows As IEnumerable(Of DataRow)
        ' This query is lazy and runs again on every enumeration, so later uses see rows removed
        ' below; ToArray takes a snapshot before the table is modified.
        rows = ds.Tables(tableName).AsEnumerable.Where(Function(row) row.RowState <> DataRowState.Deleted AndAlso Object.Equals(row("Site_ID"), siteID)).Select(Function(row) row)


        ' A locally edited row whose database copy is gone is copied into a detached row before
        ' the loop below removes it, so handlers still get its values.
        If keepChanges AndAlso modifiedIDs IsNot Nothing AndAlso modifiedIDs.Count > 0 Then
            For Each row As DataRow In rows.Where(Function(r) modifiedIDs.Contains(CType(r("ID"), System.Guid))).ToArray
                Dim foundRow As DataRow = originalTable.Rows.Find(row("ID"))

                If foundRow Is Nothing Then
                    ' The row has been removed from the database
                    Dim modifiedRow As DataRow = ds.Tables(tableName).NewRow
                    For Each column As DataColumn In ds.Tables(tableName).Columns
                        modifiedRow(column) = row(column)
                    Next
                    RaiseEvent ModifiedRowDeletedEvent(modifiedRow)
                End If

            Next
        End If

        For Each row As DataRow In rows.ToArray
            Dim foundRow As DataRow = originalTable.Rows.Find(row("ID"))

            ' Rows still in the Added state have never been saved, so it is expected that the
            ' database lacks them and they are kept.
            If foundRow Is Nothing And row.RowState <> DataRowState.Added Then
                ' The row has been removed from the database
                RaiseEvent RowDeletedEvent(CType(row("ID"), System.Guid), New System.EventArgs)
                SyncLock ds.Tables(tableName)
                ds.Tables(tableName).Rows.Remove(row)
                End SyncLock
            End If
        Next

        ' This is computed after removals, so only rows still present count. For example, with a
        ' local maximum of 1000, fetched rows at 998 and 1005 yield only the 1005 row.
        Dim rowVersion As Long = Common.GetMaxRowVersion(rows)

        Dim rowChanges As New List(Of DataRow)(From r In originalTable Where TimestampOperators.Compare(r("RowVersion"), rowVersion) > 0)

        ' Rows that have not changed locally are merged without preserving changes.
        Dim unchangedRows As New List(Of DataRow)

        ' ToArray is needed because rowChanges is modified inside the loop.
        For Each row As DataRow In rowChanges.ToArray
            Dim id As System.Guid = CType(row("ID"), System.Guid)
            Dim foundRow As DataRow = rows.FirstOrDefault(Function(x) Object.Equals(x("ID"), id))
            ' A fetched row with no local match is reported as added before the merge brings it
            ' in.
            If foundRow Is Nothing Then
                RaiseEvent RowAddedEvent(row, New System.EventArgs)
            ElseIf keepChanges AndAlso foundRow.RowState = DataRowState.Unchanged Then
                unchangedRows.Add(row)
                rowChanges.Remove(row)
            End If
        Next

        ' Merging under the table lock keeps it from interleaving with the removals above on other
        ' threads.
        SyncLock ds.Tables(tableName)
            If unchangedRows.Count > 0 Then
                ds.Merge(unchangedRows.ToArray, False, System.Data.MissingSchemaAction.Ignore)
            End If
            If rowChanges.Count > 0 Then
                ds.Merge(rowChanges.ToArray, keepChanges, System.Data.MissingSchemaAction.Ignore)
            End If
        End SyncLock

    End Sub

    Public Shared Shadows Event RowAddedEvent(ByVal row As System.Data.DataRow, ByVal e As System.EventArgs)
    Public Shared Shadows Event RowDeletedEvent(ByVal id As System.Guid, ByVal e As System.EventArgs)
    Public Shared Shadows Event ModifiedRowDeletedEvent(ByVal row As System.Data.DataRow)

#Region " Methods "

    ''' <summary>
    ''' If Populate returned early because the database is unreachable, the rows already cached for
    ''' the site are still returned.
    ''' </summary>
    Public Shared Function GetSounds(ByVal site As Valvivio.Site) As IEnumerable(Of Valvivio.Sound)
        Populate(site.ID)
        If table.Columns.Count = 0 Then
            Return Enumerable.Empty(Of Valvivio.Sound)()
        Else
            ' Each enumeration of the result builds new Sound wrappers from the current table
            ' contents.
            Return ds.Tables(tableName).AsEnumerable.Where(Function(row) row.RowState <> DataRowState.Deleted AndAlso row.Field(Of Guid)("Site_ID") = site.ID).Select(Function(row) New Valvivio.Sound(row, site))
        End If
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

    Public Shared Sub Save(ByVal row As DataRow, ByVal transaction As DbTransaction)
        Common.Save(row, theAdapter, transaction)
    End Sub

    Public Shared Sub Save(ByVal rows() As DataRow, ByVal transaction As DbTransaction)
        Common.Save(rows, theAdapter, transaction)
    End Sub

    Public Shared Sub AcceptChanges(ByVal row As DataRow)
        Common.AcceptChanges(row)
    End Sub

    Public Shared Sub AcceptChanges(ByVal rows() As DataRow)
        Common.AcceptChanges(rows)
    End Sub

    ''' <summary>
    ''' Relies on the table's primary key, as Populate's lookups do, and returns Nothing when no row
    ''' has that ID.
    ''' </summary>
    Public Shared Function Find(ByVal ID As System.Guid) As DataRow
        Return ds.Tables(tableName).Rows.Find(ID)
    End Function

    Public Shared Function GetMaxRowVersion(ByVal siteID As System.Guid) As Long
        Return Common.GetMaxRowVersion(tableName, "Site_ID", siteID)
    End Function

    ''' <summary>
    ''' Returns True when any Priority or ViewFilter row references the sound. A failed open also
    ''' returns False, so False does not always mean the sound is unused.
    ''' </summary>
    Public Shared Function IsAssigned(ByVal ID As Guid) As Boolean

        Using connection As DbConnection = GetNewConnection
            Using command As DbCommand = GetNewCommand
                ' Only existence matters, so UNION merging duplicates has no effect on the result.
                command.CommandText = "SELECT ID FROM Priority WHERE Sound_ID = @ID UNION SELECT ID FROM ViewFilter WHERE Sound_ID = @ID"
                command.Connection = connection

                command.Parameters.Add(CreateParameterWithValue("@ID", DbDataType.UniqueIdentifier, 16, ID))
                Try
                    connection.Open()
                Catch ex As Exception
                    LogError(ex.ToString)
                    DatabaseState.CanConnect = False
                    Return False
                End Try
                ' HasRows answers the question without reading any row, and the nested Using
                ' blocks close the reader before the connection.
                Using reader As DbDataReader = command.ExecuteReader()
                    If reader.HasRows Then
                        Return True
                    Else
                        Return False
                    End If
                End Using
            End Using
        End Using
    End Function

#End Region


End Class
End Namespace
