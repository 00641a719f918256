' Provides data access for the application-settings record and a few related tables. A shared
' adapter is built once when the class loads and holds the select, insert, update and delete
' commands. Populate fills a clone of the cached table from the database and merges only rows with
' a newer RowVersion into the shared data set ds; GetApplicationSettings then wraps the first row
' in an AppSettings object. Edited rows are written through Save with a caller-supplied
' transaction, while the logo, firmware and key-data methods open their own connections and run
' SQL directly. Methods that take a DbTransaction run their command on its connection, so that
' work commits or rolls back with the caller's other changes.
Imports System.Data.SqlClient
Imports System.Data.Common
Imports System.Threading
Imports Valvivio.Enums


Namespace DAL
''' <summary>
''' Every member is Shared, and state lives only in the shared fields and the shared data set ds, so
''' every caller in the process sees the same cached settings.
''' </summary>
Friend Class ApplicationSettings

    ''' <summary>
    ''' Shared fields initialize in declaration order, so tableName must stay above theAdapter and
    ''' table, whose initializers read it.
    ''' </summary>
    Shared tableName As String = "ApplicationSettings"
    ''' <summary>
    ''' Built once on first use of the class. The same adapter, and so the same select connection,
    ''' serves every caller, which is why Populate locks its SelectCommand.
    ''' </summary>
    Private Shared theAdapter As DbDataAdapter = CreateApplicationSettingsDataAdapter()
    Private Shared table As DataTable = CreateTableAndFillSchema(tableName)

    ''' <summary>
    ''' Wires the four commands onto one adapter. Insert and update call stored procedures, while
    ''' select and delete are inline SQL. Each parameter is bound to a source column, so the adapter
    ''' fills it from the row being saved.
    ''' </summary>
    Private Shared Function CreateApplicationSettingsDataAdapter() As DbDataAdapter
        Dim da As DbDataAdapter = GetNewDataAdapter()
        Dim selectCmd As DbCommand = GetNewCommand()
        Dim insertCmd As DbCommand = GetNewCommand()
        Dim updateCmd As DbCommand = GetNewCommand()
        Dim deleteCmd As DbCommand = GetNewCommand()


        'selectCmd
        selectCmd.CommandText = "SELECT * FROM ApplicationSettings"
        ' The connection stays attached to the select command for the adapter's lifetime; Populate
        ' opens and closes it around each fill.
        selectCmd.Connection = GetNewConnectionNoSQLServerCheck()
        da.SelectCommand = selectCmd

        'insertCmd
        insertCmd.CommandText = "InsertApplicationSettings"
        insertCmd.CommandType = CommandType.StoredProcedure
        ' Insert sends each column's Current value, including the client-side ID. RowVersion is
        ' not passed.
        insertCmd.Parameters.Add(CreateParameter("@ID", DbDataType.UniqueIdentifier, 16, "ID", DataRowVersion.Current, False, ParameterDirection.Input))
        insertCmd.Parameters.Add(CreateParameter("@AutoGeneratePIN", DbDataType.Bit, 1, "AutoGeneratePIN", DataRowVersion.Current, False, ParameterDirection.Input))
        insertCmd.Parameters.Add(CreateParameter("@CorporateID", DbDataType.NVarChar, 10, "CorporateID", DataRowVersion.Current, True, ParameterDirection.Input))
        insertCmd.Parameters.Add(CreateParameter("@MiddleNameEnabled", DbDataType.Bit, 1, "MiddleNameEnabled", DataRowVersion.Current, False, ParameterDirection.Input))
        insertCmd.Parameters.Add(CreateParameter("@SecurityLevelsEnabled", DbDataType.Bit, 1, "SecurityLevelsEnabled", DataRowVersion.Current, False, ParameterDirection.Input))
        insertCmd.Parameters.Add(CreateParameter("@RefreshTime", DbDataType.Int, 4, "RefreshTime", DataRowVersion.Current, False, ParameterDirection.Input))
        insertCmd.Parameters.Add(CreateParameter("@ComplexPasswordsEnabled", DbDataType.Bit, 1, "ComplexPasswordsEnabled", DataRowVersion.Current, False, ParameterDirection.Input))
        insertCmd.Parameters.Add(CreateParameter("@PasswordExpirationDays", DbDataType.Int, 4, "PasswordExpirationDays", DataRowVersion.Current, False, ParameterDirection.Input))
        insertCmd.Parameters.Add(CreateParameter("@LoggingLevel", DbDataType.Int, 4, "LoggingLevel", DataRowVersion.Current, False, ParameterDirection.Input))
        insertCmd.Parameters.Add(CreateParameter("@AllowedLoginAttempts", DbDataType.Int, 4, "AllowedLoginAttempts", DataRowVersion.Current, False, ParameterDirection.Input))
        insertCmd.Parameters.Add(CreateParameter("@DSCDelay", DbDataType.Int, 4, "DSCDelay", DataRowVersion.Current, False, ParameterDirection.Input))
        insertCmd.Parameters.Add(CreateParameter("@DuplicatePINS", DbDataType.Bit, 1, "DuplicatePINS", DataRowVersion.Current, False, ParameterDirection.Input))
        insertCmd.Parameters.Add(CreateParameter("@AutoClearDays", DbDataType.Int, 4, "AutoClearDays", DataRowVersion.Current, False, ParameterDirection.Input))
        insertCmd.Parameters.Add(CreateParameter("@AutoClearAll", DbDataType.Bit, 1, "AutoClearAll", DataRowVersion.Current, False, ParameterDirection.Input))
        insertCmd.Parameters.Add(CreateParameter("@SymelorMode", DbDataType.Bit, 1, "SymelorMode", DataRowVersion.Current, False, ParameterDirection.Input))
        insertCmd.Parameters.Add(CreateParameter("@LargeCardMode", DbDataType.Bit, 1, "LargeCardMode", DataRowVersion.Current, False, ParameterDirection.Input))
        insertCmd.Parameters.Add(CreateParameter("@AutoDeleteOnExpiry", DbDataType.Int, 4, "AutoDeleteOnExpiry", DataRowVersion.Current, False, ParameterDirection.Input))
        insertCmd.Parameters.Add(CreateParameter("@ReducePhotosOverSize", DbDataType.Int, 4, "ReducePhotosOverSize", DataRowVersion.Current, False, ParameterDirection.Input))
        insertCmd.Parameters.Add(CreateParameter("@ReducePhotosToSize", DbDataType.Int, 4, "ReducePhotosToSize", DataRowVersion.Current, False, ParameterDirection.Input))
        insertCmd.Parameters.Add(CreateParameter("@EnforcePeopleSiteEnrollment", DbDataType.Bit, 1, "EnforcePeopleSiteEnrollment", DataRowVersion.Current, False, ParameterDirection.Input))
        insertCmd.Parameters.Add(CreateParameter("@AutoLogoutTime", DbDataType.Int, 4, "AutoLogoutTime", DataRowVersion.Current, False, ParameterDirection.Input))
        insertCmd.Parameters.Add(CreateParameter("@SecurityLevel", DbDataType.Int, 4, "SecurityLevel", DataRowVersion.Current, False, ParameterDirection.Input))
        insertCmd.Parameters.Add(CreateParameter("@LastUpdate", DbDataType.DateTime, 8, "LastUpdate", DataRowVersion.Current, False, ParameterDirection.Input))
        insertCmd.Parameters.Add(CreateParameter("@LastUpdateBy", DbDataType.UniqueIdentifier, 16, "LastUpdateBy", DataRowVersion.Current, False, ParameterDirection.Input))
        insertCmd.Parameters.Add(CreateParameter("@ExtendedPin", DbDataType.Bit, 1, "ExtendedPin", DataRowVersion.Current, False, ParameterDirection.Input))
        insertCmd.Parameters.Add(CreateParameter("@SeparateReportBySurname", DbDataType.Bit, 1, "SeparateReportBySurname", DataRowVersion.Current, False, ParameterDirection.Input))
        insertCmd.Parameters.Add(CreateParameter("@TransactionReportTimeFormat", DbDataType.Bit, 1, "TransactionReportTimeFormat", DataRowVersion.Current, False, ParameterDirection.Input))
        insertCmd.Parameters.Add(CreateParameter("@BypassPasswordResetRequirement", DbDataType.Bit, 1, "BypassPasswordResetRequirement", DataRowVersion.Current, False, ParameterDirection.Input))

        da.InsertCommand = insertCmd

        'updateCmd
        updateCmd.CommandText = "UpdateApplicationSettings"
        updateCmd.CommandType = CommandType.StoredProcedure
        ' Update carries more columns than insert: the custom identifier and CMAC settings appear
        ' only here, so values set in those columns on a new row are not sent when it is first
        ' inserted.
        updateCmd.Parameters.Add(CreateParameter("@AutoGeneratePIN", DbDataType.Bit, 1, "AutoGeneratePIN", DataRowVersion.Current, False, ParameterDirection.Input))
        updateCmd.Parameters.Add(CreateParameter("@CorporateID", DbDataType.NVarChar, 10, "CorporateID", DataRowVersion.Current, True, ParameterDirection.Input))
        updateCmd.Parameters.Add(CreateParameter("@MiddleNameEnabled", DbDataType.Bit, 1, "MiddleNameEnabled", DataRowVersion.Current, False, ParameterDirection.Input))
        updateCmd.Parameters.Add(CreateParameter("@SecurityLevelsEnabled", DbDataType.Bit, 1, "SecurityLevelsEnabled", DataRowVersion.Current, False, ParameterDirection.Input))
        updateCmd.Parameters.Add(CreateParameter("@RefreshTime", DbDataType.Int, 4, "RefreshTime", DataRowVersion.Current, False, ParameterDirection.Input))
        updateCmd.Parameters.Add(CreateParameter("@ComplexPasswordsEnabled", DbDataType.Bit, 1, "ComplexPasswordsEnabled", DataRowVersion.Current, False, ParameterDirection.Input))
        updateCmd.Parameters.Add(CreateParameter("@PasswordExpirationDays", DbDataType.Int, 4, "PasswordExpirationDays", DataRowVersion.Current, False, ParameterDirection.Input))
        updateCmd.Parameters.Add(CreateParameter("@LoggingLevel", DbDataType.Int, 4, "LoggingLevel", DataRowVersion.Current, False, ParameterDirection.Input))
        updateCmd.Parameters.Add(CreateParameter("@AllowedLoginAttempts", DbDataType.Int, 4, "AllowedLoginAttempts", DataRowVersion.Current, False, ParameterDirection.Input))
        updateCmd.Parameters.Add(CreateParameter("@DSCDelay", DbDataType.Int, 4, "DSCDelay", DataRowVersion.Current, False, ParameterDirection.Input))
        updateCmd.Parameters.Add(CreateParameter("@AutoClearDays", DbDataType.Int, 4, "AutoClearDays", DataRowVersion.Current, False, ParameterDirection.Input))
        updateCmd.Parameters.Add(CreateParameter("@AutoClearAll", DbDataType.Bit, 1, "AutoClearAll", DataRowVersion.Current, False, ParameterDirection.Input))
        updateCmd.Parameters.Add(CreateParameter("@SymelorMode", DbDataType.Bit, 1, "SymelorMode", DataRowVersion.Current, False, ParameterDirection.Input))
        updateCmd.Parameters.Add(CreateParameter("@LargeCardMode", DbDataType.Bit, 1, "LargeCardMode", DataRowVersion.Current, False, ParameterDirection.Input))
        updateCmd.Parameters.Add(CreateParameter("@AutoDeleteOnExpiry", DbDataType.Int, 4, "AutoDeleteOnExpiry", DataRowVersion.Current, False, ParameterDirection.Input))
        updateCmd.Parameters.Add(CreateParameter("@ReducePhotosOverSize", DbDataType.Int, 4, "ReducePhotosOverSize", DataRowVersion.Current, False, ParameterDirection.Input))
        updateCmd.Parameters.Add(CreateParameter("@ReducePhotosToSize", DbDataType.Int, 4, "ReducePhotosToSize", DataRowVersion.Current, False, ParameterDirection.Input))
        updateCmd.Parameters.Add(CreateParameter("@EnforcePeopleSiteEnrollment", DbDataType.Bit, 1, "EnforcePeopleSiteEnrollment", DataRowVersion.Current, False, ParameterDirection.Input))
        updateCmd.Parameters.Add(CreateParameter("@CustomSiteIdentiferIsEnabled", DbDataType.Bit, 1, "CustomSiteIdentiferIsEnabled", DataRowVersion.Current, False, ParameterDirection.Input))
        updateCmd.Parameters.Add(CreateParameter("@CustomPersonIdentiferIsEnabled", DbDataType.Bit, 1, "CustomPersonIdentiferIsEnabled", DataRowVersion.Current, False, ParameterDirection.Input))
        updateCmd.Parameters.Add(CreateParameter("@CustomPersonIdentiferIsRequired", DbDataType.Bit, 1, "CustomPersonIdentiferIsRequired", DataRowVersion.Current, False, ParameterDirection.Input))
        updateCmd.Parameters.Add(CreateParameter("@CustomSiteIdentiferIsRequired", DbDataType.Bit, 1, "CustomSiteIdentiferIsRequired", DataRowVersion.Current, False, ParameterDirection.Input))
        updateCmd.Parameters.Add(CreateParameter("@CustomSiteIdentiferName", DbDataType.NVarChar, 50, "CustomSiteIdentiferName", DataRowVersion.Current, False, ParameterDirection.Input))
        updateCmd.Parameters.Add(CreateParameter("@CustomPersonIdentiferName", DbDataType.NVarChar, 50, "CustomPersonIdentiferName", DataRowVersion.Current, False, ParameterDirection.Input))
        updateCmd.Parameters.Add(CreateParameter("@DisplayCustomSiteIDInName", DbDataType.Bit, 1, "DisplayCustomSiteIDInName", DataRowVersion.Current, False, ParameterDirection.Input))
        updateCmd.Parameters.Add(CreateParameter("@DisplayCustomPersonIDInName", DbDataType.Bit, 1, "DisplayCustomPersonIDInName", DataRowVersion.Current, False, ParameterDirection.Input))
        updateCmd.Parameters.Add(CreateParameter("@CMACEnabled", DbDataType.Bit, 1, "CMACEnabled", DataRowVersion.Current, False, ParameterDirection.Input))
        updateCmd.Parameters.Add(CreateParameter("@CMACSiteNotesEnabled", DbDataType.Bit, 1, "CMACSiteNotesEnabled", DataRowVersion.Current, False, ParameterDirection.Input))
        updateCmd.Parameters.Add(CreateParameter("@CMACForcedWorkingSites", DbDataType.Bit, 1, "CMACForcedWorkingSites", DataRowVersion.Current, False, ParameterDirection.Input))
        updateCmd.Parameters.Add(CreateParameter("@AutoLogoutTime", DbDataType.Int, 4, "AutoLogoutTime", DataRowVersion.Current, False, ParameterDirection.Input))
        updateCmd.Parameters.Add(CreateParameter("@SecurityLevel", DbDataType.Int, 4, "SecurityLevel", DataRowVersion.Current, False, ParameterDirection.Input))
        updateCmd.Parameters.Add(CreateParameter("@LastUpdate", DbDataType.DateTime, 8, "LastUpdate", DataRowVersion.Current, False, ParameterDirection.Input))
        updateCmd.Parameters.Add(CreateParameter("@LastUpdateBy", DbDataType.UniqueIdentifier, 16, "LastUpdateBy", DataRowVersion.Current, False, ParameterDirection.Input))
        ' The Original_ID and Original_RowVersion parameters read the row's Original version,
        ' which holds the values as last loaded or accepted, not as edited, so the procedure is
        ' given the row as it stood when read.
        updateCmd.Parameters.Add(CreateParameter("@Original_ID", DbDataType.UniqueIdentifier, 16, "ID", DataRowVersion.Original, False, ParameterDirection.Input))
        updateCmd.Parameters.Add(CreateParameter("@Original_RowVersion", DbDataType.Image, 8, "RowVersion", DataRowVersion.Original, False, ParameterDirection.Input))
        updateCmd.Parameters.Add(CreateParameter("@ExtendedPin", DbDataType.Bit, 1, "ExtendedPin", DataRowVersion.Current, False, ParameterDirection.Input))
        updateCmd.Parameters.Add(CreateParameter("@SeparateReportBySurname", DbDataType.Bit, 1, "SeparateReportBySurname", DataRowVersion.Current, False, ParameterDirection.Input))
        updateCmd.Parameters.Add(CreateParameter("@TransactionReportTimeFormat", DbDataType.Bit, 1, "TransactionReportTimeFormat", DataRowVersion.Current, False, ParameterDirection.Input))
        updateCmd.Parameters.Add(CreateParameter("@BypassPasswordResetRequirement", DbDataType.Bit, 1, "BypassPasswordResetRequirement", DataRowVersion.Current, False, ParameterDirection.Input))

        da.UpdateCommand = updateCmd

        'deleteCmd
        deleteCmd.CommandText = "DELETE FROM ApplicationSettings WHERE ID = @Original_ID AND [RowVersion] = @Original_RowVersion"
        deleteCmd.Parameters.Add(CreateParameter("@Original_ID", DbDataType.UniqueIdentifier, 16, "ID", DataRowVersion.Original, False, ParameterDirection.Input))
        deleteCmd.Parameters.Add(CreateParameter("@Original_RowVersion", DbDataType.Image, 8, "RowVersion", DataRowVersion.Original, False, ParameterDirection.Input))

        da.DeleteCommand = deleteCmd

        Return da
    End Function

    ''' <summary>
    ''' Refreshes the cached table from the database. With KeepChanges False, newer server rows
    ''' overwrite cached rows outright. With KeepChanges True, cached rows that are Unchanged are
    ''' still overwritten, but rows with pending local edits keep their current values. The Merge
    ''' only adds or updates rows, so rows deleted in the database stay in the cache.
    ''' </summary>
    Public Shared Sub Populate(Optional ByVal KeepChanges As Boolean = False)

        ' When the database is marked unreachable the call does nothing and the cache keeps its
        ' old contents.
        If DatabaseState.CanConnect Then
            'make sure the data table has the schema
            If table.Columns.Count = 0 Then
                If Not FillSchema(table) Then
                    Return
                End If
            End If

            'create a temp dt with the same schema
            Dim tempDt As DataTable = ds.Tables(tableName).Clone

            'fill the temp dt from the database
            SyncLock theAdapter.SelectCommand
                ' The lock stops two threads from using the shared select connection at once. A
                ' failed open is logged, marks the database unreachable, and returns before any
                ' merge.
                Try
                    theAdapter.SelectCommand.Connection.Open()
                Catch ex As Exception
                    LogError(ex.ToString)
                    DatabaseState.CanConnect = False
                    Return
                End Try
                Try
                    theAdapter.Fill(tempDt)
                Finally
                    ' Finally closes the connection even when Fill throws; that exception still
                    ' reaches the caller, and no merge happens.
                    theAdapter.SelectCommand.Connection.Close()
                End Try
            End SyncLock

            Dim currentDataRows As IEnumerable(Of DataRow) = (From r As DataRow In ds.Tables(tableName))
            ' Only fetched rows above this version are merged. For example, if cached rows carry
            ' versions 100 and 104 and the database returns 104 and 107, only the row at 107 goes
            ' forward.
            Dim maxRowVersionSoFar As Long = Common.GetMaxRowVersion(currentDataRows)

            'now merge the temp dt into the real one
            Dim tempDataRows As New List(Of DataRow)(From r As DataRow In tempDt Where TimestampOperators.Compare(r("RowVersion"), maxRowVersionSoFar) > 0)


            ' Receives fetched rows that must overwrite cached rows regardless of KeepChanges; it
            ' stays empty when KeepChanges is False.
            Dim dataRowsWeNeedToKeep As New List(Of DataRow)
            ' The loop runs over an array copy because rows are removed from tempDataRows inside
            ' it.
            For Each dr As DataRow In tempDataRows.ToArray
                Dim tempRowID = dr("ID")
                Dim tempRow = currentDataRows.FirstOrDefault(Function(x) Object.Equals(x("ID"), tempRowID))
                If tempRow IsNot Nothing Then
                    If KeepChanges Then
                        ' Rows.Find relies on the table's primary key. A cached row with local
                        ' edits is not moved here, so it stays in tempDataRows and is merged below
                        ' with preserveChanges True.
                        If ds.Tables(tableName).Rows.Find(dr("id")).RowState() = DataRowState.Unchanged Then
                            dataRowsWeNeedToKeep.Add(dr)
                            tempDataRows.Remove(dr)
                        End If
                    End If
                End If
            Next

            ' Both merges happen under the table's lock, so other code that locks the same table
            ' never sees a half-applied refresh.
            SyncLock ds.Tables(tableName)
                ' preserveChanges False lets server values replace these Unchanged rows. The
                ' remaining rows follow with KeepChanges, which keeps current values on edited
                ' rows and updates only their Original version.
                If dataRowsWeNeedToKeep.Count > 0 Then ds.Merge(dataRowsWeNeedToKeep.ToArray(), False, MissingSchemaAction.Ignore)
                ds.Merge(tempDataRows.ToArray, KeepChanges, MissingSchemaAction.Ignore)
            End SyncLock
        End If
    End Sub

    ''' <summary>
    ''' Refreshes the cache, then builds settings from the first row. It returns Nothing when the
    ''' schema could not be loaded; at least one row must exist, since Rows(0) on an empty table
    ''' throws.
    ''' </summary>
    Public Shared Function GetApplicationSettings() As AppSettings
        Populate(False)
        If table Is Nothing OrElse table.Columns.Count = 0 Then
            Return Nothing
        End If
        Dim row As DataRow = ds.Tables(tableName).Rows(0)
        Dim tempSettings As New AppSettings(row)
        Return tempSettings
    End Function

    Public Shared Function Create() As DataRow
        Return CreateRow(tableName)
    End Function

    ''' <summary>
    ''' Stores the logo bytes and their IV in one transaction. Failures are logged and not rethrown,
    ''' so the caller gets no sign that nothing was saved.
    ''' </summary>
    Public Shared Sub AddCustomLogo(ByVal decryptedImage As Byte(), ByVal IV As Byte())
        Try
            Using connection As DbConnection = GetNewConnection()
                connection.Open()
                Using transaction As DbTransaction = connection.BeginTransaction()
                    Dim command As SqlCommand = New SqlCommand()
                    command.CommandText = "INSERT INTO AuroraEnterpriseImage (ID,Contents,IV) VALUES(@ID,@Contents,@IV)"
                    ' Every logo gets this same fixed ID. DeleteCustomLogo clears the whole table
                    ' and GetCustomLogo reads only the first row, so the table is used as holding
                    ' a single image.
                    Dim ID As Guid = New Guid("ac9ac9ac-0000-0000-0000-00009acac9ac")
                    command.Parameters.Add("@ID", SqlDbType.UniqueIdentifier, 16).Value = ID
                    command.Parameters.Add("@Contents", SqlDbType.VarBinary).Value = decryptedImage
                    command.Parameters.Add("@IV", SqlDbType.VarBinary, 16).Value = IV
                    command.Connection = connection
                    command.Transaction = transaction
                    command.ExecuteNonQuery()
                    ' Commit comes only after the insert succeeds. If ExecuteNonQuery throws, the
                    ' transaction is disposed uncommitted and its work rolls back.
                    transaction.Commit()
                End Using
            End Using
        Catch ex As SqlException
            ' Both handlers log the exception text and the stack trace on separate lines, then
            ' swallow the error.
            ErrorManagement.LogError(String.Format("{1}{0}{2}{0}", Environment.NewLine, ex.ToString, ex.StackTrace))
        Catch ex As Exception
            ErrorManagement.LogError(String.Format("{1}{0}{2}{0}", Environment.NewLine, ex.ToString, ex.StackTrace))
        End Try
    End Sub

    ''' <summary>
    ''' Removes every stored logo. It returns False on a connection failure, on a delete error, or
    ''' when the table was already empty.
    ''' </summary>
    Public Shared Function DeleteCustomLogo() As Boolean
        Using connection As DbConnection = GetNewConnection()
            Using command As SqlCommand = New SqlCommand("DELETE FROM AuroraEnterpriseImage", connection)
                Try
                    connection.Open()
                Catch ex As Exception
                    LogError(ex.ToString)
                    ' As in Populate, a failed open marks the database unreachable for callers
                    ' that check DatabaseState.
                    DatabaseState.CanConnect = False
                    Return False
                End Try
                Try
                    ' True only if at least one row was removed. An empty table returns False even
                    ' though nothing failed.
                    Return (command.ExecuteNonQuery() > 0)
                Catch ex As Exception
                    LogError(ex.ToString)
                    Return False
                End Try
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Returns the stored logo bytes, or Nothing when there is no row, the connection fails or the
    ''' read throws.
    ''' </summary>
    Public Shared Function GetCustomLogo() As Byte()
        Dim ReturnImage As Object = Nothing
        Using connection As DbConnection = GetNewConnection()
            Using command As DbCommand = GetNewCommand("SELECT * FROM AuroraEnterpriseImage", connection)
                Try
                    connection.Open()
                Catch ex As Exception
                    LogError(ex.ToString)
                    DatabaseState.CanConnect = False
                End Try
                ' The query runs only if the open above succeeded; otherwise the method falls
                ' through and returns Nothing.
                If connection.State = ConnectionState.Open Then
                    Try
                        Using reader As DbDataReader = command.ExecuteReader()
                            If reader.Read() Then
                                ' Ordinal 1 is the second column of SELECT *, so the result
                                ' depends on the table's column order; the insert above lists
                                ' Contents second.
                                ReturnImage = reader.Item(1)
                            End If
                        End Using
                    Catch ex As Exception
                        LogError(ex.ToString)
                    End Try
                End If
            End Using
        End Using
        Return ReturnImage
    End Function

    Public Shared Sub Delete(ByVal row As DataRow)
        DeleteRow(row)
    End Sub

    ''' <summary>
    ''' Looks up by primary key in the cached table only, without querying the database. Rows.Find
    ''' returns Nothing when no row matches.
    ''' </summary>
    Public Shared Function Find(ByVal ID As Guid) As DataRow
        Return ds.Tables(tableName).Rows.Find(ID)
    End Function

    Public Shared Sub Add(ByVal row As DataRow)
        AddRow(row, tableName)
    End Sub

    ''' <summary>
    ''' Passing the shared adapter means the row is written with the insert, update or delete
    ''' command configured above, on the caller's transaction.
    ''' </summary>
    Public Shared Sub Save(ByVal row As DataRow, ByVal transaction As DbTransaction)
        Common.Save(row, theAdapter, transaction)
    End Sub

    ''' <summary>
    ''' The UPDATE has no WHERE clause, so it flags every identity row, and it commits or rolls back
    ''' with the caller's transaction.
    ''' </summary>
    Public Shared Sub ForceAllUsersToChangePassword(ByVal transaction As DbTransaction)
        Dim command As DbCommand = transaction.Connection.CreateCommand
        command.CommandText = "UPDATE [ValvivioIdentity] SET [RequiresPasswordReset] = 1"
        command.Transaction = transaction
        command.ExecuteNonQuery()
    End Sub

    ''' <summary>
    ''' Reads the maximum over the cached table by name, whereas Populate computes it from an
    ''' explicit set of rows.
    ''' </summary>
    Public Shared Function GetMaxRowVersion() As Long
        Return Common.GetMaxRowVersion(tableName)
    End Function

    Public Shared Sub AcceptChanges(ByVal row As DataRow)
        Common.AcceptChanges(row)
    End Sub

    ''' <summary>
    ''' Runs the mode-switch procedure inside the caller's transaction, so a failure there can be
    ''' rolled back together with the related settings save.
    ''' </summary>
    Public Shared Sub SwitchLargeCardMode(ByVal SwitchingToLarge As Boolean, ByVal transaction As DbTransaction)
        Dim command As DbCommand = transaction.Connection.CreateCommand
        ' A CommandTimeout of 0 means the command waits indefinitely instead of timing out.
        command.CommandTimeout = 0
        command.Transaction = transaction
        command.CommandType = CommandType.StoredProcedure
        command.CommandText = "sp_switchLargeCardMode"
        command.Parameters.Add(CreateParameterWithValue("@SwitchingToLargeCardMode", DbDataType.Bit, 1, SwitchingToLarge))
        command.ExecuteNonQuery()
    End Sub

    ''' <summary>
    ''' Uploads a firmware file through a stored procedure. It returns a boxed Boolean that is True
    ''' only when the procedure ran without throwing; errors are logged and yield False.
    ''' </summary>
    Public Shared Function InsertEPlexFirmware(ByVal Name As String, ByVal FamilyID As Integer, ByVal Type As Integer, ByVal Version As String, ByVal Data As Byte()) As Object
        Dim ReturnValue As Boolean = False

        Try
            Using connection As DbConnection = GetNewConnection()
                connection.Open()
                Using command As DbCommand = GetNewCommand("spInsertFirmwareFile", connection)
                    command.CommandType = CommandType.StoredProcedure
                    command.Parameters.Add(CreateParameterWithValue("@FirmwareName", DbDataType.NVarChar, 50, Name))
                    command.Parameters.Add(CreateParameterWithValue("@FirmwareFamilyID", DbDataType.Int, 4, FamilyID))
                    command.Parameters.Add(CreateParameterWithValue("@FirmwareTypeID", DbDataType.Int, 4, Type))
                    command.Parameters.Add(CreateParameterWithValue("@FirmwareVersion", DbDataType.NVarChar, 50, Version))
                    ' Size -1 is passed for the binary payload so its length is not capped by a
                    ' fixed parameter size.
                    command.Parameters.Add(CreateParameterWithValue("@FirmwareFile", DbDataType.Image, -1, Data))
                    command.ExecuteNonQuery()
                End Using
                connection.Close()
            End Using
            ' Reached only if open, execute and close all completed without an exception.
            ReturnValue = True

        Catch ex As SqlException
            ErrorManagement.LogError(String.Format("{1}{0}{2}{0}", Environment.NewLine, ex.ToString, ex.StackTrace))
        Catch ex As Exception
            ErrorManagement.LogError(String.Format("{1}{0}{2}{0}", Environment.NewLine, ex.ToString, ex.StackTrace))
        End Try

        Return ReturnValue
    End Function

    ''' <summary>
    ''' Returns the key bytes from the first settings row. It returns Nothing when the connection
    ''' cannot be opened, no row exists, or the value is NULL.
    ''' </summary>
    Friend Shared Function GetRSAKeyData() As Byte()
        Using connection As DbConnection = GetNewConnection()
            Using command = GetNewCommand("SELECT [RSAKeyData] FROM [dbo].[ApplicationSettings]", connection)
                If OpenConnection(connection) Then
                    ' SingleRow limits the reader to the first row, so any further settings rows
                    ' are ignored.
                    Using reader = command.ExecuteReader(CommandBehavior.SingleResult Or CommandBehavior.SingleRow)
                        If reader.Read AndAlso Not IsDBNull(reader(0)) Then
                            Return DirectCast(reader(0), Byte())
                        End If
                    End Using
                End If
            End Using
        End Using
        Return Nothing
    End Function

    ''' <summary>
    ''' Writes the key bytes and returns the number of rows updated, or -1 if the connection could
    ''' not be opened.
    ''' </summary>
    Friend Shared Function SetRSAKeyData(value As Byte()) As Integer
        Using connection As DbConnection = GetNewConnection()
            ' No WHERE clause, so every settings row receives the same key data.
            Using command = GetNewCommand("UPDATE [dbo].[ApplicationSettings] SET [RSAKeyData] = @RSAKeyData", connection)
                command.Parameters.Add(CreateParameterWithValue("@RSAKeyData", DbDataType.Image, -1, value))
                If OpenConnection(connection) Then
                    Return command.ExecuteNonQuery()
                End If
            End Using
        End Using
        ' The -1 return lets callers tell a connection failure apart from an update that matched
        ' zero rows.
        Return -1
    End Function

    ''' <summary>
    ''' Discards the cached table and rebuilds it from scratch. It does nothing if the table is not
    ''' currently in ds. After the reload, the fresh settings are pushed to the application-level
    ''' settings holder.
    ''' </summary>
    Public Shared Sub Reset()
        If ds.Tables.Contains(tableName) Then
            ds.Tables.Remove(tableName)
            table = CreateTableAndFillSchema(tableName)
            Populate()
            ' The Global prefix is needed because this class's own name, ApplicationSettings,
            ' hides the outer Valvivio type inside namespace DAL.
            Global.Valvivio.ApplicationSettings.ResetAppSettings(GetApplicationSettings())
        End If
    End Sub

#Region "Extended Pin"

    ''' <summary>
    ''' The transaction must not be Nothing, since its Connection supplies the command's connection.
    ''' </summary>
    Friend Shared Sub ExtendedPinChanged(ByVal transaction As DbTransaction)
        Using cmd As DbCommand = GetNewCommand("sp_ExtendedPinChanged", transaction.Connection, 0)
            ' CType throws InvalidCastException when the thread's principal is not a
            ' ValvivioPrincipal. The call runs inside the caller's transaction.
            cmd.Parameters.Add(CreateParameterWithValue("@Principal_ID", DbDataType.UniqueIdentifier, 16, CType(Thread.CurrentPrincipal, Global.Valvivio.ValvivioPrincipal).ID))
            cmd.CommandType = CommandType.StoredProcedure
            cmd.Transaction = transaction
            cmd.ExecuteNonQuery()
        End Using
    End Sub

#End Region


End Class

End Namespace
