' Keeps one site's Bank rows in a shared in-memory DataTable in step with the database, and writes
' local changes back. A single shared data adapter is built once, on first use of the class. It
' holds the site SELECT and the insert, update and delete stored-procedure commands. Populate
' fills a scratch copy of the table through that adapter, reconciles the copy with the rows
' already in memory, and raises the shared events for rows that appear, vanish, or were edited
' locally but are gone from the server. GetBanks runs Populate before wrapping rows as Bank
' objects; Save and AcceptChanges hand rows to shared helpers along with the same adapter. The
' remaining functions open their own short-lived connections for single checks.
Imports Valvivio.Enums
Imports SolusCommunicationLibrary
Imports System.Data.Common
Imports System.Text

Namespace DAL
    ''' <summary>
    ''' All members are shared, so every caller in the process works on the same table, adapter,
    ''' command parameters and event subscribers.
    ''' </summary>
    Class Bank

        ''' <summary>
        ''' Raised by Populate with keepChanges for a locally edited row, not in Added state, that
        ''' the site query no longer returns; it fires before that row is re-fetched by ID.
        ''' </summary>
        Public Delegate Sub ModifiedRowDeletedEventEventHandler(ByVal id As Guid)
        Public Shared Event ModifiedRowDeletedEvent As ModifiedRowDeletedEventEventHandler
        ''' <summary>
        ''' Raised by Populate for each in-memory row of the site that is missing from the fetched
        ''' set, just before that row is removed from the table.
        ''' </summary>
        Public Delegate Sub RowDeletedEventEventHandler(ByVal id As Guid, ByVal e As EventArgs)
        Public Shared Event RowDeletedEvent As RowDeletedEventEventHandler
        ''' <summary>
        ''' Raised by Populate with a fetched row, before merging, when no local row has its ID and
        ''' its RowVersion is newer than the local maximum.
        ''' </summary>
        Public Delegate Sub RowAddedEventEventHandler(ByVal row As DataRow, ByVal e As EventArgs)
        Public Shared Event RowAddedEvent As RowAddedEventEventHandler

        Private Const tableName As String = "Bank"

        ''' <summary>
        ''' Populate and GetBanks test this table's column count to tell whether a schema has been
        ''' loaded.
        ''' </summary>
        Private Shared table As DataTable
        ''' <summary>
        ''' Shared field initializers run before the shared constructor body, so the adapter exists
        ''' before the schema is loaded.
        ''' </summary>
        Private Shared theAdapter As DbDataAdapter = CreateDataAdapter()

        Shared Sub New()
            table = CreateTableAndFillSchema(tableName)
        End Sub

        ''' <summary>
        ''' Built once, and its commands are reused by every Populate and Save, so parameter values
        ''' set on them persist between calls.
        ''' </summary>
        Private Shared Function CreateDataAdapter() As DbDataAdapter

            Dim da As DbDataAdapter = GetNewDataAdapter()

            Dim selectCommand As DbCommand = GetNewCommand()
            Dim insertCommand As DbCommand = GetNewCommand()
            Dim updateCommand As DbCommand = GetNewCommand()
            Dim deleteCommand As DbCommand = GetNewCommand()

            'selectCommand
            selectCommand.CommandText = "SELECT * FROM Bank WHERE Site_ID = @Site_ID AND Deleted = 0 Order By [Name] ASC"
            ' Only the select command gets its own connection here; Populate opens and closes it
            ' around each fill.
            selectCommand.Connection = GetNewConnection()
            selectCommand.Parameters.Add(CreateParameter("@Site_ID", DbDataType.UniqueIdentifier, 16, "Site_ID", DataRowVersion.Current, False, ParameterDirection.Input))
            da.SelectCommand = selectCommand

            'insertCommand
            insertCommand.CommandText = "InsertBank"
            insertCommand.CommandType = CommandType.StoredProcedure
            ' The client supplies the ID from the row's current values, and no RowVersion is sent
            ' on insert.
            insertCommand.Parameters.Add(CreateParameter("@ID", DbDataType.UniqueIdentifier, 16, "ID", DataRowVersion.Current, False, ParameterDirection.Input))
            insertCommand.Parameters.Add(CreateParameter("@Site_ID", DbDataType.UniqueIdentifier, 16, "Site_ID", DataRowVersion.Current, False, ParameterDirection.Input))
            insertCommand.Parameters.Add(CreateParameter("@Name", DbDataType.NVarChar, 50, "Name", DataRowVersion.Current, False, ParameterDirection.Input))
            insertCommand.Parameters.Add(CreateParameter("@SecurityLevel", DbDataType.Int, 4, "SecurityLevel", DataRowVersion.Current, False, ParameterDirection.Input))
            insertCommand.Parameters.Add(CreateParameter("@LastUpdate", DbDataType.DateTime, 8, "LastUpdate", DataRowVersion.Current, False, ParameterDirection.Input))
            insertCommand.Parameters.Add(CreateParameter("@LastUpdateBy", DbDataType.UniqueIdentifier, 16, "LastUpdateBy", DataRowVersion.Current, False, ParameterDirection.Input))
            insertCommand.Parameters.Add(CreateParameter("@Deleted", DbDataType.Bit, 1, "Deleted", DataRowVersion.Current, False, ParameterDirection.Input))
            da.InsertCommand = insertCommand

            'updateCommand
            updateCommand.CommandText = "UpdateBank"
            updateCommand.CommandType = CommandType.StoredProcedure
            updateCommand.Parameters.Add(CreateParameter("@Site_ID", DbDataType.UniqueIdentifier, 16, "Site_ID", DataRowVersion.Current, False, ParameterDirection.Input))
            updateCommand.Parameters.Add(CreateParameter("@Name", DbDataType.NVarChar, 50, "Name", DataRowVersion.Current, False, ParameterDirection.Input))
            updateCommand.Parameters.Add(CreateParameter("@SecurityLevel", DbDataType.Int, 4, "SecurityLevel", DataRowVersion.Current, False, ParameterDirection.Input))
            updateCommand.Parameters.Add(CreateParameter("@LastUpdate", DbDataType.DateTime, 8, "LastUpdate", DataRowVersion.Current, False, ParameterDirection.Input))
            updateCommand.Parameters.Add(CreateParameter("@LastUpdateBy", DbDataType.UniqueIdentifier, 16, "LastUpdateBy", DataRowVersion.Current, False, ParameterDirection.Input))
            updateCommand.Parameters.Add(CreateParameter("@Deleted", DbDataType.Bit, 1, "Deleted", DataRowVersion.Current, False, ParameterDirection.Input))
            ' ID and RowVersion come from the row's Original version, the values as last loaded or
            ' accepted, so the procedure gets the key and timestamp the client started from.
            updateCommand.Parameters.Add(CreateParameter("@Original_ID", DbDataType.UniqueIdentifier, 16, "ID", DataRowVersion.Original, False, ParameterDirection.Input))
            updateCommand.Parameters.Add(CreateParameter("@Original_RowVersion", DbDataType.Image, 8, "RowVersion", DataRowVersion.Original, False, ParameterDirection.Input))
            da.UpdateCommand = updateCommand

            ' deleteCommand
            deleteCommand.CommandText = "sp_deleteBank"
            deleteCommand.CommandType = CommandType.StoredProcedure
            ' Gives the delete procedure up to 300 seconds.
            deleteCommand.CommandTimeout = 300
            ' A deleted row exposes only its Original version, so the key must be read from it.
            deleteCommand.Parameters.Add(CreateParameter("@bankID", DbDataType.UniqueIdentifier, 16, "ID", DataRowVersion.Original, False, ParameterDirection.Input))
            deleteCommand.Parameters.Add(CreateParameter("@principalID", DbDataType.UniqueIdentifier, 16))
            da.DeleteCommand = deleteCommand

            Return da

        End Function

        ''' <summary>
        ''' Refreshes the site's rows in memory from the server. With keepChanges False, a fetched
        ''' row newer than the local maximum RowVersion replaces its local copy outright. With
        ''' keepChanges True, rows with pending edits keep their current values, and rows in
        ''' modifiedIDs that the site query no longer returns are fetched again by ID. Does nothing
        ''' when DatabaseState.CanConnect is False. If a connection cannot be opened, it sets
        ''' CanConnect False and exits before changing the table.
        ''' </summary>
        Public Shared Sub Populate(ByVal siteID As Guid, Optional ByVal keepChanges As Boolean = False, Optional ByVal modifiedIDs As List(Of Guid) = Nothing)

            If DatabaseState.CanConnect Then

                ' Zero columns means no schema is loaded yet; without one, the clone below would
                ' have no primary key for Rows.Find.
                If table.Columns.Count = 0 Then
                    If Not FillSchema(table) Then
                        Exit Sub
                    End If
                End If

                ' Clone copies only the schema, so the fetch lands in an empty table with the same
                ' primary key, which the Rows.Find calls below rely on.
                Dim populateTable As DataTable = ds.Tables(tableName).Clone()

                ' The lock serialises use of the shared select command and its connection, since
                ' the @Site_ID value is stored on the command itself.
                SyncLock theAdapter.SelectCommand
                    theAdapter.SelectCommand.Parameters("@Site_ID").Value = siteID
                    Try
                        theAdapter.SelectCommand.Connection.Open()
                    Catch ex As Exception
                        LogError(ex.ToString())
                        DatabaseState.CanConnect = False
                        Exit Sub
                    End Try
                    Try
                        theAdapter.Fill(populateTable)
                    Finally
                        theAdapter.SelectCommand.Connection.Close()
                    End Try
                End SyncLock

                ' The query is deferred and is re-evaluated on each enumeration, so later uses see
                ' the table after the removals below; ToArray takes a snapshot where rows are
                ' removed inside the loop.
                Dim modRows = From row As DataRow In ds.Tables(tableName) Where row.RowState <> DataRowState.Deleted AndAlso Equals(row("Site_ID"), siteID)

                ' Example: modifiedIDs holds A and B, the fetch returned A but not B, and the
                ' local B is Modified. B is appended as 'B', and once the trailing comma is
                ' trimmed the query reads WHERE ID IN ('B'). That query has no Deleted filter, so
                ' B is fetched back into the scratch table.
                If keepChanges AndAlso modifiedIDs IsNot Nothing AndAlso 0 < modifiedIDs.Count Then
                    Dim sb As New StringBuilder
                    For Each newID In modifiedIDs
                        Dim row As DataRow = Find(newID)
                        If populateTable.Rows.Find(newID) Is Nothing AndAlso row IsNot Nothing Then
                            ' An Added row has never been saved, so its absence from the server is
                            ' expected and it is not fetched again.
                            If CType(row.RowState, DataRowState) <> DataRowState.Added Then
                                sb.Append(String.Format("'{0}',", newID.ToString()))
                                RaiseEvent ModifiedRowDeletedEvent(newID)
                            End If
                        End If
                    Next

                    If 0 < sb.Length Then
                        sb.Remove(sb.Length - 1, 1)
                        Using cn As DbConnection = GetNewConnection()
                            Using da As DbDataAdapter = GetNewDataAdapter(String.Format("SELECT * FROM Bank WHERE ID IN ({0})", sb.ToString()), cn)
                                Try
                                    cn.Open()
                                Catch ex As Exception
                                    LogError(ex.ToString())
                                    DatabaseState.CanConnect = False
                                    ' Exits before any row is removed or merged, although
                                    ' ModifiedRowDeletedEvent has already been raised for the
                                    ' collected IDs.
                                    Exit Sub
                                End Try
                                da.Fill(populateTable)
                            End Using
                        End Using
                    End If
                End If

                ' Each local row of the site that is absent from the scratch table, after any
                ' re-fetch, is taken out with Rows.Remove rather than Delete, so no delete is
                ' queued for saving.
                For Each row As DataRow In modRows.ToArray()
                    If populateTable.Rows.Find(row("ID")) Is Nothing Then
                        RaiseEvent RowDeletedEvent(CType(row("ID"), Guid), New EventArgs)
                        SyncLock ds.Tables(tableName)
                        ds.Tables(tableName).Rows.Remove(row)
                        End SyncLock
                    End If
                Next

                ' Computed after the removals, from the rows that remain; fetched rows with a
                ' higher RowVersion count as new or changed on the server.
                Dim maxRowVersion As Long = Common.GetMaxRowVersion(modRows)

                'new rows
                Dim newRows As New List(Of DataRow)(From row As DataRow In populateTable Where TimestampOperators.Compare(row("RowVersion"), maxRowVersion) > 0)
                'new rows, but unmodified
                Dim unmodifiedRows As New List(Of DataRow)
                ' new rows must have ID's that are not already in modRows
                ' just in case, loop thru newRows      ...but who knows...
                For Each populateRow As DataRow In newRows.ToArray()
                    ' Each newer row falls into one case. With no local row of its ID, it raises
                    ' RowAddedEvent and is merged as new. With keepChanges and an Unchanged local
                    ' row, it moves to unmodifiedRows. Otherwise, as a locally edited row under
                    ' keepChanges or any match without it, it stays in newRows.
                    Dim id As Guid = CType(populateRow("ID"), Guid)
                    ' FirstOrDefault runs the deferred modRows query again for every fetched row.
                    Dim matchingRow As DataRow = modRows.FirstOrDefault(Function(x As DataRow) Equals(x("ID"), id))
                    If matchingRow Is Nothing Then
                        RaiseEvent RowAddedEvent(populateRow, New EventArgs)
                    ElseIf keepChanges AndAlso CType(matchingRow.RowState, DataRowState) = DataRowState.Unchanged Then
                        unmodifiedRows.Add(populateRow)
                        newRows.Remove(populateRow)
                    End If
                Next

                ' Unmodified rows merge with preserveChanges False, so server values overwrite
                ' them. newRows merge with keepChanges, so when it is True an edited row keeps its
                ' current values and takes the server's as its original values. Columns missing
                ' from the local schema are ignored.
                SyncLock ds.Tables(tableName)
                    If 0 < unmodifiedRows.Count Then
                        ds.Merge(unmodifiedRows.ToArray(), False, MissingSchemaAction.Ignore)
                    End If
                    If 0 < newRows.Count Then
                        ds.Merge(newRows.ToArray(), keepChanges, MissingSchemaAction.Ignore)
                    End If
                End SyncLock

                If keepChanges AndAlso modifiedIDs IsNot Nothing AndAlso 0 < modifiedIDs.Count Then
                    ' Clears the Deleted flag on listed rows that came back with it set, such as
                    ' those fetched again by ID above, so the update command later sends @Deleted
                    ' as False.
                    Dim deleted = From row In ds.Tables(tableName).Rows.Cast(Of Object)() Where row.RowState <> DataRowState.Deleted AndAlso (modifiedIDs.Contains(CType(row("ID"), Guid)) And row("Deleted") = True)
                    For Each row As DataRow In deleted
                        row("Deleted") = False
                    Next
                End If

            End If

        End Sub

        ''' <summary>
        ''' Calls Populate without keepChanges, so newer server rows overwrite pending edits for the
        ''' site before the result is built. Returns a deferred query, and each enumeration builds
        ''' fresh Bank objects from the rows present at that time.
        ''' </summary>
        Public Shared Function GetBanks(ByVal site As Global.Valvivio.Site) As IEnumerable(Of Global.Valvivio.Bank)

            Populate(site.ID)
            ' No columns means the schema never loaded, so there is no Site_ID column to filter
            ' on.
            If table.Columns.Count = 0 Then
                Return Enumerable.Empty(Of Global.Valvivio.Bank)()
            End If
            Return From row In ds.Tables(tableName) Where row.RowState <> DataRowState.Deleted AndAlso CType(row("Site_ID"), Guid) = site.ID Select New Global.Valvivio.Bank(row, site)

        End Function

        Public Shared Function Create() As DataRow
            Return CreateRow(tableName)
        End Function

        Public Shared Sub Add(ByVal row As DataRow)
            AddRow(row, tableName, True)
        End Sub

        Public Shared Sub Delete(ByVal row As DataRow)

            ' The delete command is shared, and @principalID is given no source column, so its
            ' value is set from the current principal before each delete. This requires
            ' Thread.CurrentPrincipal to be a ValvivioPrincipal.
            theAdapter.DeleteCommand.Parameters("@principalID").Value = CType(System.Threading.Thread.CurrentPrincipal, Global.Valvivio.ValvivioPrincipal).ID
            DeleteRow(row)

        End Sub

        ''' <summary>
        ''' Both overloads pass the shared adapter to Common.Save together with the caller's
        ''' transaction.
        ''' </summary>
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
        ''' Looks the row up by the table's primary key and returns Nothing when no row has that ID.
        ''' </summary>
        Public Shared Function Find(ByVal id As Guid) As DataRow
            Return ds.Tables(tableName).Rows.Find(id)
        End Function

        ''' <summary>
        ''' Delegates to Common with the table name and a Site_ID filter, unlike the calculation
        ''' over in-memory rows in Populate.
        ''' </summary>
        Public Shared Function GetMaxRowVersion(ByVal siteID As Guid) As Long

            Return Common.GetMaxRowVersion(tableName, "Site_ID", siteID)

        End Function

        ''' <summary>
        ''' Reads the server's Deleted flag for one bank, whatever filter the site query uses.
        ''' Returns False when no row has that ID or the connection cannot be opened. Unlike the
        ''' panel checks, it tries to connect even when CanConnect is already False.
        ''' </summary>
        Public Shared Function BankHasBeenDeleted(id As Guid) As Boolean
            Using cn As DbConnection = GetNewConnection()
                Using cmd As DbCommand = GetNewCommand("SELECT [Deleted] FROM [Bank] WHERE [ID] = @ID", cn)
                    cmd.Parameters.Add(CreateParameterWithValue("@ID", DbDataType.UniqueIdentifier, 16, "ID", id))
                    Try
                        cn.Open()
                    Catch ex As Exception
                        LogError(ex.ToString())
                        DatabaseState.CanConnect = False
                        Return False
                    End Try
                    ' CloseConnection closes the connection when the reader is disposed, and
                    ' SingleRow suits a lookup by ID.
                    Using dr As DbDataReader = cmd.ExecuteReader(CommandBehavior.CloseConnection Or CommandBehavior.SingleRow)
                        If dr.Read() Then
                            Return CBool(dr("Deleted"))
                        End If
                        Return False
                    End Using
                End Using
            End Using
        End Function

        ''' <summary>
        ''' True when the bank has at least one non-deleted panel, joined through ECU, whose Type
        ''' equals PanelType.CA150EVKX. Returns False without querying when CanConnect is False, and
        ''' also when the connection fails.
        ''' </summary>
        Public Shared Function BankHasKonePanel(ByVal b As Global.Valvivio.Bank) As Boolean

            Dim result As Boolean = False
            If DatabaseState.CanConnect Then
                Using cn As DbConnection = GetNewConnection()
                    ' select top 1.  All we care about is existence
                    Using cmd As DbCommand = GetNewCommand("SELECT TOP 1 ECU.Panel_ID FROM ECU " +
                                                    "INNER JOIN Panel ON Panel.ID = ECU.Panel_ID " +
                                                    "WHERE " +
                                                        "Panel.Deleted = 0 AND " +
                                                        "Bank_ID = @Bank_ID AND " +
                                                        "Panel.Type = @KoneType ",
                                                        cn)
                        cmd.Parameters.Add(CreateParameterWithValue("@Bank_ID", DbDataType.UniqueIdentifier, 16, b.ID))
                        cmd.Parameters.Add(CreateParameterWithValue("@KoneType", DbDataType.Int, 4, PanelType.CA150EVKX))

                        Try
                            cn.Open()
                        Catch ex As Exception
                            LogError(ex.ToString())
                            DatabaseState.CanConnect = False
                            Return False
                        End Try
                        ' HasRows answers existence without reading the row.
                        Using dr As DbDataReader = cmd.ExecuteReader()
                            Return dr.HasRows
                        End Using
                    End Using
                End Using
            End If
            Return result
        End Function

        ''' <summary>
        ''' Mirrors the previous check with the type test inverted, so it is true for any
        ''' non-deleted panel of another type. A bank with panels of both kinds makes both functions
        ''' return True, and one with no panels makes both return False.
        ''' </summary>
        Public Shared Function BankHasValvivioPanel(ByVal b As Global.Valvivio.Bank) As Boolean

            Dim result As Boolean = False
            If DatabaseState.CanConnect Then
                Using cn As DbConnection = GetNewConnection()
                    ' select top 1.  All we care about is existence
                    Using cmd As DbCommand = GetNewCommand("SELECT TOP 1 ECU.Panel_ID FROM ECU " +
                                                    "INNER JOIN Panel ON Panel.ID = ECU.Panel_ID " +
                                                    "WHERE " +
                                                        "Panel.Deleted = 0 AND " +
                                                        "Bank_ID = @Bank_ID AND " +
                                                        "Panel.Type != @KoneType ",
                                                        cn)
                        cmd.Parameters.Add(CreateParameterWithValue("@Bank_ID", DbDataType.UniqueIdentifier, 16, b.ID))
                        cmd.Parameters.Add(CreateParameterWithValue("@KoneType", DbDataType.Int, 4, PanelType.CA150EVKX))

                        Try
                            cn.Open()
                        Catch ex As Exception
                            LogError(ex.ToString())
                            DatabaseState.CanConnect = False
                            Return False
                        End Try
                        Using dr As DbDataReader = cmd.ExecuteReader()
                            Return dr.HasRows
                        End Using
                    End Using
                End Using
            End If
            Return result
        End Function

    End Class

End Namespace
