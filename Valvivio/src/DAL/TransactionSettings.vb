' Keeps a shared in-memory table of transaction settings in step with the database, one site at a
' time, and offers lookups and saves over it. One adapter is built when the class is first used
' and shared by every method. Populate runs its select into a clone of the cached table, removes
' local rows the server no longer has, raises events for removed and new rows, and merges server
' rows newer than the local maximum row version. The read methods build objects from that shared
' table. Save adds new detached rows to the table, then hands them with the adapter and the
' caller's transaction to Common.Save.
Imports System.Data.SqlClient
Imports System.Data.Common
Imports Valvivio.Interfaces
Imports Valvivio.Enums
Imports Valvivio.Devices

Namespace DAL
    Friend Class TransactionSettings

        ''' <summary>
        ''' Key for the shared dataset table, and the name passed to the schema, row-creation and
        ''' max-row-version helpers.
        ''' </summary>
        Private Shared tableName As String = "TransactionSettings"


        Private Shared theAdapter As DbDataAdapter = CreateDataAdapter()
        ''' <summary>
        ''' Only its column count is read here: zero means the schema is not known yet, and Populate
        ''' and GetTransactionSettings then return early.
        ''' </summary>
        Private Shared table As DataTable = Common.CreateTableAndFillSchema(tableName)

        ''' <summary>
        ''' Each parameter is bound to a source column and a row version, so the adapter takes its
        ''' values from the row being saved rather than from values set by hand.
        ''' </summary>
        Private Shared Function CreateDataAdapter() As DbDataAdapter

            'Get new data adapter and commands
            Dim anAdapter As DbDataAdapter = Common.GetNewDataAdapter

            'Select
            Dim selectTransactionSettingsCommand As DbCommand = Common.GetNewCommand
            selectTransactionSettingsCommand.CommandText = "SELECT * FROM TransactionSettings WHERE Site_ID = @Site_ID ORDER BY Name"
            ' Only the select command gets a connection here; Populate opens and closes it around
            ' each fill.
            selectTransactionSettingsCommand.Connection = Common.GetNewConnection
            selectTransactionSettingsCommand.Parameters.Add(Common.CreateParameter("@Site_ID", DbDataType.UniqueIdentifier, 16, "Site_ID", DataRowVersion.Current, False, ParameterDirection.Input))
            anAdapter.SelectCommand = selectTransactionSettingsCommand

            'Insert
            Dim insertTransactionSettingsCommand As DbCommand = Common.GetNewCommand
            ' Each insert parameter takes the Current value of the column of the same name,
            ' including the client-side ID.
            insertTransactionSettingsCommand.CommandText = "InsertTransactionSettings"
            insertTransactionSettingsCommand.CommandType = CommandType.StoredProcedure
            insertTransactionSettingsCommand.Parameters.Add(Common.CreateParameter("@ID", DbDataType.UniqueIdentifier, 16, "ID", DataRowVersion.Current, False, ParameterDirection.Input))
            insertTransactionSettingsCommand.Parameters.Add(Common.CreateParameter("@Name", DbDataType.NVarChar, 50, "Name", DataRowVersion.Current, False, ParameterDirection.Input))
            insertTransactionSettingsCommand.Parameters.Add(Common.CreateParameter("@Site_ID", DbDataType.UniqueIdentifier, 16, "Site_ID", DataRowVersion.Current, False, ParameterDirection.Input))
            insertTransactionSettingsCommand.Parameters.Add(Common.CreateParameter("@Active", DbDataType.Bit, 1, "Active", DataRowVersion.Current, False, ParameterDirection.Input))
            insertTransactionSettingsCommand.Parameters.Add(Common.CreateParameter("@SecurityLevel", DbDataType.Int, 4, "SecurityLevel", DataRowVersion.Current, False, ParameterDirection.Input))
            insertTransactionSettingsCommand.Parameters.Add(Common.CreateParameter("@LastUpdate", DbDataType.DateTime, 8, "LastUpdate", DataRowVersion.Current, False, ParameterDirection.Input))
            insertTransactionSettingsCommand.Parameters.Add(Common.CreateParameter("@LastUpdateBy", DbDataType.UniqueIdentifier, 16, "LastUpdateBy", DataRowVersion.Current, False, ParameterDirection.Input))
            anAdapter.InsertCommand = insertTransactionSettingsCommand

            'Update
            Dim updateTransactionSettingsCommand As DbCommand = Common.GetNewCommand
            updateTransactionSettingsCommand.CommandText = "UpdateTransactionSettings"
            updateTransactionSettingsCommand.CommandType = CommandType.StoredProcedure
            updateTransactionSettingsCommand.Parameters.Add(Common.CreateParameter("@Name", DbDataType.NVarChar, 50, "Name", DataRowVersion.Current, False, ParameterDirection.Input))
            updateTransactionSettingsCommand.Parameters.Add(Common.CreateParameter("@Site_ID", DbDataType.UniqueIdentifier, 16, "Site_ID", DataRowVersion.Current, False, ParameterDirection.Input))
            updateTransactionSettingsCommand.Parameters.Add(Common.CreateParameter("@Active", DbDataType.Bit, 1, "Active", DataRowVersion.Current, False, ParameterDirection.Input))
            updateTransactionSettingsCommand.Parameters.Add(Common.CreateParameter("@SecurityLevel", DbDataType.Int, 4, "SecurityLevel", DataRowVersion.Current, False, ParameterDirection.Input))
            updateTransactionSettingsCommand.Parameters.Add(Common.CreateParameter("@LastUpdate", DbDataType.DateTime, 8, "LastUpdate", DataRowVersion.Current, False, ParameterDirection.Input))
            updateTransactionSettingsCommand.Parameters.Add(Common.CreateParameter("@LastUpdateBy", DbDataType.UniqueIdentifier, 16, "LastUpdateBy", DataRowVersion.Current, False, ParameterDirection.Input))
            ' The key and row version sent are the Original values, i.e. those the row had when
            ' last loaded or accepted, not any local edits.
            updateTransactionSettingsCommand.Parameters.Add(Common.CreateParameter("@Original_ID", DbDataType.UniqueIdentifier, 16, "ID", DataRowVersion.Original, False, ParameterDirection.Input))
            updateTransactionSettingsCommand.Parameters.Add(Common.CreateParameter("@Original_RowVersion", DbDataType.Image, 8, "RowVersion", DataRowVersion.Original, False, ParameterDirection.Input))
            anAdapter.UpdateCommand = updateTransactionSettingsCommand

            'Delete
            Dim deleteCommand As DbCommand = Common.GetNewCommand
            deleteCommand.CommandText = "sp_deleteTransactionSettings"
            deleteCommand.CommandType = CommandType.StoredProcedure
            ' Only the delete command raises its timeout, to 300 seconds.
            deleteCommand.CommandTimeout = 300
            ' Only the Original ID is passed, since a row in the Deleted state has no Current
            ' version to read.
            deleteCommand.Parameters.Add(Common.CreateParameter("@transactionSettingsID", DbDataType.UniqueIdentifier, 16, "ID", DataRowVersion.Original, False, ParameterDirection.Input))
            anAdapter.DeleteCommand = deleteCommand

            'Return filled DataAdapter
            Return anAdapter

        End Function

        ''' <summary>
        ''' fills table and dataset object
        ''' </summary>
        ''' <param name="siteID">site id</param>
        ''' <param name="keepChanges">When true, does not update any records that have been changed on the client</param>
        ''' <param name="modifiedIDs">modified id collection</param>
        ''' <remarks>has ability to keep changes and merge data</remarks>
        Public Shared Sub Populate(ByVal siteID As Guid, Optional ByVal keepChanges As Boolean = False, Optional ByVal modifiedIDs As List(Of Guid) = Nothing)
            ' Once a failed open has cleared this flag, later calls return at once and leave the
            ' cache as it is.
            If DatabaseState.CanConnect = False Then Exit Sub
            ' FillSchema is tried only while the table has no columns; if it fails, nothing in the
            ' cache is touched.
            If table.Columns.Count = 0 AndAlso FillSchema(table) = False Then
                Return
            End If

            'Fill table
            'NOTE: only add primary table information
            Dim tempTable As DataTable = ds.Tables(tableName).Clone
            ' Serialises concurrent Populate calls so one site's @Site_ID cannot be overwritten
            ' while another call's fill is running on the same connection.
            SyncLock theAdapter.SelectCommand
                theAdapter.SelectCommand.Parameters("@Site_ID").Value = siteID
                Try
                    theAdapter.SelectCommand.Connection.Open()
                Catch ex As Exception
                    LogError(ex.ToString())
                    ' Marks the database as unreachable, so later Populate calls exit at the first
                    ' check.
                    DatabaseState.CanConnect = False
                    Exit Sub
                End Try
                Try
                    theAdapter.Fill(tempTable)
                Finally
                    theAdapter.SelectCommand.Connection.Close()
                End Try
            End SyncLock

            ' A deferred query: it is run again each time it is enumerated, so after the removals
            ' below it sees only the rows left. Site_ID is read through Common.LoadedVersion
            ' rather than the default version.
            Dim temprows As System.Collections.Generic.IEnumerable(Of DataRow) = From row In ds.Tables(tableName) Where row.RowState <> DataRowState.Deleted AndAlso Equals(row("Site_ID", Common.LoadedVersion(row)), siteID) Select row

            If keepChanges AndAlso modifiedIDs IsNot Nothing AndAlso modifiedIDs.Count > 0 Then
                'Move any rows that have changes to the modified list that no longer exist on the server
                For Each row As DataRow In (From d As DataRow In temprows Where modifiedIDs.Contains(d("ID"))).ToArray
                    ' A locally edited row of this site that the server no longer returns is
                    ' copied into a new detached row and raised as ModifiedRowDeletedEvent. The
                    ' copy is needed because the loop below removes the original unless it is in
                    ' the Added state.
                    Dim tableRow As DataRow = tempTable.Rows.Find(row("ID"))
                    If tableRow Is Nothing Then
                        Dim modifiedRow As DataRow = ds.Tables(tableName).NewRow
                        For Each column As DataColumn In ds.Tables(tableName).Columns
                            modifiedRow(column) = row(column)
                        Next
                        RaiseEvent ModifiedRowDeletedEvent(modifiedRow)
                    End If
                Next
            End If


            'Remove any rows that no longer exist on the server
            For Each row As DataRow In temprows.ToArray
                Dim tableRow As DataRow = tempTable.Rows.Find(row("ID"))
                ' Added rows are kept because they were never saved. For example, an Unchanged or
                ' Modified row missing from the server result raises RowDeletedEvent and is
                ' removed.
                If tableRow Is Nothing And (row.RowState <> DataRowState.Added) Then
                    RaiseEvent RowDeletedEvent(row("ID"), New EventArgs)
                    ' Same lock object as the merge below, so removals and merges on the shared
                    ' table do not overlap.
                    SyncLock ds.Tables(tableName)
                    ds.Tables(tableName).Rows.Remove(row)
                    End SyncLock
                End If
            Next

            'Get max row version
            Dim LastMax As Long = Common.GetMaxRowVersion(temprows)

            'Merge
            Dim serverRows As New List(Of DataRow)(From r As DataRow In tempTable Where TimestampOperators.Compare(r("RowVersion"), LastMax) > 0)

            'merge rows that don't need to be added and can be changed
            Dim modifiedRows As New List(Of DataRow)

            'Add new rows
            For Each row As DataRow In serverRows.ToArray
                Dim rowID As Guid = row("ID")
                ' Runs the deferred query again against the table as it is after the removals.
                Dim tempRow As DataRow = temprows.FirstOrDefault(Function(x) Equals(x("ID"), rowID))
                ' A row not yet cached raises RowAddedEvent and stays in serverRows, so it is
                ' added by the second merge.
                If tempRow Is Nothing Then
                    RaiseEvent RowAddedEvent(row, New EventArgs)
                ElseIf keepChanges AndAlso tempRow.RowState = DataRowState.Unchanged Then
                    modifiedRows.Add(row)
                    serverRows.Remove(row)
                End If
            Next

            SyncLock ds.Tables(tableName)
                If modifiedRows.Count > 0 Then
                    ' Merge matches rows by primary key; MissingSchemaAction.Ignore drops any
                    ' server columns the cached table lacks.
                    ds.Merge(modifiedRows.ToArray, False, System.Data.MissingSchemaAction.Ignore)
                End If

                If serverRows.Count > 0 Then
                    ds.Merge(serverRows.ToArray, keepChanges, System.Data.MissingSchemaAction.Ignore)
                End If
            End SyncLock


        End Sub


        ''' <summary>
        ''' Event that fires when row was added to table during a populate operation
        ''' </summary>
        ''' <param name="row">added row</param>
        ''' <param name="e">event object</param>
        Public Shared Event RowAddedEvent(ByVal row As DataRow, ByVal e As EventArgs)

        ''' <summary>
        ''' Event that fires when row was deleted from table during a populate operation
        ''' </summary>
        ''' <param name="id">Id of deleted object</param>
        ''' <param name="e">event object</param>
        Public Shared Event RowDeletedEvent(ByVal id As Guid, ByVal e As EventArgs)


        ''' <summary>
        ''' Event that fires when row was modified server side and contains local changes
        ''' </summary>
        ''' <param name="row">deleted row</param>
        Public Shared Event ModifiedRowDeletedEvent(ByVal row As DataRow)

        ''' <summary>
        ''' Refreshes the site's rows first, then returns a deferred query over the cached table, so
        ''' each enumeration builds new objects from the rows present at that time. If Populate
        ''' exits early, the rows already cached are used.
        ''' </summary>
        Public Shared Function GetTransactionSettings(ByVal site As Valvivio.Site) As System.Collections.Generic.IEnumerable(Of Valvivio.TransactionSettings)

            Populate(site.ID)

            ' No schema means there is nothing to read, so an empty sequence is returned.
            If table.Columns.Count = 0 Then
                Return System.Linq.Enumerable.Empty(Of Valvivio.TransactionSettings)()
            End If

            Return (From row As DataRow In ds.Tables(tableName) Where row.RowState <> DataRowState.Deleted AndAlso row.Field(Of Guid)("Site_ID") = site.ID Select New Valvivio.TransactionSettings(row, site))

        End Function


        ''' <summary>
        ''' Reads only rows already cached by Populate and never queries the server. The site passed
        ''' to the object is the one in the current principal's Sites whose ID equals the row's
        ''' Site_ID.
        ''' </summary>
        Public Shared Function GetTransactionSettings(ByVal id As Guid) As Valvivio.TransactionSettings

            ' Returns Nothing if the ID is not cached. It throws if the current principal is not a
            ' ValvivioPrincipal or does not have the row's site.
            Return (From row In ds.Tables(tableName) Where row.RowState <> DataRowState.Deleted AndAlso Equals(row("ID"), id) Select New Valvivio.TransactionSettings(row, CType(System.Threading.Thread.CurrentPrincipal, Global.Valvivio.ValvivioPrincipal).Sites.First(Function(x) Equals(x.ID, row("Site_ID"))))).ElementAtOrDefault(0)

        End Function

        Public Shared Function Create() As DataRow

            ' Save adds this row to the cached table if it is still detached.
            Return Common.CreateRow(tableName)

        End Function

        Public Shared Sub Add(ByVal row As DataRow)

            AddRow(row, tableName)

        End Sub

        ''' <summary>
        ''' Deletes the specified row
        ''' </summary>
        Public Shared Sub Delete(ByVal row As DataRow)

            DeleteRow(row)

        End Sub

        Public Shared Sub Save(ByVal row As DataRow, ByVal transaction As DbTransaction)

            ' Only a row that was never attached and never accepted is added, so it enters the
            ' table in the Added state. A row that has an Original version is passed on as it is.
            If row.RowState = DataRowState.Detached AndAlso Not row.HasVersion(DataRowVersion.Original) Then
                ds.Tables(tableName).Rows.Add(row)
            End If
            Common.Save(row, theAdapter, transaction)

        End Sub

        Public Shared Sub Save(ByVal rows() As DataRow, ByVal transaction As DbTransaction)

            ' Same check as the single-row Save, applied to each row before one Common.Save call
            ' covers them all.
            For Each row As DataRow In rows
                If row.RowState = DataRowState.Detached AndAlso Not row.HasVersion(DataRowVersion.Original) Then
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

        Public Shared Function Find(ByVal id As Guid) As DataRow

            ' Searches by primary key in the cached rows of every site. Returns Nothing if the ID
            ' is not cached; a row found may be in the Deleted state.
            Return ds.Tables(tableName).Rows.Find(id)

        End Function

        Public Shared Function GetMaxRowVersion(ByVal siteID As Guid) As Long

            Return Common.GetMaxRowVersion(tableName, "Site_ID", siteID)

        End Function

        ''' <summary>
        ''' Goes straight to the server with its own connection, bypassing the cache and the shared
        ''' adapter. Returns an empty string when the open fails or no row matches.
        ''' </summary>
        Public Shared Function GetTransactionSettingsName(ByVal id As Guid) As String

            Dim name As String = String.Empty
            Using connection As DbConnection = GetNewConnection()
                Using command As DbCommand = GetNewCommand("SELECT * FROM TransactionSettings WHERE ID = @ID", connection)
                    command.Parameters.Add(CreateParameterWithValue("@ID", Enums.DbDataType.UniqueIdentifier, 16, id))
                    Try
                        connection.Open()
                    Catch ex As Exception
                        LogError(ex.ToString())
                        ' As in Populate, a failed open clears the flag, so later Populate calls
                        ' also return early.
                        DatabaseState.CanConnect = False
                        Return String.Empty
                    End Try
                    Using reader As DbDataReader = command.ExecuteReader
                        If reader.HasRows = True Then
                            ' If several rows matched, the name from the last one read is kept.
                            While reader.Read
                                name = reader("Name")
                            End While
                        End If
                    End Using
                End Using
            End Using
            Return name

        End Function

    End Class

End Namespace
