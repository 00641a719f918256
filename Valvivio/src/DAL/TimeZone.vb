' Provides data access for time zone records through one shared DataTable cache and one shared
' DbDataAdapter, both set up once in the shared constructor. Populate and RefreshTimeZone read
' rows from the database and merge them into the cache. They can keep pending local edits, and
' they raise TimeZoneDeleted for rows that vanished or are flagged Deleted. GetTimeZones
' repopulates the cache and then wraps its rows as Valvivio.TimeZone objects. Most read methods
' check DbExtensions.DatabaseState.CanConnect first and clear it when a connection fails to open,
' so one failure makes later checking calls return at once. Saves and deletes run through the
' shared adapter, and Delete sets the principal parameter before each delete.
Imports System.Data.Common
Imports System.ComponentModel.DataAnnotations
Imports System.Collections.ObjectModel
Imports System.Threading
Imports System.Threading.Tasks

Imports Valvivio.Utils
Imports Valvivio.Enums

Namespace DAL
	''' <summary>
	''' Every member is Shared, so the adapter, the cached table and the events are process-wide and
	''' seen by all callers at once.
	''' </summary>
	Friend Class TimeZone
		''' <summary>
		''' Built once by the shared constructor and reused by Populate, Save and Delete; Populate
		''' locks on its SelectCommand while using that command's connection.
		''' </summary>
		Private Shared theAdapter As DbDataAdapter
		Private Shared tableName As String = "TimeZone"
		''' <summary>
		''' Cached time zone rows; Populate removes and merges rows here, AcceptChanges drops
		''' soft-deleted rows, and Row_Changed listens to its RowChanged event.
		''' </summary>
		Private Shared table As DataTable

		''' <summary>
		''' Runs once before first use of the class; the handler is attached after the table exists,
		''' so every later row change reaches Row_Changed.
		''' </summary>
		Shared Sub New()
			theAdapter = CreateTimeZoneDataAdapter()
			table = CreateTableAndFillSchema(tableName)
			AddHandler table.RowChanged, AddressOf Row_Changed
		End Sub

#Region "Creation"
		''' <summary>
		''' Builds the adapter's four commands; the select, insert and update commands map
		''' parameters to the same-named row columns.
		''' </summary>
		Private Shared Function CreateTimeZoneDataAdapter() As DbDataAdapter
			Dim theAdapter As DbDataAdapter = GetNewDataAdapter()
			Dim selectCommand As DbCommand = GetNewCommand()
			Dim insertCommand As DbCommand = GetNewCommand()
			Dim updateCommand As DbCommand = GetNewCommand()
			Dim deleteCommand As DbCommand = GetNewCommand()

			' Filters out rows whose Deleted flag is set, so soft-deleted time zones never enter
			' the cache through Populate, and orders rows by name.
			selectCommand.CommandText = "SELECT * FROM [TimeZone] WHERE Deleted = 0 ORDER BY Name"
			' Only the select command is given a connection here; Populate opens it before each
			' Fill and closes it afterwards.
			selectCommand.Connection = GetNewConnection()
			theAdapter.SelectCommand = selectCommand

			insertCommand.CommandText = "InsertTimeZone"
			insertCommand.CommandType = CommandType.StoredProcedure

			' The fourth argument names the row column each parameter value is taken from when the
			' adapter inserts a row.
			insertCommand.Parameters.Add(CreateParameter("@ID", DbDataType.UniqueIdentifier, 16, "ID"))
			insertCommand.Parameters.Add(CreateParameter("@Name", DbDataType.NVarChar, 50, "Name"))
			insertCommand.Parameters.Add(CreateParameter("@Type", DbDataType.Int, 4, "Type"))
			insertCommand.Parameters.Add(CreateParameter("@GlobalMessage", DbDataType.Bit, 1, "GlobalMessage"))
			insertCommand.Parameters.Add(CreateParameter("@SecurityLevel", DbDataType.Int, 4, "SecurityLevel"))
			insertCommand.Parameters.Add(CreateParameter("@LastUpdate", DbDataType.DateTime, 8, "LastUpdate"))
			insertCommand.Parameters.Add(CreateParameter("@LastUpdateBy", DbDataType.UniqueIdentifier, 16, "LastUpdateBy"))
			insertCommand.Parameters.Add(CreateParameter("@Deleted", DbDataType.Bit, 1, "Deleted"))

			theAdapter.InsertCommand = insertCommand

			updateCommand.CommandText = "UpdateTimeZone"
			updateCommand.CommandType = CommandType.StoredProcedure

			' Unlike the insert command, no Type parameter is passed, so the update procedure
			' receives no Type value.
			updateCommand.Parameters.Add(CreateParameter("@Name", DbDataType.NVarChar, 50, "Name"))
			updateCommand.Parameters.Add(CreateParameter("@GlobalMessage", DbDataType.Bit, 1, "GlobalMessage"))
			updateCommand.Parameters.Add(CreateParameter("@SecurityLevel", DbDataType.Int, 4, "SecurityLevel"))
			updateCommand.Parameters.Add(CreateParameter("@LastUpdate", DbDataType.DateTime, 8, "LastUpdate"))
			updateCommand.Parameters.Add(CreateParameter("@LastUpdateBy", DbDataType.UniqueIdentifier, 16, "LastUpdateBy"))
			' Both the ID and RowVersion parameters read the row's Original version, so the
			' procedure gets the key and row version as loaded rather than as edited.
			updateCommand.Parameters.Add(CreateParameter("@Original_ID", DbDataType.UniqueIdentifier, 16, "ID", DataRowVersion.Original, False, ParameterDirection.Input))
			updateCommand.Parameters.Add(CreateParameter("@Original_RowVersion", DbDataType.Image, 8, "RowVersion", DataRowVersion.Original, False, ParameterDirection.Input))
			updateCommand.Parameters.Add(CreateParameter("@Deleted", DbDataType.Bit, 1, "Deleted"))

			theAdapter.UpdateCommand = updateCommand

			deleteCommand.CommandText = "sp_deleteTimeZone"
			deleteCommand.CommandType = CommandType.StoredProcedure
			' Allows the delete procedure up to 300 seconds before the command times out.
			deleteCommand.CommandTimeout = 300
			deleteCommand.Parameters.Add(CreateParameter("@timeZoneID", DbDataType.UniqueIdentifier, 16, "ID", DataRowVersion.Original, False, ParameterDirection.Input))
			' This parameter names no source column, so the adapter never fills it from the row;
			' Delete sets its Value before each delete.
			deleteCommand.Parameters.Add(CreateParameter("@principalID", DbDataType.UniqueIdentifier, 16))

			theAdapter.DeleteCommand = deleteCommand

			Return theAdapter
		End Function
#End Region

        ''' <summary>
        ''' Get no access TimeZone.
        ''' </summary>
        ''' <returns>No access TimeZone.</returns>
        Friend Shared Function GetNATimeZone() As Valvivio.TimeZone
            If Not DbExtensions.DatabaseState.CanConnect Then
                Return Nothing
            End If

            ' An empty column collection means the schema has not been loaded yet; FillSchema is
            ' retried here, and a failed retry returns Nothing.
            If (table.Columns.Count = 0) Then
                If Not FillSchema(table) Then
                    Return Nothing
                End If
            End If

            Dim naTimeZone As Valvivio.TimeZone = Nothing

            ' Uses a fresh connection of its own, not the shared adapter's, so no lock is needed.
            Using theConnection As DbConnection = GetNewConnection()
                Try
                    theConnection.Open()
                Catch ex As Exception
                    ErrorManagement.LogError(ex.ToString())
                    DbExtensions.DatabaseState.CanConnect = False
                    Return Nothing
                End Try

                ' Unlike the adapter's select, this query has no Deleted filter, so the row is
                ' returned even when it is flagged deleted.
                Using theCommand As DbCommand = GetNewCommand("SELECT * FROM [TimeZone] WHERE ID = @NATimeZoneID", theConnection)
                    theCommand.Parameters.Add(CreateParameterWithValue("@NATimeZoneID", DbDataType.UniqueIdentifier, 16, "ID", NATimeZoneID))
                    Using reader As DbDataReader = theCommand.ExecuteReader()
                        If reader.HasRows Then
                            ' The row is built from the cached table's schema and filled by
                            ' ordinal, so the SELECT * column order must match the table's column
                            ' order.
                            Dim newRow As DataRow = ds.Tables(tableName).NewRow()
                            While reader.Read()
                                For readerIdx As Integer = 0 To reader.FieldCount - 1
                                    newRow(readerIdx) = reader(readerIdx)
                                Next readerIdx
                            End While
                            ' The new row is never added to a table, so it stays Detached and does
                            ' not trigger Row_Changed.
                            naTimeZone = New Valvivio.TimeZone(newRow)
                        End If
                    End Using
                End Using
            End Using

            ' Nothing here means either no row has this ID or the schema or connection could not
            ' be obtained.
            Return naTimeZone
        End Function

        ''' <summary>
        ''' Gets 24Hour TimeZone.
        ''' </summary>
        ''' <returns>24Hour TimeZone.</returns>
        Friend Shared Function Get24HourTimeZone() As Valvivio.TimeZone
            ' Follows the same steps as GetNATimeZone, but looks up AllDayTimeZoneID.
            If Not DbExtensions.DatabaseState.CanConnect Then
                Return Nothing
            End If

            If (table.Columns.Count = 0) Then
                If Not FillSchema(table) Then
                    Return Nothing
                End If
            End If

            Dim twntyFourTimeZone As Valvivio.TimeZone = Nothing

            Using theConnection As DbConnection = GetNewConnection()
                Try
                    theConnection.Open()
                Catch ex As Exception
                    ErrorManagement.LogError(ex.ToString())
                    DbExtensions.DatabaseState.CanConnect = False
                    Return Nothing
                End Try

                Using theCommand As DbCommand = GetNewCommand("SELECT * FROM [TimeZone] WHERE ID = @AllDayTimeZoneID", theConnection)
                    theCommand.Parameters.Add(CreateParameterWithValue("@AllDayTimeZoneID", DbDataType.UniqueIdentifier, 16, "ID", AllDayTimeZoneID))
                    Using reader As DbDataReader = theCommand.ExecuteReader()
                        If reader.HasRows Then
                            ' Copies the reader's fields by ordinal into a detached row, as in
                            ' GetNATimeZone.
                            Dim newRow As DataRow = ds.Tables(tableName).NewRow()
                            While reader.Read()
                                For readerIdx As Integer = 0 To reader.FieldCount - 1
                                    newRow(readerIdx) = reader(readerIdx)
                                Next readerIdx
                            End While
                            twntyFourTimeZone = New Valvivio.TimeZone(newRow)
                        End If
                    End Using
                End Using
            End Using

            Return twntyFourTimeZone
        End Function

        ''' <summary>
        ''' Gets Always TimeZone.
        ''' </summary>
        ''' <returns>always TimeZone.</returns>
        Friend Shared Function GetAlwaysTimeZone() As Valvivio.TimeZone
            ' Follows the same steps as GetNATimeZone, but looks up AlwaysTimeZoneID.
            If Not DbExtensions.DatabaseState.CanConnect Then
                Return Nothing
            End If

            If (table.Columns.Count = 0) Then
                If Not FillSchema(table) Then
                    Return Nothing
                End If
            End If

            Dim alwaysTimeZone As Valvivio.TimeZone = Nothing

            Using theConnection As DbConnection = GetNewConnection()
                Try
                    theConnection.Open()
                Catch ex As Exception
                    ErrorManagement.LogError(ex.ToString())
                    DbExtensions.DatabaseState.CanConnect = False
                    Return Nothing
                End Try

                Using theCommand As DbCommand = GetNewCommand("SELECT * FROM [TimeZone] WHERE ID = @AlwaysTimeZoneID", theConnection)
                    theCommand.Parameters.Add(CreateParameterWithValue("@AlwaysTimeZoneID", DbDataType.UniqueIdentifier, 16, "ID", AlwaysTimeZoneID))
                    Using reader As DbDataReader = theCommand.ExecuteReader()
                        If reader.HasRows Then
                            ' Copies the reader's fields by ordinal into a detached row, as in
                            ' GetNATimeZone.
                            Dim newRow As DataRow = ds.Tables(tableName).NewRow()
                            While reader.Read()
                                For readerIdx As Integer = 0 To reader.FieldCount - 1
                                    newRow(readerIdx) = reader(readerIdx)
                                Next readerIdx
                            End While
                            alwaysTimeZone = New Valvivio.TimeZone(newRow)
                        End If
                    End Using
                End Using
            End Using

            Return alwaysTimeZone
        End Function

        ''' <summary>
        ''' Populates the TimeZone table from the database.
        ''' </summary>
        ''' <param name="keepChanges">if set to <c>true</c> local changes are kept.</param>
        ''' <param name="modifiedIDs">The modified IDs.</param>
        Public Shared Sub Populate(Optional keepChanges As Boolean = False, Optional modifiedIDs As List(Of Guid) = Nothing)
            If Not DbExtensions.DatabaseState.CanConnect Then
                Return
            End If

            If (table.Columns.Count = 0) Then
                If Not FillSchema(table) Then
                    Return
                End If
            End If

            ' Clone copies only the schema, including the primary key that Rows.Find needs below,
            ' so the fresh rows start in an empty table.
            Dim newTable As DataTable = ds.Tables(tableName).Clone()

            ' Locking the shared select command stops two concurrent Populate calls from opening
            ' or closing its single connection at the same time.
            SyncLock theAdapter.SelectCommand
                Try
                    theAdapter.SelectCommand.Connection.Open()
                Catch ex As Exception
                    ErrorManagement.LogError(ex.ToString())
                    DbExtensions.DatabaseState.CanConnect = False
                    Return
                End Try
                Try
                    theAdapter.Fill(newTable)
                Finally
                    theAdapter.SelectCommand.Connection.Close()
                End Try
            End SyncLock

            ' Loops over a copy, so removing rows from the live table inside the loop does not
            ' break the enumeration.
            Dim oldRows As DataRowCollection = table.Copy().Rows
            For Each row As Object In oldRows
                ' Removes cached rows whose ID the database no longer returns. For example, with
                ' cache {A, B} and a fresh result of {A}, B is removed and TimeZoneDeleted(B) is
                ' raised. With keepChanges True, a locally Added row is skipped, because unsaved
                ' rows cannot be in the database yet.
                If (Not keepChanges OrElse (keepChanges And row.RowState <> DataRowState.Added)) AndAlso newTable.Rows.Find(row("ID", Common.LoadedVersion(row))) Is Nothing Then
                    Dim existingRow As DataRow = table.Rows.Find(row("ID", Common.LoadedVersion(row)))
                    If existingRow IsNot Nothing Then
                        ' The event is raised before the removal, so handlers can still find the
                        ' row in the table.
                        RaiseEvent TimeZoneDeleted(CType(row("ID", Common.LoadedVersion(row)), Guid))
                        SyncLock table
                        table.Rows.Remove(existingRow)
                        End SyncLock
                    End If
                End If
            Next

            ' With keepChanges, pending local edits are merged into the fresh rows with
            ' preserveChanges True, so they win over the values just loaded.
            If keepChanges Then
                Dim changes As DataTable = table.GetChanges()
                If changes IsNot Nothing Then
                    newTable.Merge(changes, True, MissingSchemaAction.Ignore)
                End If
            End If

            SyncLock table
                ' preserveChanges False lets the incoming rows overwrite cached rows with the same
                ' key; local edits survive only if they were folded into newTable above.
                table.Merge(newTable, False, MissingSchemaAction.Ignore)
            End SyncLock
        End Sub

        ''' <summary>
        ''' Refreshes a single TimeZone from the database.
        ''' </summary>
        ''' <param name="timeZoneID">The TimeZone ID.</param>
        ''' <param name="keepChanges">if set to <c>true</c> local changes are kept.</param>
        ''' <param name="wasModified">if set to <c>true</c> the TimeZone was modified.</param>
        Public Shared Sub RefreshTimeZone(timeZoneID As Guid, Optional keepChanges As Boolean = False, Optional wasModified As Boolean = False)
            If Not DbExtensions.DatabaseState.CanConnect Then
                Return
            End If

            If (table.Columns.Count = 0) Then
                If Not FillSchema(table) Then
                    Return
                End If
            End If

            ' Empty copy of the cached schema, so Rows.Find by ID works on the refreshed rows.
            Dim refreshedTable As DataTable = ds.Tables(tableName).Clone()

            ' Uses its own connection and a temporary adapter; this query has no Deleted filter,
            ' so a soft-deleted row comes back and is detected below.
            Using theConnection As DbConnection = GetNewConnection()
                Using theCommand As DbCommand = GetNewCommand("SELECT * FROM [TimeZone] WHERE ID = @ID", theConnection)
                    theCommand.Parameters.Add(CreateParameterWithValue("@ID", DbDataType.UniqueIdentifier, 16, "ID", timeZoneID))
                    Using theDataAdapter As DbDataAdapter = GetNewDataAdapter(theCommand)
                        Try
                            theConnection.Open()
                        Catch ex As Exception
                            ErrorManagement.LogError(ex.ToString())
                            DbExtensions.DatabaseState.CanConnect = False
                            Return
                        End Try
                        theDataAdapter.Fill(refreshedTable)
                    End Using
                End Using
            End Using

            ' When the ID is not found, the cache is left as it is and no event is raised.
            If refreshedTable.Rows.Count > 0 Then
                Dim refreshedRow As DataRow = refreshedTable.Rows.Find(timeZoneID)
                ' A flagged row only raises TimeZoneDeleted and returns; nothing is merged and the
                ' cached row is not removed here.
                If refreshedRow IsNot Nothing AndAlso refreshedRow("Deleted") = True Then
                    RaiseEvent TimeZoneDeleted(CType(refreshedRow("ID"), Guid))
                    Return
                Else
                    Dim changes As DataTable = ds.Tables(tableName).GetChanges()
                    ' Local changes are copied onto the refreshed row when either keepChanges or
                    ' wasModified is set and the table has pending changes.
                    If (keepChanges Or wasModified) And changes IsNot Nothing Then
                        ' MaxDegreeOfParallelism 1 makes the changed rows run one at a time, so
                        ' refreshedTable is never written from two threads.
                        Parallel.ForEach(changes.AsEnumerable(), New ParallelOptions With {.MaxDegreeOfParallelism = 1},
                            Sub(row As DataRow)
                                If row.RowState = DataRowState.Modified Or row.RowState = DataRowState.Deleted Then
                                    Dim matchingRow As DataRow = refreshedTable.Rows.Find(row("ID", Common.LoadedVersion(row)))
                                    If matchingRow IsNot Nothing Then
                                        ' For a locally modified row, each writable column value
                                        ' is copied onto the refreshed row, so the merge below
                                        ' keeps the local edit. For a locally deleted row, the
                                        ' refreshed row is dropped, so the merge cannot bring it
                                        ' back.
                                        If row.RowState = DataRowState.Modified Then
                                            For colIdx As Integer = 0 To row.ItemArray.Count - 1
                                                If Not row.Table.Columns(colIdx).ReadOnly Then
                                                    matchingRow(colIdx) = row(colIdx)
                                                End If
                                            Next
                                        Else
                                            refreshedTable.Rows.Remove(matchingRow)
                                        End If
                                    End If
                                End If
                            End Sub)
                    End If

                    SyncLock ds.Tables(tableName)
                        ' preserveChanges False, so the cached row takes the refreshed values,
                        ' including any local edits copied in above.
                        ds.Tables(tableName).Merge(refreshedTable, False)
                    End SyncLock
                End If
            End If
        End Sub

        ''' <summary>
        ''' Gets the max row version.
        ''' </summary>
        ''' <returns>The max row version.</returns>
        Public Shared Function GetMaxRowVersion() As Long
            Return Common.GetMaxRowVersion(tableName)
        End Function

        ''' <summary>
        ''' Gets the TimeZones.
        ''' </summary>
        ''' <returns>The TimeZones.</returns>
        Friend Shared Function GetTimeZones() As IEnumerable(Of Valvivio.TimeZone)
            ' Each call first reloads the cache with keepChanges False, so unsaved added rows are
            ' removed and cached rows take the database values.
            Populate()
            ' The query is deferred, so new TimeZone wrappers are created on each enumeration and
            ' reflect the table's rows at that moment.
            Return From row As DataRow In ds.Tables(tableName).Rows Select New Valvivio.TimeZone(row)
        End Function

#Region "Add, Create, Delete, Save"
        ''' <summary>
        ''' Adds the row.
        ''' </summary>
        ''' <param name="row">The row.</param>
        Public Shared Sub Add(row As DataRow)
            AddRow(row, tableName, True)
        End Sub

        ''' <summary>
        ''' Creates this instance.
        ''' </summary>
        ''' <returns>DataRow.</returns>
        Public Shared Function Create() As DataRow
            Return CreateRow(tableName)
        End Function

        ''' <summary>
        ''' Deletes the specified row.
        ''' </summary>
        ''' <param name="row">The row.</param>
        Public Shared Sub Delete(row As DataRow)
            ' CType throws InvalidCastException when the current principal is not a
            ' ValvivioPrincipal. If the current principal is Nothing, reading prin.ID throws
            ' NullReferenceException.
            Dim prin = CType(Thread.CurrentPrincipal, Global.Valvivio.ValvivioPrincipal)
            ' Stores the current principal's ID on the shared delete command before the row is
            ' deleted.
            theAdapter.DeleteCommand.Parameters("@principalID").Value = prin.ID
            DeleteRow(row)
        End Sub

        ''' <summary>
        ''' Saves the specified row.
        ''' </summary>
        ''' <param name="row">The row.</param>
        ''' <param name="transaction">The transaction.</param>
        Public Shared Sub Save(row As DataRow, transaction As DbTransaction)
            ' Passes the shared adapter, so its insert, update and delete commands are used within
            ' the caller's transaction.
            Common.Save(row, theAdapter, transaction)
        End Sub

        ''' <summary>
        ''' Saves the specified rows to save.
        ''' </summary>
        ''' <param name="rowsToSave">The rows to save.</param>
        ''' <param name="transaction">The transaction.</param>
        Public Shared Sub Save(rowsToSave() As DataRow, transaction As DbTransaction)
            Common.Save(rowsToSave, theAdapter, transaction)
        End Sub

        ''' <summary>
        ''' Accepts the changes.
        ''' </summary>
        ''' <param name="row">The row.</param>
        Public Shared Sub AcceptChanges(row As DataRow)
            Common.AcceptChanges(row)
            ' After changes are accepted, a row whose Deleted flag is set is removed from the
            ' cache, matching the select filter that excludes deleted rows.
            If CBool(row("Deleted")) Then
                row.Table.Rows.Remove(row)
            End If
        End Sub

        ''' <summary>
        ''' Accepts the changes.
        ''' </summary>
        ''' <param name="rows">The rows.</param>
        Public Shared Sub AcceptChanges(rows() As DataRow)
            Common.AcceptChanges(rows)
            ' Applies the same removal of soft-deleted rows to each accepted row.
            For Each row As DataRow In rows
                If CBool(row("Deleted")) Then
                    row.Table.Rows.Remove(row)
                End If
            Next
        End Sub
#End Region

        ''' <summary>
        ''' Gets the references to the specified TimeZone.
        ''' </summary>
        ''' <param name="timeZoneID">The TimeZone ID.</param>
        ''' <returns>The names of the references.</returns>
        Public Shared Function GetReferences(timeZoneID As Guid) As ObservableCollection(Of String)
            ' On a failed connection, the empty collection is returned rather than Nothing. This
            ' method does not check CanConnect before opening.
            Dim references As New ObservableCollection(Of String)

            Using theConnection As DbConnection = GetNewConnection()
                Try
                    theConnection.Open()
                Catch ex As Exception
                    ErrorManagement.LogError(ex.ToString())
                    DbExtensions.DatabaseState.CanConnect = False
                    Return references
                End Try

                Dim retVal As String = String.Empty
                Using theCommand As DbCommand = GetNewCommand()
                    theCommand.CommandText = "sp_getTimeZoneReferences"
                    theCommand.Connection = theConnection
                    theCommand.CommandType = CommandType.StoredProcedure
                    theCommand.Parameters.Add(CreateParameterWithValue("@tzID", DbDataType.UniqueIdentifier, 16, timeZoneID))
                    ' Output parameter that returns up to 2000 characters of comma-separated
                    ' reference names.
                    theCommand.Parameters.Add(CreateParameter("@retVal", DbDataType.NVarChar, 2000))
                    theCommand.Parameters("@retVal").Direction = ParameterDirection.Output
                    theCommand.ExecuteNonQuery()

                    ' A DBNull output leaves retVal empty, which yields an empty collection.
                    If Not IsDBNull(theCommand.Parameters("@retVal").Value) Then
                        retVal = CStr(theCommand.Parameters("@retVal").Value)
                    End If

                    If Not String.IsNullOrEmpty(retVal) Then
                        ' For example, "A,DualCustody,,B" adds the resources for "A_s",
                        ' "DualCustody" and "B_s"; the empty entry is skipped.
                        For Each reference As String In retVal.Split(","c)
                            If Not String.IsNullOrEmpty(reference) AndAlso reference <> "DualCustody" Then
                                references.Add(Utils.GetResource(reference & "_s"))
                            ElseIf reference = "DualCustody" Then
                                references.Add(Utils.GetResource(reference))
                            End If
                        Next
                    End If
                End Using
            End Using

            Return references
        End Function

        ''' <summary>
        ''' Determines whether the specified TimeZone is used by a first person in rule.
        ''' </summary>
        ''' <param name="timeZoneID">The TimeZone ID.</param>
        ''' <returns><c>true</c> if it is used; otherwise <c>false</c>.</returns>
        Public Shared Function HasFirstPersonIn(timeZoneID As Guid) As Boolean
            Using theConnection As DbConnection = GetNewConnection()
                ' A connection that does not open is reported as unused.
                If Not OpenConnection(theConnection) Then
                    Return False
                End If

                Using theCommand As DbCommand = GetNewCommand("SELECT COUNT(TimeZone_ID) FROM FirstPersonIn WHERE TimeZone_ID = @TimeZoneID", theConnection)
                    theCommand.Parameters.Add(CreateParameterWithValue("@TimeZoneID", DbDataType.UniqueIdentifier, 16, timeZoneID))
                    ' CBool turns the count into the answer: 0 gives False and any positive count
                    ' gives True.
                    Return CBool(theCommand.ExecuteScalar())
                End Using
            End Using
        End Function

        ''' <summary>
        ''' Gets the name of the TimeZone.
        ''' </summary>
        ''' <param name="TimeZone_ID">The TimeZone ID.</param>
        ''' <returns>The name of the TimeZone.</returns>
        Public Shared Function GetTimeZoneName(TimeZone_ID As Guid) As String
            ' Returns an empty string when the database is marked unreachable, when the open
            ' fails, or when no row matches.
            If Not DbExtensions.DatabaseState.CanConnect Then
                Return String.Empty
            End If

            Using theConnection As DbConnection = GetNewConnection()
                Using theCommand As DbCommand = GetNewCommand("SELECT [Name] FROM [TimeZone] WHERE [ID] = @ID", theConnection)
                    theCommand.Parameters.Add(CreateParameterWithValue("@ID", DbDataType.UniqueIdentifier, 16, "ID", TimeZone_ID))
                    Try
                        theConnection.Open()
                    Catch ex As Exception
                        ErrorManagement.LogError(ex.ToString())
                        DbExtensions.DatabaseState.CanConnect = False
                        Return String.Empty
                    End Try

                    ' CloseConnection closes the connection when the reader is disposed, and
                    ' SingleRow asks the provider for one row only.
                    Using reader As DbDataReader = theCommand.ExecuteReader(CommandBehavior.SingleRow Or CommandBehavior.CloseConnection)
                        If reader.Read() Then
                            Return CStr(reader("Name"))
                        End If
                        Return String.Empty
                    End Using
                End Using
            End Using
        End Function

        ''' <summary>
        ''' Determines whether the specified TimeZone has been deleted.
        ''' </summary>
        ''' <param name="id">The TimeZone ID.</param>
        ''' <returns><c>true</c> if deleted; otherwise <c>false</c>.</returns>
        Friend Shared Function TimeZoneHasBeenDeleted(id As Guid) As Boolean
            ' This method does not check CanConnect first; a failed open or an unknown ID both
            ' return False, just like a row that is not deleted.
            Using theConnection As DbConnection = GetNewConnection()
                Using theCommand As DbCommand = GetNewCommand("SELECT [Deleted] FROM [TimeZone] WHERE [ID] = @ID", theConnection)
                    theCommand.Parameters.Add(CreateParameterWithValue("@ID", DbDataType.UniqueIdentifier, 16, "ID", id))
                    Try
                        theConnection.Open()
                    Catch ex As Exception
                        ErrorManagement.LogError(ex.ToString())
                        DbExtensions.DatabaseState.CanConnect = False
                        Return False
                    End Try

                    ' Reads only the first row; the connection closes when the reader is disposed.
                    Using reader As DbDataReader = theCommand.ExecuteReader(CommandBehavior.SingleRow Or CommandBehavior.CloseConnection)
                        If reader.Read() Then
                            Return CBool(reader("Deleted"))
                        End If
                        Return False
                    End Using
                End Using
            End Using
        End Function

#Region "TimeZone Deleted"
        ''' <summary>
        ''' TimeZone Deleted Event handling
        ''' </summary>
        ''' <param name="ID">The TimeZone GUID</param>
        Public Shared Event TimeZoneDeleted(id As System.Guid)

        ''' <summary>
        ''' TimeZone Added Event handling
        ''' </summary>
        ''' <param name="row"> to add</param>
        Public Shared Event TimeZoneAdded(row As DataRow)

        ''' <summary>
        ''' Modified TimeZone Deleted Event handling
        ''' </summary>
        ''' <param name="ID">The TimeZone GUID</param>
        Public Shared Event ModifiedTimeZoneDeleted(id As System.Guid)

        ''' <summary>
        ''' Row_Changeds the specified sender.
        ''' </summary>
        ''' <param name="sender">The sender.</param>
        ''' <param name="e">The <see cref="DataRowChangeEventArgs"/> instance containing the event data.</param>
        Private Shared Sub Row_Changed(sender As Object, e As DataRowChangeEventArgs)
            ' A row added locally with Rows.Add is left in the Added state, so only additions that
            ' arrive already accepted, such as rows merged in from the database, raise
            ' TimeZoneAdded.
            If (e.Action = DataRowAction.Add And e.Row.RowState = DataRowState.Unchanged) Then
                RaiseEvent TimeZoneAdded(e.Row)
            End If
        End Sub

#End Region

        ''' <summary>
        ''' NATimeZoneID guid
        ''' </summary>
        Public Shared NATimeZoneID As New Guid("846e966e-0000-0000-0000-0000846e966e")

        ''' <summary>
        ''' AllDayTimeZoneID guid
        ''' </summary>
        Public Shared AllDayTimeZoneID As New Guid("846e966e-2400-2400-2400-2400846e966e")

        ''' <summary>
        ''' AlwaysTimeZoneID guid
        ''' </summary>
        Public Shared AlwaysTimeZoneID As New Guid("846e966e-2401-2401-2401-2401846e966e")

    End Class
End Namespace
