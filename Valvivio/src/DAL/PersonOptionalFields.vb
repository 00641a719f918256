' Moves person optional-field values between the database and DataTables: either the shared table
' or working tables supplied by callers. Populate reads a person's values that have no Site_ID
' into a temporary table, reconciles them with the working table's pending edits and merges the
' result. Create and Save add and persist single rows, and Save retries a failed insert as an
' update. The shared constructor builds the schema and subscribes to table events and to
' optional-field deletion, so deleting a field also drops its cached values. The remaining methods
' run SQL directly for bulk edits inside a caller's transaction, distinct-value lists and
' assignment checks, while Populate and GetExistingValues return early once a failed open has set
' DatabaseState.CanConnect to False.
Option Strict On
Option Explicit On

Imports System.Data.Common
Imports System.Text

Imports Valvivio.DAL.Common
Imports Valvivio.DAL.DbExtensions
Imports Valvivio.Enums

Namespace DAL
    Friend Class PersonOptionalFields

        ''' <summary>
        ''' Raised by Populate with the original ID of a working row whose database row is gone,
        ''' just before that row is removed from the working table.
        ''' </summary>
        Public Delegate Sub PersonOptionalFieldDeletedEventHandler(optionalFieldID As Guid, e As EventArgs)
        Public Shared Event PersonOptionalFieldDeleted As PersonOptionalFieldDeletedEventHandler
        ''' <summary>
        ''' Handlers receive the added row itself; Row_Changed raises this only for rows that
        ''' already carry an original version when they are added.
        ''' </summary>
        Public Delegate Sub PersonOptionalFieldAddedEventHandler(row As DataRow, e As EventArgs)
        ''' <summary>
        ''' Event fired when a PersonOptionalField row is added to the table
        ''' </summary>
        Public Shared Event PersonOptionalFieldAdded As PersonOptionalFieldAddedEventHandler

        Public Delegate Sub ModifiedPersonOptionalFieldRemovedEventHandler(row As DataRow)
        Public Shared Event ModifiedPersonOptionalFieldRemoved As ModifiedPersonOptionalFieldRemovedEventHandler

#Region "Instance declarations"

        Private Shared staticAdapter As DbDataAdapter
        Private Shared tableName As String = "PersonOptionalFields"

        ''' <summary>
        ''' Shared table: Populate fills it when given no working table, and GetOptionalFieldValues
        ''' reads from it for persons in the shared table.
        ''' </summary>
        Private Shared table As DataTable

#End Region

#Region "Instantiate"

        ''' <summary>
        ''' Runs once, before the first use of any shared member. RowDeleted is routed to
        ''' Row_Changed too, where its Delete action matches no case and is ignored.
        ''' </summary>
        Shared Sub New()


            staticAdapter = CreatePersonOptionalFieldsDataAdapter()
            table = CreateTableAndFillSchema(tableName)

            AddHandler table.RowChanged, AddressOf Row_Changed
            AddHandler table.RowDeleted, AddressOf Row_Changed

            ' When an optional field is deleted, OptionalFieldDeleted drops every row in the
            ' dataset table that refers to it.
            AddHandler CommonOptionalField.OptionalFieldDeleted, AddressOf OptionalFieldDeleted

        End Sub

        ''' <summary>
        ''' Builds a new adapter on every call, so Populate and Save each get their own commands and
        ''' parameter values instead of sharing them. Reads use inline SQL; inserts and updates use
        ''' stored procedures.
        ''' </summary>
        Private Shared Function CreatePersonOptionalFieldsDataAdapter() As DbDataAdapter

            Dim adapter As DbDataAdapter = GetNewDataAdapter()

            ' 
            ' SELECT Command
            ' 
            Dim selectCommand As DbCommand = GetNewCommand()
            Dim insertCommand As DbCommand = GetNewCommand()
            Dim updateCommand As DbCommand = GetNewCommand()
            Dim deleteCommand As DbCommand = GetNewCommand()

            ' Loads only a person's common values: rows with a Site_ID are never read by this
            ' adapter.
            selectCommand.CommandText = "SELECT * FROM PersonOptionalFields WHERE Person_ID = @Person_ID AND Site_ID IS NULL"
            selectCommand.Connection = GetNewConnection()

            selectCommand.Parameters.Add(CreateParameter("@Person_ID", DbDataType.UniqueIdentifier, 16, "Person_ID",
                                        DataRowVersion.Current, False, ParameterDirection.Input))
            adapter.SelectCommand = selectCommand

            ' 
            ' InsertCommand
            ' 
            insertCommand.CommandText = "InsertPersonOptionalFields"
            insertCommand.CommandType = CommandType.StoredProcedure
            insertCommand.Parameters.Add(CreateParameter("@ID", DbDataType.UniqueIdentifier, 16, "ID", DataRowVersion.Current, False, ParameterDirection.Input))
            insertCommand.Parameters.Add(CreateParameter("@Person_ID", DbDataType.UniqueIdentifier, 16, "Person_ID",
                                        DataRowVersion.Current, False, ParameterDirection.Input))
            insertCommand.Parameters.Add(CreateParameter("@OptionalField_ID", DbDataType.UniqueIdentifier, 16, "OptionalField_ID",
                                        DataRowVersion.Current, False, ParameterDirection.Input))
            insertCommand.Parameters.Add(CreateParameter("@Site_ID", DbDataType.UniqueIdentifier, 16, "Site_ID",
                                        DataRowVersion.Current, True, ParameterDirection.Input))
            insertCommand.Parameters.Add(CreateParameter("@Value", DbDataType.NVarChar, 100, "Value",
                                        DataRowVersion.Current, False, ParameterDirection.Input))

            adapter.InsertCommand = insertCommand

            ' 
            ' UpdateCommand
            ' 
            updateCommand.CommandText = "UpdatePersonOptionalFields"
            updateCommand.CommandType = CommandType.StoredProcedure
            updateCommand.Parameters.Add(CreateParameter("@Person_ID", DbDataType.UniqueIdentifier, 16, "Person_ID",
                                        DataRowVersion.Current, False, ParameterDirection.Input))
            updateCommand.Parameters.Add(CreateParameter("@OptionalField_ID", DbDataType.UniqueIdentifier, 16, "OptionalField_ID",
                                        DataRowVersion.Current, False, ParameterDirection.Input))
            updateCommand.Parameters.Add(CreateParameter("@Site_ID", DbDataType.UniqueIdentifier, 16, "Site_ID",
                                        DataRowVersion.Current, True, ParameterDirection.Input))
            updateCommand.Parameters.Add(CreateParameter("@Value", DbDataType.NVarChar, 100, "Value",
                                        DataRowVersion.Current, False, ParameterDirection.Input))
            ' The update procedure receives the row's original ID and RowVersion rather than
            ' current values, so a locally changed ID still addresses the loaded database row; no
            ' current @ID is passed.
            updateCommand.Parameters.Add(CreateParameter("@Original_ID", DbDataType.UniqueIdentifier, 16, "ID",
                                        DataRowVersion.Original, False, ParameterDirection.Input))
            updateCommand.Parameters.Add(CreateParameter("@Original_RowVersion", DbDataType.Image, 8, "RowVersion",
                                        DataRowVersion.Original, False, ParameterDirection.Input))

            adapter.UpdateCommand = updateCommand

            ' 
            ' DeleteCommand
            ' 
            deleteCommand.CommandText = "DELETE FROM PersonOptionalFields WHERE ID = @Original_ID AND [RowVersion] = @Original_RowVersion"

            deleteCommand.Parameters.Add(CreateParameter("@Original_ID", DbDataType.UniqueIdentifier, 16, "ID",
                                        DataRowVersion.Original, False, ParameterDirection.Input))
            deleteCommand.Parameters.Add(CreateParameter("@Original_RowVersion", DbDataType.Image, 8, "RowVersion",
                                        DataRowVersion.Original, False, ParameterDirection.Input))

            adapter.DeleteCommand = deleteCommand

            Return adapter

        End Function

#End Region

#Region "Populate"

        ''' <summary>
        ''' Reloads a person's common values and reconciles them into workingTable, or into the
        ''' shared table when Nothing is given. keepChanges and modifiedIDs decide whether local
        ''' edits survive: a row edited locally but gone from the database is re-added, and a
        ''' locally modified row keeps its Value on top of fresh database values. Returns without
        ''' changes when offline or when the schema cannot be filled.
        ''' </summary>
        Public Shared Sub Populate(personID As Guid, workingTable As DataTable, Optional keepChanges As Boolean = False, _
                                                                                                Optional modifiedIDs As List(Of Guid) = Nothing)

            If Not DatabaseState.CanConnect Then Exit Sub

            ' The schema is filled lazily: a table created while offline has no columns, so
            ' filling is retried here and Populate stops if it still fails.
            If table.Columns.Count = 0 AndAlso Not FillSchema(table) Then
                Exit Sub
            End If

            If workingTable Is Nothing Then workingTable = table

            Dim adapter As DbDataAdapter = CreatePersonOptionalFieldsDataAdapter()
            ' Add lets Fill keep any columns from SELECT * that the schema lacks. The merge at the
            ' end ignores those columns, so they never reach the working table.
            adapter.MissingSchemaAction = MissingSchemaAction.Add
            ' The clone carries the primary key, which Rows.Find below needs to match working rows
            ' to fetched rows by ID.
            Dim tempTable As DataTable = table.Clone()

            SyncLock (adapter.SelectCommand)
                adapter.SelectCommand.Parameters("@Person_ID").Value = personID

                Try
                    ' A failed open logs the error, marks the database unreachable and leaves the
                    ' working table untouched. Later Populate calls then return at the first
                    ' check.
                    adapter.SelectCommand.Connection.Open()
                Catch ex As Exception
                    ErrorManagement.LogError(ex.ToString)
                    DatabaseState.CanConnect = False
                    Exit Sub
                End Try

                Try
                    ' Fill errors propagate to the caller, and the Finally block still closes the
                    ' connection.
                    adapter.Fill(tempTable)
                Finally
                    adapter.SelectCommand.Connection.Close()
                End Try
            End SyncLock

            ' clean up working rows that have been deleted in the database
            Dim workingRows As New List(Of DataRow)(
                    workingTable.Select(String.Format("Person_ID = '{0}' AND Site_ID is null", personID), _
                                        vbNullString, DataViewRowState.OriginalRows))
            ' Deleted rows match both this selection and the OriginalRows one, so they appear
            ' twice in the list. The Detached check below makes the second visit harmless once the
            ' first has removed the row.
            workingRows.AddRange(workingTable.Select(String.Format("Person_ID = '{0}' AND Site_ID is null", personID), vbNullString, DataViewRowState.Deleted))

            For Each workingRow As DataRow In workingRows
                ' A row removed earlier in this loop is Detached and no longer has an ID to read,
                ' so it is skipped.
                If workingRow.RowState <> DataRowState.Detached Then
                    ' Deleted rows have no current version, and for Modified rows the original ID
                    ' is the one the database knows, so both read ID from Original. Example: a
                    ' Modified row whose ID changed locally from A to B is looked up as A.
                    Dim rowVersion As DataRowVersion = If(workingRow.RowState = DataRowState.Deleted Or workingRow.RowState = DataRowState.Modified, DataRowVersion.Original, DataRowVersion.Default)
                    Dim cleanupRow As DataRow = tempTable.Rows.Find(workingRow.Item("ID", rowVersion))

                    ' If no fetched row has that ID, the database row has disappeared since this
                    ' row was loaded.
                    If cleanupRow Is Nothing And Not workingRow.RowState = DataRowState.Added Then
                        ' With keepChanges, IDs listed in modifiedIDs count as local edits to
                        ' keep; every other vanished row is dropped.
                        If keepChanges And (modifiedIDs IsNot Nothing AndAlso modifiedIDs.Contains(CType(workingRow("ID", rowVersion), Guid))) Then
                            ' item has been locally modified but deleted in the database, 
                            ' modify it so it stays put on Updates
                            Dim row As DataRow = workingTable.Rows.Find(workingRow.Item("ID", rowVersion))

                            If row IsNot Nothing Then
                                ' Value is captured before RejectChanges rolls it back to the
                                ' original.
                                Dim value As String = CStr(row("Value"))
                                row.RejectChanges()
                                ' SetAdded accepts only Unchanged rows, hence the RejectChanges
                                ' before it. Marked Added, the row goes through the insert command
                                ' on the next save and re-creates the database row.
                                row.SetAdded()
                                row.Item("Value") = value
                            End If
                        Else
                            ' Subscribers hear of the removal before the row leaves the table.
                            ' Rows.Remove detaches the row instead of marking it Deleted, so no
                            ' DELETE is later sent for a row the database no longer has.
                            RaiseEvent PersonOptionalFieldDeleted(CType(workingRow.Item("ID", DataRowVersion.Original), Guid), New EventArgs)

                            SyncLock workingTable
                            workingTable.Rows.Remove(workingRow)
                            End SyncLock
                        End If
                    ElseIf cleanupRow IsNot Nothing Then
                        ' After the excluded states only Modified remains. Copying the local Value
                        ' onto the fetched Unchanged row makes it Modified, with the database
                        ' values as its original. Example: local 'x' over database 'y' ends with
                        ' current 'x' and original 'y', so the kept edit carries the current
                        ' RowVersion.
                        If keepChanges AndAlso (workingRow.RowState <> DataRowState.Unchanged And _
                           workingRow.RowState <> DataRowState.Added And workingRow.RowState _
                           <> DataRowState.Detached And workingRow.RowState <> DataRowState.Deleted) Then

                            ' if the item is locally modified, keep changes
                            cleanupRow("Value") = workingRow.Item("Value")
                        End If
                    End If
                End If
            Next

            SyncLock workingTable
                ' With preserveChanges False, fetched rows overwrite matching working rows in both
                ' original and current versions, so unedited rows take the database values. Local
                ' edits survive only through the copies made above.
                workingTable.Merge(tempTable, False, MissingSchemaAction.Ignore)
            End SyncLock

        End Sub

#End Region

#Region "Row Cache Management"

        ''' <summary>
        ''' Raises PersonOptionalFieldAdded only for rows that already carry an original version
        ''' when added. A row built with NewRow and added by Rows.Add has only a current version and
        ''' raises nothing.
        ''' </summary>
        Private Shared Sub Row_Changed(sender As Object, e As DataRowChangeEventArgs)

            Select Case e.Action
                Case DataRowAction.Add
                    If e.Row.HasVersion(DataRowVersion.Original) Then
                        RaiseEvent PersonOptionalFieldAdded(e.Row, e)
                    End If
            End Select

        End Sub

        ''' <summary>
        ''' Persons in the shared table refresh and read the shared table. Other persons get a fresh
        ''' clone populated only for this call, so their rows never enter the shared table. The
        ''' result is lazy: rows are filtered and wrapped in PersonOptionalField only when
        ''' enumerated, so later changes to the table show up in it.
        ''' </summary>
        Public Shared Function GetOptionalFieldValues(person As Global.Valvivio.Person) As IEnumerable(Of PersonOptionalField)

            If person.IsInCommonTable Then
                Populate(person.ID, table, False, Nothing)
                Return table.AsEnumerable().Where(Function(row) row("Person_ID").Equals(person.ID) And IsDBNull(row("Site_ID"))) _
                                           .Select(Function(row) New PersonOptionalField(row, person))
            Else
                Dim workingTable As DataTable = table.Clone()
                Populate(person.ID, workingTable, False, Nothing)
                Return workingTable.AsEnumerable().Where(Function(row) row("Person_ID").Equals(person.ID) And IsDBNull(row("Site_ID"))) _
                                                  .Select(Function(row) New PersonOptionalField(row, person))
            End If

        End Function

        ''' <summary>
        ''' Creates a copy of the current table, meant to be used in conjuntion with <see cref="Populate"/> method.
        ''' </summary>
        ''' <returns>A DataTable containing all the structure of the table with no data.</returns>
        Public Shared Function GetTableCopy() As DataTable

            Return table.Clone()

        End Function

#End Region

#Region "Create"

        ''' <summary>
        ''' Persons in the shared table get a row from the common CreateRow helper, and workingTable
        ''' is ignored. Others get a detached NewRow of workingTable with a fresh ID and no other
        ''' column set; Save later adds it to its table.
        ''' </summary>
        Public Shared Function Create(ByVal person As Global.Valvivio.Person, ByVal workingTable As DataTable) As DataRow

            If (person.IsInCommonTable) Then
                Return CreateRow(tableName)
            Else
                Dim row As DataRow = workingTable.NewRow()
                row("ID") = Guid.NewGuid()
                Return row
            End If
        End Function

#End Region

#Region "Delete"

        Public Shared Sub Delete(row As DataRow)
            DeleteRow(row)
        End Sub

        ''' <summary>
        ''' Removes every stored value of the given optional fields, for all persons and sites,
        ''' inside the caller's transaction. Example: two field IDs build 'id1','id2', after the
        ''' trailing comma is trimmed. An empty list sends no command.
        ''' </summary>
        Public Shared Sub Delete(transaction As DbTransaction, ids As List(Of Guid))

            If transaction Is Nothing Then Throw New ArgumentNullException("conn", "Please provide a transaction")

            Dim sb As New StringBuilder
            For Each id As Guid In ids
                sb.Append(String.Format("'{0}',", id.ToString))
            Next

            If sb.Length > 0 Then
                ' remove last comma
                sb.Remove(sb.Length - 1, 1)

                Using command As DbCommand = GetNewCommand()
                    command.CommandText = String.Format("DELETE FROM PersonOptionalFields WHERE OptionalField_ID In ({0})",
                                                        sb.ToString)
                    command.Connection = transaction.Connection
                    command.Transaction = transaction
                    command.ExecuteNonQuery()
                End Using
            End If


        End Sub

#End Region

#Region "Save"

        ''' <summary>
        ''' Persists one row through a new adapter inside the transaction. When saving an Added row
        ''' raises a SqlException, the row is saved again as an update of the same ID.
        ''' </summary>
        Public Shared Sub Save(row As DataRow, transaction As DbTransaction)

            ' A new row from Create is still Detached and has no original version. It must be in
            ' its table before the adapter can see it as Added.
            If (row.RowState = DataRowState.Detached AndAlso Not row.HasVersion(DataRowVersion.Original)) Then
                row.Table.Rows.Add(row)
            End If

            Try
                Using adapter As DataAdapter = CreatePersonOptionalFieldsDataAdapter()
                    Common.Save(row, DirectCast(adapter, DbDataAdapter), transaction)
                End Using
            Catch ex As SqlClient.SqlException
                ' AcceptChanges turns the row Unchanged and SetModified then turns it Modified, so
                ' the adapter picks UpdateCommand. The row's own values become the original ID and
                ' RowVersion it passes.
                If (row.RowState = DataRowState.Added) Then
                    row.AcceptChanges()
                    row.SetModified()

                    Try
                        Using adapter As DataAdapter = CreatePersonOptionalFieldsDataAdapter()
                            Common.Save(row, DirectCast(adapter, DbDataAdapter), transaction)
                        End Using
                    Catch ex_retry As Exception
                        ' If the retry fails, the row is put back to Added, matching the failed
                        ' insert, and the retry's exception is the one thrown.
                        row.AcceptChanges()
                        row.SetAdded()

                        Throw ex_retry
                    End Try
                Else
                    Throw ex
                End If
            End Try
        End Sub

#End Region

#Region "GetMaxRowVersion"

        ''' <summary>
        ''' Collects the person's common rows and passes them to the shared helper. RowState is
        ''' tested first because reading a column of a Deleted row throws, and AndAlso keeps that
        ''' order.
        ''' </summary>
        Public Shared Function GetMaxRowVersion(personID As Guid) As Long

            Return Common.GetMaxRowVersion(
                ds.Tables(tableName).AsEnumerable.Where(Function(r) r.RowState <> DataRowState.Deleted AndAlso Object.Equals(r("Person_ID"), personID) AndAlso IsDBNull(r("Site_ID"))))

        End Function

#End Region

#Region "Find"

        ''' <summary>
        ''' Deleted rows are skipped before their columns are read. A row whose Site_ID is DBNull
        ''' never equals a boxed Guid, so common values are never returned. Returns Nothing when no
        ''' row matches.
        ''' </summary>
        Public Shared Function Find(personID As Guid, optionalFieldID As Guid, siteID As Guid) As DataRow
            ' Matches on person, field and site; the primary key is the ID column alone.
            Return ds.Tables(tableName).AsEnumerable().FirstOrDefault(Function(r) r.RowState <> DataRowState.Deleted AndAlso Object.Equals(r("Person_ID"), personID) AndAlso Object.Equals(r("OptionalField_ID"), optionalFieldID) AndAlso Object.Equals(r("Site_ID"), siteID))
        End Function

#End Region

#Region "IsAssigned"

        ''' <summary>
        ''' True when any stored value, with or without a site, refers to the optional field. A
        ''' failed open logs the error, marks the database unreachable and returns False, which is
        ''' the same answer as for an unused field.
        ''' </summary>
        Public Shared Function IsAssigned(ID As Guid) As Boolean
            Using conn As DbConnection = GetNewConnection()
                Using command As DbCommand = GetNewCommand()
                    command.CommandText = "SELECT ID FROM PersonOptionalFields WHERE OptionalField_ID = @ID"
                    command.Connection = conn

                    command.Parameters.Add(CreateParameterWithValue("@ID", DbDataType.UniqueIdentifier, 16, ID))

                    Try
                        conn.Open()
                    Catch ex As Exception
                        ErrorManagement.LogError(ex.ToString)
                        DatabaseState.CanConnect = False
                        Return False
                    End Try

                    Using reader As DbDataReader = command.ExecuteReader()

                        If reader.HasRows Then Return True Else Return False

                    End Using
                End Using
            End Using
        End Function

#End Region

#Region "OptionalFieldDeleted"

        ''' <summary>
        ''' Rows are removed, not deleted, so they leave the table without queuing DELETE commands.
        ''' ToList takes a snapshot of the matches first, because removing rows while enumerating
        ''' the table's rows would break that enumeration.
        ''' </summary>
        Private Shared Sub OptionalFieldDeleted(ByVal id As Guid, ByVal e As EventArgs)

            ' Matches on the original field ID where one exists, so rows whose field was edited
            ' locally are still removed.
            Dim rows = ds.Tables(tableName).AsEnumerable().Where(Function(r) CType(r("OptionalField_ID", LoadedVersion(r)), Guid) = id).Select(Function(r) r)

            For Each row In rows.ToList()
                ds.Tables(tableName).Rows.Remove(row)
            Next

        End Sub

#End Region

#Region "GetExistingValuesByPerson"
        ''' <summary>
        ''' Returns name and value pairs for all of the person's stored values, site-specific ones
        ''' included, as the rows of a DataRowCollection typed Object. A SqlException during the
        ''' fill is swallowed and Nothing is returned. An error opening the connection propagates,
        ''' and DatabaseState is not consulted.
        ''' </summary>
        Public Shared Function GetExistingValuesByPerson(personID As Guid) As Object

            Dim rowCollection As DataRowCollection = Nothing

            Using conn As DbConnection = GetNewConnection()

                Dim dsName = New DataSet

                Dim data_Reader_cmd As String = String.Empty

                data_Reader_cmd = String.Format("SELECT OptionalField.Name, PersonOptionalFields.Value " & _
                 " FROM PersonOptionalFields INNER JOIN [OptionalField] ON [OptionalField].ID = PersonOptionalFields.OptionalField_ID" & _
                 " WHERE Person_ID = '{0}' ", personID)

                conn.Open()

                Try

                    Using adapter As DbDataAdapter = GetNewDataAdapter(data_Reader_cmd, conn)

                        adapter.Fill(dsName)
                        rowCollection = dsName.Tables(0).Rows

                    End Using

                Catch ex As SqlClient.SqlException


                End Try

                Return rowCollection

            End Using


        End Function

        ''' <summary>
        ''' Lists each distinct value stored for the field across all persons and sites, most used
        ''' first, with ties ordered by value. Example: stored 'b','a','b','c' give 'b','a','c'.
        ''' Returns an empty list when offline or when the connection cannot be opened.
        ''' </summary>
        Public Shared Function GetExistingValues(optionalfield_ID As Guid) As List(Of Object)

            Dim result As New List(Of Object)

            If Not DatabaseState.CanConnect Then Return result

            Dim cmdText As String = "SELECT [Value] FROM	[PersonOptionalFields]" & _
                                    " WHERE	[OptionalField_ID] = @OptionalField_ID" & _
                                    " GROUP BY [Value]" & _
                                    " ORDER BY COUNT(*) DESC, [Value]"

            Using conn As DbConnection = GetNewConnection()
                Using cmd As DbCommand = GetNewCommand(cmdText, conn)

                    cmd.Parameters.Add(CreateParameterWithValue("@OptionalField_ID", DbDataType.UniqueIdentifier, 16, "OptionalField_ID", optionalfield_ID))

                    Try
                        conn.Open()
                    Catch ex As Exception
                        ErrorManagement.LogError(ex.ToString)
                        DatabaseState.CanConnect = False
                        Return result
                    End Try

                    ' CloseConnection closes the connection as soon as the reader is disposed.
                    Using reader As DbDataReader = cmd.ExecuteReader(CommandBehavior.CloseConnection)

                        While reader.Read()
                            result.Add(reader.GetValue(0))
                        End While

                    End Using

                End Using
            End Using

            Return result

        End Function

        ''' <summary>
        ''' Same as the overload above, limited to one site. Common values have a NULL Site_ID, so
        ''' they fail the equality test and are never listed.
        ''' </summary>
        Public Shared Function GetExistingValues(optionalfield_ID As Guid, site_ID As Guid) As List(Of Object)

            Dim result As New List(Of Object)

            If Not DatabaseState.CanConnect Then Return result

            Dim cmdText As String = "SELECT [Value] FROM	[PersonOptionalFields]" & _
                                    " WHERE	[OptionalField_ID] = @OptionalField_ID" & _
                                    " AND [Site_ID] = @Site_ID" & _
                                    " GROUP BY [Value]" & _
                                    " ORDER BY COUNT(*) DESC, [Value]"

            Using conn As DbConnection = GetNewConnection()
                Using cmd As DbCommand = GetNewCommand(cmdText, conn)

                    cmd.Parameters.Add(CreateParameterWithValue("@OptionalField_ID", DbDataType.UniqueIdentifier, 16, "OptionalField_ID", optionalfield_ID))
                    cmd.Parameters.Add(CreateParameterWithValue("@Site_ID", DbDataType.UniqueIdentifier, 16, "Site_ID", site_ID))

                    Try
                        conn.Open()
                    Catch ex As Exception
                        ErrorManagement.LogError(ex.ToString)
                        DatabaseState.CanConnect = False
                        Return result
                    End Try

                    Using reader As DbDataReader = cmd.ExecuteReader(CommandBehavior.CloseConnection)

                        While reader.Read()
                            result.Add(reader.GetValue(0))
                        End While

                    End Using

                End Using
            End Using

            Return result

        End Function

#End Region

#Region "BulkUpdate"

        ''' <summary>
        ''' Applies the same edits to many persons in the caller's transaction with one reused
        ''' command. For each person, site fields are written first and then common fields, each
        ''' upserted or deleted, and the person's LastUpdate stamp is set last.
        ''' </summary>
        Public Shared Sub BulkUpdate(settings As OptionalFieldsBulkUpdateSettings, principalID As Guid, transaction As DbTransaction)

            'create command 
            Using command As DbCommand = transaction.Connection.CreateCommand()

                command.Transaction = transaction
                ' A timeout of zero means the command waits without limit.
                command.CommandTimeout = 0

                command.Parameters.Add(CreateParameter("@Person_ID", DbDataType.UniqueIdentifier, 16, "Person_ID", DataRowVersion.Current, False, ParameterDirection.Input))
                command.Parameters.Add(CreateParameter("@OptionalField_ID", DbDataType.UniqueIdentifier, 16, "OptionalField_ID", DataRowVersion.Current, False, ParameterDirection.Input))
                command.Parameters.Add(CreateParameter("@Value", DbDataType.NVarChar, 100, "Value", DataRowVersion.Current, False, ParameterDirection.Input))
                command.Parameters.Add(CreateParameterWithValue("@PrincipalID", DbDataType.UniqueIdentifier, 16, principalID))

                ' The site parameter exists only when there are site settings, and it takes the
                ' site of the first one, so every site setting in the loop writes against that
                ' single site.
                If settings.SiteOptionalFieldsUpdateSettings.Count > 0 Then
                    command.Parameters.Add(CreateParameterWithValue("@Site_ID", DbDataType.UniqueIdentifier, 16, "Site_ID", settings.SiteOptionalFieldsUpdateSettings(0).Site.ID))
                End If

                For Each id As Guid In settings.PersonIDs

                    ' Parameters persist across iterations. Each statement changes only the values
                    ' it needs, and CommandText is replaced before every run.
                    command.Parameters.Item("@Person_ID").Value = id

                    'Site optional fields
                    For Each propertyUpdateSetting As OptionalFieldsUpdateSettings In settings.SiteOptionalFieldsUpdateSettings
                        If propertyUpdateSetting.EditValue And propertyUpdateSetting.FieldValue IsNot Nothing Then
                            ' The existence check matches on person, field and site. An existing
                            ' value for the field at this site is updated in place.
                            command.CommandText = "IF NOT EXISTS (SELECT 1 FROM PersonOptionalFields " & _
                                                  "               WHERE Person_ID = @Person_ID AND OptionalField_ID = @OptionalField_ID AND Site_ID = @Site_ID)" & _
                                                  "    INSERT INTO PersonOptionalFields (ID, Person_ID, OptionalField_ID, Site_ID, Value)" & _
                                                  "    VALUES (NEWID(), @Person_ID, @OptionalField_ID, @Site_ID, @Value) ELSE" & _
                                                  "    UPDATE PersonOptionalFields SET Value = @Value" & _
                                                  "    WHERE Person_ID = @Person_ID AND OptionalField_ID = @OptionalField_ID AND Site_ID = @Site_ID;"
                            command.Parameters.Item("@Value").Value = propertyUpdateSetting.FieldValue

                        Else
                            ' When EditValue is off or FieldValue is Nothing, the person's value
                            ' for this field is deleted instead of written.
                            command.CommandText = "DELETE FROM PersonOptionalFields WHERE Person_ID = @Person_ID AND OptionalField_ID = @OptionalField_ID;"
                            command.Parameters.Item("@Value").Value = String.Empty
                        End If

                        command.Parameters.Item("@OptionalField_ID").Value = propertyUpdateSetting.OptionalFieldID
                        command.ExecuteNonQuery()
                    Next

                    'Common optional fields
                    For Each propertyUpdateSetting As OptionalFieldsUpdateSettings In settings.CommonOptionalFieldsUpdateSettings
                        If propertyUpdateSetting.EditValue And propertyUpdateSetting.FieldValue IsNot Nothing Then
                            ' The insert names no Site_ID, so that column is left to the table's
                            ' default for common values.
                            command.CommandText = "IF NOT EXISTS (SELECT 1 FROM PersonOptionalFields " & _
                                                  "               WHERE Person_ID = @Person_ID AND OptionalField_ID = @OptionalField_ID)" & _
                                                  "    INSERT INTO PersonOptionalFields (ID, Person_ID, OptionalField_ID, Value)" & _
                                                  "    VALUES (NEWID(), @Person_ID, @OptionalField_ID, @Value) ELSE" & _
                                                  "    UPDATE PersonOptionalFields SET Value = @Value" & _
                                                  "    WHERE Person_ID = @Person_ID AND OptionalField_ID = @OptionalField_ID;"
                            command.Parameters.Item("@Value").Value = propertyUpdateSetting.FieldValue

                        Else
                            command.CommandText = "DELETE FROM PersonOptionalFields WHERE Person_ID = @Person_ID AND OptionalField_ID = @OptionalField_ID;"
                            command.Parameters.Item("@Value").Value = String.Empty
                        End If

                        command.Parameters.Item("@OptionalField_ID").Value = propertyUpdateSetting.OptionalFieldID
                        command.ExecuteNonQuery()
                    Next

                    ' Stamps the person as changed by the principal, once per person after all of
                    ' that person's field writes.
                    command.CommandText = "UPDATE Person SET LastUpdate = GETUTCDATE(), LastUpdateBy = @PrincipalID WHERE ID = @Person_ID;"
                    command.ExecuteNonQuery()

                Next

                If settings.SiteOptionalFieldsUpdateSettings.Count > 0 Then
                    ' Inserts one PersonSettingsBySite row for each person who has values at
                    ' @Site_ID but no settings row there yet. Example: P1 and P2 both have values
                    ' at site S and only P1 has a settings row, so only (P2, S) is inserted. It
                    ' runs once after the loop and covers every person, not only those in
                    ' settings.
                    command.CommandText = "INSERT INTO PersonSettingsBySite (Person_ID, Site_ID)" & _
                                          " SELECT DISTINCT PersonOptionalFields.Person_ID, PersonOptionalFields.Site_ID FROM PersonOptionalFields" & _
                                          " LEFT JOIN PersonSettingsBySite ON PersonSettingsBySite.Person_ID = PersonOptionalFields.Person_ID" & _
                                          "    AND PersonSettingsBySite.Site_ID = PersonOptionalFields.Site_ID" & _
                                          " WHERE PersonSettingsBySite.Site_ID IS NULL" & _
                                          " AND PersonOptionalFields.Site_ID = @Site_ID;"
                    command.ExecuteNonQuery()
                End If
            End Using
        End Sub

#End Region

    End Class
End Namespace
