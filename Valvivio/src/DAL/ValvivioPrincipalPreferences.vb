' Loads and saves one row of preference data per principal. The row holds serialized preferences,
' a status layout and remembered preferences as binary columns, keyed by a principal Guid. A
' shared adapter, built once by the shared constructor, fills the shared data set ds for one
' principal at a time, and GetPreferences gives callers either the loaded row or a new Added row.
' Callers then pass that row and their own transaction to a Save method, which builds short-lived
' commands for its own column and runs an adapter Update on that one row. Commit or rollback is
' left to the caller.
Imports System.Data.Common
Imports Valvivio.Enums

Namespace DAL
    ''' <summary>
    ''' Every member is Shared, so the adapter, the schema table and the rows loaded into ds are
    ''' shared by all callers in the process.
    ''' </summary>
    Friend Class ValvivioPrincipalPreferences
#Region "Private Fields"
        ''' <summary>
        ''' Names both the database table and the ds table that Fill writes into and that
        ''' GetPreferences and Create read from.
        ''' </summary>
        Private Shared tableName As String = "ValvivioPrincipalPreferences"
        ''' <summary>
        ''' Built once in the shared constructor. This class runs only its select command, and that
        ''' command object is also the lock that serializes Populate.
        ''' </summary>
        Private Shared theAdapter As DbDataAdapter
        ''' <summary>
        ''' Its column count is the test for whether a schema has been loaded; zero columns means
        ''' none has been read yet.
        ''' </summary>
        Private Shared table As DataTable
#End Region

#Region "Constructors"
        ''' <summary>
        ''' Runs once before any shared member is first used, so the adapter and table exist before
        ''' Populate or GetPreferences touch them.
        ''' </summary>
        Shared Sub New()
            theAdapter = CreatePrincipalPreferencesDataAdapter()
            table = CreateTableAndFillSchema(tableName)
        End Sub

        ''' <summary>
        ''' Builds the shared adapter: a parameterized select by principal, an insert and an update
        ''' through stored procedures, and a text delete, all keyed on ValvivioPrincipal_ID.
        ''' </summary>
        Private Shared Function CreatePrincipalPreferencesDataAdapter() As DbDataAdapter
            Dim adapter As DbDataAdapter = GetNewDataAdapter()

            'Definition of the DbCommand for SELECT statement
            Dim selectCommand As DbCommand = GetNewCommand()
            selectCommand.CommandText = _
                "SELECT * FROM ValvivioPrincipalPreferences WHERE ValvivioPrincipal_ID = @ValvivioPrincipal_ID"
            ' Only the select command gets a connection here; Populate opens and closes it around
            ' each fill.
            selectCommand.Connection = GetNewConnection()
            selectCommand.Parameters.Add(CreateParameter( _
                "@ValvivioPrincipal_ID", DbDataType.UniqueIdentifier, 16, _
                "ValvivioPrincipal_ID", DataRowVersion.Current, False, _
                ParameterDirection.Input))

            adapter.SelectCommand = selectCommand

            'Definition of the DbCommand for INSERT INTO statement
            Dim insertCommand As DbCommand = GetNewCommand()
            ' The insert and update call stored procedures, so their parameter names must match
            ' the procedure signatures.
            insertCommand.CommandText = _
                "InsertValvivioPrincipalPreferences"
            insertCommand.CommandType = CommandType.StoredProcedure
            insertCommand.Parameters.Add(CreateParameter( _
                "@ValvivioPrincipal_ID", DbDataType.UniqueIdentifier, 16, _
                "ValvivioPrincipal_ID", DataRowVersion.Current, False, _
                ParameterDirection.Input))

            insertCommand.Parameters.Add(CreateParameter( _
                "@PreferencesXML", DbDataType.Image, 0, _
                "PreferencesXML", DataRowVersion.Current, False, _
                ParameterDirection.Input))

            insertCommand.Parameters.Add(CreateParameter( _
                "@StatusLayoutXML", DbDataType.Image, 0, _
                "StatusLayoutXML", DataRowVersion.Current, False, _
                ParameterDirection.Input))

            adapter.InsertCommand = insertCommand

            'Definition of the DbCommand for UPDATE statement
            Dim updateCommand As DbCommand = GetNewCommand()
            ' The update procedure receives both binary columns at once, taken from the Current
            ' row version.
            updateCommand.CommandText = _
                "UpdateValvivioPrincipalPreferences"
            updateCommand.CommandType = CommandType.StoredProcedure
            updateCommand.Parameters.Add(CreateParameter( _
                "@PreferencesXML", DbDataType.Image, 0, _
                "PreferencesXML", DataRowVersion.Current, False, _
                ParameterDirection.Input))
            updateCommand.Parameters.Add(CreateParameter( _
                "@StatusLayoutXML", DbDataType.Image, 0, _
                "StatusLayoutXML", DataRowVersion.Current, False, _
                ParameterDirection.Input))
            ' The key comes from the Original row version, so the update still finds the stored
            ' row even if the in-memory key has been changed.
            updateCommand.Parameters.Add(CreateParameter( _
                "@Original_ValvivioPrincipal_ID", DbDataType.UniqueIdentifier, 16, _
                "ValvivioPrincipal_ID", DataRowVersion.Original, True, _
                ParameterDirection.Input))

            adapter.UpdateCommand = updateCommand

            'Definition of the DbCommand for DELETE statement
            Dim deleteCommand As DbCommand = GetNewCommand()
            ' The delete also binds the Original key version, which is the only version a Deleted
            ' row still holds.
            deleteCommand.CommandText = _
                "DELETE FROM ValvivioPrincipalPreferences WHERE ValvivioPrincipal_ID = @Original_ValvivioPrincipal_ID"
            deleteCommand.Parameters.Add(CreateParameter( _
                "@Original_ValvivioPrincipal_ID", DbDataType.UniqueIdentifier, 16, _
                "ValvivioPrincipal_ID", DataRowVersion.Original, True, _
                ParameterDirection.Input))

            adapter.DeleteCommand = deleteCommand

            Return adapter
        End Function
#End Region

#Region "Private Methods"
        ''' <summary>
        ''' Loads the stored row for one principal into ds. It does nothing when the database cannot
        ''' be reached or the schema cannot be loaded. Errors from Fill are logged and swallowed, so
        ''' a caller cannot tell a failed read from a principal with no stored row.
        ''' </summary>
        Private Shared Sub Populate(ByVal principalID As Guid)
            If Not DatabaseState.CanConnect Then
                Return
            Else
                ' The short-circuit skips FillSchema when a schema is already present; while the
                ' table still has no columns, FillSchema is retried on every call.
                If table.Columns.Count = 0 AndAlso Not FillSchema(table) Then
                    Return
                End If
            End If

            ' The shared command's parameter is set and then used by Fill. Locking on the command
            ' keeps each set-and-fill pair together, so one thread's principal cannot replace
            ' another's between the two steps.
            SyncLock theAdapter.SelectCommand
                theAdapter.SelectCommand.Parameters("@ValvivioPrincipal_ID").Value = principalID
                If OpenConnection(theAdapter.SelectCommand.Connection) Then
                    Try
                        ' Rows are added to the ds table named tableName, so rows loaded for
                        ' earlier principals stay in memory beside this one.
                        theAdapter.Fill(ds, tableName)
                    Catch ex As Exception
                        LogError(ex.ToString)
                    End Try
                    ' The connection is closed whether Fill succeeded or threw, because the
                    ' exception is caught above.
                    theAdapter.SelectCommand.Connection.Close()
                End If
            End SyncLock
        End Sub

        ''' <summary>
        ''' Makes an in-memory row with only the key set and adds it to the ds table, which puts it
        ''' in the Added state. Nothing reaches the database until a Save method runs.
        ''' </summary>
        Private Shared Function Create(ByVal principalID As Guid) As DataRow
            Dim row As DataRow = CreateRow(tableName, "ValvivioPrincipal_ID", principalID)
            ds.Tables(tableName).Rows.Add(row)

            Return row
        End Function
#End Region

#Region "Public Methods"
        ''' <summary>
        ''' Returns Nothing only when no schema could be loaded; otherwise it returns a row. For
        ''' example, if the database is reachable and principal G has no stored row, Populate adds
        ''' nothing and the filter finds zero rows. Create then returns a new Added row for G, so
        ''' the first Save call takes the insert path.
        ''' </summary>
        Public Shared Function GetPreferences(ByVal principalID As Guid) As DataRow
            Populate(principalID)

            ' Populate may have returned early, so the schema is checked again before the ds table
            ' is searched by column name.
            If table.Columns.Count = 0 Then
                Return Nothing
            End If

            ' Object.Equals compares the boxed Guid in the row with the argument by value, and a
            ' DBNull key never matches.
            Dim aDataRowEnumerable As EnumerableRowCollection(Of DataRow) = ds.Tables(tableName).AsEnumerable().Where( _
                    Function(row) Object.Equals(row.Item("ValvivioPrincipal_ID"), principalID))

            ' Count runs the filter once and ElementAtOrDefault runs it again. If several rows
            ' match, such as after repeated fills, the first in table order is returned.
            If aDataRowEnumerable.Count = 0 Then
                Return Create(principalID)
            Else
                Return aDataRowEnumerable.ElementAtOrDefault(0)
            End If
        End Function

        ''' <summary>
        ''' Passes the row straight to DeleteRow; this class adds no checks of its own.
        ''' </summary>
        Public Shared Sub Delete(ByVal rowACU As DataRow)
            DeleteRow(rowACU)
        End Sub

        ''' <summary>
        ''' Sets all three preference columns to null in the database for the row's principal,
        ''' inside the caller's transaction. The row's own column values stay as they are; only the
        ''' stored columns change.
        ''' </summary>
        Public Shared Sub SaveEmptyPreferences(ByVal row As DataRow, ByVal transaction As DbTransaction)
            Dim localTransaction As Boolean = True
            ' An unchanged row is marked modified so that Update runs the clearing update for it.
            If row.RowState = DataRowState.Unchanged Then row.SetModified()
            ' Every command uses the caller's transaction connection, which must already be open,
            ' and each command is disposed when its Using block ends.
            Using updateCommand As DbCommand = GetNewCommand("UPDATE ValvivioPrincipalPreferences SET [PreferencesXML] = null, [StatusLayoutXML] = null, [RememberedPreferencesXML] = null WHERE ValvivioPrincipal_ID = @ValvivioPrincipal_ID", transaction.Connection)
                Using insertCommand As DbCommand = GetNewCommand("INSERT INTO ValvivioPrincipalPreferences ([ValvivioPrincipal_ID]) VALUES (@ValvivioPrincipal_ID)", transaction.Connection)
                    Using deleteCommand As DbCommand = GetNewCommand("DELETE FROM ValvivioPrincipalPreferences WHERE ValvivioPrincipal_ID = @ValvivioPrincipal_ID", transaction.Connection)
                        'Add original command parameter
                        deleteCommand.Parameters.Add(CreateParameter("@ValvivioPrincipal_ID", DbDataType.UniqueIdentifier, 16, "ValvivioPrincipal_ID", DataRowVersion.Original, True, ParameterDirection.Input))
                        deleteCommand.Transaction = transaction

                        ' The key is bound to the Original version, so a row marked Modified above
                        ' matches the stored row by the key it was loaded with.
                        updateCommand.Parameters.Add(CreateParameter("@ValvivioPrincipal_ID", DbDataType.UniqueIdentifier, 16, "ValvivioPrincipal_ID", DataRowVersion.Original, True, ParameterDirection.Input))
                        updateCommand.Transaction = transaction
                        insertCommand.Parameters.Add(CreateParameter("@ValvivioPrincipal_ID", DbDataType.UniqueIdentifier, 16, "ValvivioPrincipal_ID", DataRowVersion.Original, True, ParameterDirection.Input))
                        insertCommand.Transaction = transaction

                        'Declare adapter and add commands
                        Using adapter As DbDataAdapter = GetNewDataAdapter()
                            adapter.UpdateCommand = updateCommand
                            adapter.InsertCommand = insertCommand
                            ' This is always True here. Update only runs commands for Added or
                            ' Modified rows, which is why an Unchanged row was marked above.
                            adapter.AcceptChangesDuringUpdate = localTransaction
                            ' For a Modified row the adapter runs UpdateCommand; for an Added row
                            ' it runs InsertCommand, which writes only the key column and leaves
                            ' the three data columns null.
                            adapter.Update(New DataRow() {row})
                        End Using
                    End Using
                End Using
            End Using
        End Sub

        ''' <summary>
        ''' Writes only StatusLayoutXML for the row's principal within the caller's transaction.
        ''' Whether it updates or inserts depends on the row state after the assignment below.
        ''' </summary>
        Public Shared Sub SaveStatusLayout(ByVal row As DataRow, ByVal statusLayout As Byte(), ByVal transaction As DbTransaction)
            ' Read before the column is set, because setting it turns an Unchanged row into
            ' Modified. Only a row with no pending changes is accepted after the update; an Added
            ' or already Modified row keeps its state and any other pending edits.
            Dim localTransaction As Boolean = row.RowState = DataRowState.Unchanged
            ' Setting the column gives the adapter something to send: an Unchanged row becomes
            ' Modified, so UpdateCommand runs, while an Added row stays Added, so InsertCommand
            ' runs.
            row("StatusLayoutXML") = statusLayout
            Using updateCommand As DbCommand = GetNewCommand("UPDATE ValvivioPrincipalPreferences SET StatusLayoutXML = @StatusLayoutXML WHERE ValvivioPrincipal_ID = @ValvivioPrincipal_ID", transaction.Connection)
                Using insertCommand As DbCommand = GetNewCommand("INSERT INTO ValvivioPrincipalPreferences ([ValvivioPrincipal_ID], [StatusLayoutXML]) VALUES (@ValvivioPrincipal_ID, @StatusLayoutXML)", transaction.Connection)
                    Using deleteCommand As DbCommand = GetNewCommand("DELETE FROM ValvivioPrincipalPreferences WHERE ValvivioPrincipal_ID = @ValvivioPrincipal_ID", transaction.Connection)
                        'Add original command parameter
                        deleteCommand.Parameters.Add(CreateParameter("@ValvivioPrincipal_ID", DbDataType.UniqueIdentifier, 16, "ValvivioPrincipal_ID", DataRowVersion.Original, True, ParameterDirection.Input))
                        deleteCommand.Transaction = transaction

                        updateCommand.Parameters.Add(CreateParameter("@ValvivioPrincipal_ID", DbDataType.UniqueIdentifier, 16, "ValvivioPrincipal_ID", DataRowVersion.Original, True, ParameterDirection.Input))
                        updateCommand.Parameters.Add(CreateParameter("@StatusLayoutXML", DbDataType.Image, 0, "StatusLayoutXML", DataRowVersion.Current, False, ParameterDirection.Input))
                        ' During Update the adapter reloads parameter values from their source
                        ' columns. The row column was just set to the same array, so both sources
                        ' give statusLayout.
                        updateCommand.Parameters("@StatusLayoutXML").Value = statusLayout
                        updateCommand.Transaction = transaction
                        insertCommand.Parameters.Add(CreateParameter("@ValvivioPrincipal_ID", DbDataType.UniqueIdentifier, 16, "ValvivioPrincipal_ID", DataRowVersion.Original, True, ParameterDirection.Input))
                        insertCommand.Parameters.Add(CreateParameter("@StatusLayoutXML", DbDataType.Image, 0, "StatusLayoutXML", DataRowVersion.Current, False, ParameterDirection.Input))
                        insertCommand.Parameters("@StatusLayoutXML").Value = statusLayout
                        insertCommand.Transaction = transaction

                        'Declare adapter and add commands
                        Using adapter As DbDataAdapter = GetNewDataAdapter()
                            adapter.UpdateCommand = updateCommand
                            adapter.InsertCommand = insertCommand
                            ' Example: a new row from GetPreferences for an unknown principal is
                            ' Added, so localTransaction is False, the insert runs, and the row
                            ' stays Added. The next save of that row takes the insert path again.
                            ' A loaded Unchanged row instead becomes Modified, is updated, and is
                            ' then accepted back to Unchanged.
                            adapter.AcceptChangesDuringUpdate = localTransaction
                            adapter.Update(New DataRow() {row})
                        End Using
                    End Using
                End Using
            End Using
        End Sub

        ''' <summary>
        ''' Follows the same pattern as SaveStatusLayout but for RememberedPreferencesXML; only that
        ''' column appears in the update and the insert.
        ''' </summary>
        Public Shared Sub SaveRememberedPreferences(ByVal row As DataRow, _
                                                    ByVal rememberedPreferences As Byte(), _
                                                    ByVal transaction As DbTransaction)
            ' Read before the assignment for the same reason as in SaveStatusLayout: afterwards
            ' the state could never be Unchanged.
            Dim localTransaction As Boolean = row.RowState = DataRowState.Unchanged
            row("RememberedPreferencesXML") = rememberedPreferences
            Using updateCommand As DbCommand = GetNewCommand("UPDATE ValvivioPrincipalPreferences SET RememberedPreferencesXML = @RememberedPreferencesXML WHERE ValvivioPrincipal_ID = @ValvivioPrincipal_ID", transaction.Connection)
                Using insertCommand As DbCommand = GetNewCommand("INSERT INTO ValvivioPrincipalPreferences ([ValvivioPrincipal_ID], [RememberedPreferencesXML]) VALUES (@ValvivioPrincipal_ID, @RememberedPreferencesXML)", transaction.Connection)
                    Using deleteCommand As DbCommand = GetNewCommand("DELETE FROM ValvivioPrincipalPreferences WHERE ValvivioPrincipal_ID = @ValvivioPrincipal_ID", transaction.Connection)
                        'Add original command parameter
                        deleteCommand.Parameters.Add(CreateParameter("@ValvivioPrincipal_ID", DbDataType.UniqueIdentifier, 16, "ValvivioPrincipal_ID", DataRowVersion.Original, True, ParameterDirection.Input))
                        deleteCommand.Transaction = transaction

                        updateCommand.Parameters.Add(CreateParameter("@ValvivioPrincipal_ID", DbDataType.UniqueIdentifier, 16, "ValvivioPrincipal_ID", DataRowVersion.Original, True, ParameterDirection.Input))
                        updateCommand.Parameters.Add(CreateParameter("@RememberedPreferencesXML", DbDataType.Image, 0, "RememberedPreferencesXML", DataRowVersion.Current, False, ParameterDirection.Input))
                        updateCommand.Parameters("@RememberedPreferencesXML").Value = rememberedPreferences
                        updateCommand.Transaction = transaction
                        insertCommand.Parameters.Add(CreateParameter("@ValvivioPrincipal_ID", DbDataType.UniqueIdentifier, 16, "ValvivioPrincipal_ID", DataRowVersion.Original, True, ParameterDirection.Input))
                        insertCommand.Parameters.Add(CreateParameter("@RememberedPreferencesXML", DbDataType.Image, 0, "RememberedPreferencesXML", DataRowVersion.Current, False, ParameterDirection.Input))
                        insertCommand.Parameters("@RememberedPreferencesXML").Value = rememberedPreferences
                        insertCommand.Transaction = transaction

                        'Declare adapter and add commands
                        Using adapter As DbDataAdapter = GetNewDataAdapter()
                            adapter.UpdateCommand = updateCommand
                            adapter.InsertCommand = insertCommand
                            adapter.AcceptChangesDuringUpdate = localTransaction
                            ' An Added row is inserted with only the key and this column, so its
                            ' other preference columns start out null in the database.
                            adapter.Update(New DataRow() {row})
                        End Using
                    End Using
                End Using
            End Using
        End Sub

        ''' <summary>
        ''' Follows the same pattern for PreferencesXML, the column the stored-procedure commands in
        ''' the shared adapter also write.
        ''' </summary>
        Public Shared Sub SavePreferences(ByVal row As DataRow, _
                                      ByVal preferences As Byte(), _
                                      ByVal transaction As DbTransaction)
            ' True only for a row with no pending edits, so only such a row is accepted after a
            ' successful update.
            Dim localTransaction As Boolean = row.RowState = DataRowState.Unchanged
            row("PreferencesXML") = preferences
            Using updateCommand As DbCommand = GetNewCommand("UPDATE ValvivioPrincipalPreferences SET PreferencesXML = @PreferencesXML WHERE ValvivioPrincipal_ID = @ValvivioPrincipal_ID", transaction.Connection)
                Using insertCommand As DbCommand = GetNewCommand("INSERT INTO ValvivioPrincipalPreferences ([ValvivioPrincipal_ID], [PreferencesXML]) VALUES (@ValvivioPrincipal_ID, @PreferencesXML)", transaction.Connection)
                    Using deleteCommand As DbCommand = GetNewCommand("DELETE FROM ValvivioPrincipalPreferences WHERE ValvivioPrincipal_ID = @ValvivioPrincipal_ID", transaction.Connection)
                        'Add original command parameter
                        deleteCommand.Parameters.Add(CreateParameter("@ValvivioPrincipal_ID", DbDataType.UniqueIdentifier, 16, "ValvivioPrincipal_ID", DataRowVersion.Original, True, ParameterDirection.Input))
                        deleteCommand.Transaction = transaction

                        updateCommand.Parameters.Add(CreateParameter("@ValvivioPrincipal_ID", DbDataType.UniqueIdentifier, 16, "ValvivioPrincipal_ID", DataRowVersion.Original, True, ParameterDirection.Input))
                        updateCommand.Parameters.Add(CreateParameter("@PreferencesXML", Valvivio.Enums.DbDataType.Image, 0, "PreferencesXML", DataRowVersion.Current, False, ParameterDirection.Input))
                        updateCommand.Parameters("@PreferencesXML").Value = preferences
                        updateCommand.Transaction = transaction
                        insertCommand.Parameters.Add(CreateParameter("@ValvivioPrincipal_ID", DbDataType.UniqueIdentifier, 16, "ValvivioPrincipal_ID", DataRowVersion.Original, True, ParameterDirection.Input))
                        insertCommand.Parameters.Add(CreateParameter("@PreferencesXML", Valvivio.Enums.DbDataType.Image, 0, "PreferencesXML", DataRowVersion.Current, False, ParameterDirection.Input))
                        insertCommand.Parameters("@PreferencesXML").Value = preferences
                        insertCommand.Transaction = transaction

                        'Declare adapter and add commands
                        Using adapter As DbDataAdapter = GetNewDataAdapter()
                            adapter.UpdateCommand = updateCommand
                            adapter.InsertCommand = insertCommand
                            adapter.AcceptChangesDuringUpdate = localTransaction
                            ' If the update or insert fails, the exception reaches the caller, who
                            ' decides whether to roll back the shared transaction.
                            adapter.Update(New DataRow() {row})
                        End Using
                    End Using
                End Using
            End Using
        End Sub
#End Region
    End Class

End Namespace
