' Keeps a shared, per-panel cache of time-zone status rows (TimeZone_ID, Panel_ID, Status) in the
' table of the same name in ds, and writes changes back through one shared data adapter. Populate
' reads a panel's rows from the database into a scratch clone. It then brings the cache in line by
' removing rows the database no longer has, merging in new ones and overwriting rows whose Status
' differs. Create, Add, Delete and Save change single rows. Row-level events of the cached table
' are passed on as TimeZoneStatusAdded and TimeZoneStatusRemoved. The cache key is the pair
' (Panel_ID, TimeZone_ID), in that order.
#Region "Imports"

Imports System.Data.Common
Imports System.Linq
Imports Valvivio.Enums

#End Region

Namespace DAL
Friend Class TimeZoneStatus

#Region "Variable Declarations"

    ''' <summary>
    ''' Shared by every call. Its SelectCommand is also the lock that keeps the panel parameter and
    ''' the connection consistent while one panel is loaded.
    ''' </summary>
    Private Shared theAdapter As DbDataAdapter
    Private Shared tableName As String = "TimeZoneStatus"
    Private Shared table As DataTable

#End Region

#Region "Events"

    Friend Shared Event TimeZoneStatusAdded(ByVal row As DataRow)
    Friend Shared Event TimeZoneStatusRemoved(ByVal row As DataRow)

#End Region

#Region "Constructors"

    Shared Sub New()
        ' The adapter is built before the table, and both handlers point at one method because
        ' RowDeleted also supplies DataRowChangeEventArgs.
        theAdapter = CreateDeviceStatusDataAdapter()
        table = CreateTableAndFillSchema(tableName)
        AddHandler ds.Tables(tableName).RowChanged, AddressOf Row_Changed
        AddHandler ds.Tables(tableName).RowDeleted, AddressOf Row_Changed
    End Sub

#End Region

#Region "Methods"

    ''' <summary>
    ''' The select only returns statuses whose time zone isn't flagged Deleted. Insert and update
    ''' call stored procedures, and delete removes rows by the key pair. Each command gets its own
    ''' connection, and each parameter reads the Current value of its same-named column.
    ''' </summary>
    Private Shared Function CreateDeviceStatusDataAdapter() As DbDataAdapter
        Dim SelectDeviceStatusAdapter As DbDataAdapter = GetNewDataAdapter()
        Dim SelectDeviceStatusCmd As DbCommand = GetNewCommand()
        Dim InsertDeviceStatusCmd As DbCommand = GetNewCommand()
        Dim UpdateDeviceStatusCmd As DbCommand = GetNewCommand()
        Dim DeleteDeviceStatusCmd As DbCommand = GetNewCommand()

        'SelectDeviceStatusCmd
        SelectDeviceStatusCmd.CommandText = "SELECT TimeZoneStatus.* FROM TimeZoneStatus " &
                                            "INNER JOIN [TimeZone] ON [TimeZone].ID = TimeZoneStatus.TimeZone_ID " &
                                            "WHERE TimeZoneStatus.Panel_ID = @Panel_ID And [TimeZone].Deleted=0"
        SelectDeviceStatusCmd.Parameters.Add(CreateParameter(
            "@Panel_ID",
            DbDataType.UniqueIdentifier,
            16,
            "Panel_ID",
            DataRowVersion.Current,
            False,
            ParameterDirection.Input))
        SelectDeviceStatusAdapter.SelectCommand = SelectDeviceStatusCmd
        SelectDeviceStatusCmd.Connection = GetNewConnection()

        'InsertDeviceStatusCommand
        InsertDeviceStatusCmd.CommandText = "InsertTimeZoneStatus"
        InsertDeviceStatusCmd.CommandType = CommandType.StoredProcedure
        InsertDeviceStatusCmd.Connection = GetNewConnection()
        InsertDeviceStatusCmd.Parameters.Add(CreateParameter(
            "@TimeZone_ID",
            DbDataType.UniqueIdentifier,
            16,
            "TimeZone_ID",
            DataRowVersion.Current,
            False,
            ParameterDirection.Input))
        InsertDeviceStatusCmd.Parameters.Add(CreateParameter(
            "@Panel_ID",
            DbDataType.UniqueIdentifier,
            16,
            "Panel_ID",
            DataRowVersion.Current,
            False,
            ParameterDirection.Input))
        InsertDeviceStatusCmd.Parameters.Add(CreateParameter(
            "@Status",
            DbDataType.Bit,
            1,
            "Status",
            DataRowVersion.Current,
            False,
            ParameterDirection.Input))
        SelectDeviceStatusAdapter.InsertCommand = InsertDeviceStatusCmd

        'UpdateDeviceStatus
        UpdateDeviceStatusCmd.CommandText = "UpdateTimeZoneStatus"
        UpdateDeviceStatusCmd.CommandType = CommandType.StoredProcedure
        UpdateDeviceStatusCmd.Connection = GetNewConnection()
        UpdateDeviceStatusCmd.Parameters.Add(CreateParameter(
            "@TimeZone_ID",
            DbDataType.UniqueIdentifier,
            16,
            "TimeZone_ID",
            DataRowVersion.Current,
            False,
            ParameterDirection.Input))
        UpdateDeviceStatusCmd.Parameters.Add(CreateParameter(
            "@Panel_ID",
            DbDataType.UniqueIdentifier,
            16,
            "Panel_ID",
            DataRowVersion.Current,
            False,
            ParameterDirection.Input))
        UpdateDeviceStatusCmd.Parameters.Add(CreateParameter(
            "@Status",
            DbDataType.Bit,
            1,
            "Status",
            DataRowVersion.Current,
            False,
            ParameterDirection.Input))
        SelectDeviceStatusAdapter.UpdateCommand = UpdateDeviceStatusCmd

        'Delete Command
        DeleteDeviceStatusCmd.CommandText = "DELETE FROM TimeZoneStatus WHERE TimeZone_ID = @TimeZone_ID AND Panel_ID = @Panel_ID"
        DeleteDeviceStatusCmd.Connection = GetNewConnection()
        DeleteDeviceStatusCmd.Parameters.Add(CreateParameter(
            "@TimeZone_ID",
            DbDataType.UniqueIdentifier,
            16,
            "TimeZone_ID",
            DataRowVersion.Current,
            False,
            ParameterDirection.Input))
        DeleteDeviceStatusCmd.Parameters.Add(CreateParameter(
            "@Panel_ID",
            DbDataType.UniqueIdentifier,
            16,
            "Panel_ID",
            DataRowVersion.Current,
            False,
            ParameterDirection.Input))
        SelectDeviceStatusAdapter.DeleteCommand = DeleteDeviceStatusCmd

        Return SelectDeviceStatusAdapter
    End Function

    ''' <summary>
    ''' The database read is done under the lock. Removals and merges into ds are each done under a
    ''' lock on the cached table. A failed Open logs the error, clears DatabaseState.CanConnect and
    ''' leaves the cache untouched.
    ''' </summary>
    Public Shared Sub Populate(ByVal Panel_ID As Guid)
        If DatabaseState.CanConnect Then
            If table.Columns.Count = 0 AndAlso Not FillSchema(table) Then Exit Sub
            ' Clone copies the schema, including the primary key that mytable.Rows.Find below
            ' depends on, but none of the rows.
            Dim mytable As DataTable = ds.Tables(tableName).Clone()
            SyncLock theAdapter.SelectCommand
                theAdapter.SelectCommand.Parameters.Item("@Panel_ID").Value = Panel_ID
                Try
                    theAdapter.SelectCommand.Connection.Open()
                Catch ex As Exception
                    LogError(ex.ToString)
                    DatabaseState.CanConnect = False
                    Exit Sub
                End Try
                Try
                    theAdapter.Fill(mytable)
                Finally
                    ' The connection is closed even if Fill throws, so the next call can open it
                    ' again.
                    theAdapter.SelectCommand.Connection.Close()
                End Try
            End SyncLock

            ' The query is deferred, so each later use, including FirstOrDefault in the loop
            ' below, scans the cached table again and sees the removals made here.
            Dim rowsin_ds As IEnumerable(Of DataRow) = ds.Tables(tableName).AsEnumerable.Where(Function(row) (row.RowState <> DataRowState.Deleted AndAlso Object.Equals(row("Panel_ID"), Panel_ID)))
            SyncLock ds.Tables(tableName)
            For Each row As DataRow In rowsin_ds.ToArray
                ' Rows in Added state are local rows not yet saved, so they are kept even though
                ' the database doesn't have them.
                If mytable.Rows.Find(New Object() {row.Item("Panel_ID"), row.Item("TimeZone_ID")}) Is Nothing _
                And Not row.RowState = DataRowState.Added Then
                    'row not found in db - remove it from ds
                    ds.Tables(tableName).Rows.Remove(row)
                End If
            Next
            End SyncLock

            Dim OutOfDateRows As New List(Of DataRow)
            Dim newRows As New List(Of DataRow)

            For Each r As DataRow In New List(Of DataRow)(From row In mytable Where row.RowState <> DataRowState.Deleted AndAlso Object.Equals(row("Panel_ID"), Panel_ID)).ToArray
                'Find out if each row is out of date or new
                Dim TimeZone_ID As Guid = r("TimeZone_ID")
                ' Example: the database has A with Status 1 and B with Status 0, and the cache has
                ' A with Status 0 and an unchanged C. C was removed above, A becomes out of date
                ' and B is new, so after the merge the cache holds A(1) and B(0).
                Dim Row_ds As DataRow = rowsin_ds.FirstOrDefault(Function(x) Object.Equals(x("TimeZone_ID"), TimeZone_ID))
                If Row_ds Is Nothing Then
                    'Row must be new
                    newRows.Add(r)
                ElseIf Row_ds("Status") <> r("Status") Then
                    'Row already exists
                    OutOfDateRows.Add(r)
                End If
            Next

            SyncLock ds.Tables(tableName)
                ' preserveChanges False lets the database values overwrite any pending local edits
                ' on matching rows. Columns missing from ds are ignored.
                If newRows.Count > 0 Then ds.Merge(newRows.ToArray, False, MissingSchemaAction.Ignore)
                If OutOfDateRows.Count > 0 Then ds.Merge(OutOfDateRows.ToArray, False, MissingSchemaAction.Ignore)
            End SyncLock
        End If
    End Sub

    Private Shared Sub Row_Changed(ByVal sender As Object, ByVal e As DataRowChangeEventArgs)
        Select Case e.Action
            Case DataRowAction.Delete
                RaiseEvent TimeZoneStatusRemoved(e.Row)
            Case DataRowAction.Add
                ' A row freshly inserted through Add has only a Current version and raises nothing
                ' here. Only rows that arrive with an Original version raise TimeZoneStatusAdded.
                If e.Row.HasVersion(DataRowVersion.Original) Then RaiseEvent TimeZoneStatusAdded(e.Row)
        End Select
    End Sub

    Public Shared Function GetStatus(ByVal panel As Valvivio.Panel) As IEnumerable(Of Valvivio.TimeZoneStatus)
        Populate(panel.ID)
        If table.Columns.Count = 0 Then Return Enumerable.Empty(Of Valvivio.TimeZoneStatus)
        ' Populate runs first, so each call queries the database for this panel. Rows pending
        ' deletion are skipped.
        Return table.Rows.Cast(Of DataRow).Where(Function(row) (row.RowState <> DataRowState.Deleted AndAlso CType(row("Panel_ID"), Guid) = panel.ID)).Select(Function(row) New Valvivio.TimeZoneStatus(row, panel))
    End Function

    ''' <summary>
    ''' Returns Nothing when the pair is already cached, and otherwise a new row with Status 0. The
    ''' arguments come TimeZone first, but the lookup key order is Panel_ID then TimeZone_ID.
    ''' </summary>
    Public Shared Function Create(ByVal TimeZone_ID As Guid, ByVal Panel_ID As Guid) As DataRow
        If Not ds.Tables(tableName).Rows.Contains(New Object() {Panel_ID, TimeZone_ID}) Then
            Dim row As DataRow = CreateRow(tableName, "TimeZone_ID", TimeZone_ID, "Panel_ID", Panel_ID)
            row("Status") = 0
            Create = row
        Else
            Create = Nothing
        End If
    End Function

    Public Shared Sub Add(ByVal row As DataRow)
        ' Only a detached row whose key pair isn't already cached is inserted. Anything else is
        ' silently ignored.
        If row.RowState = DataRowState.Detached And Not ds.Tables(tableName).Rows.Contains(New Object() {row("Panel_ID"), row("TimeZone_ID")}) Then
            ds.Tables(tableName).Rows.Add(row)
        End If
    End Sub

    Public Shared Sub Delete(ByVal row As DataRow)
        DeleteRow(row)
    End Sub

    Public Shared Sub Delete(ByVal ID As Guid)
    End Sub

    Public Shared Sub Save(ByVal row As DataRow, ByVal transaction As DbTransaction)
        ' Passing the shared adapter means inserts, updates and deletes run through the commands
        ' built in CreateDeviceStatusDataAdapter, inside the caller's transaction.
        Common.Save(row, theAdapter, transaction)
    End Sub

    Public Shared Sub AcceptChanges(ByVal row As DataRow)
        Common.AcceptChanges(row)
    End Sub

    Public Shared Function Find(ByVal Panel_ID As Guid, ByVal TimeZone_ID As Guid) As DataRow
        ' The key order must match the table's primary key: Panel_ID, then TimeZone_ID. The result
        ' is Nothing when the pair isn't cached.
        Return ds.Tables(tableName).Rows.Find(New Object() {Panel_ID, TimeZone_ID})
    End Function

#End Region

End Class
End Namespace
