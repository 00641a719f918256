' Keeps the shared in-memory CommunicationServers table in step with the database and offers
' row-level create, add, delete, save and lookup helpers over it. One shared data adapter is built
' when the class is first used. It reads rows ordered by name, inserts and updates through stored
' procedures, and deletes by ID plus row version. Populate reloads into a scratch copy, drops
' local rows that are gone from the database, raises events for removed and newly seen rows, and
' merges rows newer than the highest RowVersion held locally. GetCommunicationServer calls
' Populate before wrapping each non-deleted row, and two direct queries check name uniqueness and
' panel assignment.
Imports System.Data.Common
Imports Valvivio.DAL.Common
Imports Valvivio.Enums

Namespace DAL
Friend Class CommunicationServer
    ''' <summary>
    ''' Raised from Populate for each loaded row whose ID no longer comes back from the database. It
    ''' fires before the row is removed from the shared table, so handlers can still read the row.
    ''' </summary>
    Public Shared Event CommunicationServerDeleted(ByVal row As DataRow)
    ''' <summary>
    ''' Raised from Populate for each database row that is newer than the local maximum RowVersion
    ''' and whose ID is not yet held locally. The row passed belongs to the temporary load table,
    ''' not to the shared DataSet.
    ''' </summary>
    Public Shared Event CommunicationServerAdded(ByVal row As DataRow)

#Region "Table Helper Functions"
    Private Shared tableName As String = "CommunicationServers"

    ''' <summary>
    ''' Shared fields initialise in declaration order, so the adapter exists before the table schema
    ''' is filled. Every Populate and Save reuses this one adapter.
    ''' </summary>
    Private Shared theAdapter As DbDataAdapter = CreateOptionalFieldDataAdapter()
    ''' <summary>
    ''' If the schema comes back with no columns, Populate retries FillSchema and
    ''' GetCommunicationServer returns an empty sequence.
    ''' </summary>
    Private Shared table As DataTable = CreateTableAndFillSchema(tableName)


    ''' <summary>
    ''' Parameters bind to DataRow columns by source column name. Insert and update send each
    ''' column's Current value. Update and delete also send the Original ID and RowVersion, the
    ''' values as first loaded, so they target the row as it was read.
    ''' </summary>
    Private Shared Function CreateOptionalFieldDataAdapter() As DbDataAdapter
        Dim adapter = GetNewDataAdapter

        Dim selectCommand = GetNewCommand()
        ' The select command is the only one given a connection here.
        selectCommand.CommandText = "SELECT * FROM CommunicationServers ORDER BY Name"
        selectCommand.Connection = GetNewConnection()
        adapter.SelectCommand = selectCommand

        Dim insertCommand = GetNewCommand()
        insertCommand.CommandText = "InsertCommunicationServer"
        insertCommand.CommandType = CommandType.StoredProcedure

        ' The insert takes ID from the row itself, so the key GUID is assigned on the client
        ' before saving.
        insertCommand.Parameters.Add(CreateParameter("@ID", DbDataType.UniqueIdentifier, 16, "ID", DataRowVersion.Current, False, ParameterDirection.Input))
        insertCommand.Parameters.Add(CreateParameter("@Name", DbDataType.NVarChar, 50, "Name", DataRowVersion.Current, False, ParameterDirection.Input))
        insertCommand.Parameters.Add(CreateParameter("@ListenPort", DbDataType.Int, 4, "ListenPort", DataRowVersion.Current, False, ParameterDirection.Input))
        insertCommand.Parameters.Add(CreateParameter("@EncryptionLength", DbDataType.Int, 4, "EncryptionLength", DataRowVersion.Current, False, ParameterDirection.Input))
        insertCommand.Parameters.Add(CreateParameter("@EncryptionKey", DbDataType.NVarChar, 64, "EncryptionKey", DataRowVersion.Current, False, ParameterDirection.Input))
        insertCommand.Parameters.Add(CreateParameter("@OutputFilePath", DbDataType.NVarChar, 255, "OutputFilePath", DataRowVersion.Current, False, ParameterDirection.Input))
        insertCommand.Parameters.Add(CreateParameter("@UDPRemoteHost", DbDataType.NVarChar, 50, "UDPRemoteHost", DataRowVersion.Current, False, ParameterDirection.Input))
        insertCommand.Parameters.Add(CreateParameter("@UDPRemotePort", DbDataType.Int, 4, "UDPRemotePort", DataRowVersion.Current, False, ParameterDirection.Input))
        insertCommand.Parameters.Add(CreateParameter("@UDPLocalHost", DbDataType.NVarChar, 50, "UDPLocalHost", DataRowVersion.Current, False, ParameterDirection.Input))
        insertCommand.Parameters.Add(CreateParameter("@UDPLocalPort", DbDataType.Int, 4, "UDPLocalPort", DataRowVersion.Current, False, ParameterDirection.Input))
        insertCommand.Parameters.Add(CreateParameter("@KONEPrimaryHost", DbDataType.NVarChar, 50, "KONEPrimaryHost", DataRowVersion.Current, False, ParameterDirection.Input))
        insertCommand.Parameters.Add(CreateParameter("@KONEPrimaryPort", DbDataType.Int, 4, "KONEPrimaryPort", DataRowVersion.Current, False, ParameterDirection.Input))
        insertCommand.Parameters.Add(CreateParameter("@KONEBackupHost", DbDataType.NVarChar, 50, "KONEBackupHost", DataRowVersion.Current, False, ParameterDirection.Input))
        insertCommand.Parameters.Add(CreateParameter("@KONEBackupPort", DbDataType.Int, 4, "KONEBackupPort", DataRowVersion.Current, False, ParameterDirection.Input))
        insertCommand.Parameters.Add(CreateParameter("@thyssenkruppHost", DbDataType.NVarChar, 50, "thyssenkruppHost", DataRowVersion.Current, False, ParameterDirection.Input))
        insertCommand.Parameters.Add(CreateParameter("@KeepPackageHistory", DbDataType.Bit, 1, "KeepPackageHistory", DataRowVersion.Current, False, ParameterDirection.Input))
        insertCommand.Parameters.Add(CreateParameter("@SecurityLevel", DbDataType.Int, 4, "SecurityLevel", DataRowVersion.Current, False, ParameterDirection.Input))
        insertCommand.Parameters.Add(CreateParameter("@LastUpdate", DbDataType.DateTime, 8, "LastUpdate", DataRowVersion.Current, False, ParameterDirection.Input))
        insertCommand.Parameters.Add(CreateParameter("@LastUpdateBy", DbDataType.UniqueIdentifier, 16, "LastUpdateBy", DataRowVersion.Current, False, ParameterDirection.Input))

        adapter.InsertCommand = insertCommand


        Dim updateCommand = GetNewCommand()
        updateCommand.CommandText = "UpdateCommunicationServer"
        updateCommand.CommandType = CommandType.StoredProcedure

        ' The update has no current-ID parameter; the stored procedure gets the row's identity
        ' only through @Original_ID below.
        updateCommand.Parameters.Add(CreateParameter("@Name", DbDataType.NVarChar, 50, "Name", DataRowVersion.Current, False, ParameterDirection.Input))
        updateCommand.Parameters.Add(CreateParameter("@ListenPort", DbDataType.Int, 4, "ListenPort", DataRowVersion.Current, False, ParameterDirection.Input))
        updateCommand.Parameters.Add(CreateParameter("@EncryptionLength", DbDataType.Int, 4, "EncryptionLength", DataRowVersion.Current, False, ParameterDirection.Input))
        updateCommand.Parameters.Add(CreateParameter("@EncryptionKey", DbDataType.NVarChar, 64, "EncryptionKey", DataRowVersion.Current, False, ParameterDirection.Input))
        updateCommand.Parameters.Add(CreateParameter("@OutputFilePath", DbDataType.NVarChar, 255, "OutputFilePath", DataRowVersion.Current, False, ParameterDirection.Input))
        updateCommand.Parameters.Add(CreateParameter("@UDPRemoteHost", DbDataType.NVarChar, 50, "UDPRemoteHost", DataRowVersion.Current, False, ParameterDirection.Input))
        updateCommand.Parameters.Add(CreateParameter("@UDPRemotePort", DbDataType.Int, 4, "UDPRemotePort", DataRowVersion.Current, False, ParameterDirection.Input))
        updateCommand.Parameters.Add(CreateParameter("@UDPLocalHost", DbDataType.NVarChar, 50, "UDPLocalHost", DataRowVersion.Current, False, ParameterDirection.Input))
        updateCommand.Parameters.Add(CreateParameter("@UDPLocalPort", DbDataType.Int, 4, "UDPLocalPort", DataRowVersion.Current, False, ParameterDirection.Input))
        updateCommand.Parameters.Add(CreateParameter("@KONEPrimaryHost", DbDataType.NVarChar, 50, "KONEPrimaryHost", DataRowVersion.Current, False, ParameterDirection.Input))
        updateCommand.Parameters.Add(CreateParameter("@KONEPrimaryPort", DbDataType.Int, 4, "KONEPrimaryPort", DataRowVersion.Current, False, ParameterDirection.Input))
        updateCommand.Parameters.Add(CreateParameter("@KONEBackupHost", DbDataType.NVarChar, 50, "KONEBackupHost", DataRowVersion.Current, False, ParameterDirection.Input))
        updateCommand.Parameters.Add(CreateParameter("@KONEBackupPort", DbDataType.Int, 4, "KONEBackupPort", DataRowVersion.Current, False, ParameterDirection.Input))
        updateCommand.Parameters.Add(CreateParameter("@thyssenkruppHost", DbDataType.NVarChar, 50, "thyssenkruppHost", DataRowVersion.Current, False, ParameterDirection.Input))
        updateCommand.Parameters.Add(CreateParameter("@KeepPackageHistory", DbDataType.Bit, 1, "KeepPackageHistory", DataRowVersion.Current, False, ParameterDirection.Input))
        updateCommand.Parameters.Add(CreateParameter("@SecurityLevel", DbDataType.Int, 4, "SecurityLevel", DataRowVersion.Current, False, ParameterDirection.Input))
        updateCommand.Parameters.Add(CreateParameter("@LastUpdate", DbDataType.DateTime, 8, "LastUpdate", DataRowVersion.Current, False, ParameterDirection.Input))
        updateCommand.Parameters.Add(CreateParameter("@LastUpdateBy", DbDataType.UniqueIdentifier, 16, "LastUpdateBy", DataRowVersion.Current, False, ParameterDirection.Input))

        updateCommand.Parameters.Add(CreateParameter("@Original_ID", DbDataType.UniqueIdentifier, 16, "ID", DataRowVersion.Original, False, ParameterDirection.Input))
        ' RowVersion travels as an 8-byte binary value taken from the row's Original version.
        updateCommand.Parameters.Add(CreateParameter("@Original_RowVersion", DbDataType.Image, 8, "RowVersion", DataRowVersion.Original, False, ParameterDirection.Input))

        adapter.UpdateCommand = updateCommand

        Dim deleteCommand = GetNewCommand()
        ' The WHERE clause matches only while both the ID and RowVersion still equal the loaded
        ' values, so a row changed in the database since loading is left in place.
        deleteCommand.CommandText = "DELETE FROM CommunicationServers WHERE ID = @Original_ID AND [RowVersion] = @Original_RowVersion"


        deleteCommand.Parameters.Add(CreateParameter("@Original_ID", DbDataType.UniqueIdentifier, 16, "ID", DataRowVersion.Original, False, ParameterDirection.Input))
        deleteCommand.Parameters.Add(CreateParameter("@Original_RowVersion", DbDataType.Image, 8, "RowVersion", DataRowVersion.Original, False, ParameterDirection.Input))

        adapter.DeleteCommand = deleteCommand

        Return adapter
    End Function

    ''' <summary>
    ''' With KeepChanges False, every newer database row is merged with local edits overwritten.
    ''' With KeepChanges True, a newer row whose local copy is Unchanged is merged with overwrite,
    ''' while one whose local copy has edits is merged keeping those edits. Example: local max
    ''' RowVersion 100, database row A at 105 unchanged locally, row B at 107 edited locally; A
    ''' takes the database values, B keeps its edits.
    ''' </summary>
    Public Shared Sub Populate(Optional ByVal KeepChanges As Boolean = False, Optional ByVal modifiedIDs As List(Of Guid) = Nothing)
        ' Once a failure has marked the database unreachable, Populate returns silently and the
        ' table keeps whatever it already holds.
        If Not DatabaseState.CanConnect Then Exit Sub

        'ensure that we have the correct schema
        If table.Columns.Count = 0 Then
            If Not FillSchema(table) Then Exit Sub
        End If

        'temporary table for loading from database
        Dim TempTable As DataTable = ds.Tables(tableName).Clone

        ' The lock serialises use of the shared select command and its connection across threads.
        SyncLock theAdapter.SelectCommand
            Try
                ' A failed open logs the error, marks the database unreachable for later calls and
                ' leaves the table untouched.
                theAdapter.SelectCommand.Connection.Open()
            Catch ex As Exception
                ErrorManagement.LogError(ex.ToString)
                DatabaseState.CanConnect = False
                Exit Sub
            End Try
            Try
                ' Finally closes the connection even when Fill throws; the exception still reaches
                ' the caller.
                theAdapter.Fill(TempTable)
            Finally
                theAdapter.SelectCommand.Connection.Close()
            End Try
        End SyncLock

        ' The query is lazy and re-reads the live table each time it is enumerated. The
        ' max-RowVersion call and the lookup loop below therefore see the table after the
        ' removals.
        Dim rowList = From row As DataRow In ds.Tables(tableName) Select row

        'make sure that rows have not been removed from the database
        For Each row In rowList.ToArray
            ' Rows.Find relies on the cloned schema carrying ID as primary key. The local ID is
            ' read in the version Common.LoadedVersion picks for that row.
            If TempTable.Rows.Find(row.Item("ID", Common.LoadedVersion(row))) Is Nothing Then
                ' Added rows have never been saved, so their absence from the database is expected
                ' and they are kept.
                If row.RowState = DataRowState.Added Then Continue For
                RaiseEvent CommunicationServerDeleted(row)
                SyncLock ds.Tables(tableName)
                ds.Tables(tableName).Rows.Remove(row)
                End SyncLock
            End If
        Next

        ' Only rows whose RowVersion exceeds this highest value among rows still held are treated
        ' as new or changed.
        Dim RowVersion As Long = Common.GetMaxRowVersion(rowList)

        'get a list of data rows that need updating
        Dim newList As New List(Of DataRow)(From row As DataRow In TempTable Where TimestampOperators.Compare(row.Item("RowVersion"), RowVersion) > 0)

        'if there are no changes to be kept then there are no modifield rows
        Dim modifiedList As New List(Of DataRow)

        'if there are changed to be kept then it needs to modify the list of new changes to not overwrite the old
        For Each row In newList.ToArray
            ' The match uses the loaded ID of the local row, as in the removal check above.
            Dim result = rowList.FirstOrDefault(Function(x) Object.Equals(x.Item("ID", Common.LoadedVersion(x)), row.Item("ID")))
            If result Is Nothing Then
                RaiseEvent CommunicationServerAdded(row)
            Else
                If KeepChanges Then
                    'retain the changes since the last save
                    If result.RowState = DataRowState.Unchanged Then
                        ' Moving the row to modifiedList means it is merged with preserveChanges
                        ' False, so database values replace the untouched local copy.
                        modifiedList.Add(row)
                        newList.Remove(row)
                    End If
                End If
            End If
        Next

        'merge the changes into the DataSet
        SyncLock ds.Tables(tableName)
            ' Unchanged-local rows merge first without preserving changes. The remaining rows then
            ' merge preserving local edits only when KeepChanges is True.
            If modifiedList.Count > 0 Then ds.Merge(modifiedList.ToArray, False, MissingSchemaAction.Ignore)
            If newList.Count > 0 Then ds.Merge(newList.ToArray, KeepChanges, MissingSchemaAction.Ignore)
        End SyncLock

    End Sub

    Public Shared Function GetCommunicationServer() As IEnumerable(Of Valvivio.CommunicationServer)
        Populate()
        ' An empty schema means the table could not be described, so no objects are built.
        If table.Columns.Count = 0 Then Return Enumerable.Empty(Of Valvivio.CommunicationServer)
        ' Deleted rows are filtered out before wrapping. The sequence is lazy and reads the shared
        ' table when enumerated.
        Return From row As DataRow In ds.Tables(tableName) Where row.RowState <> DataRowState.Deleted Select New Valvivio.CommunicationServer(row)
    End Function

    ''' <summary>
    ''' The returned row is not yet part of the table; Add attaches it.
    ''' </summary>
    Public Shared Function Create() As DataRow
        Return CreateRow(tableName)
    End Function

    Public Shared Sub Delete(ByVal row As DataRow)
        DeleteRow(row)
    End Sub

    Public Shared Sub Add(ByVal row As DataRow)
        AddRow(row, tableName)
    End Sub

    ''' <summary>
    ''' The supplied transaction is passed through to Common.Save with the shared adapter, so
    ''' several tables can be saved in one transaction.
    ''' </summary>
    Public Shared Sub Save(ByVal rows As DataRow(), ByVal transaction As DbTransaction)
        Common.Save(rows, theAdapter, transaction)
    End Sub

    Public Shared Sub AcceptChanges(ByVal rows As DataRow())
        Common.AcceptChanges(rows)
    End Sub

    Public Shared Function GetMaxRowVersion() As Long
        Return Common.GetMaxRowVersion(tableName)
    End Function

    ''' <summary>
    ''' Searches only the local table, without calling Populate. Matching uses Object.Equals, so the
    ''' name must equal the stored value exactly. Returns Nothing when no row matches.
    ''' </summary>
    Public Shared Function Find(ByVal Name As String) As DataRow
        Return ds.Tables(tableName).AsEnumerable().FirstOrDefault(Function(x) Object.Equals(x.Item("Name"), Name))
    End Function
    ''' <summary>
    ''' Returns True when some other row, one with a different ID, already uses the name. Passing
    ''' the row's own ID lets an edited row keep its own name. Whenever the database cannot be
    ''' reached it also returns True, treating the name as taken.
    ''' </summary>
    Public Shared Function CommsServerNameExists(ByVal Name As String, ByVal ID As Guid) As Boolean


        If DatabaseState.CanConnect Then
            Using connection As DbConnection = GetNewConnection()
                Using command As DbCommand = connection.CreateCommand()
                    ' NOLOCK reads without waiting on locks, so the check can see uncommitted
                    ' rows.
                    command.CommandText = "SELECT Top 1 * FROM CommunicationServers WITH (NOLOCK) WHERE CommunicationServers.ID <> @ID AND CommunicationServers.Name = @Name "
                    command.Parameters.Add(CreateParameterWithValue("@ID", DbDataType.UniqueIdentifier, 16, ID))
                    command.Parameters.Add(CreateParameterWithValue("@Name", DbDataType.NVarChar, 50, Name))

                    Try
                        connection.Open()
                    Catch ex As Exception
                        ErrorManagement.LogError(ex.ToString)
                        DatabaseState.CanConnect = False
                        Return True
                    End Try

                    Using dataReader As DbDataReader = command.ExecuteReader()

                        ' Any matching row is enough; the columns are never read.
                        Return dataReader.HasRows

                    End Using
                End Using
            End Using
        End If
        Return True ' if db connection fails just assume its could be wrong

    End Function
    ''' <summary>
    ''' True when a panel not flagged as deleted references this ID in CommsLocation. When the
    ''' database is unreachable it returns False.
    ''' </summary>
    Public Shared Function IsAssigned(ByVal ID As Guid) As Boolean


        If Not DatabaseState.CanConnect Then Return False
        Using connection As DbConnection = GetNewConnection()
            Using command As DbCommand = connection.CreateCommand()
                command.CommandText = "SELECT * FROM Panel WHERE CommsLocation = @ID AND Deleted = 0 "
                command.Parameters.Add(CreateParameterWithValue("@ID", DbDataType.UniqueIdentifier, 16, ID))

                Try
                    connection.Open()
                Catch ex As Exception
                    ErrorManagement.LogError(ex.ToString)
                    DatabaseState.CanConnect = False
                    Return False
                End Try

                Using dataReader As DbDataReader = command.ExecuteReader()
                    Return dataReader.HasRows
                End Using
            End Using
        End Using
    End Function

#End Region
End Class
End Namespace
