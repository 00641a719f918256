' Loads, caches and saves the links between people and credentials in the shared data set's
' PersonCredentials table. One shared adapter selects a person's links. It inserts through a
' stored procedure and deletes with a batch that also stamps a Removed time on the matching
' history rows. Populate fills a clone under a lock on the select command and merges it into the
' cache, and GetCredentials calls it before joining cached credentials to cached links. Create,
' Find, Delete and Save work on cached rows, while the two GetPeopleCredentials overloads query
' the database directly and leave the cache alone.
Imports System.Data.Common
Imports System.Text

Namespace DAL
    Friend Class JoinPersonCredentials
        Protected Shared tableName As String = "PersonCredentials"
        ''' <summary>
        ''' Schema-only table; Populate checks its column count to know whether the schema has been
        ''' loaded yet.
        ''' </summary>
        Private Shared table As DataTable
        Protected Shared theAdapter As DbDataAdapter = CreatePersonCredentialsDataAdapter()

        ''' <summary>
        ''' Shared field initializers run before this body, so tableName and theAdapter are already
        ''' set when the schema table is built.
        ''' </summary>
        Shared Sub New()
            table = CreateTableAndFillSchema(tableName)
        End Sub

        ''' <summary>
        ''' Only the select command is given a connection here; the insert and delete commands are
        ''' built without one.
        ''' </summary>
        Private Shared Function CreatePersonCredentialsDataAdapter() As DbDataAdapter
            Dim theAdapter As DbDataAdapter = GetNewDataAdapter()
            Dim theSelectCommand As DbCommand = GetNewCommand()
            Dim theInsertCommand As DbCommand = GetNewCommand()
            Dim theDeleteCommand As DbCommand = GetNewCommand()

            '
            'theSelectCommand
            '
            theSelectCommand.CommandText = "SELECT * FROM PersonCredentials WHERE Person_ID = @Person_ID"
            theSelectCommand.Connection = GetNewConnection()
            ' The value is assigned per call in Populate, so the parameter starts without one.
            theSelectCommand.Parameters.Add(CreateParameter("@Person_ID", Enums.DbDataType.UniqueIdentifier, 16, "Person_ID", DataRowVersion.Current, False, ParameterDirection.Input))
            theAdapter.SelectCommand = theSelectCommand


            ' The stored procedure receives both IDs from the row's current values plus the
            ' Assigned time.
            theInsertCommand.CommandText = "InsertPersonCredentialsAndHistory"
            theInsertCommand.CommandType = CommandType.StoredProcedure
            theInsertCommand.Parameters.Add(CreateParameter("@Person_ID", Enums.DbDataType.UniqueIdentifier, 16, "Person_ID", DataRowVersion.Current, False, ParameterDirection.Input))
            theInsertCommand.Parameters.Add(CreateParameter("@Credential_ID", Enums.DbDataType.UniqueIdentifier, 16, "Credential_ID", DataRowVersion.Current, False, ParameterDirection.Input))
            theInsertCommand.Parameters.Add(CreateParameterWithValue("@Assigned", Enums.DbDataType.DateTime, 8, Now.ToUniversalTime()))

            theAdapter.InsertCommand = theInsertCommand

            theDeleteCommand.CommandText = "DELETE FROM PersonCredentials WHERE Person_ID = @Original_Person_ID AND Credential_ID = @Original_Credential_ID; " &
                                           "UPDATE PersonCredentialsHistory SET Removed = @Removed WHERE Person_ID = @Original_Person_ID AND Credential_ID = @Original_Credential_ID"
            ' A deleted DataRow only exposes its Original version, so the delete parameters must
            ' read Original rather than Current.
            theDeleteCommand.Parameters.Add(CreateParameter("@Original_Person_ID", Enums.DbDataType.UniqueIdentifier, 16, "Person_ID", DataRowVersion.Original, False, ParameterDirection.Input))
            theDeleteCommand.Parameters.Add(CreateParameter("@Original_Credential_ID", Enums.DbDataType.UniqueIdentifier, 16, "Credential_ID", DataRowVersion.Original, False, ParameterDirection.Input))
            theDeleteCommand.Parameters.Add(CreateParameterWithValue("@Removed", Enums.DbDataType.DateTime, 8, Now.ToUniversalTime()))

            theAdapter.DeleteCommand = theDeleteCommand

            Return theAdapter
        End Function

        ''' <summary>
        ''' Does nothing when the database is marked unreachable or the schema cannot be loaded;
        ''' otherwise adds the person's links to the cache.
        ''' </summary>
        Friend Shared Sub Populate(personID As Guid)
            If DatabaseState.CanConnect Then
                If table.Columns.Count <> 0 OrElse FillSchema(table) Then
                    ' Filling a clone keeps the cached table untouched until the fetched rows are
                    ' merged in one step.
                    Dim toBeAdded As DataTable = ds.Tables(tableName).Clone
                    ' The select command, its parameter and its connection are shared, so
                    ' concurrent callers must not set the value or open the connection at the same
                    ' time.
                    SyncLock theAdapter.SelectCommand
                        theAdapter.SelectCommand.Parameters("@Person_ID").Value = personID
                        Try
                            theAdapter.SelectCommand.Connection.Open()
                        Catch ex As Exception
                            LogError(ex.ToString())
                            DatabaseState.CanConnect = False
                            Exit Sub
                        End Try
                        Try
                            theAdapter.Fill(toBeAdded)
                        Finally
                            theAdapter.SelectCommand.Connection.Close()
                        End Try
                    End SyncLock
                    ' Merge matches on the table's primary key, so calling Populate twice for the
                    ' same person refreshes rows instead of duplicating them.
                    ds.Tables(tableName).Merge(toBeAdded)
                End If
            End If
        End Sub


        ''' <summary>
        ''' The result is a lazy query, evaluated when enumerated, over whatever the cache holds at
        ''' that moment.
        ''' </summary>
        Public Shared Function GetCredentials(person As Global.Valvivio.Person) As IEnumerable(Of Global.Valvivio.Credential)
            Populate(person.ID)
            Credential.Populate(person.ID, False, Nothing)
            ' Deleted link rows are skipped because reading their current values would throw. The
            ' Person_ID filter is needed because the cache also holds links loaded for other
            ' people.
            Return (From row In ds.Tables("Credential") Join row2 In ds.Tables(tableName).AsEnumerable.Where(Function(r) r.RowState <> DataRowState.Deleted) On row("ID") Equals row2("Credential_ID") Select row, row2).Where(Function(row2) row2.row2("Person_ID").Equals(person.ID)).Select(Function(a) New Global.Valvivio.Credential(a.row, person))
        End Function

        ''' <summary>
        ''' The row is returned detached; it only joins the table when Save adds it.
        ''' </summary>
        Public Shared Function Create(ByVal personID As Guid, ByVal credentialID As Guid) As DataRow
            Dim row As DataRow = ds.Tables(tableName).NewRow
            row("Person_ID") = personID
            row("Credential_ID") = credentialID
            Return row
        End Function

        Public Shared Function Find(ByVal personID As Guid, ByVal credentialID As Guid) As DataRow
            ' The key order matches Person_ID then Credential_ID, and Nothing comes back when no
            ' cached row matches.
            Return ds.Tables(tableName).Rows.Find(New Object() {personID, credentialID})
        End Function

        Public Shared Sub Delete(ByVal rowACU As DataRow)
            DeleteRow(rowACU)
        End Sub

        Public Shared Sub Save(ByVal row As DataRow, ByVal transaction As DbTransaction)
            ' A detached row with no original version, such as one from Create, is added here so
            ' its state becomes Added and the adapter inserts it.
            If row.RowState = DataRowState.Detached AndAlso Not row.HasVersion(DataRowVersion.Original) Then
                ds.Tables(tableName).Rows.Add(row)
            End If
            ' The shared commands are built once, so the Assigned and Removed times are set for
            ' each save.
            theAdapter.InsertCommand.Parameters("@Assigned").Value = Now.ToUniversalTime()
            theAdapter.DeleteCommand.Parameters("@Removed").Value = Now.ToUniversalTime()
            DAL.Common.Save(row, theAdapter, transaction)
        End Sub

        Friend Shared Sub AcceptChanges(ByVal rows() As DataRow)
            DAL.Common.AcceptChanges(rows)
        End Sub

        ''' <summary>
        ''' Returns Nothing when the connection cannot be opened. The list can hold the same
        ''' credential ID more than once if several people share it.
        ''' </summary>
        Public Shared Function GetPeopleCredentials(peopleIDs As List(Of Guid)) As List(Of Guid)
            Dim credentials As New List(Of Guid)

            Using cn As DbConnection = GetNewConnection()
                Try
                    cn.Open()
                Catch ex As Exception
                    LogError(ex.ToString())
                    DatabaseState.CanConnect = False
                    Return Nothing
                End Try
                Dim idList As New StringBuilder()
                For Each pId As Guid In peopleIDs
                    ' Each ID is quoted and comma-terminated, then the last comma is removed; two
                    ' IDs give 'id1','id2'.
                    idList.Append(String.Format("'{0}',", pId.ToString))
                Next
                If idList.Length > 0 Then
                    idList.Remove(idList.Length - 1, 1)
                End If

                Using cm As DbCommand = GetNewCommand(String.Format("SELECT * FROM PersonCredentials WHERE Person_ID IN ({0})", idList.ToString), cn)
                    Using reader = cm.ExecuteReader
                        While reader.Read
                            credentials.Add(reader("Credential_ID"))
                        End While
                    End Using
                End Using

            End Using

            Return credentials
        End Function

        ''' <summary>
        ''' Builds one batch that creates a temporary #people table, inserts each record's ID,
        ''' selects the joined credentials and drops the table. This keeps the temporary table on a
        ''' single connection.
        ''' </summary>
        Public Shared Function GetPeopleCredentials(peopleRecords As IEnumerable(Of DataRow)) As DataTable
            Dim peopleCredentials As DataTable = Nothing
            Dim credentials As New List(Of Guid)
            Dim idList As New StringBuilder
            idList.AppendLine("Create Table #people(id uniqueidentifier not null ); ")
            For Each row As DataRow In peopleRecords
                ' One Insert line per person row, using that row's ID column.
                idList.AppendLine(String.Format("Insert Into #people (id) Values('{0}'); ", row("ID").ToString))
            Next


            Using cn As DbConnection = GetNewConnection()
                Try
                    cn.Open()
                Catch ex As Exception
                    LogError(ex.ToString())
                    DatabaseState.CanConnect = False
                End Try

                ' The result has one row per person and credential pair: Person_ID followed by
                ' every Credential column.
                peopleCredentials = New DataTable("PersonCredentials")

                Using da As DbDataAdapter = GetNewDataAdapter(String.Format("{0}
                                                    SELECT PersonCredentials.Person_ID, [Credential].* FROM [Credential] 
                                                    JOIN PersonCredentials On [Credential].ID = PersonCredentials.Credential_ID
                                                    JOIN #people On PersonCredentials.Person_ID = #people.ID;

                                                    Drop Table #people;", idList.ToString), cn)

                    Try
                        ' Fill errors are logged and swallowed, so callers may receive an empty
                        ' table instead of an exception.
                        da.Fill(peopleCredentials)
                    Catch ex As Exception
                        LogError(ex.ToString())
                    End Try
                End Using
            End Using

            Return peopleCredentials
        End Function

    End Class
End Namespace
