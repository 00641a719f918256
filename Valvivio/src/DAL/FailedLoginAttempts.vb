' Stores and reads per-user failed login counts and lockout times in the FailedLoginAttempts table
' through ADO.NET data adapters. A shared constructor checks the database version, builds a shared
' adapter and loads an empty schema table that the methods clone as a template.
' GetFailedLoginAttempts reads the stored count for a user name. UpdateFailedLoginAttempts writes
' that count plus one and stamps a lockout time once the configured limit is reached.
' ClearFailedLoginAttempts deletes the user's rows; each method opens its own connection, and a
' failed open sets DatabaseState.CanConnect to False, which the first two methods check before
' doing anything.
Imports System.ComponentModel.DataAnnotations.Schema
Imports System.Data.Common
Imports Valvivio.DAL
Imports Valvivio.DbExtensions
Imports Valvivio.Enums

Namespace DAL
    Friend Class FailedLoginAttempts
        ''' <summary>
        ''' Adapter built once in the shared constructor.
        ''' </summary>
        Private Shared theAdapter As DbDataAdapter
        Private Shared tableName As String = "FailedLoginAttempts"
        ''' <summary>
        ''' Column layout of FailedLoginAttempts, holding no rows; methods clone it so each call
        ''' works on its own table.
        ''' </summary>
        Private Shared table As DataTable

        ''' <summary>
        ''' Runs once before first use, so the version check happens before any adapter or schema is
        ''' built.
        ''' </summary>
        Shared Sub New()
            CheckDatabaseVersion(Nothing, Nothing)

            theAdapter = CreateFailedAttemptsDataAdapter()
            table = CreateTableAndFillSchema(tableName)
        End Sub

        ''' <summary>
        ''' Builds a fresh adapter: select and delete are plain SQL keyed on UserName, while insert
        ''' and update call stored procedures whose parameters map to the row columns of the same
        ''' names. Callers replace the command connections with one they have opened.
        ''' </summary>
        Private Shared Function CreateFailedAttemptsDataAdapter() As DbDataAdapter
            Dim dbAdapter As DbDataAdapter = GetNewDataAdapter()
            Dim selectCommand As DbCommand = GetNewCommand()
            Dim insertCommand As DbCommand = GetNewCommand()
            Dim updateCommand As DbCommand = GetNewCommand()
            Dim deleteCommand As DbCommand = GetNewCommand()

            selectCommand.CommandText = "SELECT * FROM FailedLoginAttempts WHERE UserName = @UserName "

            ' Placeholder connection only; GetFailedLoginAttempts swaps in its own opened
            ' connection before filling.
            selectCommand.Connection = GetNewConnectionNoSQLServerCheck()
            selectCommand.Parameters.Add(CreateParameter("@UserName", DbDataType.NVarChar, 50, "UserName", DataRowVersion.Current, False, ParameterDirection.Input))

            dbAdapter.SelectCommand = selectCommand

            insertCommand.CommandText = "InsertFailedLoginAttempts"
            insertCommand.CommandType = CommandType.StoredProcedure
            insertCommand.Parameters.Add(CreateParameter("@UserName", DbDataType.NVarChar, 50, "UserName", DataRowVersion.Current, False, ParameterDirection.Input))
            insertCommand.Parameters.Add(CreateParameter("@Workstation", DbDataType.NVarChar, 255, "Workstation", DataRowVersion.Current, False, ParameterDirection.Input))
            insertCommand.Parameters.Add(CreateParameter("@SoftwareName", DbDataType.NVarChar, 50, "SoftwareName", DataRowVersion.Current, False, ParameterDirection.Input))
            insertCommand.Parameters.Add(CreateParameter("@NumberOfAttempts", DbDataType.Int, 4, "NumberOfAttempts", DataRowVersion.Current, False, ParameterDirection.Input))
            insertCommand.Parameters.Add(CreateParameter("@LastLockedOut", DbDataType.DateTime, 8, "LastLockedOut", DataRowVersion.Current, False, ParameterDirection.Input))
            dbAdapter.InsertCommand = insertCommand

            updateCommand.CommandText = "UpdateFailedLoginAttempts"
            updateCommand.CommandType = CommandType.StoredProcedure
            updateCommand.Parameters.Add(CreateParameter("@UserName", DbDataType.NVarChar, 50, "UserName", DataRowVersion.Current, False, ParameterDirection.Input))
            updateCommand.Parameters.Add(CreateParameter("@NumberOfAttempts", DbDataType.Int, 4, "NumberOfAttempts", DataRowVersion.Current, False, ParameterDirection.Input))
            updateCommand.Parameters.Add(CreateParameter("@LastLockedOut", DbDataType.DateTime, 8, "LastLockedOut", DataRowVersion.Current, False, ParameterDirection.Input))
            dbAdapter.UpdateCommand = updateCommand

            deleteCommand.CommandText = "DELETE FROM FailedLoginAttempts WHERE UserName = @UserName "
            deleteCommand.Parameters.Add(CreateParameter("@UserName", DbDataType.NVarChar, 50, "UserName", DataRowVersion.Current, False, ParameterDirection.Input))
            dbAdapter.DeleteCommand = deleteCommand

            Return dbAdapter
        End Function

        ''' <summary>
        ''' Returns Nothing when the database is unreachable or the schema can't be loaded.
        ''' Otherwise returns an object carrying the three inputs, with count and lockout time
        ''' filled from the first matching row if one exists.
        ''' </summary>
        Public Shared Function GetFailedLoginAttempts(username As String, workstation As String, softwarename As String) As Valvivio.FailedLoginAttempts
            If Not DatabaseState.CanConnect Then
                Return Nothing
            End If

            ' A table with no columns means the constructor's schema load did not succeed, so it
            ' is retried here.
            If table.Columns.Count = 0 AndAlso Not FillSchema(table) Then
                Return Nothing
            End If

            Dim fla As New Valvivio.FailedLoginAttempts With {.UserName = username, .Workstation = workstation, .SoftwareName = softwarename}
            Using scratchTable As DataTable = table.Clone
                Using connection As DbConnection = GetNewConnection
                    Try
                        connection.Open()
                    Catch ex As Exception
                        ErrorManagement.LogError(ex.ToString)
                        DatabaseState.CanConnect = False
                        Return Nothing
                    End Try
                    Using dbAdapter As DbDataAdapter = CreateFailedAttemptsDataAdapter()
                        dbAdapter.SelectCommand.Connection = connection
                        dbAdapter.SelectCommand.CommandTimeout = DefaultCommandTimeout
                        ' Only the user name filters the query; workstation and software name are
                        ' copied into the result but not matched.
                        dbAdapter.SelectCommand.Parameters("@UserName").Value = username

                        ' Suspends notifications and constraint checks while Fill loads rows, then
                        ' restores them.
                        scratchTable.BeginLoadData()
                        dbAdapter.Fill(scratchTable)
                        scratchTable.EndLoadData()

                        If scratchTable.Rows.Count > 0 Then
                            ' A null count in the database reads as 0.
                            fla.NumberOfAttempts = If(IsDBNull(scratchTable.Rows(0)("NumberOfAttempts")), 0, scratchTable.Rows(0)("NumberOfAttempts"))
                            fla.LastLockedOut = If(IsDBNull(scratchTable.Rows(0)("LastLockedOut")), Nothing, scratchTable.Rows(0)("LastLockedOut"))
                        End If
                    End Using
                End Using
            End Using

            Return fla
        End Function

        ''' <summary>
        ''' Records one more failed attempt. Whether the row is inserted or updated depends on the
        ''' count the caller passes in, normally the one from GetFailedLoginAttempts.
        ''' </summary>
        Public Shared Sub UpdateFailedLoginAttempts(fla As Valvivio.FailedLoginAttempts)
            If Not DatabaseState.CanConnect Then
                Exit Sub
            End If

            If table.Columns.Count = 0 AndAlso Not FillSchema(table) Then
                Exit Sub
            End If

            Using scratchTable As DataTable = table.Clone
                Dim dr As DataRow = scratchTable.NewRow
                dr("UserName") = fla.UserName
                dr("Workstation") = fla.Workstation
                dr("SoftwareName") = fla.SoftwareName
                ' No count becomes 1; otherwise the count goes up by one, e.g. 2 becomes 3.
                dr("NumberOfAttempts") = If(Not fla.NumberOfAttempts.HasValue, 1, fla.NumberOfAttempts.Value + 1)
                dr("LastLockedOut") = If(fla.LastLockedOut.HasValue, fla.LastLockedOut.Value, DBNull.Value)

                ' With a limit of 3, a stored count of 2 becomes 3, 3 >= 3 holds, and the lockout
                ' time is replaced with the current time passed through
                ' Utils.ConvertDateToUTCDate.
                If dr("NumberOfAttempts") >= Global.Valvivio.ApplicationSettings.AppSettings.AllowedLoginAttempts Then
                    dr("LastLockedOut") = Utils.ConvertDateToUTCDate(Now)
                End If
                ' Adding the row leaves its state as Added, which makes adapter.Update use the
                ' insert procedure.
                scratchTable.Rows.Add(dr)

                Using connection As DbConnection = GetNewConnection
                    Try
                        connection.Open()
                    Catch ex As Exception
                        ErrorManagement.LogError(ex.ToString)
                        DatabaseState.CanConnect = False
                        Exit Sub
                    End Try

                    Using adapter As DbDataAdapter = CreateFailedAttemptsDataAdapter()
                        ' When the incoming count is present and non-zero, a row already exists,
                        ' so the row is marked Unchanged and then Modified to send it through the
                        ' update procedure instead of the insert one.
                        If Not (Not fla.NumberOfAttempts.HasValue OrElse fla.NumberOfAttempts = 0) Then
                            dr.AcceptChanges()
                            dr.SetModified()
                        End If

                        If dr.RowState = DataRowState.Added Then
                            adapter.InsertCommand.Connection = connection
                            adapter.InsertCommand.CommandTimeout = DefaultCommandTimeout
                        Else
                            adapter.UpdateCommand.Connection = connection
                            adapter.UpdateCommand.CommandTimeout = DefaultCommandTimeout
                            theAdapter.UpdateCommand.Parameters("@UserName").Value = fla.UserName
                        End If

                        ' After a successful write the row is accepted and returns to Unchanged.
                        adapter.AcceptChangesDuringUpdate = True
                        adapter.Update(New DataRow() {dr})
                    End Using
                End Using
            End Using
        End Sub

        ''' <summary>
        ''' Removes every row for the user name, logging any error instead of throwing; unlike the
        ''' other methods it does not check DatabaseState.CanConnect first. A Nothing argument does
        ''' nothing.
        ''' </summary>
        Public Shared Sub ClearFailedLoginAttempts(fla As Valvivio.FailedLoginAttempts)
            If table.Columns.Count = 0 AndAlso Not FillSchema(table) Then
                Exit Sub
            End If

            Try
                If fla IsNot Nothing Then
                    Using connection As DbConnection = GetNewConnection
                        Try
                            connection.Open()
                        Catch ex As Exception
                            ErrorManagement.LogError(ex.ToString)
                            DatabaseState.CanConnect = False
                            Exit Sub
                        End Try

                        Try
                            Using sqlCommand As DbCommand = GetNewCommand()
                                ' Builds its own command rather than using the adapter's delete
                                ' command, because no DataRow is involved.
                                sqlCommand.CommandText = "DELETE FROM FailedLoginAttempts WHERE UserName = @UserName "
                                sqlCommand.Parameters.Add(CreateParameter("@UserName", DbDataType.NVarChar, 50, "UserName", DataRowVersion.Current, False, ParameterDirection.Input))
                                sqlCommand.Parameters("@UserName").Value = fla.UserName
                                sqlCommand.Connection = connection
                                sqlCommand.ExecuteNonQuery()
                            End Using
                        Catch ex As Exception
                            ErrorManagement.LogError(ex.ToString)
                        End Try
                    End Using
                End If
            Catch ex As Exception
                ErrorManagement.LogError(ex.ToString)

            End Try
        End Sub

    End Class
End Namespace
