Namespace DAL
    ''' <summary>
    ''' Shared data access for person-credential history. One adapter and one cached table serve the
    ''' whole process, and the shared constructor sets both up once.
    ''' </summary>
    Friend Class JoinPersonCredentialsHistory

#Region "Class Attributes"

        ' this table's name as used in the dataset, adapter and database
        Protected Shared tableName As String = "PersonCredentialsHistory"

        ' the DataTable into which the data is stored
        Private Shared table As DataTable

        ' the names of the two columns that form the key
        Protected Shared firstColumnName As String = "Person_ID"
        ''' <summary>
        ''' Create and Find use only these two columns. Update and delete also match on Assigned, so
        ''' one pair can have several rows over time.
        ''' </summary>
        Protected Shared secondColumnName As String = "Credential_ID"

        ' the SqlDataAdapter used to extract the latest data from the DB
        Protected Shared theAdapter As System.Data.Common.DbDataAdapter

#End Region

#Region "Constructor"

        ''' <summary>
        ''' Static constructor.
        ''' </summary>
        Shared Sub New()

            ' for wireless locks, get the adapter and datacommand
            theAdapter = CreatePersonCredentialsHistoryDataAdapter()

            ' set up the dataValuesList DataTable
            table = CreateTableAndFillSchema(tableName)

        End Sub

#End Region

#Region "Adapter Factory Functions"

        ''' <summary>
        ''' Create the table adapter with all queries needed.
        ''' </summary>
        Private Shared Function CreatePersonCredentialsHistoryDataAdapter() As System.Data.Common.DbDataAdapter
#Disable Warning BC42016, BC42016

            ' The adapter picks the insert, update or delete command from each row's state when
            ' changes are saved.
            Dim newSqlAdapter = GetNewDataAdapter()
            Dim selectCommand = GetNewCommand()
            Dim insertCommand = GetNewCommand()
            Dim updateCommand = GetNewCommand()
            Dim deleteCommand = GetNewCommand()

            ' Only rows for one credential are loaded. GetPersonCredentialsHistories sets
            ' @Credential_ID before each fill.
            selectCommand.CommandText = "SELECT * FROM PersonCredentialsHistory WHERE Credential_ID = @Credential_ID"
            ' The select command owns its connection, which is opened and closed around each fill.
            selectCommand.Connection = GetNewConnection()

            selectCommand.Parameters.Add(
                  CreateParameter("@Person_ID", Enums.DbDataType.UniqueIdentifier, 16, "Person_ID", DataRowVersion.Current, False, ParameterDirection.Input))
            selectCommand.Parameters.Add(
                  CreateParameter("@Credential_ID", Enums.DbDataType.UniqueIdentifier, 16, "Credential_ID", DataRowVersion.Current, False, ParameterDirection.Input))

            newSqlAdapter.SelectCommand = selectCommand

            ' Each parameter takes its value from the row column of the same name when the row is
            ' saved.
            insertCommand.CommandText = "InsertPersonCredentialsHistory"
            insertCommand.CommandType = CommandType.StoredProcedure

            insertCommand.Parameters.Add(
                  CreateParameter("@Person_ID", Enums.DbDataType.UniqueIdentifier, 16, "Person_ID", DataRowVersion.Current, False, ParameterDirection.Input))
            insertCommand.Parameters.Add(
                  CreateParameter("@Credential_ID", Enums.DbDataType.UniqueIdentifier, 16, "Credential_ID", DataRowVersion.Current, False, ParameterDirection.Input))
            insertCommand.Parameters.Add(
                  CreateParameter("@Assigned", Enums.DbDataType.DateTime, 8, "Assigned", DataRowVersion.Current, False, ParameterDirection.Input))
            insertCommand.Parameters.Add(
                  CreateParameter("@Removed", Enums.DbDataType.DateTime, 8, "Removed", DataRowVersion.Current, True, ParameterDirection.Input))

            newSqlAdapter.InsertCommand = insertCommand

            updateCommand.CommandText = "UpdatePersonCredentialsHistory"
            updateCommand.CommandType = CommandType.StoredProcedure

            updateCommand.Parameters.Add(
                  CreateParameter("@Person_ID", Enums.DbDataType.UniqueIdentifier, 16, "Person_ID", DataRowVersion.Current, False, ParameterDirection.Input))
            updateCommand.Parameters.Add(
                  CreateParameter("@Credential_ID", Enums.DbDataType.UniqueIdentifier, 16, "Credential_ID", DataRowVersion.Current, False, ParameterDirection.Input))
            updateCommand.Parameters.Add(
                  CreateParameter("@Assigned", Enums.DbDataType.DateTime, 8, "Assigned", DataRowVersion.Current, False, ParameterDirection.Input))
            updateCommand.Parameters.Add(
                  CreateParameter("@Removed", Enums.DbDataType.DateTime, 8, "Removed", DataRowVersion.Current, True, ParameterDirection.Input))
            ' The original-version parameters carry the key as it was loaded. This lets the
            ' procedure find the stored row even after the key columns were edited.
            updateCommand.Parameters.Add(
                  CreateParameter("@Original_Person_ID", Enums.DbDataType.UniqueIdentifier, 16, "Person_ID", DataRowVersion.Original, False, ParameterDirection.Input))
            updateCommand.Parameters.Add(
                  CreateParameter("@Original_Credential_ID", Enums.DbDataType.UniqueIdentifier, 16, "Credential_ID", DataRowVersion.Original, False, ParameterDirection.Input))
            updateCommand.Parameters.Add(
                  CreateParameter("@Original_Assigned", Enums.DbDataType.DateTime, 8, "Assigned", DataRowVersion.Original, False, ParameterDirection.Input))

            newSqlAdapter.UpdateCommand = updateCommand

            ' The delete matches the stored values of all three key columns, so a row edited
            ' before deletion still removes the right record.
            deleteCommand.CommandText =
               "DELETE FROM PersonCredentialsHistory WHERE " +
                     "Person_ID = @Original_Person_ID AND " +
                     "Credential_ID = @Original_Credential_ID AND " +
                     "Assigned = @Original_Assigned"

            deleteCommand.Parameters.Add(
                  CreateParameter("@Original_Person_ID", Enums.DbDataType.UniqueIdentifier, 16, "Person_ID", DataRowVersion.Original, False, ParameterDirection.Input))
            deleteCommand.Parameters.Add(
                  CreateParameter("@Original_Credential_ID", Enums.DbDataType.UniqueIdentifier, 16, "Credential_ID", DataRowVersion.Original, False, ParameterDirection.Input))
            deleteCommand.Parameters.Add(
                  CreateParameter("@Original_Assigned", Enums.DbDataType.DateTime, 8, "Assigned", DataRowVersion.Original, False, ParameterDirection.Input))

            newSqlAdapter.DeleteCommand = deleteCommand

            Return newSqlAdapter

#Enable Warning BC42016, BC42016

        End Function

#End Region

#Region "Read Functions"

        ''' <summary>
        ''' Gets all PersonCredentialsHistory for the given credential
        ''' </summary>
        ''' <param name="credentialID">the ID of the credential whose history we want to get.</param>
        Public Shared Sub GetPersonCredentialsHistories(credentialID As Guid)

            ' Loading is skipped while the database is marked unreachable. An empty schema is
            ' filled first, and if that fill fails, loading is skipped too.
            If DbExtensions.DatabaseState.CanConnect AndAlso
                        (table.Columns.Count <> 0 OrElse FillSchema(table)) Then

                ' The parameter value and the connection are shared by every caller, so concurrent
                ' loads must not interleave.
                SyncLock theAdapter.SelectCommand
                    theAdapter.SelectCommand.Parameters("@Credential_ID").Value = credentialID

                    ' primary keyed table so we do not need to clear the data table
                    Try

                        ' open the connection
                        theAdapter.SelectCommand.Connection.Open()

                    Catch ex As Exception

                        ' just exit rather than filling the table
                        ErrorManagement.LogError(ex.ToString)

                        ' From here on, later loads are skipped until CanConnect is set back.
                        DbExtensions.DatabaseState.CanConnect = False
                        Return

                    End Try

                    ' fill the table with the fresh data
                    Try
                        theAdapter.Fill(ds, tableName)
                    Finally
                        ' close the connection
                        theAdapter.SelectCommand.Connection.Close()
                    End Try

                End SyncLock

            End If

        End Sub

#End Region

#Region "Create, Remove and Find Functions"

        ''' <summary>
        ''' Returns a new row for the PersonCredentialsHistory table.
        ''' </summary>
        Public Shared Function Create(firstColumnID As Guid, secondColumnID As Guid) As DataRow

            ' make a new row
            Dim newRow As DataRow = ds.Tables(tableName).NewRow

            ' add the data
            newRow(firstColumnName) = firstColumnID
            ' Assigned and Removed are left to the caller. The row stays detached until Add is
            ' called.
            newRow(secondColumnName) = secondColumnID

            Return newRow

        End Function

        ''' <summary>
        ''' Finds the history for a specific person and credential.
        ''' </summary>
        ''' <param name="firstColumnID">the ID of the person whose history we want.</param>
        ''' <param name="secondColumnID">the ID of the credential whose history we want.</param>
        Public Shared Function Find(firstColumnID As Guid, secondColumnID As Guid) As DataRow

            ' Returns Nothing when no live row matches. A key holding DBNull never equals a Guid.
            ' When several rows share the pair, only the first is returned.
            Return ds.Tables(tableName).Rows.Cast(Of DataRow)().FirstOrDefault(
                  Function(x)
                     ' Rows marked Deleted stay in the table until saved, and are skipped so they
                     ' are not returned again.
                     Return x.RowState <> DataRowState.Deleted AndAlso
                        (x(firstColumnName).Equals(firstColumnID) And
                        x(secondColumnName).Equals(secondColumnID))
                  End Function)

        End Function

        ''' <summary>
        ''' Marks the PersonCredentialsHistory row passed in as Deleted in the dataset.
        ''' </summary>
        ''' <param name="rowACU">The row to delete.</param>
        Public Shared Sub Delete(rowACU As DataRow)

            ' delete the row
            DeleteRow(rowACU)

        End Sub

        ''' <summary>
        ''' Adds the PersonCredentialsHistory row to the dataset.
        ''' </summary>
        ''' <param name="row">The row to add to the dataset.</param>
        Public Shared Sub Add(row As DataRow)

            ' don't add a row more than once.
            If row.RowState = DataRowState.Detached Then

                ' add the row
                ds.Tables(tableName).Rows.Add(row)

            End If

        End Sub

#End Region

    End Class

End Namespace
