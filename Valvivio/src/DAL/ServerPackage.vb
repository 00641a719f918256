Imports System.Data.Common
Imports Valvivio.Enums

Namespace DAL
''' <summary>
''' The queue of packages that the comms services send to the panels. A package is inserted through
''' the InsertServerPackage procedure with status NewPackage; the services pick rows up by status,
''' priority and age. The rows of a panel are also cached in the shared dataset for its pending
''' list.
''' </summary>
Friend Class ServerPackage

    Private Shared tableName As String = "ServerPackage"
    Private Shared table As DataTable
    Private Shared theAdapter As DbDataAdapter = CreateServerPackageDataAdapter()

    Public Shared Event PackageAdded(ByVal row As DataRow)
    Public Shared Event PackageDeleted(ByVal row As DataRow)

    Shared Sub New()
        table = CreateTableAndFillSchema(tableName)
        AddHandler table.RowChanged, AddressOf Row_Changed
        AddHandler table.RowDeleted, AddressOf Row_Deleted
    End Sub

    Private Shared Function CreateServerPackageDataAdapter() As DbDataAdapter
        Dim da As DbDataAdapter = GetNewDataAdapter()
        Dim selectCommand As DbCommand = GetNewCommand()
        Dim insertCommand As DbCommand = GetNewCommand()

        selectCommand.CommandText = "SELECT * FROM ServerPackage WITH (READPAST) WHERE Panel_ID = @Panel_ID ORDER BY [Priority], DateCreated"
        selectCommand.Connection = GetNewConnection()
        selectCommand.Parameters.Add(CreateParameter("@Panel_ID", DbDataType.UniqueIdentifier, 16, "Panel_ID", DataRowVersion.Current, False, ParameterDirection.Input))
        da.SelectCommand = selectCommand

        insertCommand.CommandText = "InsertServerPackage"
        insertCommand.CommandType = CommandType.StoredProcedure
        insertCommand.Parameters.Add(CreateParameter("@ID", DbDataType.UniqueIdentifier, 16, "ID", DataRowVersion.Current, False, ParameterDirection.Input))
        insertCommand.Parameters.Add(CreateParameter("@Site_ID", DbDataType.UniqueIdentifier, 16, "Site_ID", DataRowVersion.Current, False, ParameterDirection.Input))
        insertCommand.Parameters.Add(CreateParameter("@Panel_ID", DbDataType.UniqueIdentifier, 16, "Panel_ID", DataRowVersion.Current, False, ParameterDirection.Input))
        insertCommand.Parameters.Add(CreateParameter("@Package", DbDataType.NVarChar, -1, "Package", DataRowVersion.Current, True, ParameterDirection.Input))
        insertCommand.Parameters.Add(CreateParameter("@RequestedAction", DbDataType.Int, 4, "RequestedAction", DataRowVersion.Current, False, ParameterDirection.Input))
        insertCommand.Parameters.Add(CreateParameter("@MemoryLocation", DbDataType.NVarChar, 40, "MemoryLocation", DataRowVersion.Current, True, ParameterDirection.Input))
        insertCommand.Parameters.Add(CreateParameter("@MemoryBank", DbDataType.Int, 4, "MemoryBank", DataRowVersion.Current, True, ParameterDirection.Input))
        insertCommand.Parameters.Add(CreateParameter("@MemoryAmount", DbDataType.Int, 4, "MemoryAmount", DataRowVersion.Current, True, ParameterDirection.Input))
        insertCommand.Parameters.Add(CreateParameter("@Answer", DbDataType.NVarChar, 500, "Answer", DataRowVersion.Current, True, ParameterDirection.Input))
        insertCommand.Parameters.Add(CreateParameter("@AccessType_ID", DbDataType.UniqueIdentifier, 16, "AccessType_ID", DataRowVersion.Current, True, ParameterDirection.Input))
        da.InsertCommand = insertCommand

        Return da
    End Function

    Private Shared Sub Row_Changed(ByVal sender As Object, ByVal e As DataRowChangeEventArgs)
        If e.Action = DataRowAction.Add AndAlso e.Row.RowState = DataRowState.Unchanged Then RaiseEvent PackageAdded(e.Row)
    End Sub

    Private Shared Sub Row_Deleted(ByVal sender As Object, ByVal e As DataRowChangeEventArgs)
        RaiseEvent PackageDeleted(e.Row)
    End Sub

#Region "New packages"

    ''' <summary>
    ''' Builds a detached package row; the caller adds and saves it in its own transaction. The
    ''' row has the columns InsertServerPackage takes, status NewPackage and the given priority; the
    ''' device goes in AccessType_ID, where the services read it. format is taken in the callers'
    ''' form and is not a column of the queue.
    ''' </summary>
    Public Shared Function NewPackageRow(ByVal siteID As Guid, ByVal panelID As Guid, ByVal format As Integer, ByVal deviceID As Guid,
                                         ByVal package As String, ByVal requestedAction As Integer, ByVal memoryLocation As String,
                                         ByVal memoryBank As Integer, ByVal memoryAmount As Integer,
                                         Optional ByVal answer As String = Nothing, Optional ByVal priority As PackagePriority = PackagePriority.Normal) As DataRow
        Dim row As DataRow = PackageTable.NewRow
        row("ID") = Guid.NewGuid
        row("Site_ID") = siteID
        row("Panel_ID") = panelID
        row("Package") = If(package, CObj(DBNull.Value))
        row("RequestedAction") = requestedAction
        row("MemoryLocation") = If(memoryLocation, CObj(DBNull.Value))
        row("MemoryBank") = memoryBank
        row("MemoryAmount") = memoryAmount
        row("Answer") = If(answer, CObj(DBNull.Value))
        row("AccessType_ID") = If(deviceID = Guid.Empty, CObj(DBNull.Value), deviceID)
        row("Status") = CInt(PackageStatus.NewPackage)
        row("Priority") = CInt(priority)
        row("DateCreated") = Date.UtcNow
        Return row
    End Function

    ''' <summary>Queues one package at once, on its own connection. Returns the package ID.</summary>
    Public Shared Function NewPackage(ByVal siteID As Guid, ByVal panelID As Guid, ByVal format As Integer, ByVal deviceID As Guid,
                                      ByVal package As String, ByVal requestedAction As Integer, ByVal memoryLocation As String,
                                      ByVal memoryBank As Integer, ByVal memoryAmount As Integer,
                                      Optional ByVal answer As String = Nothing, Optional ByVal priority As PackagePriority = PackagePriority.Normal) As Guid
        Dim row As DataRow = NewPackageRow(siteID, panelID, format, deviceID, package, requestedAction, memoryLocation, memoryBank, memoryAmount, answer, priority)
        If Not DatabaseState.CanConnect Then Return Guid.Empty
        Using conn As DbConnection = GetNewConnection()
            If Not OpenConnection(conn) Then Return Guid.Empty
            Using transaction As DbTransaction = conn.BeginTransaction
                Insert(row, transaction)
                transaction.Commit()
            End Using
        End Using
        Return CType(row("ID"), Guid)
    End Function

    ''' <summary>Queues one package inside the caller's transaction. Returns the package ID.</summary>
    Public Shared Function NewPackage(ByVal siteID As Guid, ByVal panelID As Guid, ByVal format As Integer, ByVal deviceID As Guid,
                                      ByVal package As String, ByVal requestedAction As Integer, ByVal memoryLocation As String,
                                      ByVal memoryBank As Integer, ByVal memoryAmount As Integer,
                                      ByVal answer As String, ByVal transaction As DbTransaction, Optional ByVal priority As PackagePriority = PackagePriority.Normal) As Guid
        Dim row As DataRow = NewPackageRow(siteID, panelID, format, deviceID, package, requestedAction, memoryLocation, memoryBank, memoryAmount, answer, priority)
        Insert(row, transaction)
        Return CType(row("ID"), Guid)
    End Function

    Private Shared Sub Insert(ByVal row As DataRow, ByVal transaction As DbTransaction)
        SyncLock theAdapter
            theAdapter.InsertCommand.Connection = transaction.Connection
            theAdapter.InsertCommand.Transaction = transaction
            Try
                For Each parameter As DbParameter In theAdapter.InsertCommand.Parameters
                    parameter.Value = row(parameter.SourceColumn)
                Next
                theAdapter.InsertCommand.ExecuteNonQuery()
            Finally
                theAdapter.InsertCommand.Transaction = Nothing
                theAdapter.InsertCommand.Connection = Nothing
            End Try
        End SyncLock
    End Sub

    ''' <summary>
    ''' The package table's columns: the shared table's schema once it is read, else the columns
    ''' that a new package fills.
    ''' </summary>
    Private Shared ReadOnly Property PackageTable As DataTable
        Get
            If table.Columns.Count > 0 Then Return table
            Dim columns As New DataTable(tableName)
            columns.Columns.Add("ID", GetType(Guid))
            columns.Columns.Add("Site_ID", GetType(Guid))
            columns.Columns.Add("Panel_ID", GetType(Guid))
            columns.Columns.Add("Package", GetType(String))
            columns.Columns.Add("RequestedAction", GetType(Integer))
            columns.Columns.Add("MemoryLocation", GetType(String))
            columns.Columns.Add("MemoryBank", GetType(Integer))
            columns.Columns.Add("MemoryAmount", GetType(Integer))
            columns.Columns.Add("Answer", GetType(String))
            columns.Columns.Add("AccessType_ID", GetType(Guid))
            columns.Columns.Add("Status", GetType(Integer))
            columns.Columns.Add("Priority", GetType(Integer))
            columns.Columns.Add("DateCreated", GetType(Date))
            Return columns
        End Get
    End Property

#End Region

#Region "Rows"

    Public Shared Sub Add(ByVal row As DataRow)
        If row.RowState = DataRowState.Detached AndAlso row.Table Is table Then table.Rows.Add(row)
    End Sub

    ''' <summary>Inserts an added package row in the caller's transaction.</summary>
    Public Shared Sub Save(ByVal row As DataRow, ByVal transaction As DbTransaction)
        If row.RowState = DataRowState.Added OrElse row.RowState = DataRowState.Detached Then Insert(row, transaction)
    End Sub

    Public Shared Sub AcceptChanges(ByVal row As DataRow)
        Common.AcceptChanges(row)
    End Sub

    Public Shared Sub RejectChanges(ByVal row As DataRow)
        If row IsNot Nothing AndAlso row.RowState <> DataRowState.Detached Then row.RejectChanges()
    End Sub

#End Region

#Region "Pending packages of a panel"

    ''' <summary>
    ''' Reloads the panel's queued packages into the shared table. Packages the services have since
    ''' removed are deleted from it (raising PackageDeleted), new ones are added (PackageAdded) and
    ''' the rest take the server's status. Returns False when the server cannot be read.
    ''' </summary>
    Public Shared Function PanelPackagesPopulate(ByVal panelID As Guid, Optional ByVal keepChanges As Boolean = False) As Boolean
        If Not DatabaseState.CanConnect Then Return False
        If table.Columns.Count = 0 AndAlso Not FillSchema(table) Then Return False
        Dim fetched As DataTable = table.Clone
        SyncLock theAdapter.SelectCommand
            theAdapter.SelectCommand.Parameters("@Panel_ID").Value = panelID
            If Not OpenConnection(theAdapter.SelectCommand.Connection) Then Return False
            Try
                theAdapter.Fill(fetched)
            Finally
                theAdapter.SelectCommand.Connection.Close()
            End Try
        End SyncLock
        SyncLock table
            For Each row As DataRow In (From r As DataRow In table.Rows Where r.RowState = DataRowState.Unchanged AndAlso Equals(r("Panel_ID"), panelID)).ToArray
                If fetched.Rows.Find(row("ID")) Is Nothing Then
                    row.Delete()
                    row.AcceptChanges()
                End If
            Next
            table.Merge(fetched, keepChanges, MissingSchemaAction.Ignore)
        End SyncLock
        Return True
    End Function

    Public Shared Function GetPanelPackages(ByVal panelID As Guid) As IEnumerable(Of Global.Valvivio.PendingPackage)
        PanelPackagesPopulate(panelID)
        Return (From row As DataRow In table.Rows
                Where row.RowState <> DataRowState.Deleted AndAlso Equals(row("Panel_ID"), panelID)
                Order By CDate(row("DateCreated")) Descending
                Select New Global.Valvivio.PendingPackage(row)).ToList
    End Function

#End Region

#Region "Credential packages"

    ''' <summary>
    ''' Queues a credential package (action 49) for every panel of every site the credential is
    ''' enrolled in. action is "N" new, "U" update or "D" delete; the credential's ID goes in the
    ''' memory location, where the services read it.
    ''' </summary>
    Public Shared Sub CredentialPackages(ByVal cred As Global.Valvivio.Credential, ByVal transaction As DbTransaction, ByVal action As String)
        QueueCredentialPackages("CredentialSettingsBySite.Credential_ID = @ID", cred.ID, transaction, action)
    End Sub

    Public Shared Sub UpdateAllPersonCredentialPackages(ByVal personID As Guid, ByVal transaction As DbTransaction, ByVal action As String)
        QueueCredentialPackages(PersonCredentialsFilter, personID, transaction, action)
    End Sub

    Public Shared Sub PersonDeleteCredentialPackages(ByVal person As Global.Valvivio.Person, ByVal transaction As DbTransaction)
        QueueCredentialPackages(PersonCredentialsFilter, person.ID, transaction, "D")
    End Sub

    ''' <summary>Queues an update of every credential of each person.</summary>
    Public Shared Sub PersonBulkUpdateFullUpload(ByVal personIDs As List(Of Guid), ByVal transaction As DbTransaction)
        For Each personID As Guid In personIDs
            QueueCredentialPackages(PersonCredentialsFilter, personID, transaction, "U")
        Next
    End Sub

    ''' <summary>The services' action number for uploading changed cards.</summary>
    Private Const UploadChangedCards As Integer = 49

    Private Const PersonCredentialsFilter As String = "CredentialSettingsBySite.Credential_ID IN (SELECT Credential_ID FROM PersonCredentials WHERE Person_ID = @ID)"

    Private Shared Sub QueueCredentialPackages(ByVal credentialFilter As String, ByVal id As Guid, ByVal transaction As DbTransaction, ByVal action As String)
        Dim targets As New DataTable
        Using command As DbCommand = GetNewCommand("SELECT CredentialSettingsBySite.Credential_ID, Panel.ID AS Panel_ID, Panel.Site_ID FROM CredentialSettingsBySite INNER JOIN Panel ON Panel.Site_ID = CredentialSettingsBySite.Site_ID WHERE Panel.Deleted = 0 AND " & credentialFilter, transaction.Connection)
            command.Transaction = transaction
            command.Parameters.Add(CreateParameterWithValue("@ID", DbDataType.UniqueIdentifier, id))
            Using reader As DbDataReader = command.ExecuteReader
                targets.Load(reader)
            End Using
        End Using
        For Each target As DataRow In targets.Rows
            NewPackage(CType(target("Site_ID"), Guid), CType(target("Panel_ID"), Guid), 0, Guid.Empty, action, UploadChangedCards,
                       target("Credential_ID").ToString, 0, 0, "WAIT", transaction)
        Next
    End Sub

#End Region

End Class
End Namespace
