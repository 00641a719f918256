' Builds the shared data adapters that move rows between in-memory tables and two link tables: one
' pairs response instructions with contacts, the other pairs sites with groups. Each shared
' constructor creates its class's adapter first and then the class's table with its schema.
' Selects run inline SQL filtered by one parent key, inserts and updates call stored procedures,
' and deletes run inline SQL that matches both key columns. Only the site-group class reports its
' row changes outward, through a shared event.
Imports System.Data
Imports System.Data.Common
Imports EplexTools.ADO.MSSQL
Imports Valvivio.Enums

Namespace DAL

Partial Friend Class JoinResponseInstructionContacts

    ''' <summary>
    ''' Used to build the class's table and also to look up the shared data set's table of the same
    ''' name.
    ''' </summary>
    Protected Shared tableName As String = "ResponseInstructionContacts"
    Private Shared table As DataTable
    Protected Shared theAdapter As DbDataAdapter

    ''' <summary>
    ''' Runs once, before the first use of any shared member. An exception here makes every later
    ''' use of the class fail for the rest of the process.
    ''' </summary>
    Shared Sub New()
        theAdapter = CreateDataAdapter()
        table = CreateTableAndFillSchema(tableName)
    End Sub

    ''' <summary>
    ''' Wires four commands to one adapter so that a single adapter update can read, insert, change
    ''' and remove link rows. Each key is a Guid sent as a 16-byte unique identifier. Each parameter
    ''' names its source column so the adapter copies row values into it.
    ''' </summary>
    Private Shared Function CreateDataAdapter() As DbDataAdapter
        Dim theAdapter As DbDataAdapter = GetNewDataAdapter()

        Dim selectCommand As DbCommand = GetNewCommand()
        Dim insertCommand As DbCommand = GetNewCommand()
        Dim updateCommand As DbCommand = GetNewCommand()
        Dim deleteCommand As DbCommand = GetNewCommand()

        ' Only the select command gets a connection here. Populate sets its parameter value under
        ' a lock on the command just before each fill.
        selectCommand.CommandText = "SELECT * FROM ResponseInstructionContacts WHERE ResponseInstruction_ID = @ResponseInstruction_ID"
        selectCommand.Connection = GetNewConnection()
        selectCommand.Parameters.Add(CreateParameter("@ResponseInstruction_ID", DbDataType.UniqueIdentifier, 16, "ResponseInstruction_ID", DataRowVersion.Current, False, ParameterDirection.Input))
        theAdapter.SelectCommand = selectCommand

        ' The procedure receives the current values of both key columns of a newly added row.
        insertCommand.CommandText = "InsertResponseInstructionContacts"
        insertCommand.CommandType = CommandType.StoredProcedure
        insertCommand.Parameters.Add(CreateParameter("@ResponseInstruction_ID", DbDataType.UniqueIdentifier, 16, "ResponseInstruction_ID", DataRowVersion.Current, False, ParameterDirection.Input))
        insertCommand.Parameters.Add(CreateParameter("@Contact_ID", DbDataType.UniqueIdentifier, 16, "Contact_ID", DataRowVersion.Current, False, ParameterDirection.Input))
        theAdapter.InsertCommand = insertCommand

        updateCommand.CommandText = "UpdateResponseInstructionContacts"
        updateCommand.CommandType = CommandType.StoredProcedure
        updateCommand.Parameters.Add(CreateParameter("@ResponseInstruction_ID", DbDataType.UniqueIdentifier, 16, "ResponseInstruction_ID", DataRowVersion.Current, False, ParameterDirection.Input))
        updateCommand.Parameters.Add(CreateParameter("@Contact_ID", DbDataType.UniqueIdentifier, 16, "Contact_ID", DataRowVersion.Current, False, ParameterDirection.Input))
        ' Both current and original key values are sent, so the procedure can find the stored row
        ' by its old keys even after an edit changed a key. For example, a row changed from
        ' contact A to contact B passes B as @Contact_ID and A as @Original_Contact_ID.
        updateCommand.Parameters.Add(CreateParameter("@Original_ResponseInstruction_ID", DbDataType.UniqueIdentifier, 16, "ResponseInstruction_ID", DataRowVersion.Original, False, ParameterDirection.Input))
        updateCommand.Parameters.Add(CreateParameter("@Original_Contact_ID", DbDataType.UniqueIdentifier, 16, "Contact_ID", DataRowVersion.Original, False, ParameterDirection.Input))
        theAdapter.UpdateCommand = updateCommand

        ' A deleted row has no current version, so both parameters read the original version.
        deleteCommand.CommandText = "DELETE FROM ResponseInstructionContacts WHERE ResponseInstruction_ID = @Original_ResponseInstruction_ID AND Contact_ID = @Original_Contact_ID"
        deleteCommand.Parameters.Add(CreateParameter("@Original_ResponseInstruction_ID", DbDataType.UniqueIdentifier, 16, "ResponseInstruction_ID", DataRowVersion.Original, False, ParameterDirection.Input))
        deleteCommand.Parameters.Add(CreateParameter("@Original_Contact_ID", DbDataType.UniqueIdentifier, 16, "Contact_ID", DataRowVersion.Original, False, ParameterDirection.Input))
        theAdapter.DeleteCommand = deleteCommand

        Return theAdapter
    End Function

End Class
Partial Friend Class JoinSiteGroups

    ''' <summary>
    ''' Raised from Row_Changed with the table's own change arguments; being shared, handlers stay
    ''' attached until removed.
    ''' </summary>
    Public Shared Event SiteGroupChanged(e As DataRowChangeEventArgs)

    Protected Shared tableName As String = "SiteGroups"
    Private Shared table As DataTable
    Protected Shared firstColumnName As String = "Site_ID"
    Protected Shared secondColumnName As String = "Group_ID"
    Private Shared theAdapter As DbDataAdapter

    Shared Sub New()
        theAdapter = CreateSiteGroupsDataAdapter()
        table = CreateTableAndFillSchema(tableName)
        AddHandler table.RowChanged, AddressOf Row_Changed
        AddHandler table.RowDeleted, AddressOf Row_Changed
    End Sub

    ''' <summary>
    ''' Raises the event for deletions, rollbacks, commits, and additions whose row is already
    ''' Unchanged, such as rows loaded as accepted. A row added in the Added state, or edited in
    ''' place, is reported only once its changes are committed or rolled back.
    ''' </summary>
    Private Shared Sub Row_Changed(sender As Object, e As DataRowChangeEventArgs)
        If (e.Action = DataRowAction.Add And e.Row.RowState = DataRowState.Unchanged) OrElse
                          e.Action = DataRowAction.Delete OrElse
                          e.Action = DataRowAction.Rollback OrElse
                          e.Action = DataRowAction.Commit Then
            RaiseEvent SiteGroupChanged(e)
        End If
    End Sub

    Private Shared Function CreateSiteGroupsDataAdapter() As DbDataAdapter

        Dim theAdapter As DbDataAdapter = GetNewDataAdapter()

        Dim selectCommand As DbCommand = GetNewCommand()
        Dim insertCommand As DbCommand = GetNewCommand()
        Dim updateCommand As DbCommand = GetNewCommand()
        Dim deleteCommand As DbCommand = GetNewCommand()

        ' Loads every group link of one site; @Site_ID must be set before filling.
        selectCommand.CommandText = "SELECT * FROM SiteGroups WHERE Site_ID = @Site_ID"
        selectCommand.Connection = GetNewConnection()
        selectCommand.Parameters.Add(CreateParameter("@Site_ID", DbDataType.UniqueIdentifier, 16, "Site_ID", DataRowVersion.Current, False, ParameterDirection.Input))
        theAdapter.SelectCommand = selectCommand

        insertCommand.CommandText = "InsertSiteGroups"
        insertCommand.CommandType = CommandType.StoredProcedure
        insertCommand.Parameters.Add(CreateParameter("@Site_ID", DbDataType.UniqueIdentifier, 16, "Site_ID", DataRowVersion.Current, False, ParameterDirection.Input))
        insertCommand.Parameters.Add(CreateParameter("@Group_ID", DbDataType.UniqueIdentifier, 16, "Group_ID", DataRowVersion.Current, False, ParameterDirection.Input))
        theAdapter.InsertCommand = insertCommand

        updateCommand.CommandText = "UpdateSiteGroups"
        updateCommand.CommandType = CommandType.StoredProcedure
        updateCommand.Parameters.Add(CreateParameter("@Site_ID", DbDataType.UniqueIdentifier, 16, "Site_ID", DataRowVersion.Current, False, ParameterDirection.Input))
        updateCommand.Parameters.Add(CreateParameter("@Group_ID", DbDataType.UniqueIdentifier, 16, "Group_ID", DataRowVersion.Current, False, ParameterDirection.Input))
        ' The original values let the procedure locate a link whose site or group was edited.
        updateCommand.Parameters.Add(CreateParameter("@Original_Site_ID", DbDataType.UniqueIdentifier, 16, "Site_ID", DataRowVersion.Original, False, ParameterDirection.Input))
        updateCommand.Parameters.Add(CreateParameter("@Original_Group_ID", DbDataType.UniqueIdentifier, 16, "Group_ID", DataRowVersion.Original, False, ParameterDirection.Input))
        theAdapter.UpdateCommand = updateCommand

        ' Both key columns are matched, so deleting one link leaves the site's other groups in place.
        deleteCommand.CommandText = "DELETE FROM SiteGroups WHERE Site_ID = @Original_Site_ID AND Group_ID = @Original_Group_ID"
        deleteCommand.Parameters.Add(CreateParameter("@Original_Site_ID", DbDataType.UniqueIdentifier, 16, "Site_ID", DataRowVersion.Original, False, ParameterDirection.Input))
        deleteCommand.Parameters.Add(CreateParameter("@Original_Group_ID", DbDataType.UniqueIdentifier, 16, "Group_ID", DataRowVersion.Original, False, ParameterDirection.Input))
        theAdapter.DeleteCommand = deleteCommand

        Return theAdapter

    End Function

End Class

End Namespace
