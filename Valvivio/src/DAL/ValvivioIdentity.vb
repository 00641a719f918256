Namespace DAL
''' <summary>
''' Shared cache and adapter for ValvivioIdentity rows. Every instance method works on the same
''' table and the same select connection.
''' </summary>
Friend Class ValvivioIdentity

#Region " Type Adapters and DataTable "

    Private Shared theAdapter As System.Data.Common.DbDataAdapter
    Private Shared tableName As String = "ValvivioIdentity"
    Private Shared table As System.Data.DataTable

    ''' <summary>
    ''' The order matters: the database version check runs first, then the adapter, then the table
    ''' schema.
    ''' </summary>
    Shared Sub New()

        ' Initialize Channel database tables
        Common.CheckDatabaseVersion(Nothing, Nothing)

        ' DataAdapter must be created first because it defines the schema
        theAdapter = CreateUserDataAdapter()
        ' Table must be filled with schema after Adapter, but before accessing settings
        table = Common.CreateTableAndFillSchema(tableName)

    End Sub

    ''' <summary>
    ''' Creates a column mapped table adapter for settings
    ''' </summary>
    Private Shared Function CreateUserDataAdapter() As System.Data.Common.DbDataAdapter

        Dim newDataAdapter As System.Data.Common.DbDataAdapter = GetNewDataAdapter()
        Dim selectCommand As System.Data.Common.DbCommand = GetNewCommand()
        Dim insertCommand As System.Data.Common.DbCommand = GetNewCommand()
        Dim updateCommand As System.Data.Common.DbCommand = GetNewCommand()
        Dim deleteCommand As System.Data.Common.DbCommand = GetNewCommand()

        'select_Command
        selectCommand.CommandText = "SELECT * FROM ValvivioIdentity WHERE Name = @Name "
        ' This one connection is reused by every Populate call, so it is opened and closed only
        ' inside the SyncLock on the select command.
        selectCommand.Connection = GetNewConnectionNoSQLServerCheck()
        selectCommand.Parameters.Add(CreateParameter("@Name", DbDataType.NVarChar, 50, "Name"))
        newDataAdapter.SelectCommand = selectCommand

        'insert_Command
        insertCommand.CommandText = "InsertValvivioIdentity"
        insertCommand.CommandType = CommandType.StoredProcedure
        insertCommand.Parameters.Add(CreateParameter("@ID", DbDataType.UniqueIdentifier, 0, "ID"))
        insertCommand.Parameters.Add(CreateParameter("@Name", DbDataType.NVarChar, 50, "Name"))
        insertCommand.Parameters.Add(CreateParameter("@Password", DbDataType.NVarChar, 255, "Password"))
        insertCommand.Parameters.Add(CreateParameter("@RequiresPasswordReset", DbDataType.Bit, 1, "RequiresPasswordReset"))
        insertCommand.Parameters.Add(CreateParameter("@Salt", DbDataType.NVarChar, 255, "Salt"))
        newDataAdapter.InsertCommand = insertCommand

        'Update_Command
        updateCommand.CommandText = "UpdateValvivioIdentity"
        updateCommand.CommandType = CommandType.StoredProcedure
        ' Only RequiresPasswordReset is sent on update, so a change to Name, Password or Salt on a
        ' row is not written by Save. Passwords change through ResetPassword instead.
        updateCommand.Parameters.Add(CreateParameter("@RequiresPasswordReset", DbDataType.Bit, 1, "RequiresPasswordReset"))
        ' Original ID and RowVersion let the procedure match the row as it was read, not as it is
        ' now edited.
        updateCommand.Parameters.Add(CreateParameter("@Original_ID", DbDataType.UniqueIdentifier, 0, "ID", DataRowVersion.Original))
        updateCommand.Parameters.Add(CreateParameter("@Original_RowVersion", DbDataType.Image, 8, "RowVersion", DataRowVersion.Original))
        newDataAdapter.UpdateCommand = updateCommand

        'Delete command
        deleteCommand.CommandText = "DELETE FROM ValvivioIdentity WHERE ID = @Original_ID "
        deleteCommand.Parameters.Add(CreateParameter("@Original_ID", DbDataType.UniqueIdentifier, 0, "ID", DataRowVersion.Original))
        newDataAdapter.DeleteCommand = deleteCommand

        Return newDataAdapter

    End Function

    Friend Overloads Shared Function Populate(ByVal name As String, ByVal keepChanges As Boolean) As Integer

        ' Nothing in an Integer function is 0. Callers cannot tell "database unreachable" from "no
        ' matching row".
        If DatabaseState.CanConnect = False Then Return Nothing

        'Check for table schema
        If table.Columns.Count = 0 Then
            If FillSchema(table) = False Then
                Return 0
            End If
        End If

        Dim fromDb As Integer
        Using tempTable As System.Data.DataTable = ds.Tables(tableName).Clone()

            'Fill table
            SyncLock theAdapter.SelectCommand
                ' The parameter is set inside the lock because the adapter and its command are
                ' shared across threads.
                theAdapter.SelectCommand.Parameters("@Name").Value = name
                Try
                    theAdapter.SelectCommand.Connection.Open()
                Catch ex As Exception
                    LogError(ex.ToString)
                    'If the connection fails, we'll assume the database is unavailable
                    DatabaseState.CanConnect = False
                    Return 0
                End Try
                Try
                    fromDb = theAdapter.Fill(tempTable)
                Finally
                    theAdapter.SelectCommand.Connection.Close()
                End Try
            End SyncLock

            'Merge changes
            Dim tableChanges As System.Data.DataTable = table.GetChanges
            If tableChanges IsNot Nothing Then
                tableChanges.Merge(tempTable, keepChanges)
                tempTable.Merge(tableChanges, False)
            End If
            SyncLock ds.Tables(tableName)
                table.Merge(tempTable, False, System.Data.MissingSchemaAction.Ignore)
            End SyncLock

        End Using

        Return fromDb

    End Function

    Public Shared Function GetUser(ByVal name As String) As Data.DataRow

        ' This compares with 0, so a failed load and a name with no row both return Nothing.
        If Populate(name, False) = Nothing Then Return Nothing

        ' Uses the = operator on the cell, unlike GetUserRow, which lowercases both sides.
        Dim rowList = From r In ds.Tables(tableName) Where r.Item("Name") = name Select r
        Return If(rowList.Count > 0, rowList(0), Nothing)
    End Function

    ''' <summary>
    ''' A new user starts with an empty name and password and a fresh salt. The flag forces a
    ''' password change. The timestamp is converted to UTC to match GETUTCDATE used by
    ''' ResetPassword.
    ''' </summary>
    Public Shared Function Create() As Data.DataRow
        Dim newUser As Data.DataRow = CreateRow(tableName)
        newUser.Item("Name") = String.Empty
        newUser.Item("Password") = String.Empty
        newUser.Item("Salt") = Global.Valvivio.Crypto.GenerateSalt(64)
        newUser.Item("RequiresPasswordReset") = True
        newUser.Item("PasswordLastUpdate") = Utils.ConvertDateToUTCDate(Now)
        table.Rows.Add(newUser)
        Return newUser
    End Function

    Public Shared Sub Delete(ByVal row As Data.DataRow)
        DeleteRow(row)
    End Sub

    Public Shared Sub Save(ByVal row As Data.DataRow, ByVal transaction As Data.Common.DbTransaction)
        ' If a new row has been made but the end user has chosen not to fill details,
        ' the row gets discarded before any actual data is put in (for example, in cancelling a new person creation)
        ' However, child elements may have caused the table to be filled under the old object's name,
        ' so only a Detached, brand new row (one that had not been created when the table was read from the DB) will need to be added back to the table
        If row.RowState = DataRowState.Detached AndAlso Not row.HasVersion(DataRowVersion.Original) Then
            ds.Tables(tableName).Rows.Add(row)
        End If
        Common.Save(row, theAdapter, transaction)
    End Sub


    ''' <summary>
    ''' Returns a system user if it exists in the db
    ''' </summary>
    ''' <returns>the data row for the system user if it exists, otherwise nothing</returns>
    Public Shared Function GetUserRow(ByVal userName As String) As Data.DataRow
        ' When the database is flagged unavailable, only the cached table is searched.
        If DatabaseState.CanConnect Then

            'Check for table schema
            If table.Columns.Count = 0 Then
                If FillSchema(table) = False Then
                    Return Nothing
                End If
            End If

            Using tempTable As System.Data.DataTable = table.Clone
                Using conn As Data.Common.DbConnection = GetNewConnectionNoSQLServerCheck()
                    ' Only identities with an active, non-deleted principal are loaded here.
                    ' UserNameExists does not check IsActive.
                    Using cmd As Data.Common.DbCommand = GetNewCommand("SELECT KI.* FROM ValvivioIdentity KI JOIN ValvivioPrincipal KP on KI.Name = KP.Identity_Name WHERE KI.Name = @Name AND KP.IsActive = 1 AND KP.Deleted=0", conn)
                        cmd.Parameters.Add(CreateParameterWithValue("@Name", DbDataType.NVarChar, 50, "Name", userName))
                        Using da As Data.Common.DbDataAdapter = GetNewDataAdapter(cmd)

                            'Fill selected systemuser to temptable
                            Try
                                conn.Open()
                            Catch ex As Exception
                                LogError(ex.ToString)
                                'If the connection fails, we'll assume the database is unavailable
                                DatabaseState.CanConnect = False
                            End Try
                            ' A failed open falls through to the cached lookup below.
                            If conn.State = ConnectionState.Open Then da.Fill(tempTable)

                        End Using
                    End Using
                End Using

                SyncLock table
                    'Merge changed rows to os table
                    table.Merge(tempTable)
                End SyncLock

            End Using
        End If

        ' The name is the PK so there can only be 1 or 0
        Dim rowList As List(Of DataRow)
        SyncLock table
            rowList = (From row In table.Rows Where DirectCast(row, DataRow).Field(Of String)("Name").ToLower = userName.ToLower Select DirectCast(row, DataRow)).ToList()
        End SyncLock
        ' If two cached names differ only by case, Count is 2 and Nothing is returned.
        Return If(rowList.Count = 1, rowList(0), Nothing)

    End Function

    ''' <summary>
    ''' Clears RequiresPasswordReset, unlike the transaction overload, which sets it. The timestamp
    ''' comes from the database server clock. Returns 0 when no row has that name or the database is
    ''' unavailable.
    ''' </summary>
    Public Shared Function ResetPassword(ByVal userName As String, ByVal newPassword As String) As Integer
        If DatabaseState.CanConnect = False Then Return Nothing

        Dim affectedRows As Integer
        Using conn As Data.Common.DbConnection = GetNewConnectionNoSQLServerCheck()
            Using cmd As Data.Common.DbCommand = GetNewCommand()
                cmd.CommandText = "UPDATE ValvivioIdentity SET Password = @Password, RequiresPasswordReset = 0, PasswordLastUpdate = GETUTCDATE() WHERE Name = @Name "
                cmd.Connection = conn

                cmd.Parameters.Add(CreateParameterWithValue("@Password", DbDataType.NVarChar, 255, newPassword))
                cmd.Parameters.Add(CreateParameterWithValue("@Name", DbDataType.NVarChar, 50, userName))

                Try
                    conn.Open()
                Catch ex As Exception
                    LogError(ex.ToString)
                    'If the connection fails, we'll assume the database is unavailable
                    DatabaseState.CanConnect = False
                    Return Nothing
                End Try
                affectedRows = cmd.ExecuteNonQuery()
            End Using
        End Using
        Return affectedRows

    End Function

    ''' <summary>
    ''' Runs on the caller's transaction and connection, with no CanConnect check. Commit and
    ''' rollback stay with the caller. The new password is flagged so it must be changed at next
    ''' login.
    ''' </summary>
    Public Shared Function ResetPassword(ByVal userName As String, ByVal newPassword As String, ByVal transaction As Data.Common.DbTransaction) As Integer
        Dim affectedRows As Integer

        Using cmd As Data.Common.DbCommand = transaction.Connection.CreateCommand()
            cmd.CommandText = "UPDATE ValvivioIdentity SET Password = @Password, RequiresPasswordReset = 1, PasswordLastUpdate = GETUTCDATE() WHERE Name = @Name "
            cmd.Connection = transaction.Connection
            cmd.Transaction = transaction

            cmd.Parameters.Add(CreateParameterWithValue("@Password", DbDataType.NVarChar, 255, newPassword))
            cmd.Parameters.Add(CreateParameterWithValue("@Name", DbDataType.NVarChar, 50, userName))

            affectedRows = cmd.ExecuteNonQuery()
        End Using

        Return affectedRows
    End Function

    ''' <summary>
    ''' Forces the given user to reset their password next time they login
    ''' </summary>
    ''' <param name="transaction">Runs the force reset in a transaction (useful when changing names)</param>
    Public Shared Function ForceResetPassword(ByVal userName As String, ByVal transaction As Data.Common.DbTransaction) As Integer
        Dim affectedRows As Integer

        Using cmd As Data.Common.DbCommand = transaction.Connection.CreateCommand()
            cmd.CommandText = "UPDATE ValvivioIdentity SET RequiresPasswordReset = 1 WHERE Name = @Name "
            cmd.Connection = transaction.Connection
            cmd.Transaction = transaction

            cmd.Parameters.Add(CreateParameterWithValue("@Name", DbDataType.NVarChar, 50, userName))

            affectedRows = cmd.ExecuteNonQuery()
        End Using

        Return affectedRows
    End Function

    ''' <summary>
    ''' Checks whether a non-deleted principal exists for the given user name
    ''' </summary>
    ''' <returns>true if the userName/Principal exists</returns>
    ''' <remarks>
    ''' This method does not populate the data table, it queries the database directly.
    ''' </remarks>
    Friend Shared Function UserNameExists(ByVal userName As String) As Boolean
        ' False is also returned when the database is unreachable. Inactive principals still count
        ' as existing.
        Dim returnvalue As Boolean = False

        If DatabaseState.CanConnect = False Then Return returnvalue

        Using conn As Data.Common.DbConnection = GetNewConnectionNoSQLServerCheck()
            Dim cmd As Data.Common.DbCommand = GetNewCommand("SELECT ValvivioIdentity.* FROM ValvivioIdentity " &
                                                                   "JOIN ValvivioPrincipal On ValvivioPrincipal.Identity_Name = ValvivioIdentity.Name " &
                                                                   "WHERE ValvivioIdentity.Name = @Name AND ValvivioPrincipal.Deleted=0", conn)
            cmd.Parameters.Add(CreateParameterWithValue("@Name", DbDataType.NVarChar, 50, userName))

            Try
                conn.Open()
            Catch ex As Exception
                LogError(ex.ToString)
                'If the connection fails, we'll assume the database is unavailable
                DatabaseState.CanConnect = False
                Return returnvalue
            End Try

            Using reader As Data.Common.DbDataReader = cmd.ExecuteReader()
                If reader.HasRows Then returnvalue = True
            End Using

            Return returnvalue

        End Using
    End Function

#End Region

End Class
End Namespace
