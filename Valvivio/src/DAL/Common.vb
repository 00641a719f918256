Imports System.Data.Common
Imports System.Data.SqlClient
Imports System.IO
Imports Valvivio.Enums
Imports System.Xml.Serialization
Imports System.Reflection
Imports Microsoft.SqlServer.Management.Common
Imports Microsoft.SqlServer.Management.Smo
Imports System.Net
Imports System.ComponentModel
Imports System.Threading

Namespace DAL

Friend Class Common

#Region "Constants"

    Private Const DatabaseVersion As Integer = 181
    Private Const ConnectionString As String = "Server={0}\{1};Database=Aurora;User Id={2};Password={3};Asynchronous Processing=True;Connection Timeout={4};Encrypt=False;"

#End Region

#Region "Public Shared Vars"

    Public Shared _acceptChanges As Boolean = False

    Public Shared ReadOnly Property EPlexServer As String
        Get
            Return _serverSettings.EPlexServer
        End Get
    End Property
#End Region

#Region "Variables"

    Protected Friend Shared _dbTypeCheckRetrieved As Boolean = False
    Private Shared _dbTypeCheck As Boolean = False
    Private Shared _serverSettings As SQLServer

#End Region

#Region "Properties"

    Friend Shared ReadOnly Property BestPassword As String
        Get
            Return _serverSettings.BestPassword
        End Get
    End Property

#End Region

#Region "Auto Filling Manager"

    Private Shared _ds As DataSet
    Friend Shared ReadOnly Property ds As DataSet
        Get
            If _ds Is Nothing Then
                _ds = New DataSet
            End If
            Return _ds
        End Get
    End Property

    'Returns true if the database is SQL Server Express or if we are licensed for full SQL Server.
    'This function will prevent any functionality which requires full SQL Server. 
    Private Shared ReadOnly Property DBTypeIsValid As Boolean
        Get
            If Not (_dbTypeCheckRetrieved) Then
                If DatabaseState.CheckConnection() Then
                    If DatabaseMaintenance.IsSQLServerExpress() OrElse SoftwareRegistration.IsLicensedFor(LicenseType.FullSQL) Then
                        _dbTypeCheck = True
                    Else
                        _dbTypeCheck = False
                    End If
                    _dbTypeCheckRetrieved = True
                End If
            End If
            Return _dbTypeCheck
        End Get
    End Property

    Friend Shared ReadOnly Property DefaultCommandTimeout As Integer
        Get
            Return _serverSettings.DatabaseCommandTimeout
        End Get
    End Property

#End Region

    Shared Sub New()
        If System.IO.File.Exists(System.IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "Valvivio\Aurora\serversettings.xml")) Then
            Dim x As XmlSerializer = New XmlSerializer(GetType(SQLServer))
            Using fs As FileStream = New FileStream(Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "Valvivio\Aurora\serversettings.xml"), FileMode.Open, FileAccess.Read)
                Try
                    _serverSettings = TryCast(x.Deserialize(fs), SQLServer)
                Catch ex As InvalidOperationException

                End Try
            End Using
        End If
        If Not _serverSettings Is Nothing Then
        Else
            _serverSettings = New SQLServer()
        End If
    End Sub

#Region "Public function"

    Public Shared ReadOnly Property ServerLocation As String
        Get
            Return _serverSettings.ServerName
        End Get
    End Property

#End Region

#Region "Private Shared Functions"

#Region "Common DB Access"

#Region "Create Parameter"

    Friend Shared Function CreateParameter(ByVal name As String, ByVal type As DbDataType) As DbParameter
        Dim typ As System.Data.SqlDbType
        'If the type is set to something that we need to do special processing for then handled here
        Select Case type
            Case DbDataType.Bit
                typ = SqlDbType.Bit
            Case DbDataType.DateTime
                typ = SqlDbType.DateTime
            Case DbDataType.Decimal
                typ = SqlDbType.Decimal
            Case DbDataType.Image
                typ = SqlDbType.VarBinary
            Case DbDataType.Int
                typ = SqlDbType.Int
            Case DbDataType.Long  'the good old bigint
                typ = SqlDbType.BigInt
            Case DbDataType.NVarChar
                typ = SqlDbType.NVarChar
            Case DbDataType.UniqueIdentifier
                typ = SqlDbType.UniqueIdentifier
            Case DbDataType.Table
                typ = SqlDbType.Structured
            Case DbDataType.TinyInt
                typ = SqlDbType.TinyInt
            Case DbDataType.SmallInt
                typ = SqlDbType.SmallInt
            Case Else
                typ = CType(type, SqlDbType)
        End Select

        'now it is safe to cast to the sqlserver's parameter type
        Return New SqlParameter(name, typ)
    End Function

    Friend Shared Function CreateParameter(ByVal name As String, ByVal type As DbDataType, ByVal size As Integer) As DbParameter
        Dim par As DbParameter = CreateParameter(name, type)
        par.Size = size
        Return par
    End Function

    Friend Shared Function CreateParameter(ByVal name As String, ByVal type As DbDataType, ByVal size As Integer, ByVal column As String, Optional version As DataRowVersion = DataRowVersion.Current, Optional ByVal isNullable As Boolean = False, Optional ByVal direction As ParameterDirection = ParameterDirection.Input) As DbParameter
        Dim par As DbParameter = CreateParameter(name, type, size)
        par.SourceColumn = column
        par.Direction = direction
        par.IsNullable = isNullable
        par.SourceVersion = version
        Return par
    End Function

    Friend Shared Function CreateParameterCheckValue(ByVal name As String, ByVal type As DbDataType, ByVal size As Integer, ByVal value As Object) As DbParameter
        Dim par As DbParameter = CreateParameter(name, type, size)
        If value Is Nothing Then
            par.Value = DBNull.Value
        Else
            par.Value = value
        End If
        Return par
    End Function

    Friend Shared Function CreateParameterCheckValue(ByVal name As String, ByVal type As DbDataType, ByVal value As Object) As DbParameter
        Dim length As Integer = GetParameterSize(type)
        Dim par As DbParameter = CreateParameter(name, type, length)
        If value Is Nothing Then
            par.Value = DBNull.Value
        Else
            par.Value = value
        End If
        Return par
    End Function

    Friend Shared Function CreateParameterWithValue(ByVal name As String, ByVal type As DbDataType, ByVal value As Object) As DbParameter
        Dim length As Integer = GetParameterSize(type)
        Dim par As DbParameter = CreateParameter(name, type, length)
        par.Value = value
        Return par
    End Function

    Private Shared Function GetParameterSize(type As DbDataType) As Integer
        Dim s As Integer
        Select Case type
            Case DbDataType.Image
                s = -1
            Case DbDataType.TinyInt, DbDataType.Bit
                s = 1
            Case DbDataType.SmallInt
                s = 2
            Case DbDataType.Int
                s = 4
            Case DbDataType.Long, DbDataType.DateTime
                s = 8
            Case DbDataType.Decimal
                s = 14
            Case DbDataType.UniqueIdentifier
                s = 16
            Case Else
                s = -1
        End Select
        Return s
    End Function

    Friend Shared Function CreateParameterWithValue(ByVal name As String, ByVal type As DbDataType, ByVal size As Integer, ByVal value As Object) As DbParameter
        Dim par As DbParameter = CreateParameter(name, type, size)
        par.Value = value
        Return par
    End Function

    Friend Shared Function CreateParameterWithValue(ByVal name As String, ByVal type As DbDataType, ByVal size As Integer, ByVal column As String, ByVal value As Object) As DbParameter
        Dim par As DbParameter = CreateParameter(name, type, size, column)
        par.Value = value
        Return par
    End Function

    Friend Shared Function CreateParameterWithValue(ByVal name As String, ByVal type As SqlDbType, ByVal typeName As String, ByVal value As DataTable) As SqlParameter
        Dim par As SqlParameter = CType(CreateParameter(name, CType(type, DbDataType)), SqlParameter)
        par.TypeName = typeName
        par.Value = value
        Return par
    End Function

#End Region

#Region "Managing Rows"

    Public Shared Function CreateRow(ByVal tableName As String) As DataRow
        Dim row As DataRow = ds.Tables(tableName).NewRow
        row("ID") = Guid.NewGuid
        Return row
    End Function

    Public Shared Function CreateRow(ByVal tableName As String, ByVal overrideIDColumn As String, ByVal overrideID As Guid) As DataRow
        Dim row As DataRow = ds.Tables(tableName).NewRow
        row(overrideIDColumn) = overrideID
        Return row
    End Function

    Public Shared Function CreateRow(ByVal tableName As String, ByVal firstColumnName As String, firstColumnID As Guid, secondColumnName As String, secondColumnID As Guid) As DataRow
        Dim row As DataRow = ds.Tables(tableName).NewRow
        row(firstColumnName) = firstColumnID
        row(secondColumnName) = secondColumnID
        Return row
    End Function

    Public Shared Sub AddRow(ByVal row As DataRow, ByVal tableName As String)
        If row.RowState = DataRowState.Detached Then
            ds.Tables(tableName).Rows.Add(row)
        End If
    End Sub

    Public Shared Sub AddRow(ByVal row As DataRow, ByVal tableName As String, hasDeletedColumn As Boolean)
        If Not row Is Nothing Then
            If row.RowState = DataRowState.Detached Then
                If hasDeletedColumn Then
                    row("Deleted") = False
                End If
                ds.Tables(tableName).Rows.Add(row)
            End If
        End If
    End Sub

    Public Shared Sub DeleteRow(ByVal row As DataRow)
        row.Delete()
    End Sub

    'Saves the provided data row to the database
    Public Shared Function Save(ByVal row As DataRow, ByVal dataAdapter As DbDataAdapter, ByVal transaction As DbTransaction) As Integer
        Return Save(New DataRow() {row}, dataAdapter, transaction)
    End Function
    Public Shared Function Save(ByVal rows() As DataRow, ByVal dataAdapter As DbDataAdapter, ByVal transaction As DbTransaction) As Integer
        'Setup the Commands
        dataAdapter.SetupCommands(transaction)
        dataAdapter.AcceptChangesDuringUpdate = _acceptChanges
        Dim rowsWritten As Integer = dataAdapter.Update(rows)
        'Clear the Commands
        dataAdapter.ClearCommands()
        Return rowsWritten
    End Function
    Public Shared Function Save(ByVal row As DataRow, ByVal dataAdapter As DbDataAdapter, ByVal conn As DbConnection) As Integer
        Return Save(New DataRow() {row}, dataAdapter, conn)
    End Function
    Public Shared Function Save(ByVal rows() As DataRow, ByVal dataAdapter As DbDataAdapter, ByVal conn As DbConnection) As Integer
        'Setup the Commands
        dataAdapter.SetupCommands(conn)
        dataAdapter.AcceptChangesDuringUpdate = _acceptChanges
        Dim rowsWritten As Integer = dataAdapter.Update(rows)

        'Clear the Commands
        dataAdapter.ClearCommands()
        Return rowsWritten
    End Function

    Public Shared Sub AcceptChanges(ByVal row As DataRow)
        If Not row Is Nothing Then
            If Not row.RowState = DataRowState.Detached Then
                row.AcceptChanges()
            End If
        End If
    End Sub

    Public Shared Sub AcceptChanges(ByVal rows() As DataRow)
        For Each row As DataRow In rows
            If Not row.RowState = DataRowState.Detached Then
                row.AcceptChanges()
            End If
        Next
    End Sub

    Public Shared Function GetMaxRowVersion(rVersions As IEnumerable(Of Object)) As Long
        Dim maxBytesVersion As Long = -1
        If rVersions.Count > 0 Then
            Dim maxVersion() As Byte = CType(CType(rVersions.Aggregate(Function(a, b) If(TimestampOperators.Compare(CType(a, Byte()), CType(b, Byte())) >= 0, a, b)), Byte()).Clone, Byte())
            If BitConverter.IsLittleEndian Then
                Array.Reverse(maxVersion)
            End If
            maxBytesVersion = BitConverter.ToInt64(maxVersion, 0)
        End If
        Return maxBytesVersion
    End Function

    ''' <summary>
    ''' The version a row was loaded with: Original, or Current for a row added since the last load.
    ''' </summary>
    Friend Shared Function LoadedVersion(row As DataRow) As DataRowVersion
        If row.HasVersion(DataRowVersion.Original) Then
            Return DataRowVersion.Original
        End If
        Return DataRowVersion.Current
    End Function

    Public Shared Function GetMaxRowVersion(rVersions As IEnumerable(Of DataRow)) As Long
        Return GetMaxRowVersion(rVersions.Where(AddressOf DefaultWhereClause).Select(AddressOf SelectClause))
    End Function

    Private Shared Function DefaultWhereClause(row As DataRow) As Boolean
        Return row.HasVersion(DataRowVersion.Original) AndAlso Not IsDBNull(row("RowVersion", DataRowVersion.Original))
    End Function

    Private Shared Function SelectClause(row As DataRow) As Object
        Return row("RowVersion", DataRowVersion.Original)
    End Function

    Public Shared Function GetMaxRowVersion(tableName As String, whereClause As Func(Of DataRow, Boolean)) As Long
        Return GetMaxRowVersion((From row As DataRow In ds.Tables(tableName) Where whereClause(row) Select SelectClause(row)))
    End Function

    Public Shared Function GetMaxRowVersion(tableName As String) As Long
        If ds.Tables(tableName) Is Nothing Then
            Return -1
        End If
        Return GetMaxRowVersion(tableName, AddressOf DefaultWhereClause)
    End Function

    Public Shared Function GetMaxRowVersion(tableName As String, idColumnName As String, idValue As Object) As Long
        If ds.Tables(tableName) Is Nothing Then
            Return -1
        End If
        Return GetMaxRowVersion(tableName, Function(row) DefaultWhereClause(row) AndAlso row(idColumnName, DataRowVersion.Original) = idValue)
    End Function
#End Region

#Region "Managing DB Connection, Command and DataAdapters"

#Region "No SQL Server Checking"

    ''' <summary>
    ''' The sql server to connect to that doesn't have to perform License Checks
    ''' </summary>
    ''' <returns></returns>
    Friend Shared Function GetNewConnectionNoSQLServerCheck() As DbConnection
        Return GetNewConnectionNoSQLServerCheck(-1)
    End Function

    ''' <summary>
    ''' The sql server to connect to that doesn't have to perform License Checks
    ''' </summary>
    ''' <returns></returns>
    Friend Shared Function GetNewConnectionNoSQLServerCheck(timeout As Integer) As DbConnection
        Return New SqlConnection(
            String.Format(ConnectionString, _serverSettings.ServerName, _serverSettings.ServerInstance, _serverSettings.DatabaseUsername, _serverSettings.DatabasePassword, If(timeout >= 0, timeout, _serverSettings.DatabaseConnectionTimeout)))

    End Function
#End Region

    ''' <summary>
    ''' The sql server to connect to.  This is the shortcut to get connected.  Now we have a standard connection
    ''' </summary>
    ''' <returns></returns>
    Friend Shared Function GetNewConnection() As DbConnection
        If (Not DBTypeIsValid) Then
            Throw New NoLicensesAvailableException(Utils.GetDataValidationResource("NoFullSQLLicense")) 'Throw Us out
        End If
        Return New SqlConnection(
        String.Format(ConnectionString, _serverSettings.ServerName, _serverSettings.ServerInstance, _serverSettings.DatabaseUsername, _serverSettings.DatabasePassword, _serverSettings.DatabaseConnectionTimeout))
    End Function

    ''' <summary>
    ''' The sql server connection to get Multiple Active Resultiset or Mars since there is a special string needed for a Mars connection we return a connection with the correct sql connection string.
    ''' </summary>
    ''' <param name="useMars">True for a MARS connection string</param>
    ''' <returns></returns>
    Friend Shared Function GetNewConnection(useMars As Boolean) As DbConnection
        Dim conn As DbConnection
        If useMars Then
            If (Not DBTypeIsValid) Then
                Throw New NoLicensesAvailableException(Utils.GetDataValidationResource("NoFullSQLLicense")) 'Throw Us out
            End If
            conn = New SqlConnection(String.Format("Server={0}\{1};Database=Aurora;User Id={2};Password={3};Asynchronous Processing=True;Connection Timeout={4};Encrypt=False;MultipleActiveResultSets=true", _serverSettings.ServerName, _serverSettings.ServerInstance, _serverSettings.DatabaseUsername, _serverSettings.DatabasePassword, _serverSettings.DatabaseConnectionTimeout))
        Else
            conn = GetNewConnection()
        End If
        Return conn
    End Function

    ''' <summary>
    ''' Manages creating a new command object using the correct sql type
    ''' </summary>
    ''' <returns></returns>
    Friend Shared Function GetNewCommand() As DbCommand
        Return GetNewCommand(_serverSettings.DatabaseCommandTimeout)
    End Function

    ''' <summary>
    ''' I got lazy one day and put this in.  This just makes getting a new command based on the current DB provider Shorter.
    ''' </summary>
    ''' <param name="commandTimeout"></param>
    ''' <returns></returns>
    Friend Shared Function GetNewCommand(commandTimeout As Integer) As DbCommand
        Return New SqlCommand() With {.CommandTimeout = commandTimeout}
    End Function

    ''' <summary>
    ''' I got lazy one day and put this in.  This just makes getting a new command based on the current DB provider Shorter.  This overload is most commonly used for updating single rows.
    ''' </summary>
    ''' <param name="connection">the typical DB connection object.</param>
    ''' <param name="commandTimeout"></param>
    ''' <returns></returns>
    ''' <remarks>This new command object is already bound to the provided connection.  It will not need anything else to execute.</remarks>
    Public Shared Function GetNewCommand(ByVal connection As DbConnection, commandTimeout As Integer) As DbCommand
        Return New SqlCommand() With {.Connection = CType(connection, SqlConnection), .CommandTimeout = commandTimeout}
    End Function

    ''' <summary>
    ''' I got lazy one day and put this in. This just makes getting a new command based on the current DB provider shorter.
    ''' </summary>
    ''' <param name="commandText">the text of the sql command</param>
    ''' <param name="connection">the typical DB connection object</param>
    ''' <returns></returns>
    Friend Shared Function GetNewCommand(ByVal commandText As String, ByVal connection As DbConnection) As DbCommand
        Return GetNewCommand(commandText, connection, _serverSettings.DatabaseCommandTimeout)
    End Function

    ''' <summary>
    ''' I got lazy one day and put this in. This just makes getting a new command based on the current DB provider shorter.
    ''' </summary>
    ''' <param name="commandText">the text of the sql command</param>
    ''' <param name="connection">the typical DB connection object</param>
    ''' <param name="commandTimeout">the time in seconds that the user wishes the command to take</param>
    ''' <returns></returns>
    Friend Shared Function GetNewCommand(ByVal commandText As String, ByVal connection As DbConnection, commandTimeout As Integer) As DbCommand
        Return New SqlCommand(commandText, CType(connection, SqlConnection)) With {.CommandTimeout = commandTimeout}
    End Function

    ''' <summary>
    ''' A command with its text and no connection yet; FillDataTable gives it one.
    ''' </summary>
    Friend Shared Function GetNewCommand(ByVal commandText As String) As DbCommand
        Return New SqlCommand(commandText) With {.CommandTimeout = _serverSettings.DatabaseCommandTimeout}
    End Function

    ''' <summary>
    ''' Fills table with what command selects, on its own connection or, when it has none, on a new
    ''' one that is closed again afterwards.
    ''' </summary>
    Friend Shared Sub FillDataTable(ByVal command As DbCommand, ByVal table As DataTable)
        If command.Connection Is Nothing Then
            Using conn As DbConnection = GetNewConnection()
                command.Connection = conn
                GetNewDataAdapter(command).Fill(table)
            End Using
        Else
            GetNewDataAdapter(command).Fill(table)
        End If
    End Sub

    ''' <summary>
    ''' Manages creating a new Data Adapter properly based on the current DB provider.
    ''' </summary>
    ''' <returns></returns>
    Friend Shared Function GetNewDataAdapter() As DbDataAdapter
        Dim adapter As New SqlDataAdapter()
        AddHandler adapter.RowUpdated, AddressOf SqlAdapterRowChanged
        Return adapter
    End Function

    Private Shared Sub SqlAdapterRowChanged(sender As Object, e As SqlRowUpdatedEventArgs)
        If e.StatementType = StatementType.Insert Then
            If e.Row.RowState = DataRowState.Unchanged Then
                e.Row.SetAdded()
            End If
        End If
    End Sub


    ''' <summary>
    ''' I got lazy one day and put this in. This just makes getting a new data adapter based on the current DB provider shorter.
    ''' </summary>
    ''' <param name="selectCommand">The new Data Adapter needs a select command when you create it.  This provides that command.</param>
    ''' <returns></returns>
    Friend Shared Function GetNewDataAdapter(ByVal selectCommand As DbCommand) As DbDataAdapter
        Return GetNewDataAdapter(selectCommand, _serverSettings.DatabaseCommandTimeout)
    End Function

    ''' <summary>
    ''' I got lazy one day and put this in. This just makes getting a new data adapter based on the current DB provider shorter.
    ''' </summary>
    ''' <param name="selectCommand">The new Data Adapter needs a select command when you create it.  This provides that command.</param>
    ''' <param name="commandTimeout">the time in seconds that the user wishes the command to take</param>
    ''' <returns></returns>
    Friend Shared Function GetNewDataAdapter(ByVal selectCommand As DbCommand, commandTimeout As Integer) As DbDataAdapter
        selectCommand.CommandTimeout = commandTimeout
        Return New SqlDataAdapter(CType(selectCommand, SqlCommand))
    End Function

    ''' <summary>
    ''' I got lazy one day and put this in. This just makes getting a new data adapter based on the current DB provider shorter.
    ''' </summary>
    ''' <param name="selectText">the select command used to fill records</param>
    ''' <param name="connection">The sql connection to set up the command to get records from the database</param>
    ''' <returns></returns>
    Friend Shared Function GetNewDataAdapter(ByVal selectText As String, ByVal connection As DbConnection) As DbDataAdapter
        Return GetNewDataAdapter(selectText, connection, _serverSettings.DatabaseCommandTimeout)
    End Function

    ''' <summary>
    ''' I got lazy one day and put this in. This just makes getting a new data adapter based on the current DB provider shorter.
    ''' </summary>
    ''' <param name="selectText">the select command used to fill records</param>
    ''' <param name="connection">The sql connection to set up the command to get records from the database</param>
    ''' <param name="commandTimeout">the time in seconds that the user wishes the command to take</param>
    ''' <returns></returns>
    Friend Shared Function GetNewDataAdapter(ByVal selectText As String, ByVal connection As DbConnection, commandTimeout As Integer) As DbDataAdapter
        Dim adapter As New SqlDataAdapter(selectText, CType(connection, SqlConnection))
        adapter.SelectCommand.CommandTimeout = commandTimeout
        Return adapter
    End Function

#End Region

    Private Shared Function GetDBVersion() As Integer
        Dim dbVersion As Integer = 0
        Using conn As DbConnection = GetNewConnectionNoSQLServerCheck()
            dbVersion = GetDBVersion(conn)
        End Using
        Return dbVersion
    End Function

    Private Shared Function GetDBVersion(conn As DbConnection) As Integer
        Dim dbVersion As Integer = 0
        Using command As DbCommand = GetNewCommand("SELECT MetaData.*  FROM (SELECT NULL AS CompatibleDatabaseVersion) AS ConsolidatedVersion   CROSS APPLY   (Select  DatabaseVersion, CompatibleDatabaseVersion  FROM dbo.ValvivioMetaData ) AS MetaData", conn)
            Try
                conn.Open()
            Catch ex As Exception
                ErrorManagement.LogError(ex.ToString)
                DatabaseState.CanConnect = False
            End Try
            Using reader As DbDataReader = command.ExecuteReader(CommandBehavior.SingleRow)

                If reader.Read Then
                    If IsDBNull(reader.Item("CompatibleDatabaseVersion")) Then
                        dbVersion = CInt(reader.Item("DatabaseVersion"))
                    Else
                        dbVersion = CInt(reader.Item("CompatibleDatabaseVersion"))
                    End If
                End If
            End Using
        End Using
        Return dbVersion
    End Function

    Private Shared Function GetNumberOfDatabaseUpdates(dbVersion As Integer)
        Dim progressMax As Integer = 0
        For i = dbVersion + 1 To DatabaseVersion
            Dim manifestStream As Stream = Nothing
            Try
                manifestStream = Assembly.GetExecutingAssembly.GetManifestResourceStream(String.Format("Valvivio.{0}.sql", i))
            Catch ex As Exception
                Exit For
            End Try
            If Not manifestStream Is Nothing Then
                Using sr As New StreamReader(manifestStream)
                    Try
                        'make sure that there is something there to read
                        If sr.Peek() <> -1 Then
                            Dim sqlCommands() As String = sr.ReadToEnd().Split(New String() {"VALVIVIOGO"}, StringSplitOptions.RemoveEmptyEntries)
                            progressMax += sqlCommands.Count
                        End If
                    Catch ex As Exception
                        Exit For
                    End Try
                End Using
            End If
        Next
        Return progressMax
    End Function

    Friend Shared Sub CheckDatabaseVersion(Optional sender As Object = Nothing, Optional args As DoWorkEventArgs = Nothing)
        If DatabaseState.CanConnect Then
            Dim worker = TryCast(sender, BackgroundWorker)
            Dim dbVersion As Integer
            Dim globalizationSettingsChanged As Boolean
            Dim licenseSettingsChanged As Boolean
            Using conn = GetNewConnection(False)
                dbVersion = GetDBVersion(conn)
                Dim progressMax As Integer
                Dim progress As Integer
                If dbVersion < DatabaseVersion Then
                    progress = 0
                    If Not worker Is Nothing Then
                        worker.ReportProgress(0)
                        progressMax = GetNumberOfDatabaseUpdates(dbVersion)
                    End If
                    Dim trans As DbTransaction = conn.BeginTransaction
                    Try
                        Dim succeeded As Boolean = True
                        For i = dbVersion + 1 To DatabaseVersion
                            Dim manifestStream As Stream = Nothing
                            Try
                                manifestStream = Assembly.GetExecutingAssembly.GetManifestResourceStream(String.Format("Valvivio.{0}.sql", i))
                            Catch ex As Exception
                                ErrorManagement.LogError(String.Format("Error accessing embedded update script {0} while going from {1} to {2}! Exception: {3}", i, dbVersion, DatabaseVersion, ex.ToString))
                                trans.Rollback()
                                succeeded = False
                                Exit For
                            End Try
                            If Not manifestStream Is Nothing Then
                                Using sr As New StreamReader(manifestStream)
                                    Try
                                        'make sure that there is something there to read
                                        If sr.Peek() <> -1 Then
                                            Dim sqlCommands() As String = sr.ReadToEnd().Split(New String() {"VALVIVIOGO"}, StringSplitOptions.RemoveEmptyEntries)
                                            Try
                                                For Each sc As String In sqlCommands
                                                    Using command As DbCommand = GetNewCommand(sc, conn, 0)
                                                        command.Transaction = trans
                                                        command.ExecuteNonQuery()
                                                    End Using
                                                    If Not worker Is Nothing Then
                                                        progress += 1
                                                        worker.ReportProgress(CInt(progress / progressMax * 100))
                                                    End If
                                                    If (Not globalizationSettingsChanged AndAlso sc.Contains("ApplicationSettings")) Then globalizationSettingsChanged = True
                                                    If (Not licenseSettingsChanged AndAlso sc.Contains("License")) Then licenseSettingsChanged = True
                                                Next
                                            Catch ex As Exception
                                                ErrorManagement.LogError(String.Format("Exception executing scripts commands from script {0} while going from {1} to {2}! Exception: {3}", i, dbVersion, DatabaseVersion, ex.ToString))
                                                trans.Rollback()
                                                succeeded = False
                                                Exit For
                                            End Try
                                        End If
                                    Catch ex As Exception
                                        ErrorManagement.LogError(String.Format("Error reading update script commands from script {0} while going from {1} to {2}! Exception: {3}", i, dbVersion, DatabaseVersion, ex.ToString))
                                        trans.Rollback()
                                        succeeded = False
                                        Exit For
                                    End Try
                                End Using
                            End If
                        Next
                        If succeeded Then
                            trans.Commit()
                            SystemTransaction.InsertNew(SystemTransactionType.Updated, ObjectType.Installer, Nothing, Nothing, Nothing, New Guid("AFCBA8CA-6327-4E6B-B7A5-DC04C7DF884B"), Nothing, String.Format("Updated database from version: {1}{0}to version: {2}", Environment.NewLine, dbVersion, DatabaseVersion), Nothing)

                            If globalizationSettingsChanged Then
                                ApplicationSettings.Reset()
                            End If
                            If licenseSettingsChanged Then
                                License.Populate(False, Nothing)
                            End If
                        Else
                            Throw New ValvivioDatabaseVersionException
                        End If
                    Finally
                        If Not trans Is Nothing Then
                            trans.Dispose()
                        End If
                    End Try
                End If
            End Using
            CheckPatches(dbVersion)
        End If
    End Sub

    Friend Shared Function CheckBaseClassLibraryOutOfDate() As System.Nullable(Of Boolean)
        Dim dbVersion As Integer = GetDBVersion()
        If dbVersion > 0 Then
            If dbVersion > DatabaseVersion Then
                Return True
            Else
                Return False
            End If
        Else
            Return Nothing
        End If
    End Function


    Friend Shared Function CreateTableAndFillSchema(tableName As String) As DataTable
        Return CreateTableAndFillSchema(tableName, tableName)
    End Function

    Friend Shared Function CreateTableAndFillSchema(inmemoryTableName As String, databaseTableName As String) As DataTable
        If ds.Tables.Contains(inmemoryTableName) Then
            Return ds.Tables(inmemoryTableName)
        Else
            Dim table = ds.Tables.Add(inmemoryTableName)
            FillSchema(table, databaseTableName)
            Return table
        End If
    End Function

    Friend Shared Function FillSchema(table As DataTable) As Boolean
        Return FillSchema(table, table.TableName)
    End Function

    Friend Shared Function FillSchema(table As DataTable, databaseTableName As String) As Boolean
        If Not DatabaseState.CanConnect Then Return False
        Using conn As DbConnection = GetNewConnectionNoSQLServerCheck()
            Using adapter As DbDataAdapter = GetNewDataAdapter(String.Format("SELECT TOP(0) * FROM [{0}] WITH (NOLOCK) FOR BROWSE", If(databaseTableName, String.Empty).Replace("]", "]]")), conn)
                Try
                    conn.Open()
                Catch ex As Exception
                    ErrorManagement.LogError(ex.ToString)
                    DatabaseState.CanConnect = False
                    Return False
                End Try
                Try
                    adapter.FillSchema(table, SchemaType.Source)
                Catch ex As Exception
                    Return False
                End Try
            End Using
        End Using
        Return True
    End Function

    Friend Shared Function ColumnWasChanged(row As DataRow, column As DataColumn)
        Dim wa As Boolean = False
        If row.RowState = DataRowState.Added Then
            wa = True
        ElseIf IsDBNull(row(column.ColumnName, DataRowVersion.Current)) And Not IsDBNull(row(column.ColumnName, DataRowVersion.Original)) Then
            wa = True
        ElseIf Not IsDBNull(row(column.ColumnName, DataRowVersion.Current)) And IsDBNull(row(column.ColumnName, DataRowVersion.Original)) Then
            wa = True
        ElseIf Not IsDBNull(row(column.ColumnName, DataRowVersion.Current)) And Not IsDBNull(row(column.ColumnName, DataRowVersion.Original)) Then
            If row(column.ColumnName, DataRowVersion.Current) <> row(column.ColumnName, DataRowVersion.Original) Then
                wa = True
            End If
        End If
        Return wa
    End Function

    Friend Shared Function GetSQLServer() As Server
        ' SMO connects through its own SQL client, so it takes the server, login and database rather than a
        ' System.Data connection.
        Dim srvConn As ServerConnection = New ServerConnection(String.Format("{0}\{1}", _serverSettings.ServerName, _serverSettings.ServerInstance), _serverSettings.DatabaseUsername, _serverSettings.DatabasePassword) With {.DatabaseName = "Aurora", .EncryptConnection = False}
        Dim smoServer As Microsoft.SqlServer.Management.Smo.Server = New Microsoft.SqlServer.Management.Smo.Server(srvConn)
        smoServer.ConnectionContext.StatementTimeout = 0
        Return smoServer
    End Function

    Friend Shared Sub CheckPatches(dbVersion As Integer)
        If DatabaseState.CanConnect Then
            If dbVersion <= 25 Then
                Using conn = GetNewConnection(True)
                    Using cmd = GetNewCommand("SELECT * FROM ScheduledTask WHERE [Type] > 0", conn)
                        Try
                            conn.Open()
                        Catch ex As Exception
                            ErrorManagement.LogError(ex.ToString)
                            DatabaseState.CanConnect = False
                            Exit Sub
                        End Try

                        Using dr = cmd.ExecuteReader()
                            If dr.HasRows Then
                                While dr.Read
                                    If Not IsDBNull(dr("BackupTime")) Then
                                        Dim backupTime As Date
                                        Dim id As Guid
                                        Try
                                            id = CType(dr("ID"), Guid)
                                            backupTime = Utils.ConvertDateFromUTCDate(CDate(dr("BackupTime")))
                                            Using cmd2 = GetNewCommand("UPDATE ScheduledTask SET BackupTime = @LocalBackupTime WHERE ID = @ID", conn)
                                                cmd2.Parameters.Add(CreateParameterWithValue("@ID", DbDataType.UniqueIdentifier, 16, id))
                                                cmd2.Parameters.Add(CreateParameterWithValue("@LocalBackupTime", DbDataType.DateTime, 8, backupTime))
                                                cmd2.ExecuteNonQuery()
                                            End Using
                                        Catch ex As Exception
                                            ErrorManagement.LogError(String.Format("{1}{0}{2}{0}", Environment.NewLine, ex.ToString(), ex.StackTrace))

                                            SystemTransaction.InsertNew(Enums.SystemTransactionType.BackedUp, ObjectType.Installer, Nothing, Nothing, Nothing, Nothing, Nothing, "Manual database backup: " & ex.Message, Nothing)
                                        End Try
                                    End If
                                End While
                            End If
                        End Using
                    End Using
                End Using
            End If

            'Save all credentials to ensure they get hex number added
            If dbVersion < 50 Then
                AddEPlexHexToAllCredentials()
            End If
        End If
    End Sub

    Friend Shared Function IsLocalServer() As Boolean
        If System.IO.File.Exists(System.IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "Valvivio\Aurora\serversettings.xml")) Then
            Dim x As XmlSerializer = New XmlSerializer(GetType(SQLServer))
            Using fs As FileStream = New FileStream(Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "Valvivio\Aurora\serversettings.xml"), FileMode.Open, FileAccess.Read)
                Try
                    Dim ss = TryCast(x.Deserialize(fs), SQLServer)
                    If Not ss Is Nothing Then
                        If ss.ServerInstance.Equals("AURORA", StringComparison.OrdinalIgnoreCase) Then
                            If ss.ServerName.Equals("localhost", StringComparison.OrdinalIgnoreCase) OrElse ss.ServerName.Equals(My.Computer.Name, StringComparison.OrdinalIgnoreCase) Then Return True
                            For Each ip In Dns.GetHostEntry(Dns.GetHostName()).AddressList
                                If ss.ServerName.Equals(ip.ToString, StringComparison.OrdinalIgnoreCase) Then Return True
                            Next
                            Return False
                        Else
                            Return False
                        End If
                    Else
                        Return True
                    End If
                Catch ex As InvalidOperationException
                    Return False
                End Try
            End Using
        Else
            Return True
        End If
    End Function

    Friend Shared Function OpenConnection(conn As DbConnection) As Boolean
        Try
            conn.Open()
        Catch ex As Exception
            ErrorManagement.LogError(ex.ToString)
            DatabaseState.CanConnect = False
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Add hex numbers to credentials imported through BCL
    ''' </summary>
    Private Shared Sub AddEPlexHexToAllCredentials()
        Dim credentialAdapter As DbDataAdapter
        Dim updateCommand As DbCommand
        Dim loadCommand As DbCommand
        Dim credentialWithEmptyHexTable As DataTable = CreateTableAndFillSchema("Credential")

        'Select all credential from database with EPlexHexNumber equal to nothing 
        credentialAdapter = GetNewDataAdapter()
        loadCommand = GetNewCommand()
        loadCommand.Connection = GetNewConnection()
        loadCommand.CommandText = "SELECT * FROM Credential WHERE Deleted = 0 AND EPlexHexNumber IS NULL  "
        credentialAdapter.SelectCommand = loadCommand

        'Update this credential in DB with hex set to new value
        updateCommand = GetNewCommand()
        updateCommand.Connection = GetNewConnection()
        updateCommand.CommandText = "UPDATE Credential SET EPlexHexNumber = @EPlexHexNumber WHERE ID = @Original_ID "
        updateCommand.Parameters.Add(CreateParameter("@Original_ID", DbDataType.UniqueIdentifier, 16, "ID", DataRowVersion.Original, False, ParameterDirection.Input))
        updateCommand.Parameters.Add(CreateParameter("@EPlexHexNumber", DbDataType.NVarChar, 50, "EPlexHexNumber", DataRowVersion.Current, False, ParameterDirection.Input))
        credentialAdapter.UpdateCommand = updateCommand

        Using credentialAdapter
            credentialAdapter.Fill(credentialWithEmptyHexTable)

            Parallel.ForEach(credentialWithEmptyHexTable.AsEnumerable(),
                Sub(r)
                    Dim type As CredentialType = CType(r.Item("Type"), CredentialType)
                    Dim eplexHex As String = Global.Valvivio.Credential.FormatCredentialToEplexHex(CStr(r.Item("Number")), type)

                    If (Not String.IsNullOrWhiteSpace(eplexHex)) Then
                        SyncLock credentialWithEmptyHexTable
                            r.Item("EPlexHexNumber") = eplexHex
                        End SyncLock
                    End If
                End Sub)

            'Save them
            credentialAdapter.AcceptChangesDuringUpdate = True
            credentialAdapter.Update(credentialWithEmptyHexTable)
        End Using
    End Sub

#End Region

#End Region

End Class


End Namespace
