' Keeps a shared in-memory copy of the Panel table in step with the database, and offers direct
' single-query lookups and checks that bypass that copy. Populate, RefreshBankPanels and
' RefreshPanel each follow the same path. They fill a structure-only clone from the database and
' compare it with rows already held in ds. They fold pending local edits in with Merge, merge the
' result into the shared table, and then raise PanelDeletedFromDatabase and PanelAddedFromDatabase
' for listeners. GetPanels turns cached rows into panel objects, while Save and Delete push row
' changes back through one shared adapter whose commands and parameters every caller reuses. Many
' query methods check DatabaseState.CanConnect first and set it to False when a connection or
' query fails, so later calls return early with default results.
Imports Valvivio.Server
Imports System.Data.Common
Imports System.Text
Imports System.Threading
Imports Valvivio.Enums
Imports Valvivio.Extensions

Namespace DAL
Friend Class Panel
    ''' <summary>
    ''' Used as the key into ds.Tables and passed to CreateRow, AddRow, CreateTableAndFillSchema and
    ''' GetMaxRowVersion, so it must match both the dataset table name and the database table name.
    ''' </summary>
    Private Const tableName As String = "Panel"
    ''' <summary>
    ''' Built once when the class is first used and shared by every caller. Populate reuses its
    ''' select command and that command's connection under a SyncLock. Delete writes the principal
    ''' into its delete command, and Save hands it to Common.Save.
    ''' </summary>
    Private Shared theAdapter As DbDataAdapter = CreatePanelDataAdapter()
    ''' <summary>
    ''' Methods below treat a column count of zero as a missing schema and call FillSchema again
    ''' before touching rows, returning early if that still fails.
    ''' </summary>
    Private Shared table As DataTable = CreateTableAndFillSchema(tableName)

    ''' <summary>
    ''' Wires one select statement and three stored procedures to the table's columns by
    ''' source-column name, so each adapter update reads parameter values straight from the DataRow
    ''' being saved.
    ''' </summary>
    Private Shared Function CreatePanelDataAdapter() As DbDataAdapter
        Dim _Adapter As DbDataAdapter = GetNewDataAdapter()

        Dim selectCommand As DbCommand = GetNewCommand()
        Dim insertCommand As DbCommand = GetNewCommand()
        Dim updateCommand As DbCommand = GetNewCommand()
        Dim deleteCommand As DbCommand = GetNewCommand()

        ' The site filter limits what Populate loads to one site per call.
        selectCommand.CommandText = "SELECT * FROM Panel WHERE Site_ID = @Site_ID ORDER BY Name"
        ' Only the select command gets a connection in this method; the insert, update and delete
        ' commands are left without one here.
        selectCommand.Connection = GetNewConnection()
        ' The parameter has no value yet; Populate assigns @Site_ID before each Fill, and because
        ' the command is shared, the last caller's value stays on it.
        selectCommand.Parameters.Add(CreateParameter("@Site_ID", DbDataType.UniqueIdentifier, 16, "Site_ID", DataRowVersion.Current, False, ParameterDirection.Input))
        _Adapter.SelectCommand = selectCommand

        ' Every insert parameter reads the row's Current version. The parameter names must match
        ' those of the InsertPanel procedure, and the source-column names must match the DataTable
        ' columns, or the adapter cannot map them.
        insertCommand.CommandText = "InsertPanel"
        insertCommand.CommandType = CommandType.StoredProcedure
        insertCommand.Parameters.Add(CreateParameter("@ID", DbDataType.UniqueIdentifier, 16, "ID", DataRowVersion.Current, False, ParameterDirection.Input))
        insertCommand.Parameters.Add(CreateParameter("@Site_ID", DbDataType.UniqueIdentifier, 16, "Site_ID", DataRowVersion.Current, False, ParameterDirection.Input))
        insertCommand.Parameters.Add(CreateParameter("@Type", DbDataType.Int, 4, "Type", DataRowVersion.Current, False, ParameterDirection.Input))
        insertCommand.Parameters.Add(CreateParameter("@Name", DbDataType.NVarChar, 50, "Name", DataRowVersion.Current, False, ParameterDirection.Input))
        insertCommand.Parameters.Add(CreateParameter("@Number", DbDataType.Int, 4, "Number", DataRowVersion.Current, False, ParameterDirection.Input))
        insertCommand.Parameters.Add(CreateParameter("@Location", DbDataType.NVarChar, 255, "Location", DataRowVersion.Current, True, ParameterDirection.Input))
        insertCommand.Parameters.Add(CreateParameter("@FirmwareVersion", DbDataType.NVarChar, 10, "FirmwareVersion", DataRowVersion.Current, True, ParameterDirection.Input))
        insertCommand.Parameters.Add(CreateParameter("@OldPassword", DbDataType.NVarChar, 8, "OldPassword", DataRowVersion.Current, False, ParameterDirection.Input))
        insertCommand.Parameters.Add(CreateParameter("@Password", DbDataType.NVarChar, 8, "Password", DataRowVersion.Current, False, ParameterDirection.Input))
        insertCommand.Parameters.Add(CreateParameter("@RegionalTimeZone", DbDataType.NVarChar, 50, "RegionalTimeZone", DataRowVersion.Current, False, ParameterDirection.Input))
        insertCommand.Parameters.Add(CreateParameter("@SerialNumber", DbDataType.NVarChar, 50, "SerialNumber", DataRowVersion.Current, False, ParameterDirection.Input))
        insertCommand.Parameters.Add(CreateParameter("@CommsType", DbDataType.Int, 4, "CommsType", DataRowVersion.Current, False, ParameterDirection.Input))
        insertCommand.Parameters.Add(CreateParameter("@CommsBaudRate", DbDataType.Int, 4, "CommsBaudRate", DataRowVersion.Current, True, ParameterDirection.Input))
        insertCommand.Parameters.Add(CreateParameter("@CommsFailoverIPAddress", DbDataType.NVarChar, 100, "CommsFailoverIPAddress", DataRowVersion.Current, True, ParameterDirection.Input))
        insertCommand.Parameters.Add(CreateParameter("@CommsIPAddress", DbDataType.NVarChar, 50, "CommsIPAddress", DataRowVersion.Current, True, ParameterDirection.Input))
        insertCommand.Parameters.Add(CreateParameter("@CommsLocation", DbDataType.UniqueIdentifier, 16, "CommsLocation", DataRowVersion.Current, False, ParameterDirection.Input))
        insertCommand.Parameters.Add(CreateParameter("@CommsMasterPanel_ID", DbDataType.UniqueIdentifier, 16, "CommsMasterPanel_ID", DataRowVersion.Current, True, ParameterDirection.Input))
        insertCommand.Parameters.Add(CreateParameter("@CommsPort", DbDataType.Int, 4, "CommsPort", DataRowVersion.Current, False, ParameterDirection.Input))
        insertCommand.Parameters.Add(CreateParameter("@CommsReceiverIPAddress", DbDataType.NVarChar, 100, "CommsReceiverIPAddress", DataRowVersion.Current, True, ParameterDirection.Input))
        insertCommand.Parameters.Add(CreateParameter("@AccountNumber", DbDataType.Int, 4, "AccountNumber", DataRowVersion.Current, False, ParameterDirection.Input))
        insertCommand.Parameters.Add(CreateParameter("@ReaderJumpers", DbDataType.Int, 4, "ReaderJumpers", DataRowVersion.Current, False, ParameterDirection.Input))
        insertCommand.Parameters.Add(CreateParameter("@IOCBComms", DbDataType.Bit, 1, "IOCBComms", DataRowVersion.Current, False, ParameterDirection.Input))
        insertCommand.Parameters.Add(CreateParameter("@CardCountdown", DbDataType.Bit, 1, "CardCountdown", DataRowVersion.Current, False, ParameterDirection.Input))
        insertCommand.Parameters.Add(CreateParameter("@LockdownLED", DbDataType.Bit, 1, "LockdownLED", DataRowVersion.Current, False, ParameterDirection.Input))
        insertCommand.Parameters.Add(CreateParameter("@ReaderLED", DbDataType.Bit, 1, "ReaderLED", DataRowVersion.Current, False, ParameterDirection.Input))
        insertCommand.Parameters.Add(CreateParameter("@ExtendedEntryRelay", DbDataType.Bit, 1, "ExtendedEntryRelay", DataRowVersion.Current, False, ParameterDirection.Input))
        insertCommand.Parameters.Add(CreateParameter("@CardLockoutSkip", DbDataType.Bit, 1, "CardLockoutSkip", DataRowVersion.Current, False, ParameterDirection.Input))
        insertCommand.Parameters.Add(CreateParameter("@SupervisionMode", DbDataType.Int, 4, "SupervisionMode", DataRowVersion.Current, False, ParameterDirection.Input))
        insertCommand.Parameters.Add(CreateParameter("@ExtendedMemory", DbDataType.Bit, 1, "ExtendedMemory", DataRowVersion.Current, False, ParameterDirection.Input))
        insertCommand.Parameters.Add(CreateParameter("@CallbackTime", DbDataType.Int, 4, "CallbackTime", DataRowVersion.Current, False, ParameterDirection.Input))
        insertCommand.Parameters.Add(CreateParameter("@SecurityLevel", DbDataType.Int, 4, "SecurityLevel", DataRowVersion.Current, False, ParameterDirection.Input))
        insertCommand.Parameters.Add(CreateParameter("@LastUpdate", DbDataType.DateTime, 8, "LastUpdate", DataRowVersion.Current, False, ParameterDirection.Input))
        insertCommand.Parameters.Add(CreateParameter("@LastUpdateBy", DbDataType.UniqueIdentifier, 16, "LastUpdateBy", DataRowVersion.Current, False, ParameterDirection.Input))
        insertCommand.Parameters.Add(CreateParameter("@Deleted", DbDataType.Bit, 1, "Deleted", DataRowVersion.Current, False, ParameterDirection.Input))
        _Adapter.InsertCommand = insertCommand

        ' Mirrors the insert list column for column, then appends two parameters taken from the
        ' row's Original version.
        updateCommand.CommandText = "UpdatePanel"
        updateCommand.CommandType = CommandType.StoredProcedure
        updateCommand.Parameters.Add(CreateParameter("@ID", DbDataType.UniqueIdentifier, 16, "ID", DataRowVersion.Current, False, ParameterDirection.Input))
        updateCommand.Parameters.Add(CreateParameter("@Site_ID", DbDataType.UniqueIdentifier, 16, "Site_ID", DataRowVersion.Current, False, ParameterDirection.Input))
        updateCommand.Parameters.Add(CreateParameter("@Type", DbDataType.Int, 4, "Type", DataRowVersion.Current, False, ParameterDirection.Input))
        updateCommand.Parameters.Add(CreateParameter("@Name", DbDataType.NVarChar, 50, "Name", DataRowVersion.Current, False, ParameterDirection.Input))
        updateCommand.Parameters.Add(CreateParameter("@Number", DbDataType.Int, 4, "Number", DataRowVersion.Current, False, ParameterDirection.Input))
        updateCommand.Parameters.Add(CreateParameter("@Location", DbDataType.NVarChar, 255, "Location", DataRowVersion.Current, True, ParameterDirection.Input))
        updateCommand.Parameters.Add(CreateParameter("@FirmwareVersion", DbDataType.NVarChar, 10, "FirmwareVersion", DataRowVersion.Current, True, ParameterDirection.Input))
        updateCommand.Parameters.Add(CreateParameter("@OldPassword", DbDataType.NVarChar, 8, "OldPassword", DataRowVersion.Current, False, ParameterDirection.Input))
        updateCommand.Parameters.Add(CreateParameter("@Password", DbDataType.NVarChar, 8, "Password", DataRowVersion.Current, False, ParameterDirection.Input))
        updateCommand.Parameters.Add(CreateParameter("@RegionalTimeZone", DbDataType.NVarChar, 50, "RegionalTimeZone", DataRowVersion.Current, False, ParameterDirection.Input))
        updateCommand.Parameters.Add(CreateParameter("@SerialNumber", DbDataType.NVarChar, 50, "SerialNumber", DataRowVersion.Current, False, ParameterDirection.Input))
        updateCommand.Parameters.Add(CreateParameter("@CommsType", DbDataType.Int, 4, "CommsType", DataRowVersion.Current, False, ParameterDirection.Input))
        updateCommand.Parameters.Add(CreateParameter("@CommsBaudRate", DbDataType.Int, 4, "CommsBaudRate", DataRowVersion.Current, True, ParameterDirection.Input))
        updateCommand.Parameters.Add(CreateParameter("@CommsFailoverIPAddress", DbDataType.NVarChar, 100, "CommsFailoverIPAddress", DataRowVersion.Current, True, ParameterDirection.Input))
        updateCommand.Parameters.Add(CreateParameter("@CommsIPAddress", DbDataType.NVarChar, 50, "CommsIPAddress", DataRowVersion.Current, True, ParameterDirection.Input))
        updateCommand.Parameters.Add(CreateParameter("@CommsLocation", DbDataType.UniqueIdentifier, 16, "CommsLocation", DataRowVersion.Current, False, ParameterDirection.Input))
        updateCommand.Parameters.Add(CreateParameter("@CommsMasterPanel_ID", DbDataType.UniqueIdentifier, 16, "CommsMasterPanel_ID", DataRowVersion.Current, True, ParameterDirection.Input))
        updateCommand.Parameters.Add(CreateParameter("@CommsPort", DbDataType.Int, 4, "CommsPort", DataRowVersion.Current, False, ParameterDirection.Input))
        updateCommand.Parameters.Add(CreateParameter("@CommsReceiverIPAddress", DbDataType.NVarChar, 100, "CommsReceiverIPAddress", DataRowVersion.Current, True, ParameterDirection.Input))
        updateCommand.Parameters.Add(CreateParameter("@AccountNumber", DbDataType.Int, 4, "AccountNumber", DataRowVersion.Current, False, ParameterDirection.Input))
        updateCommand.Parameters.Add(CreateParameter("@ReaderJumpers", DbDataType.Int, 4, "ReaderJumpers", DataRowVersion.Current, False, ParameterDirection.Input))
        updateCommand.Parameters.Add(CreateParameter("@IOCBComms", DbDataType.Bit, 1, "IOCBComms", DataRowVersion.Current, False, ParameterDirection.Input))
        updateCommand.Parameters.Add(CreateParameter("@CardCountdown", DbDataType.Bit, 1, "CardCountdown", DataRowVersion.Current, False, ParameterDirection.Input))
        updateCommand.Parameters.Add(CreateParameter("@LockdownLED", DbDataType.Bit, 1, "LockdownLED", DataRowVersion.Current, False, ParameterDirection.Input))
        updateCommand.Parameters.Add(CreateParameter("@ReaderLED", DbDataType.Bit, 1, "ReaderLED", DataRowVersion.Current, False, ParameterDirection.Input))
        updateCommand.Parameters.Add(CreateParameter("@ExtendedEntryRelay", DbDataType.Bit, 1, "ExtendedEntryRelay", DataRowVersion.Current, False, ParameterDirection.Input))
        updateCommand.Parameters.Add(CreateParameter("@CardLockoutSkip", DbDataType.Bit, 1, "CardLockoutSkip", DataRowVersion.Current, False, ParameterDirection.Input))
        updateCommand.Parameters.Add(CreateParameter("@SupervisionMode", DbDataType.Int, 4, "SupervisionMode", DataRowVersion.Current, False, ParameterDirection.Input))
        updateCommand.Parameters.Add(CreateParameter("@ExtendedMemory", DbDataType.Bit, 1, "ExtendedMemory", DataRowVersion.Current, False, ParameterDirection.Input))
        updateCommand.Parameters.Add(CreateParameter("@CallbackTime", DbDataType.Int, 4, "CallbackTime", DataRowVersion.Current, False, ParameterDirection.Input))
        updateCommand.Parameters.Add(CreateParameter("@SecurityLevel", DbDataType.Int, 4, "SecurityLevel", DataRowVersion.Current, False, ParameterDirection.Input))
        updateCommand.Parameters.Add(CreateParameter("@LastUpdate", DbDataType.DateTime, 8, "LastUpdate", DataRowVersion.Current, False, ParameterDirection.Input))
        updateCommand.Parameters.Add(CreateParameter("@LastUpdateBy", DbDataType.UniqueIdentifier, 16, "LastUpdateBy", DataRowVersion.Current, False, ParameterDirection.Input))
        updateCommand.Parameters.Add(CreateParameter("@Deleted", DbDataType.Bit, 1, "Deleted", DataRowVersion.Current, False, ParameterDirection.Input))
        ' Original_ID and Original_RowVersion carry the key and row version as they were when the
        ' row was last loaded or accepted. The procedure can then locate the stored row even if
        ' the local ID was edited, and compare row versions.
        updateCommand.Parameters.Add(CreateParameter("@Original_ID", DbDataType.UniqueIdentifier, 16, "ID", DataRowVersion.Original, False, ParameterDirection.Input))
        ' RowVersion travels as an 8-byte binary value rather than as a number.
        updateCommand.Parameters.Add(CreateParameter("@Original_RowVersion", DbDataType.Image, 8, "RowVersion", DataRowVersion.Original, False, ParameterDirection.Input))
        _Adapter.UpdateCommand = updateCommand

        ' The delete procedure gets a 300-second command timeout, and its key values come from the
        ' Original version because a row marked Deleted has no Current version to read.
        deleteCommand.CommandText = "sp_deletePanel"
        deleteCommand.CommandType = CommandType.StoredProcedure
        deleteCommand.CommandTimeout = 300
        deleteCommand.Parameters.Add(CreateParameter("@panelID", DbDataType.UniqueIdentifier, 16, "ID", DataRowVersion.Original, False, ParameterDirection.Input))
        deleteCommand.Parameters.Add(CreateParameter("@panelType", DbDataType.NVarChar, 50, "Type", DataRowVersion.Original, False, ParameterDirection.Input))
        ' This parameter has no source column, so the adapter never fills it from the row; Delete
        ' sets its value before each DeleteRow call.
        deleteCommand.Parameters.Add(CreateParameter("@principalID", DbDataType.UniqueIdentifier, 16))
        _Adapter.DeleteCommand = deleteCommand

        Return _Adapter
    End Function

    ''' <summary>
    ''' Returns True when a non-deleted panel other than the one with this ID already uses the
    ''' serial number, so a panel being edited does not clash with itself. It also returns False
    ''' when CanConnect is off or the connection fails, so False does not prove the serial is free.
    ''' </summary>
    Public Shared Function SerialNumberExists(ByVal serialNumber As String, ByVal ID As Guid) As Boolean

        If DatabaseState.CanConnect Then
            Using _Connection As DbConnection = GetNewConnection()
                Using command As DbCommand = _Connection.CreateCommand
                    ' WITH (NOLOCK) lets the check read without waiting on row locks, at the cost
                    ' of possibly seeing uncommitted rows.
                    command.CommandText = "SELECT * FROM Panel WITH (NOLOCK) WHERE ID <> @ID AND SerialNumber = @SerialNumber AND Deleted = 0"
                    command.Parameters.Add(CreateParameterWithValue("@ID", DbDataType.UniqueIdentifier, 16, "ID", ID))
                    command.Parameters.Add(CreateParameterWithValue("@SerialNumber", DbDataType.NVarChar, 50, "SerialNumber", serialNumber))
                    Try
                        _Connection.Open()
                    Catch ex As Exception
                        ErrorManagement.LogError(ex.ToString)
                        DatabaseState.CanConnect = False
                        Return False
                    End Try

                    ' Only the presence of a row matters; no row is read.
                    Using reader As DbDataReader = command.ExecuteReader()
                        Return reader.HasRows
                    End Using
                End Using
            End Using
        End If

        Return False

    End Function

    ''' <summary>
    ''' Returns True when at least one non-deleted panel names this panel as its
    ''' CommsMasterPanel_ID. It returns False when nothing refers to it, when CanConnect is off, or
    ''' when the connection cannot be opened.
    ''' </summary>
    Public Shared Function IsPanelAMasterCheck(ByVal panelID As Guid)
        If Not DatabaseState.CanConnect() Then
            Return False
        Else
            Using _Connection As DbConnection = GetNewConnection()
                Using command As DbCommand = _Connection.CreateCommand
                    command.CommandText = "SELECT * FROM Panel WHERE CommsMasterPanel_ID = @MasterID AND Panel.Deleted = 0 "
                    command.Parameters.Add(CreateParameterWithValue("@MasterID", DbDataType.UniqueIdentifier, 16, panelID))
                    Try
                        _Connection.Open()
                    Catch ex As Exception
                        ErrorManagement.LogError(ex.ToString)
                        DatabaseState.CanConnect = False
                        Return False
                    End Try

                    Using reader As DbDataReader = command.ExecuteReader()
                        Return reader.HasRows
                    End Using
                End Using
            End Using
        End If
    End Function

    ''' <summary>
    ''' Counts non-deleted panels whose Type is not one of the excluded enum values. It starts at -1
    ''' and returns that when the database is unavailable, so callers can tell a failure from a
    ''' genuine count of zero.
    ''' </summary>
    Public Shared Function NumberOfExistingValvivioPanels() As Integer
        Dim number As Integer = -1

        If DatabaseState.CanConnect Then
            Using _Connection As DbConnection = GetNewConnection()
                Using command As DbCommand = _Connection.CreateCommand
                    ' The excluded type numbers are formatted in from the enum values, not from
                    ' caller input.
                    command.CommandText = String.Format("SELECT Count(*) FROM Panel WHERE Deleted = 0 And [Type] <> {0} And [Type] <> {1} And [Type] <> {2} And [Type] <> {3} And [Type] <> {4}", Convert.ToInt32(PanelType.DSCPC1616), Convert.ToInt32(PanelType.DSCPC1832), Convert.ToInt32(PanelType.DSCMaxsys), Convert.ToInt32(PanelType.Jalvaro), Convert.ToInt32(PanelType.Jalvaro))
                    Try
                        _Connection.Open()
                    Catch ex As Exception
                        ErrorManagement.LogError(ex.ToString)
                        DatabaseState.CanConnect = False
                        Return number
                    End Try

                    Using reader As DbDataReader = command.ExecuteReader()
                        If reader.Read Then
                            ' Count(*) comes back as the single column of the single row.
                            number = reader(0)
                        End If
                    End Using
                End Using
            End Using
        End If

        Return number
    End Function

    ''' <summary>
    ''' Returns the IDs of non-deleted panels outside six excluded types that are not the Owner_ID
    ''' of any AvailableLicenses row with one of the three enterprise-lockout license types. It runs
    ''' on the caller's transaction and that transaction's connection. It returns Nothing if the
    ''' connection cannot be opened and an empty list when every panel is claimed.
    ''' </summary>
    Public Shared Function UnclaimedEnterpriseLockoutPanelIDs(ByVal transaction As DbTransaction) As List(Of Guid)
        Dim result As New List(Of Guid)
        Dim createdConnection As Boolean = False

        Using command As DbCommand = transaction.Connection.CreateCommand
            ' EXCEPT subtracts every owner ID holding a lockout license from the panel IDs and
            ' returns distinct IDs, so a panel appears at most once.
            Dim sql As String = "SELECT ID FROM Panel  " &
                                        "Where Panel.Deleted = 0 " &
                                        "       And Panel.[Type] Not In (@DSCPC1616Type, @DSCPC1832Type, @DSCPC1864Type, @DSCMaxsysType, @DMPXR550Type, @JalvaroType) " &
                                        "Except (Select Owner_ID from [AvailableLicenses]  " &
                                        "                Where LicenseType in (@lockoutSingle, @lockoutFive, @lockoutTen)) "

            command.CommandText = sql
            command.Parameters.Add(CreateParameterWithValue("@DSCPC1616Type", DbDataType.Int, 4, CInt(PanelType.DSCPC1616)))
            command.Parameters.Add(CreateParameterWithValue("@DSCPC1832Type", DbDataType.Int, 4, CInt(PanelType.DSCPC1832)))
            command.Parameters.Add(CreateParameterWithValue("@DSCPC1864Type", DbDataType.Int, 4, CInt(PanelType.DSCPC1864)))
            command.Parameters.Add(CreateParameterWithValue("@DSCMaxsysType", DbDataType.Int, 4, CInt(PanelType.DSCMaxsys)))
            command.Parameters.Add(CreateParameterWithValue("@DMPXR550Type", DbDataType.Int, 4, CInt(PanelType.DMPXR550)))
            command.Parameters.Add(CreateParameterWithValue("@JalvaroType", DbDataType.Int, 4, CInt(PanelType.Jalvaro)))
            command.Parameters.Add(CreateParameterWithValue("@lockoutSingle", DbDataType.Int, 4, CInt(LicenseType.PeopleEnterpriseLockout)))
            command.Parameters.Add(CreateParameterWithValue("@lockoutFive", DbDataType.Int, 4, CInt(LicenseType.PeopleEnterpriseLockoutFive)))
            command.Parameters.Add(CreateParameterWithValue("@lockoutTen", DbDataType.Int, 4, CInt(LicenseType.PeopleEnterpriseLockoutTen)))
            ' A command on a connection with an open local transaction must be enlisted in it, or
            ' SqlClient refuses to execute it.
            command.Transaction = transaction

            ' The transaction's connection is opened only if the caller left it closed. On
            ' failure, the method returns Nothing rather than an empty list, so callers must test
            ' for Nothing.
            If transaction.Connection.State <> ConnectionState.Open Then
                Try
                    transaction.Connection.Open()
                Catch ex As Exception
                    ErrorManagement.LogError(ex.ToString)
                    DatabaseState.CanConnect = False
                    Return Nothing

                End Try

            End If

            Using reader As DbDataReader = command.ExecuteReader()

                While reader.Read
                    ' Each remaining ID is unboxed straight to Guid.
                    result.Add(CType(reader.Item("ID"), Guid))
                End While

            End Using

            If (createdConnection) Then
                transaction.Connection.Close()
            End If
        End Using

        Return result
    End Function
    ''' <summary>
    ''' Reloads every panel of one site and merges it into the cached table. It raises
    ''' PanelDeletedFromDatabase for locally held panels that the database now flags Deleted, and
    ''' PanelAddedFromDatabase for live panels not yet held. With keepChanges, pending local edits
    ''' survive the reload, and modifiedIDs names rows whose Deleted flag is put back to False
    ''' afterwards.
    ''' </summary>
    Public Shared Sub Populate(ByVal siteID As Guid, Optional ByVal keepChanges As Boolean = False, Optional ByVal modifiedIDs As List(Of Guid) = Nothing)
        If DatabaseState.CanConnect Then
            If table.Columns.Count = 0 Then
                If Not FillSchema(table) Then
                    Return
                End If
            End If

            ' Clone copies columns and the primary key but no rows, so the fetched rows can be
            ' compared and merged without touching the cache yet.
            Dim tempTable As DataTable = ds.Tables(tableName).Clone()

            ' The select command and its connection are shared, so the lock stops two callers from
            ' swapping @Site_ID or opening the same connection at once.
            SyncLock theAdapter.SelectCommand
                theAdapter.SelectCommand.Parameters("@Site_ID").Value = siteID
                Try
                    theAdapter.SelectCommand.Connection.Open()
                Catch ex As Exception
                    ErrorManagement.LogError(ex.ToString)
                    DatabaseState.CanConnect = False
                    Return
                End Try

                Try
                    ' The Finally closes the shared connection even when Fill throws, so the next
                    ' caller can open it again.
                    theAdapter.Fill(tempTable)
                Finally
                    theAdapter.SelectCommand.Connection.Close()
                End Try
            End SyncLock

            ' This query is deferred, so every FirstOrDefault below re-scans the cached table as
            ' it is at that moment. Rows in the Deleted state are skipped, because their Current
            ' values cannot be read.
            Dim existingRows = From r As DataRow In ds.Tables(tableName)
                               Where r.RowState <> DataRowState.Deleted AndAlso Object.Equals(r("Site_ID", If(r.RowState = DataRowState.Deleted, DataRowVersion.Original, DataRowVersion.Current)), siteID)

            Dim deletedInDB As DataRow()
            ' Rows the database flags Deleted = 1 are soft deletions; an event is raised only when
            ' the cache still holds a live row with that ID.
            deletedInDB = tempTable.Select("Deleted = 1")

            For Each row As DataRow In deletedInDB
                Dim id As Guid = CType(row("ID"), Guid)

                Dim ExistingRow = existingRows.FirstOrDefault(Function(x) Object.Equals(x("ID"), id))

                If ExistingRow IsNot Nothing Then
                    ' Fetched rows are in the Unchanged state after Fill, so the ID is read from
                    ' the Current version.
                    RaiseEvent PanelDeletedFromDatabase(CType(row("ID", If(row.RowState = DataRowState.Deleted, DataRowVersion.Original, DataRowVersion.Current)), Guid))
                End If
            Next

            Dim deleted = New List(Of DataRow)(tempTable.Select("Deleted = 0"))

            Dim changedPanels = New List(Of DataRow)
            Dim addedPanels = New List(Of Guid)
            Dim rows As DataRow()
            rows = tempTable.Select()

            ' Sorts the fetched rows into two groups. A live row with no cached counterpart is
            ' recorded as newly added, for example a panel created by another client since the
            ' last load. A soft-deleted row is set aside so it is not merged into the cache.
            For Each row As DataRow In rows
                Dim id As Guid = CType(row("ID"), Guid)
                Dim ExistingRow = existingRows.FirstOrDefault(Function(x) Object.Equals(x("ID"), id))

                ' The column value is compared with False through late binding, so a boxed Boolean
                ' from the database works here.
                If row("Deleted") = False Then
                    If ExistingRow Is Nothing Then
                        addedPanels.Add(id)
                    End If
                Else
                    changedPanels.Add(row)
                End If
            Next


            ' Removes the soft-deleted rows so the merge below leaves any cached copy of them as
            ' it is.
            For Each r In changedPanels
                tempTable.Rows.Remove(r)
            Next

            ' Holds only the cached rows with pending added, modified or deleted state, or Nothing
            ' when there are none.
            Dim table_Changes As DataTable = table.GetChanges()

            If table_Changes IsNot Nothing Then
                ' Suppose a panel renamed locally to B while the database holds C. With
                ' keepChanges True, the change row keeps B as Current and takes C as Original,
                ' still Modified. With False, the database values replace the local ones.
                table_Changes.Merge(tempTable, keepChanges)
                ' Copies the reconciled change rows back over the fetched rows, so the final merge
                ' carries local edits rather than overwriting them with plain database values.
                tempTable.Merge(table_Changes, False)
            End If


            SyncLock (ds.Tables(tableName))
                ' MissingSchemaAction.Ignore drops any fetched column the cached table lacks
                ' instead of adding it. The lock is on the same object that RefreshBankPanels and
                ' RefreshPanel lock when they change the cache.
                table.Merge(tempTable, False, MissingSchemaAction.Ignore)
            End SyncLock

            ' YTP-2768
            If keepChanges AndAlso modifiedIDs IsNot Nothing AndAlso modifiedIDs.Count > 0 Then
                ' After the merge, any row in modifiedIDs that now carries Deleted = True has the
                ' flag reset, so the caller's pending edit is not hidden by a soft deletion. Rows
                ' already in the Deleted state are skipped because their values cannot be set.
                Dim deletedRows = From r In ds.Tables(tableName).Rows
                                  Where r("Deleted", If(r.RowState = DataRowState.Deleted, DataRowVersion.Original, DataRowVersion.Current)) = True And modifiedIDs.Contains(CType(r("ID", If(r.RowState = DataRowState.Deleted, DataRowVersion.Original, DataRowVersion.Current)), Guid))
                For Each r As DataRow In deletedRows
                    If r.RowState <> DataRowState.Deleted Then
                        r("Deleted") = False
                    End If
                Next
            End If

            ' Events fire only after the merge, so handlers receive the cached row rather than the
            ' scratch copy, and a failed lookup raises nothing.
            For Each id In addedPanels
                Dim row As DataRow = table.Rows.Find(id)

                If row IsNot Nothing Then
                    RaiseEvent PanelAddedFromDatabase(row)
                End If
            Next
        End If
    End Sub


    ''' <summary>
    ''' Refreshes the panels linked to one bank through non-deleted ECU rows. Any panel in
    ''' existingECURows that the database no longer links is reported and removed from the cache.
    ''' New links raise PanelAddedFromDatabase, and keepChanges with modifiedIDs works as in
    ''' Populate.
    ''' </summary>
    Public Shared Sub RefreshBankPanels(ByVal bankID As Guid, ByVal existingECURows As IEnumerable(Of DataRow), Optional ByVal keepChanges As Boolean = False, Optional ByVal modifiedIDs As List(Of Guid) = Nothing)

        If DatabaseState.CanConnect Then
            If table.Columns.Count = 0 Then
                If Not FillSchema(table) Then
                    Return
                End If
            End If

            Dim tempTable As DataTable = ds.Tables(tableName).Clone()
            Using connection As DbConnection = GetNewConnection()
                Try
                    connection.Open()
                Catch ex As Exception
                    ErrorManagement.LogError(ex.ToString)
                    DatabaseState.CanConnect = False
                    Return
                End Try

                ' The inner join means a panel whose ECU row is deleted, or moved to another bank,
                ' is absent from tempTable and so counts as removed below.
                Using command As DbCommand = GetNewCommand("SELECT Panel.* FROM ECU INNER JOIN Panel ON ECU.Panel_ID = Panel.ID WHERE ECU.Deleted = 0 AND ECU.Bank_ID = @Bank_ID", connection)
                    command.Parameters.Add(CreateParameterWithValue("@Bank_ID", DbDataType.UniqueIdentifier, 16, "Bank_ID", bankID))
                    Using adapter As DbDataAdapter = GetNewDataAdapter(command)
                        adapter.Fill(tempTable)
                    End Using
                End Using
            End Using

            ' Joins cached panels to the caller's ECU rows on Panel_ID. For rows in the Deleted
            ' state, both sides read the Original version, because reading Current on a deleted
            ' row throws.
            Dim existingRows = From r As DataRow In ds.Tables(tableName)
                               Join ecuRow As DataRow In existingECURows
                               On r("ID", If(r.RowState = DataRowState.Deleted, DataRowVersion.Original, DataRowVersion.Current)) Equals ecuRow("Panel_ID", If(ecuRow.RowState = DataRowState.Deleted, DataRowVersion.Original, DataRowVersion.Current))
                               Select r

            ' A modified panel that the bank query no longer returns, and that is not a new local
            ' row, is reported as deleted. It is then fetched again by its ID so it stays in
            ' tempTable and is not removed by the loop below.
            If keepChanges Then
                ' YTP-2768
                If modifiedIDs IsNot Nothing AndAlso modifiedIDs.Count > 0 Then
                    Dim theQuery As New StringBuilder
                    For Each id In modifiedIDs
                        Dim r As DataRow = Find(id)
                        Dim tempRow = tempTable.Rows.Find(id)

                        If tempRow Is Nothing AndAlso r IsNot Nothing AndAlso Not r.RowState = DataRowState.Added Then
                            ' Builds a quoted list of GUID strings. For two IDs the text becomes
                            ' 'id1','id2', after the Remove below strips the trailing comma.
                            theQuery.Append($"'{id.ToString}',")
                            RaiseEvent PanelDeletedFromDatabase(id)
                        End If
                    Next

                    If theQuery.Length > 0 Then
                        theQuery.Remove(theQuery.Length - 1, 1)

                        Using _Connection As DbConnection = GetNewConnection()
                            Using _Adapter As DbDataAdapter = GetNewDataAdapter($"SELECT * FROM Panel WHERE ID IN ({theQuery.ToString})", _Connection)
                                Try
                                    _Connection.Open()
                                Catch ex As Exception
                                    ErrorManagement.LogError(ex.ToString)
                                    DatabaseState.CanConnect = False
                                    ' This return leaves the whole method, so when this fetch
                                    ' cannot connect nothing is merged and no added events are
                                    ' raised.
                                    Return
                                End Try
                                _Adapter.Fill(tempTable)
                            End Using
                        End Using
                    End If
                End If

            End If

            ' The deferred join is materialised first, because removing rows while it is still
            ' enumerating the same table would change the collection mid-loop.
            Dim rowsToDelete() As DataRow
            rowsToDelete = existingRows.ToArray

            For Each delRow As DataRow In rowsToDelete
                ' Find relies on the primary key copied by Clone; a cached linked panel with no
                ' fetched row is the case treated as removed.
                If tempTable.Rows.Find(delRow("ID", If(delRow.RowState = DataRowState.Deleted, DataRowVersion.Original, DataRowVersion.Current))) Is Nothing Then
                    RaiseEvent PanelDeletedFromDatabase(CType(delRow("ID", If(delRow.RowState = DataRowState.Deleted, DataRowVersion.Original, DataRowVersion.Current)), Guid))
                    SyncLock (ds.Tables(tableName))
                    ' Rows.Remove takes the row out of the collection rather than marking it
                    ' Deleted, so a later save sends no delete for it.
                    ds.Tables(tableName).Rows.Remove(delRow)
                    End SyncLock
                End If
            Next

            ' A fetched row whose ID the cache lacks is a panel newly linked to the bank; its row
            ' is looked up again after the merge to raise the event.
            Dim UpdatedDBPanels = New List(Of DataRow)(tempTable.Select())

            Dim addedPanels = New List(Of Guid)
            For Each UpdatedRow As DataRow In UpdatedDBPanels
                Dim id = UpdatedRow("ID")
                Dim r = table.Rows.Find(id)

                If r Is Nothing Then
                    addedPanels.Add(id)
                End If
            Next

            Dim table_Changes As DataTable = table.GetChanges()

            If table_Changes IsNot Nothing Then
                table_Changes.Merge(tempTable, keepChanges)
                tempTable.Merge(table_Changes, False)
            End If

            SyncLock (ds.Tables(tableName))
                table.Merge(tempTable, False, MissingSchemaAction.Ignore)
            End SyncLock

            ' YTP-2768
            If keepChanges AndAlso modifiedIDs IsNot Nothing AndAlso modifiedIDs.Count > 0 Then
                Dim deletedRows = From r In ds.Tables(tableName).Rows
                                  Where r("Deleted", If(r.RowState = DataRowState.Deleted, DataRowVersion.Original, DataRowVersion.Current)) = True And modifiedIDs.Contains(CType(r("ID", If(r.RowState = DataRowState.Deleted, DataRowVersion.Original, DataRowVersion.Current)), Guid))
                For Each r In deletedRows
                    If CType(r, DataRow).RowState <> DataRowState.Deleted Then
                        r("Deleted") = False
                    End If
                Next
            End If

            For Each id In addedPanels
                Dim row As DataRow = table.Rows.Find(id)
                If row IsNot Nothing Then
                    RaiseEvent PanelAddedFromDatabase(row)
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Reloads a single panel by ID and merges it into the cache. It reports a deletion when the
    ''' cache holds the panel but the database row is missing or flagged Deleted, and an addition
    ''' when the cache did not hold it.
    ''' </summary>
    Public Shared Sub RefreshPanel(ByVal panelID As Guid, Optional ByVal keepChanges As Boolean = False, Optional ByVal wasModified As Boolean = False)
        If DatabaseState.CanConnect Then
            If table.Columns.Count = 0 Then
                If Not FillSchema(table) Then
                    Return
                End If
            End If

            Dim tempTable As DataTable = ds.Tables(tableName).Clone()

            Using connection As DbConnection = GetNewConnection()
                Try
                    connection.Open()
                Catch ex As Exception
                    ErrorManagement.LogError(ex.ToString)
                    DatabaseState.CanConnect = False
                    Return
                End Try

                Using command As DbCommand = GetNewCommand("SELECT * FROM Panel WHERE ID = @ID", connection)
                    command.Parameters.Add(CreateParameterWithValue("@ID", DbDataType.UniqueIdentifier, 16, "ID", panelID))
                    Using adapter As DbDataAdapter = GetNewDataAdapter(command)
                        adapter.Fill(tempTable)

                    End Using

                End Using

            End Using

            ' The query is deferred: it is evaluated for Count, for the indexer, and again inside
            ' the loop below, each time against the current cache.
            Dim existingRow = From r As DataRow In ds.Tables(tableName)
                              Where r.RowState <> DataRowState.Deleted AndAlso Object.Equals(r("ID"), panelID)

            If existingRow.Count > 0 Then
                Dim ExistingRecordRow = existingRow(0)
                Dim reverseState As DataRowVersion = If(ExistingRecordRow.RowState = DataRowState.Deleted, DataRowVersion.Original, DataRowVersion.Current)
                Dim ActualID As Guid = CType(ExistingRecordRow("ID", reverseState), Guid)
                Dim NewRowDataRow As DataRow = tempTable.Rows.Find(ActualID)

                ' A missing database row and a soft-deleted one are reported the same way. The
                ' fetched row is still merged, so without keepChanges the cached copy ends up with
                ' Deleted = True.
                If NewRowDataRow Is Nothing OrElse NewRowDataRow("Deleted") = True Then
                    RaiseEvent PanelDeletedFromDatabase(ActualID)
                End If
            End If


            Dim deleted As DataRow() = tempTable.Select()

            Dim addedPanels = New List(Of Guid)
            ' Any fetched row with no live cached counterpart is treated as newly added.
            For Each r As DataRow In deleted.ToArray()
                Dim id = r("ID")
                Dim s As DataRow = existingRow.FirstOrDefault(Function(x) Object.Equals(x("ID"), id))

                If s Is Nothing Then
                    addedPanels.Add(id)
                End If
            Next

            Dim table_Changes As DataTable = table.GetChanges()

            If table_Changes IsNot Nothing Then
                table_Changes.Merge(tempTable, keepChanges)
                tempTable.Merge(table_Changes, False)
            End If

            SyncLock (ds.Tables(tableName))
                table.Merge(tempTable, False, MissingSchemaAction.Ignore)
            End SyncLock

            ' With keepChanges, a live cached row for this panel whose Deleted flag became True in
            ' the merge is reset to False, whether or not it appears in any modified list.
            If keepChanges Then
                Dim _OriginalModifiedRows = From r In ds.Tables(tableName).Rows
                                            Where r.RowState <> DataRowState.Deleted AndAlso r("Deleted") = True AndAlso Object.Equals(r("ID"), panelID)
                For Each r In _OriginalModifiedRows
                    r("Deleted") = False
                Next
            End If

            For Each id In addedPanels
                Dim row As DataRow = table.Rows.Find(id)

                If row IsNot Nothing Then
                    RaiseEvent PanelAddedFromDatabase(row)
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Delegates to the shared helper, restricting the highest row version to this site's panels.
    ''' </summary>
    Public Shared Function GetMaxRowVersion(ByVal siteID As Guid) As Long
        Return Common.GetMaxRowVersion(tableName, "Site_ID", siteID)
    End Function

    ''' <summary>
    ''' Loads the site's panels and ACU and ECU data, then builds one domain object per live cached
    ''' panel row, choosing the class by Type. Returns an empty sequence when the schema cannot be
    ''' loaded. If Populate returned early for lack of a connection, objects are built from whatever
    ''' the cache already holds.
    ''' </summary>
    Public Shared Function GetPanels(ByVal site As Valvivio.Site) As IEnumerable(Of Valvivio.Panel)
        Populate(site.ID, False, Nothing)

        If table.Columns.Count = 0 Then
            Return Enumerable.Empty(Of Valvivio.Panel)
        End If
        ' ACU and ECU rows for the same site are populated before any panel object is constructed
        ' from the rows.
        ACU.Populate(site.ID, False, Nothing)
        ECU.Populate(site.ID, False, Nothing)

        Dim table1 = From row As DataRow In ds.Tables(tableName).Rows
                     Where row.RowState <> DataRowState.Deleted AndAlso CType(row("Site_ID"), Guid) = site.ID

        Dim panels As New List(Of Valvivio.Panel)

        For Each r As DataRow In table1
            ' The boxed Type value is compared with enum members through late binding. A Type
            ' listed in no Case is skipped, so it produces no panel object at all.
            Select Case r("Type")
                Case PanelType.CA100, PanelType.CA200, PanelType.CA4000, PanelType.CA8000, PanelType.CA8WLS, PanelType.CA150WLN, PanelType.KC2A, PanelType.KC4A, PanelType.KC8A
                    panels.Add(New Valvivio.ACU(r, site))

                Case PanelType.EC1000, PanelType.EC2000, PanelType.CA150EVKX, PanelType.CA150EVTX, PanelType.Jalvaro
                    panels.Add(New Valvivio.ECU(r, site))

                Case PanelType.DSCMaxsys, PanelType.DSCPC1616, PanelType.DSCPC1832, PanelType.DSCPC1864, PanelType.DMPXR550
                    panels.Add(New ICU(r, site))
            End Select
        Next

        Return panels
    End Function

    ''' <summary>
    ''' Returns a new row with the table's schema that is not yet in the table; Save adds it on the
    ''' first save.
    ''' </summary>
    Public Shared Function Create() As DataRow
        Return CreateRow(tableName)
    End Function

    ''' <summary>
    ''' Writes the current user's principal ID into the shared delete command, then deletes through
    ''' DeleteRow. The cast throws InvalidCastException when the thread principal is not a
    ''' ValvivioPrincipal, and the ID stays on the shared command until the next call.
    ''' </summary>
    Public Shared Sub Delete(ByVal row As DataRow)
        Dim principal As Global.Valvivio.ValvivioPrincipal = CType(Thread.CurrentPrincipal, Global.Valvivio.ValvivioPrincipal)
        theAdapter.DeleteCommand.Parameters("@principalID").Value = principal.ID
        DeleteRow(row)
    End Sub

    ''' <summary>
    ''' Looks up by primary key in the cache only; returns Nothing when the panel is not loaded.
    ''' </summary>
    Public Shared Function Find(ByVal ID As Guid) As DataRow
        Return ds.Tables(tableName).Rows.Find(ID)
    End Function

    Public Shared Sub Add(ByVal row As DataRow)
        AddRow(row, tableName, True)
    End Sub

    ''' <summary>
    ''' A row that is detached and has no Original version has never been in the table. It is added
    ''' first so the adapter sees it as Added and runs InsertPanel rather than UpdatePanel.
    ''' </summary>
    Public Shared Sub Save(ByVal row As DataRow, ByVal transaction As DbTransaction)
        If row.RowState = DataRowState.Detached AndAlso Not row.HasVersion(DataRowVersion.Original) Then
            Add(row)
        End If

        Common.Save(row, theAdapter, transaction)
    End Sub

    Public Shared Sub AcceptChanges(ByVal row As DataRow)
        Common.AcceptChanges(row)
    End Sub

    ''' <summary>
    ''' Reads the name straight from the database, ignoring the cache. It returns Nothing when no
    ''' row matches, when CanConnect is off, or when the connection fails.
    ''' </summary>
    Public Shared Function GetPanelName(ByVal panel_ID As Guid) As String

        If DatabaseState.CanConnect Then

            Using _Connection As DbConnection = GetNewConnection()

                Using _Command As DbCommand = GetNewCommand("SELECT Name FROM Panel WHERE ID = @Panel_ID", _Connection)
                    _Command.Parameters.Add(CreateParameterWithValue("@Panel_ID", DbDataType.UniqueIdentifier, 16, "ID", panel_ID))

                    Try
                        _Connection.Open()
                    Catch ex As Exception
                        ErrorManagement.LogError(ex.ToString)
                        DatabaseState.CanConnect = False
                        Return Nothing
                    End Try

                    ' CloseConnection closes the connection when the reader is disposed; SingleRow
                    ' tells the provider that one row is enough.
                    Using reader As DbDataReader = _Command.ExecuteReader(CommandBehavior.CloseConnection Or CommandBehavior.SingleRow)
                        If reader.Read Then
                            Return CType(reader("Name"), String)
                        End If
                    End Using
                End Using
            End Using
        End If

        Return Nothing

    End Function

    ''' <summary>
    ''' Runs on the caller's connection, which must already be open because it is never opened here.
    ''' Returns String.Empty when no row matches; if several rows matched, the last name read would
    ''' win.
    ''' </summary>
    Public Shared Function GetName(ByVal id As Guid, ByVal connection As DbConnection) As String

        Dim name As String = String.Empty

        Using command As DbCommand = GetNewCommand()
            command.CommandText = "SELECT [Name] FROM Panel WHERE ID = @ID"
            command.Parameters.Add(CreateParameterWithValue("@ID", DbDataType.UniqueIdentifier, 16, id))
            command.Connection = connection

            Using reader As DbDataReader = command.ExecuteReader()
                If reader.HasRows Then
                    While reader.Read
                        name = CType(reader("Name"), String)
                    End While
                End If
            End Using
        End Using

        Return name

    End Function

    ''' <summary>
    ''' Returns True when another non-deleted panel on the same comms location uses this IP address
    ''' and its Type is one of the listed literal values. The panel's own ID is excluded so it never
    ''' conflicts with itself. It returns False when the database is unavailable.
    ''' </summary>
    Public Shared Function IsUsingIPandComms(ByVal IP As String, ByVal Comms_ID As Guid, ByVal Panel_ID As Guid) As Boolean

        If Not DatabaseState.CanConnect Then
            Return False
        Else
            Using _Connection As DbConnection = GetNewConnection()
                Using command As DbCommand = _Connection.CreateCommand
                    command.CommandText = "SELECT * FROM Panel WHERE CommsLocation = @CommsLocation AND CommsIPAddress = @CommsIPAddress AND Panel.ID <> @Panel_ID AND (Panel.[Type] = '6' OR Panel.[Type] = '7'  OR Panel.[Type] = '8' OR Panel.[Type] = '9') And Panel.Deleted = 0 "
                    command.Parameters.Add(CreateParameterWithValue("@CommsLocation", DbDataType.UniqueIdentifier, 16, Comms_ID))
                    command.Parameters.Add(CreateParameterWithValue("@Panel_ID", DbDataType.UniqueIdentifier, 16, Panel_ID))
                    command.Parameters.Add(CreateParameterWithValue("@CommsIPAddress", DbDataType.NVarChar, 50, IP))
                    Try
                        _Connection.Open()
                    Catch ex As Exception
                        ErrorManagement.LogError(ex.ToString)
                        DatabaseState.CanConnect = False
                        Return False
                    End Try

                    Using reader As DbDataReader = command.ExecuteReader()
                        Return reader.HasRows
                    End Using
                End Using
            End Using
        End If
    End Function

    ''' <summary>
    ''' Returns the most recent PanelJumperSettings row for the panel, ordered by LastUpdate. The
    ''' row belongs to a standalone DataTable, not the cached dataset. It returns Nothing when
    ''' CanConnect is off, when no settings exist, or after a logged SQL failure.
    ''' </summary>
    Public Shared Function RefreshJumperSettings(ByVal panel As Valvivio.Panel) As DataRow
        If Not DatabaseState.CanConnect Then
            Return Nothing
        Else

            Dim returnTable As DataTable = New DataTable()
            Try 'Sql library
                Using command As DbCommand = GetNewCommand()
                    command.CommandText = "SELECT TOP 1 * FROM PanelJumperSettings WITH (NOLOCK) WHERE Panel_ID = @ID ORDER BY LastUpdate DESC"
                    command.Parameters.Add(CreateParameterWithValue("@ID", DbDataType.UniqueIdentifier, 16, panel.ID))
                    Using connection As DbConnection = GetNewConnection()
                        command.Connection = connection
                        command.Connection.Open()

                        Using adapter As DbDataAdapter = GetNewDataAdapter(command)
                            adapter.Fill(returnTable)
                        End Using

                        command.Connection.Close()
                    End Using

                End Using
            Catch ex As SqlClient.SqlException
                ErrorManagement.LogError(String.Format("{1}{0}{2}{0}", Environment.NewLine, ex.ToString, ex.StackTrace))
                DatabaseState.CanConnect = False
            Catch ex As TypeInitializationException When ex.InnerException.GetType Is GetType(SqlClient.SqlException)
                ErrorManagement.LogError(String.Format("{1}{0}{2}{0}", Environment.NewLine, ex.ToString, ex.StackTrace))
                DatabaseState.CanConnect = False
            End Try

            Dim resultRow As DataRow = Nothing

            If returnTable.Rows.Count > 0 Then
                resultRow = returnTable.Rows(0)
            End If
            Return resultRow

        End If


    End Function

    ''' <summary>
    ''' checks for a Firmware ver below 9.3 for a reprogram all and a possible partial reset?
    ''' </summary>
    Public Shared Function GroupIssueBadFirmwareVersion(ByVal s As Valvivio.Site) As Boolean
        ' Returns True on the first non-deleted panel of the listed types at the site whose
        ' FirmwareVersion parses as a number below 9.3. Nulls and non-numeric text are skipped,
        ' and only a SqlException is caught and clears CanConnect.
        If Not DatabaseState.CanConnect Then
            Return False
        Else
            Try
                Using con As DbConnection = GetNewConnection()
                    Dim command = GetNewCommand("SELECT FirmwareVersion FROM Panel WHERE Site_ID = @Site_ID AND [Type] IN (0, 1, 2, 3, 4, 5, 10, 12, 13) AND Deleted = 0", con)

                    Dim Valueout As Double
                    command.Parameters.Add(CreateParameterWithValue("@Site_ID", DbDataType.UniqueIdentifier, 16, s.ID))

                    con.Open()
                    Using reader As DbDataReader = command.ExecuteReader()
                        If reader.HasRows Then
                            While reader.Read()
                                If Not IsDBNull(reader("FirmwareVersion")) Then
                                    ' Worked cases: the text 9.2 parses and is below 9.3, so the
                                    ' method returns True; 9.3 parses but is not below, so the
                                    ' loop continues; text that does not parse is ignored.
                                    If Double.TryParse(CStr(reader("FirmwareVersion")), Valueout) AndAlso (reader("FirmwareVersion") < 9.3) Then
                                        Return True
                                    End If
                                End If
                            End While
                        End If
                    End Using

                    con.Close()
                End Using
            Catch sqlEx As SqlClient.SqlException
                ErrorManagement.LogError(String.Format("{1}{0}{2}{0}", Environment.NewLine, sqlEx.ToString, sqlEx.StackTrace))
                DatabaseState.CanConnect = False
            End Try
        End If

        Return False

    End Function

    ''' <summary>
    ''' Reads the Deleted flag straight from the database without checking CanConnect first. False
    ''' is returned both for a live panel and for an ID with no row, and also when the connection
    ''' fails.
    ''' </summary>
    Public Shared Function PanelHasBeenDeleted(ByVal id As Guid) As Boolean
        Using _Connection As DbConnection = GetNewConnection()
            Using _Command As DbCommand = GetNewCommand("SELECT [Deleted] FROM [Panel] WHERE [ID] = @ID", _Connection)
                _Command.Parameters.Add(CreateParameterWithValue("@ID", DbDataType.UniqueIdentifier, 16, "ID", id))

                Try
                    _Connection.Open()
                Catch ex As Exception
                    ErrorManagement.LogError(ex.ToString)
                    DatabaseState.CanConnect = False
                    Return False
                End Try

                Using reader As DbDataReader = _Command.ExecuteReader(CommandBehavior.CloseConnection Or CommandBehavior.SingleRow)
                    If reader.Read Then
                        Return CType(reader("Deleted"), Boolean)
                    End If

                    Return False
                End Using
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Writes the status directly to the DeviceStatus table, bypassing the cached dataset. If no
    ''' row has this Device_ID, nothing is updated and nothing is inserted. Any exception, not only
    ''' a connection failure, is logged and clears CanConnect.
    ''' </summary>
    Friend Shared Sub ChangeStatusDirect(ByVal Device_ID As Guid, status As Enums.PanelStatus)
        Try
            Using _connection As DbConnection = GetNewConnection()
                _connection.Open()
                Using _command As DbCommand = GetNewCommand("UPDATE DeviceStatus SET Status = @Status WHERE Device_ID = @Device_ID ", _connection)
                    _command.Parameters.Add(CreateParameterWithValue("@Status", DbDataType.Int, 4, status))
                    _command.Parameters.Add(CreateParameterWithValue("@Device_ID", DbDataType.UniqueIdentifier, 16, Device_ID))
                    _command.ExecuteNonQuery()
                End Using
                _connection.Close()
            End Using
        Catch oException As Exception
            ErrorManagement.LogError(oException.ToString)
            DatabaseState.CanConnect = False
        End Try
    End Sub

    ''' <summary>
    ''' Returns True when a non-deleted panel with this ID has a Type value defined in PanelICUType.
    ''' Open is not wrapped in Try, so connection failures reach the caller and CanConnect is left
    ''' unchanged.
    ''' </summary>
    Friend Shared Function IsICU(ByVal panelID As Guid) As Boolean
        Using _Connection As DbConnection = GetNewConnection()
            Using _Command As DbCommand = GetNewCommand("SELECT TOP 1 [Type] FROM Panel WHERE ID = @Panel_ID AND Deleted = 0", _Connection)
                _Command.Parameters.Add(CreateParameterWithValue("@Panel_ID", DbDataType.UniqueIdentifier, 16, panelID))

                _Connection.Open()

                Using reader As DbDataReader = _Command.ExecuteReader()
                    If reader.HasRows Then
                        reader.Read()
                        Return [Enum].IsDefined(GetType(PanelICUType), reader("Type"))
                    End If
                End Using

                _Connection.Close()
            End Using
        End Using
        Return False
    End Function

    ''' <summary>
    ''' Reads the panel's stored time zone name. When no live row matches, it falls back to the
    ''' local machine's time zone ID. Connection failures propagate to the caller.
    ''' </summary>
    Friend Shared Function GetRegionalTimeZone(ByVal panelID As Guid) As String
        Using _Connection As DbConnection = GetNewConnection()
            Using _Command As DbCommand = GetNewCommand("SELECT TOP 1 RegionalTimeZone FROM Panel WHERE ID = @Panel_ID AND Deleted = 0", _Connection)
                _Command.Parameters.Add(CreateParameterWithValue("@Panel_ID", DbDataType.UniqueIdentifier, 16, panelID))

                _Connection.Open()

                Using reader As DbDataReader = _Command.ExecuteReader()
                    If reader.HasRows Then
                        reader.Read()
                        Return CType(reader("RegionalTimeZone"), String)
                    End If
                End Using

                _Connection.Close()
            End Using
        End Using
        Return TimeZoneInfo.Local.Id
    End Function

    ''' <summary>
    ''' Raised by the refresh methods after their merge, with the row now in the cached table.
    ''' Handlers run on the calling thread before the refresh returns.
    ''' </summary>
    Public Shared Event PanelAddedFromDatabase(ByVal sender As DataRow)

    ''' <summary>
    ''' Raised with the panel ID before the merge, and in RefreshBankPanels before the cached row is
    ''' removed, so handlers can still find the row by ID.
    ''' </summary>
    Public Shared Event PanelDeletedFromDatabase(ByVal sender As Guid)

End Class
End Namespace
