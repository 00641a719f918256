' Keeps a shared in-memory table of door rows in step with the database, one door group at a time,
' and also runs standalone queries for door names, lock capacity, card range starts, guest range
' conflicts and room searches. One data adapter is built when the class is first used. Populate,
' Delete and both Save overloads all use it, so its select and delete parameter values are shared
' state that each call overwrites. Populate reads a group's rows into a scratch clone, drops local
' rows the database no longer returns, and merges only rows whose RowVersion is newer than any
' held locally, raising add and delete events along the way. Rows live in
' Common.ds.Tables(tableName), which is guarded with SyncLock wherever rows are removed or merged.
' The remaining static methods each build, open and close their own command and connection, except
' the GetName overload that takes a caller's connection.
Imports System.Data.Common
Imports System.Text
Imports Valvivio.Enums

Namespace DAL

    ''' <summary>
    ''' Every member is Shared, so the class holds one process-wide cache for every door group
    ''' rather than per-instance state. Callers that change rows from several threads meet here,
    ''' which is why the shared table and adapter command are locked in Populate.
    ''' </summary>
    Friend Class BestDoor

#Region "Member Variables"

        ' Module-level variables
        Private Shared tableName As String = "BestDoor"

        ''' <summary>
        ''' Gets its schema in the shared constructor, and its RowChanged event feeds OnRowChanged.
        ''' Populate and SearchRoomAvailability check only its column count, refilling the schema
        ''' when it is empty. Row data itself is read from and merged into
        ''' Common.ds.Tables(tableName).
        ''' </summary>
        Private Shared table As DataTable
        ''' <summary>
        ''' Assigned by a shared field initializer, so it exists before the shared constructor body
        ''' runs. One instance serves every caller, so parameter values set on its commands stay in
        ''' place until the next caller overwrites them.
        ''' </summary>
        Private Shared theAdapter As DbDataAdapter = CreateBestDoorDataAdapter()

#End Region

#Region "Enums"

        Public Enum BESTGuestOverlapColumnName
            BestDoorID
            BestDoorGroup_ID
            DoorName
            FirstCardNumber
            GuestCardRange
        End Enum

        ''' <summary>
        ''' Columns that CheckGuestOverlap reads back by name from the conflict result set. As with
        ''' the input enum, member names must match the result column names exactly, or the lookup
        ''' by name fails at run time.
        ''' </summary>
        Public Enum BESTGuestOverlapResultsColumnName
            SiteID
            BestDoorID
            BestDoorGroup_ID
            DoorName
            BestDoorGroupName
            FirstCardNumber
            GuestCardRange
            ConflictBestDoorID
            ConflictBestDoorGroup_ID
            ConflictDoorName
            ConflictBestDoorGroupName
            ConflictFirstCardNumber
            ConflictGuestCardRange
            Issue
        End Enum

#End Region

#Region "Events"

        ''' <summary>
        ''' Raised by Populate once for each local row in the group that the fresh database read no
        ''' longer returns. It fires before the row is removed from the shared table.
        ''' </summary>
        Public Shared Event RowDeletedEvent(ByVal id As Guid, ByVal doorGroupID As Guid, ByVal e As EventArgs)
        Friend Shared Event DoorRemoved(ByVal Door_ID As Guid)
        Public Shared Event DoorDeleted(ByVal id As Guid)
        ''' <summary>
        ''' Raised by Populate for each fetched row that is newer than anything held locally and has
        ''' no local row with the same ID. It fires before the row is imported for merging.
        ''' </summary>
        Public Shared Event RowAddedEvent(ByVal row As DataRow, ByVal doorGroupID As Guid, e As EventArgs)
        ''' <summary>
        ''' Re-raised by OnRowChanged only for row additions that arrive already in the Unchanged
        ''' state. It carries the original sender and arguments.
        ''' </summary>
        Friend Shared Event RowChanged As EventHandler(Of DataRowChangeEventArgs)

#End Region

#Region "Constructors"

        ''' <summary>
        ''' Runs once, after the theAdapter initializer. Attaching the handler here means every row
        ''' added to table from then on passes through OnRowChanged.
        ''' </summary>
        Shared Sub New()

            table = Common.CreateTableAndFillSchema(tableName)
            AddHandler table.RowChanged, AddressOf OnRowChanged

        End Sub

#End Region

#Region "Data Adapter Methods"

        ''' <summary>
        ''' Builds the one adapter used for reading and saving rows. The select is inline SQL with
        ''' its own connection. Insert, update and delete call stored procedures and get no
        ''' connection assigned here. Each non-select parameter names a source column, so when Save
        ''' runs, the adapter copies values out of each row by column name and version.
        ''' </summary>
        Private Shared Function CreateBestDoorDataAdapter() As DbDataAdapter

            Dim adapter As DbDataAdapter = Common.GetNewDataAdapter()
            Dim selectCommand As DbCommand = Common.GetNewCommand
            Dim insertCommand As DbCommand = Common.GetNewCommand
            Dim updateCommand As DbCommand = Common.GetNewCommand
            Dim deleteCommand As DbCommand = Common.GetNewCommand

            ' Returns only rows in the requested group whose Deleted flag is 0. A row saved with
            ' Deleted set to true therefore stops appearing in later Populate reads.
            selectCommand.CommandText = "SELECT * FROM BestDoor WHERE BestDoorGroup_ID = @BestDoorGroup_ID AND Deleted = 0"
            selectCommand.Connection = Common.GetNewConnection
            ' The source column lets the adapter bind this parameter from a row. Populate instead
            ' sets its value directly before each Fill.
            selectCommand.Parameters.Add(Common. _
                CreateParameter("@BESTDoorGroup_ID", _
                DbDataType.UniqueIdentifier, _
                16, _
                "BestDoorGroup_ID", _
                DataRowVersion.Current, _
                False, _
                ParameterDirection.Input))

            adapter.SelectCommand = selectCommand

            ' Used by the adapter for rows in the Added state. Each parameter takes the Current
            ' value of the row column of the same name.
            insertCommand.CommandText = "InsertBestDoor"
            insertCommand.CommandType = CommandType.StoredProcedure

            insertCommand.Parameters.Add(Common. _
                CreateParameter("@ID", _
                DbDataType.UniqueIdentifier, _
                16, _
                "ID", _
                DataRowVersion.Current, _
                False, _
                ParameterDirection.Input))

            ' Only the insert carries the group ID. The update procedure gets no group parameter,
            ' so a door's group cannot be changed by saving through this adapter.
            insertCommand.Parameters.Add(Common. _
                CreateParameter("@BestDoorGroup_ID", _
                DbDataType.UniqueIdentifier, _
                16, _
                "BestDoorGroup_ID", _
                DataRowVersion.Current, _
                False, _
                ParameterDirection.Input))

            insertCommand.Parameters.Add(Common. _
                CreateParameter("@Name", _
                DbDataType.NVarChar, _
                33, _
                "Name", _
                DataRowVersion.Current, _
                False, _
                ParameterDirection.Input))

            insertCommand.Parameters.Add(Common. _
                CreateParameter("@LockModel", _
                DbDataType.Int, _
                4, _
                "LockModel", _
                DataRowVersion.Current, _
                False, _
                ParameterDirection.Input))

            insertCommand.Parameters.Add(Common. _
                CreateParameter("@Number", _
                DbDataType.SmallInt, _
                2, _
                "Number", _
                DataRowVersion.Current, _
                False, _
                ParameterDirection.Input))

            insertCommand.Parameters.Add(Common. _
                CreateParameter("@IsCommon", _
                DbDataType.Bit, _
                1, _
                "IsCommon", _
                DataRowVersion.Current, _
                False, _
                ParameterDirection.Input))

            insertCommand.Parameters.Add(Common. _
                CreateParameter("@Location", _
                DbDataType.NVarChar, _
                50, _
                "Location", _
                DataRowVersion.Current, _
                False, _
                ParameterDirection.Input))

            insertCommand.Parameters.Add(Common. _
                CreateParameter("@Memory", _
                DbDataType.TinyInt, _
                1, _
                "Memory", _
                DataRowVersion.Current, _
                False, _
                ParameterDirection.Input))

            insertCommand.Parameters.Add(Common. _
                CreateParameter("@FirstCardNumber", _
                DbDataType.Int, _
                4, _
                "FirstCardNumber", _
                DataRowVersion.Current, _
                False, _
                ParameterDirection.Input))

            insertCommand.Parameters.Add(Common. _
                CreateParameter("@GuestCardRange", _
                DbDataType.Int, _
                4, _
                "GuestCardRange", _
                DataRowVersion.Current, _
                False, _
                ParameterDirection.Input))

            insertCommand.Parameters.Add(Common. _
                CreateParameter("@OnlineMode", _
                DbDataType.TinyInt, _
                1, _
                "OnlineMode", _
                DataRowVersion.Current, _
                False, _
                ParameterDirection.Input))

            insertCommand.Parameters.Add(Common. _
                CreateParameter("@ChassisType", _
                DbDataType.Int, _
                4, _
                "ChassisType", _
                DataRowVersion.Current, _
                False, _
                ParameterDirection.Input))

            insertCommand.Parameters.Add(Common. _
                CreateParameter("@ChassisVolume", _
                DbDataType.Int, _
                4, _
                "ChassisVolume", _
                DataRowVersion.Current, _
                False, _
                ParameterDirection.Input))

            insertCommand.Parameters.Add(Common. _
                CreateParameter("@UnlockTime", _
                DbDataType.TinyInt, _
                1, _
                "UnlockTime", _
                DataRowVersion.Current, _
                False, _
                ParameterDirection.Input))

            insertCommand.Parameters.Add(Common. _
                CreateParameter("@ExtUnlockTime", _
                DbDataType.TinyInt, _
                1, _
                "ExtUnlockTime", _
                DataRowVersion.Current, _
                False, _
                ParameterDirection.Input))

            insertCommand.Parameters.Add(Common. _
                CreateParameter("@LookAheadOffset", _
                DbDataType.TinyInt, _
                1, _
                "LookAheadOffset", _
                DataRowVersion.Current, _
                False, _
                ParameterDirection.Input))

            insertCommand.Parameters.Add(Common. _
                CreateParameter("@LookAheadRange", _
                DbDataType.TinyInt, _
                1, _
                "LookAheadRange", _
                DataRowVersion.Current, _
                False, _
                ParameterDirection.Input))

            insertCommand.Parameters.Add(Common. _
                CreateParameter("@DeniedAttemptsLimit", _
                DbDataType.TinyInt, _
                1, _
                "DeniedAttemptsLimit", _
                DataRowVersion.Current, _
                False, _
                ParameterDirection.Input))

            insertCommand.Parameters.Add(Common. _
                CreateParameter("@DeniedAttemptsTimeout", _
                DbDataType.SmallInt, _
                2, _
                "DeniedAttemptsTimeout", _
                DataRowVersion.Current, _
                False, _
                ParameterDirection.Input))

            insertCommand.Parameters.Add(Common. _
                CreateParameter("@EnableGuestOperation", _
                DbDataType.Bit, _
                1, _
                "EnableGuestOperation", _
                DataRowVersion.Current, _
                False, _
                ParameterDirection.Input))

            insertCommand.Parameters.Add(Common. _
                CreateParameter("@EnableLookAhead", _
                DbDataType.Bit, _
                1, _
                "EnableLookAhead", _
                DataRowVersion.Current, _
                False, _
                ParameterDirection.Input))

            insertCommand.Parameters.Add(Common. _
                CreateParameter("@EnableDualCustody", _
                DbDataType.Bit, _
                1, _
                "EnableDualCustody", _
                DataRowVersion.Current, _
                False, _
                ParameterDirection.Input))

            insertCommand.Parameters.Add(Common. _
                CreateParameter("@EnableDeactivationDate", _
                DbDataType.Bit, _
                1, _
                "EnableDeactivationDate", _
                DataRowVersion.Current, _
                False, _
                ParameterDirection.Input))

            insertCommand.Parameters.Add(Common. _
                CreateParameter("@EnableActivationDate", _
                DbDataType.Bit, _
                1, _
                "EnableActivationDate", _
                DataRowVersion.Current, _
                False, _
                ParameterDirection.Input))

            insertCommand.Parameters.Add(Common. _
                CreateParameter("@EnableUseLimit", _
                DbDataType.Bit, _
                1, _
                "EnableUseLimit", _
                DataRowVersion.Current, _
                False, _
                ParameterDirection.Input))

            ' IsDirty and Deleted are saved as ordinary column values, so a door flagged Deleted
            ' through this path is still updated, not deleted. The select at the top then filters
            ' it out.
            insertCommand.Parameters.Add(Common. _
                CreateParameter("@IsDirty", _
                DbDataType.Bit, _
                1, _
                "IsDirty", _
                DataRowVersion.Current, _
                False, _
                ParameterDirection.Input))

            insertCommand.Parameters.Add(Common. _
                CreateParameter("@Deleted", _
                DbDataType.Bit, _
                1, _
                "Deleted", _
                DataRowVersion.Current, _
                False, _
                ParameterDirection.Input))

            insertCommand.Parameters.Add(Common. _
                CreateParameter("@SecurityLevel", _
                DbDataType.Int, _
                4, _
                "SecurityLevel", _
                DataRowVersion.Current, _
                False, _
                ParameterDirection.Input))

            ' LastUpdate and LastUpdateBy are taken from the row as they stand. Nothing in this
            ' adapter fills them in.
            insertCommand.Parameters.Add(Common. _
                CreateParameter("@LastUpdate", _
                DbDataType.DateTime, _
                8, _
                "LastUpdate", _
                DataRowVersion.Current, _
                False, _
                ParameterDirection.Input))

            insertCommand.Parameters.Add(Common. _
                CreateParameter("@LastUpdateBy", _
                DbDataType.UniqueIdentifier, _
                16, _
                "LastUpdateBy", _
                DataRowVersion.Current, _
                False, _
                ParameterDirection.Input))

            adapter.InsertCommand = insertCommand

            ' Used for Modified rows. It takes the same Current-version columns as the insert,
            ' minus the group ID, plus two Original-version parameters at the end.
            updateCommand.CommandText = "UpdateBestDoor"
            updateCommand.CommandType = CommandType.StoredProcedure

            updateCommand.Parameters.Add(Common. _
                CreateParameter("@ID", _
                DbDataType.UniqueIdentifier, _
                16, _
                "ID", _
                DataRowVersion.Current, _
                False, _
                ParameterDirection.Input))

            updateCommand.Parameters.Add(Common. _
                CreateParameter("@Name", _
                DbDataType.NVarChar, _
                33, _
                "Name", _
                DataRowVersion.Current, _
                False, _
                ParameterDirection.Input))

            updateCommand.Parameters.Add(Common. _
                CreateParameter("@LockModel", _
                DbDataType.Int, _
                4, _
                "LockModel", _
                DataRowVersion.Current, _
                False, _
                ParameterDirection.Input))

            updateCommand.Parameters.Add(Common. _
                CreateParameter("@Number", _
                DbDataType.SmallInt, _
                2, _
                "Number", _
                DataRowVersion.Current, _
                False, _
                ParameterDirection.Input))

            updateCommand.Parameters.Add(Common. _
                CreateParameter("@IsCommon", _
                DbDataType.Bit, _
                1, _
                "IsCommon", _
                DataRowVersion.Current, _
                False, _
                ParameterDirection.Input))

            updateCommand.Parameters.Add(Common. _
                CreateParameter("@Location", _
                DbDataType.NVarChar, _
                50, _
                "Location", _
                DataRowVersion.Current, _
                False, _
                ParameterDirection.Input))

            updateCommand.Parameters.Add(Common. _
                CreateParameter("@Memory", _
                DbDataType.TinyInt, _
                1, _
                "Memory", _
                DataRowVersion.Current, _
                False, _
                ParameterDirection.Input))

            updateCommand.Parameters.Add(Common. _
                CreateParameter("@FirstCardNumber", _
                DbDataType.Int, _
                4, _
                "FirstCardNumber", _
                DataRowVersion.Current, _
                False, _
                ParameterDirection.Input))

            updateCommand.Parameters.Add(Common. _
                CreateParameter("@GuestCardRange", _
                DbDataType.Int, _
                4, _
                "GuestCardRange", _
                DataRowVersion.Current, _
                False, _
                ParameterDirection.Input))

            updateCommand.Parameters.Add(Common. _
                CreateParameter("@OnlineMode", _
                DbDataType.TinyInt, _
                1, _
                "OnlineMode", _
                DataRowVersion.Current, _
                False, _
                ParameterDirection.Input))

            updateCommand.Parameters.Add(Common. _
                CreateParameter("@ChassisType", _
                DbDataType.Int, _
                4, _
                "ChassisType", _
                DataRowVersion.Current, _
                False, _
                ParameterDirection.Input))

            updateCommand.Parameters.Add(Common. _
                CreateParameter("@ChassisVolume", _
                DbDataType.Int, _
                4, _
                "ChassisVolume", _
                DataRowVersion.Current, _
                False, _
                ParameterDirection.Input))

            updateCommand.Parameters.Add(Common. _
                CreateParameter("@UnlockTime", _
                DbDataType.TinyInt, _
                1, _
                "UnlockTime", _
                DataRowVersion.Current, _
                False, _
                ParameterDirection.Input))

            updateCommand.Parameters.Add(Common. _
                CreateParameter("@ExtUnlockTime", _
                DbDataType.TinyInt, _
                1, _
                "ExtUnlockTime", _
                DataRowVersion.Current, _
                False, _
                ParameterDirection.Input))

            updateCommand.Parameters.Add(Common. _
                CreateParameter("@LookAheadOffset", _
                DbDataType.TinyInt, _
                1, _
                "LookAheadOffset", _
                DataRowVersion.Current, _
                False, _
                ParameterDirection.Input))

            updateCommand.Parameters.Add(Common. _
                CreateParameter("@LookAheadRange", _
                DbDataType.TinyInt, _
                1, _
                "LookAheadRange", _
                DataRowVersion.Current, _
                False, _
                ParameterDirection.Input))

            updateCommand.Parameters.Add(Common. _
                CreateParameter("@DeniedAttemptsLimit", _
                DbDataType.TinyInt, _
                1, _
                "DeniedAttemptsLimit", _
                DataRowVersion.Current, _
                False, _
                ParameterDirection.Input))

            updateCommand.Parameters.Add(Common. _
                CreateParameter("@DeniedAttemptsTimeout", _
                DbDataType.SmallInt, _
                2, _
                "DeniedAttemptsTimeout", _
                DataRowVersion.Current, _
                False, _
                ParameterDirection.Input))

            updateCommand.Parameters.Add(Common. _
                CreateParameter("@EnableGuestOperation", _
                DbDataType.Bit, _
                1, _
                "EnableGuestOperation", _
                DataRowVersion.Current, _
                False, _
                ParameterDirection.Input))

            updateCommand.Parameters.Add(Common. _
                CreateParameter("@EnableLookAhead", _
                DbDataType.Bit, _
                1, _
                "EnableLookAhead", _
                DataRowVersion.Current, _
                False, _
                ParameterDirection.Input))

            updateCommand.Parameters.Add(Common. _
                CreateParameter("@EnableDualCustody", _
                DbDataType.Bit, _
                1, _
                "EnableDualCustody", _
                DataRowVersion.Current, _
                False, _
                ParameterDirection.Input))

            updateCommand.Parameters.Add(Common. _
                CreateParameter("@EnableDeactivationDate", _
                DbDataType.Bit, _
                1, _
                "EnableDeactivationDate", _
                DataRowVersion.Current, _
                False, _
                ParameterDirection.Input))

            updateCommand.Parameters.Add(Common. _
                CreateParameter("@EnableActivationDate", _
                DbDataType.Bit, _
                1, _
                "EnableActivationDate", _
                DataRowVersion.Current, _
                False, _
                ParameterDirection.Input))

            updateCommand.Parameters.Add(Common. _
                CreateParameter("@EnableUseLimit", _
                DbDataType.Bit, _
                1, _
                "EnableUseLimit", _
                DataRowVersion.Current, _
                False, _
                ParameterDirection.Input))

            updateCommand.Parameters.Add(Common. _
                CreateParameter("@IsDirty", _
                DbDataType.Bit, _
                1, _
                "IsDirty", _
                DataRowVersion.Current, _
                False, _
                ParameterDirection.Input))

            updateCommand.Parameters.Add(Common. _
                CreateParameter("@Deleted", _
                DbDataType.Bit, _
                1, _
                "Deleted", _
                DataRowVersion.Current, _
                False, _
                ParameterDirection.Input))

            updateCommand.Parameters.Add(Common. _
                CreateParameter("@SecurityLevel", _
                DbDataType.Int, _
                4, _
                "SecurityLevel", _
                DataRowVersion.Current, _
                False, _
                ParameterDirection.Input))

            updateCommand.Parameters.Add(Common. _
                CreateParameter("@LastUpdate", _
                DbDataType.DateTime, _
                8, _
                "LastUpdate", _
                DataRowVersion.Current, _
                False, _
                ParameterDirection.Input))

            updateCommand.Parameters.Add(Common. _
                CreateParameter("@LastUpdateBy", _
                DbDataType.UniqueIdentifier, _
                16, _
                "LastUpdateBy", _
                DataRowVersion.Current, _
                False, _
                ParameterDirection.Input))

            ' These two take the Original version, meaning the ID and RowVersion the row had when
            ' it was loaded or last accepted, rather than any edited values. RowVersion is passed
            ' as an 8-byte Image value.
            updateCommand.Parameters.Add(Common. _
                CreateParameter("@Original_ID", _
                DbDataType.UniqueIdentifier, _
                16, _
                "ID", _
                DataRowVersion.Original, _
                False, _
                ParameterDirection.Input))

            updateCommand.Parameters.Add(Common. _
                CreateParameter("@Original_RowVersion", _
                DbDataType.Image, _
                8, _
                "RowVersion", _
                DataRowVersion.Original, _
                False, _
                ParameterDirection.Input))

            adapter.UpdateCommand = updateCommand

            ' Used for rows in the Deleted state. Its 300-second command timeout is longer than
            ' the other commands, which keep the provider default.
            deleteCommand.CommandText = "sp_deleteBestDoor"
            deleteCommand.CommandType = CommandType.StoredProcedure
            deleteCommand.CommandTimeout = 300

            ' Must read the Original version, because a Deleted row's Current version cannot be
            ' read.
            deleteCommand.Parameters.Add(Common. _
                CreateParameter("@ID", _
                DbDataType.UniqueIdentifier, _
                16, _
                "ID", _
                DataRowVersion.Original, _
                False, _
                ParameterDirection.Input))

            ' Has no source column, so the adapter never fills it from a row. Delete sets its
            ' value before each deletion, and that value stays on the shared command for later
            ' deletes.
            deleteCommand.Parameters.Add(Common. _
                CreateParameter("@principalID", _
                DbDataType.UniqueIdentifier, _
                16))

            adapter.DeleteCommand = deleteCommand

            Return adapter

        End Function

        ''' <summary>
        ''' Combines the data from the database with the data in the table for all
        ''' BEST doors in the door group.  If this function encounters an error
        ''' while accessing the database, the value of the CanConnect flag is 
        ''' changed to false.
        ''' </summary>
        ''' <param name="doorGroupID">Group ID of the door group for which data need to be populated.</param>
        ''' <param name="keepChanges">If True, do not overwrite BestDoor changes if OTIS changes are pending.</param>
        ''' <param name="modifiedIDs">IDs of the BEST doors that have been modified and not yet processed.</param>
        Public Shared Sub Populate(ByVal doorGroupID As Guid, Optional keepChanges As Boolean = False, Optional modifiedIDs As List(Of Guid) = Nothing)

            ' If the server cannot be reached, do nothing
            If Not DatabaseState.CanConnect Then
                ' With CanConnect false nothing is read, removed or raised, and the shared table
                ' keeps whatever it held.
                Exit Sub

                ' Refill the schema if it is not available
            ElseIf table.Columns.Count = 0 AndAlso Not Common.FillSchema(table) Then
                Exit Sub
            End If

            ' Clone copies the schema, including the primary key, but no rows. The Rows.Find calls
            ' below depend on that key.
            Dim ds As DataTable = Common.ds.Tables(tableName).Clone

            ' The select command is shared. Locking it keeps another thread from changing the
            ' group parameter or sharing the connection between the assignment and the Fill.
            SyncLock theAdapter.SelectCommand

                ' Only this value changes between calls. The rest of the select is fixed when the
                ' adapter is built.
                theAdapter.SelectCommand.Parameters("@BestDoorGroup_ID").Value = doorGroupID

                Try
                    ' Opening explicitly, rather than letting Fill open the connection, lets an
                    ' open failure be told apart from a query failure.
                    theAdapter.SelectCommand.Connection.Open()

                Catch ex As Exception
                    ' A failed open switches CanConnect off. Later Populate, GetName and
                    ' SearchRoomAvailability calls check that flag and return early without trying
                    ' the server again.
                    ErrorManagement.LogError(ex.ToString)
                    DatabaseState.CanConnect = False
                    Exit Sub

                End Try

                Try
                    ' Errors from Fill are not caught here and leave the method. The Finally still
                    ' closes the shared connection so the next caller can open it.
                    theAdapter.Fill(ds)
                Finally
                    theAdapter.SelectCommand.Connection.Close()
                End Try
            End SyncLock

            ' This is a deferred query over the live shared table, evaluated again every time it
            ' is enumerated. The removal loop, GetMaxRowVersion and FirstOrDefault below therefore
            ' each see the table as it is at that moment. Rows in the Deleted state are skipped
            ' because their Current values cannot be read.
            Dim allSiteTable As IEnumerable(Of DataRow) = Common.ds.Tables(tableName).AsEnumerable.Where(Function(row As DataRow) _
                row.RowState <> DataRowState.Deleted AndAlso
                Object.Equals(row("BestDoorGroup_ID"), doorGroupID))

            ' If there are items which have been modified and we want to keep the
            ' changes, do not merge the rows we spawn from the OTIS request.  We'll
            ' handle merging those later.
            If keepChanges AndAlso (Not modifiedIDs Is Nothing AndAlso modifiedIDs.Count > 0) Then
                ' Create string with all modified ID's.
                Dim modifiedBuilder As New StringBuilder
                ' Only IDs the main select did not return are collected. The main select skips
                ' rows flagged Deleted, so this pass is what brings back flagged rows that the
                ' user's open edits still refer to.
                For Each modifiedID As Guid In modifiedIDs
                    If ds.Rows.Find(modifiedID) Is Nothing Then
                        ' Each GUID is quoted and followed by a comma. For two IDs, a and b, the
                        ' builder holds 'a','b', with a trailing comma.
                        modifiedBuilder.Append(String.Format("'{0}',", modifiedID.ToString))
                    End If
                Next

                ' Drop trailing comma
                If modifiedBuilder.Length > 0 Then

                    ' Strips the last comma, so the example becomes 'a','b' and can sit inside IN
                    ' ( ).
                    modifiedBuilder.Remove(modifiedBuilder.Length - 1, 1)

                    ' Run a query to get all best doors in the DB that have been modified but not yet
                    ' processed by OTIS.  Stick them in our dataset.
                    Using conn As DbConnection = Common.GetNewConnection
                        ' The ID list is written into the SQL text, and only the group ID is a
                        ' parameter. Unlike the main select, this query has no Deleted = 0 filter.
                        Using modifiedAdapter As DbDataAdapter = Common.GetNewDataAdapter(String.Format("SELECT * FROM {0} WHERE BestDoorGroup_ID = @DoorGroupID AND ID IN ({1})", tableName, modifiedBuilder.ToString), conn)
                            modifiedAdapter.SelectCommand.Parameters.Add(Common.CreateParameterWithValue("@DoorGroupID", DbDataType.UniqueIdentifier, doorGroupID))

                            Try
                                conn.Open()
                            Catch ex As Exception
                                ErrorManagement.LogError(ex.ToString)
                                DatabaseState.CanConnect = False
                                ' Leaving here skips the removal, merge and undelete steps, so the
                                ' shared table stays exactly as it was before the call.
                                Exit Sub
                            End Try

                            ' Every listed ID was absent from ds, so these rows are added to ds
                            ' rather than replacing rows the main select already returned.
                            modifiedAdapter.Fill(ds)
                        End Using
                    End Using
                End If
            End If

            ' Now delete any BestDoors in the data table that no longer exist.
            For Each row As DataRow In allSiteTable.ToArray
                ' The loop runs over a ToArray snapshot of the deferred query, because rows are
                ' removed from the live table inside it. Any local row in the group whose ID is
                ' missing from ds (deleted in the database, flagged Deleted and not listed in
                ' modifiedIDs, or moved to another group) is dropped.
                If ds.Rows.Find(row("ID")) Is Nothing Then
                    ' Raised before removal, so handlers can still reach the row. The ID is read
                    ' through the version Common.LoadedVersion chooses for the row.
                    RaiseEvent RowDeletedEvent(row("ID", Common.LoadedVersion(row)), doorGroupID, New EventArgs)
                    SyncLock Common.ds.Tables(tableName)
                    ' Rows.Remove takes the row out entirely instead of marking it Deleted, so the
                    ' adapter never sends a delete for it, and any pending local edits on it are
                    ' lost.
                    Common.ds.Tables(tableName).Rows.Remove(row)
                    End SyncLock
                End If
            Next

            ' This modifies the changedTable and newTable to be the final list of rows
            ' that will actually be merged. This allows for checking conflicts before
            ' merging, if necessary. It will also fire the added and deleted events
            ' for controls.
            Dim maxRowVersion As Long = Common.GetMaxRowVersion(allSiteTable)
            ' maxRowVersion is taken after the removals, from the rows still in the group. Only
            ' fetched rows strictly newer than it go forward. Example: local rows at 480 and 500
            ' give a maximum of 500, so fetched rows at 480, 500 and 510 leave only 510 to merge.
            ' Rows at or below the maximum are skipped even if their other values differ.
            Dim newRowsToMerge As List(Of DataRow) = New List(Of DataRow)(ds.AsEnumerable.Where(Function(row As DataRow)
                                                                                                    Return TimestampOperators.Compare(row("RowVersion"), maxRowVersion) > 0
                                                                                                End Function))

            ' Two holding tables with the shared schema. changingTable takes new rows plus rows
            ' that may carry local edits. retainTable takes rows that, in keep-changes mode, have
            ' an untouched local copy.
            Dim changingTable As DataTable = Common.ds.Tables(tableName).Clone
            Dim retainTable As DataTable = Common.ds.Tables(tableName).Clone

            For Each row As DataRow In newRowsToMerge.ToArray

                ' Look for a pre-existing row in the "all" table.
                Dim rowID As Guid = row("ID")
                ' Scans the group's rows once for each candidate by re-running the deferred query.
                ' A match means the row is an update of a row already held locally.
                Dim preexistingRow As DataRow = allSiteTable.FirstOrDefault(Function(x) Object.Equals(x("ID"), rowID))

                ' If the row does not exist yet, then this is a new row, so
                ' handle adding it appropriately.
                If preexistingRow Is Nothing Then
                    ' This is a new row
                    RaiseEvent RowAddedEvent(row, doorGroupID, New EventArgs)
                    ' The new row is staged for merging. Its removal from newRowsToMerge is safe
                    ' because the loop walks a ToArray copy of that list.
                    changingTable.ImportRow(row)
                    ' Remove the row from the list of rows to merge
                    newRowsToMerge.Remove(row)
                Else
                    ' In keep-changes mode, an Unchanged local row has no edits to protect and
                    ' goes to retainTable, which is merged with overwriting. Rows with pending
                    ' edits, and every row when keepChanges is False, go to changingTable.
                    If keepChanges AndAlso preexistingRow.RowState = DataRowState.Unchanged Then
                        retainTable.ImportRow(row)
                    Else
                        changingTable.ImportRow(row)
                    End If
                End If

            Next

            ' Merge the data into the dataset
            SyncLock Common.ds.Tables(tableName)
                If retainTable.Rows.Count > 0 Then
                    ' preserveChanges False lets incoming values replace the current values of
                    ' these Unchanged rows, matched on primary key. MissingSchemaAction.Ignore
                    ' drops any column the shared table lacks.
                    Common.ds.Tables(tableName).Merge(retainTable, False, MissingSchemaAction.Ignore)
                End If

                If changingTable.Rows.Count > 0 Then
                    ' preserveChanges follows keepChanges, so local edits survive the merge only
                    ' in keep-changes mode. Otherwise the newer database values win.
                    Common.ds.Tables(tableName).Merge(changingTable, keepChanges, MissingSchemaAction.Ignore)
                End If
            End SyncLock

            ' If we're keeping changes, any leftover deleted records were already in the
            ' database when window was opened.  Since OTIS runs 2-way sync here, and we
            ' want to keep the changes from the user's open window in BDW, we will set
            ' them back to NOT deleted.
            If keepChanges AndAlso Not modifiedIDs Is Nothing AndAlso modifiedIDs.Count > 0 Then
                ' Runs only after both merges, so it also catches rows that arrived flagged
                ' Deleted from the modified-ID query. Assigning False to an Unchanged row leaves
                ' it Modified, and a later Save sends it through the update procedure.
                For Each row As DataRow In From r As DataRow In Common.ds.Tables(tableName).Rows
                                           Where r.RowState <> DataRowState.Deleted AndAlso (r("Deleted") = True And modifiedIDs.Contains(r("ID")))

                    ' Set Deleted to false
                    row("Deleted") = False
                Next
            End If
        End Sub

        ''' <summary>
        ''' Unlike Populate, which reads the maximum from rows it holds, this passes the group's
        ''' column and ID to Common.GetMaxRowVersion.
        ''' </summary>
        Public Shared Function GetMaxRowVersion(ByVal doorGroupID As Guid) As Long

            Return Common.GetMaxRowVersion(tableName, "BestDoorGroup_ID", doorGroupID)

        End Function

        ''' <summary>
        ''' Always refreshes the group first with keepChanges False, so local edits on rows that
        ''' come back with a newer RowVersion are overwritten. The returned query is deferred: it
        ''' filters, wraps and sorts by Number when enumerated, builds new BestDoor objects on each
        ''' enumeration, and reflects any table changes made after this call.
        ''' </summary>
        Public Shared Function GetBestDoors(ByVal doorGroup As Valvivio.BestDoorGroup) As IEnumerable(Of Valvivio.BestDoor)

            Populate(doorGroup.ID, False, Nothing)

            Return From row As DataRow In Common.ds.Tables(tableName).Rows
                   Where row.RowState <> DataRowState.Deleted AndAlso CType(row("BestDoorGroup_ID"), Guid) = doorGroup.ID
                   Select door = New Valvivio.BestDoor(row, doorGroup)
                   Order By door.Number
        End Function

        Public Shared Function Create() As DataRow
            ' The new row is only created here. It joins the shared table when Add is called.
            Return Common.CreateRow(tableName)
        End Function

        ''' <summary>
        ''' This requires the thread principal to be a ValvivioPrincipal. Any other principal fails
        ''' the cast, and no principal fails on .ID.
        ''' </summary>
        Public Shared Sub Delete(ByVal row As DataRow)
            'Make sure when deleted in the DB we register it as a user deletion
            theAdapter.DeleteCommand.Parameters("@principalID").Value = CType(Threading.Thread.CurrentPrincipal, Global.Valvivio.ValvivioPrincipal).ID
            ' The principal ID is set on the shared delete command before the row is marked. It
            ' stays on that command until the next Delete call, including when Save later runs the
            ' delete procedure.
            Common.DeleteRow(row)
        End Sub

        Public Shared Sub Save(ByVal row As DataRow, ByVal transaction As DbTransaction)

            ' Saves through the shared adapter within the caller's transaction, using the insert,
            ' update or delete procedure that matches the row's state.
            Common.Save(row, theAdapter, transaction)

        End Sub

        Public Shared Sub Save(ByVal rows As DataRow(), ByVal transaction As DbTransaction)

            ' The same as the single-row overload, for several rows at once.
            Common.Save(rows, theAdapter, transaction)

        End Sub

        Public Shared Sub Add(ByVal row As DataRow)
            ' Puts a row from Create into the shared table under tableName. The True argument goes
            ' to Common.AddRow as given.
            Common.AddRow(row, tableName, True)
        End Sub

        Public Shared Sub AcceptChanges(ByVal row As DataRow)
            ' Accepting changes makes the row's current values its Original version. The update
            ' procedure's @Original_ID and @Original_RowVersion then carry these values on the
            ' next save.
            Common.AcceptChanges(row)
        End Sub

        Public Shared Sub AcceptChanges(ByVal rows As DataRow())
            Common.AcceptChanges(rows)
        End Sub

#End Region

#Region "Static Methods"

        ''' <summary>
        ''' Returns an empty string when CanConnect is false, when the connection cannot be opened,
        ''' or when no door has the ID. Callers cannot tell these cases apart from a door whose name
        ''' is empty. This method does not change CanConnect itself.
        ''' </summary>
        Public Shared Function GetName(ByVal id As Guid) As String

            If Not DatabaseState.CanConnect Then
                Return String.Empty
            End If

            Dim retVal As String = String.Empty

            Using conn As DbConnection = Common.GetNewConnection
                Using comm As DbCommand = Common.GetNewCommand("SELECT Name FROM BestDoor WHERE ID = @ID", conn)
                    comm.Parameters.Add(Common. _
                        CreateParameterWithValue("@ID", DbDataType.UniqueIdentifier, id))

                    If Not Common. _
                        OpenConnection(conn) Then

                        Return String.Empty
                    End If

                    Using reader As DbDataReader = comm.ExecuteReader
                        If reader.Read Then
                            ' Only the first row is read. A NULL Name would make CStr throw.
                            retVal = CStr(reader("Name"))
                        End If
                    End Using
                End Using

            End Using

            Return retVal

        End Function

        ''' <summary>
        ''' Runs on the caller's connection, which must already be open. It neither checks
        ''' CanConnect nor opens or closes anything, so the caller's connection and transaction
        ''' state are left as they were.
        ''' </summary>
        Public Shared Function GetName(ByVal id As Guid, ByVal connection As DbConnection) As String

            Dim retVal As String = String.Empty

            Using comm As DbCommand = Common.GetNewCommand("SELECT Name FROM BestDoor WHERE ID = @ID", connection)
                comm.Parameters.Add(Common. _
                    CreateParameterWithValue("@ID", DbDataType.UniqueIdentifier, id))

                Using reader As DbDataReader = comm.ExecuteReader
                    If reader.Read Then
                        retVal = CStr(reader("Name"))
                    End If
                End Using
            End Using

            Return retVal

        End Function

        ''' <summary>
        ''' An Add action on a row that is already Unchanged is what a Fill produces when it accepts
        ''' changes during the fill. A row added with Rows.Add stays Added and is not forwarded. The
        ''' sender is the table.
        ''' </summary>
        Protected Shared Sub OnRowChanged(ByVal sender As Object, ByVal e As DataRowChangeEventArgs)

            If e.Action = DataRowAction.Add AndAlso e.Row.RowState = DataRowState.Unchanged Then

                RaiseEvent RowChanged(sender, e)
            End If

        End Sub

        ''' <summary>
        ''' Checks if the pushing of a BEST card's door list will put the lock over capacity.
        ''' </summary>
        ''' <param name="site">The site object of the site in question.</param>
        ''' <param name="credentialID">The ID of the BEST credential that will be pushed.</param>
        ''' <returns>True if the lock will go over capacity with those doors, false if not.</returns>
        ''' <remarks></remarks>
        Public Shared Function PushingBestDoorOverCap(ByVal site As Global.Valvivio.Site, ByVal credentialID As Guid, ByVal groupID As Guid) As Boolean

            ' Defaults to False. Only the presence of rows in the result matters; their content is
            ' never read.
            Dim lockOverCap As Boolean = False

            Using conn As DbConnection = Common.GetNewConnection()
                Using comm As DbCommand = Common.GetNewCommand("CheckPushingBestDoorOverCap", conn)
                    comm.CommandType = CommandType.StoredProcedure
                    ' The 16 passed with each GUID is its byte length.
                    comm.Parameters.Add(Common.CreateParameterWithValue("@Site_ID", DbDataType.UniqueIdentifier, 16, site.ID))
                    comm.Parameters.Add(Common.CreateParameterWithValue("@Credential_ID", DbDataType.UniqueIdentifier, 16, credentialID))
                    comm.Parameters.Add(Common.CreateParameterWithValue("@Group_ID", DbDataType.UniqueIdentifier, 16, groupID))
                    ' The per-lock limit comes from BestDoor.MaxCredentialsPerLock and is passed
                    ' in, so changing that value changes the threshold the procedure compares
                    ' against.
                    comm.Parameters.Add(Common.CreateParameterWithValue("@MaxNumOfCreds", DbDataType.Int, 4, Global.Valvivio.BestDoor.MaxCredentialsPerLock))

                    ' comm.Connection is conn, so the Using blocks close and dispose it even if
                    ' ExecuteReader throws before the explicit Close.
                    comm.Connection.Open()
                    Using reader As DbDataReader = comm.ExecuteReader()
                        'reader will only have rows if the lock will go over capacity
                        If reader.HasRows Then
                            lockOverCap = True
                        End If
                    End Using
                    comm.Connection.Close()
                End Using
            End Using

            Return lockOverCap

        End Function

        ''' <summary>
        ''' Converts a list of groups to a data table that is used to pass as a table valued parameter
        ''' to a stored procedure.
        ''' </summary>
        ''' <param name="groups">The list of groups to convert to the data table.</param>
        ''' <returns>A data table holding the group IDs.</returns>
        ''' <remarks></remarks>
        Friend Shared Function GetGroupIDsTable(ByVal groups As List(Of Valvivio.Group)) As DataTable

            ' Builds one row per group, in list order, with a single Guid column named ID.
            ' Duplicate groups stay duplicated, and an empty list gives an empty table that is
            ' still valid to send.
            Dim ids As New DataTable()
            ids.Columns.Add("ID", GetType(Guid))
            For Each group As Valvivio.Group In groups
                Dim row As DataRow = ids.NewRow
                row("ID") = group.ID
                ids.Rows.Add(row)
            Next

            Return ids

        End Function

        ''' <summary>
        ''' Checks if adding a BEST credential to the list of groups will cause the lock
        ''' to exceed the capacity. Runs the check in a batch fashion by taking a list of groups.
        ''' </summary>
        ''' <param name="site">The site object of the site in question.</param>
        ''' <param name="credentialID">The ID of the BEST credential that will be pushed.</param>
        ''' <param name="groups">The list of groups to check if adding the credential causes overcap.</param>
        ''' <returns>A list of descriptions of the door groups whose locks will go over capacity.</returns>
        ''' <remarks></remarks>
        Public Shared Function PushingBestDoorOverCapGroups(ByVal site As Global.Valvivio.Site, ByVal credentialID As Guid, ByVal groups As List(Of Valvivio.Group)) As List(Of String)

            ' Returns an empty list when no group would go over capacity.
            Dim groupsOverCap As New List(Of String)
            ' The group IDs travel as a table-valued parameter, so any number of groups is checked
            ' in one round trip instead of one call per group.
            Dim groupIDs As DataTable = GetGroupIDsTable(groups)

            Dim storedProcName As String = "PushingBestDoorOverCapGroups"

            Using comm As DbCommand = GetNewCommand()
                comm.CommandText = storedProcName
                comm.CommandType = CommandType.StoredProcedure
                comm.Parameters.Add(Common.CreateParameterWithValue("@Site_ID", DbDataType.UniqueIdentifier, 16, site.ID))
                comm.Parameters.Add(Common.CreateParameterWithValue("@Credential_ID", DbDataType.UniqueIdentifier, 16, credentialID))
                comm.Parameters.Add(Common.CreateParameterWithValue("@MaxNumOfCreds", DbDataType.Int, 4, Global.Valvivio.BestDoor.MaxCredentialsPerLock))
                comm.Parameters.Add(Common.CreateParameterWithValue("@GroupIDs", DbDataType.Table, groupIDs))

                ' The connection is attached after the parameters are added. The Using that
                ' follows owns it, so it is disposed however the block ends.
                comm.Connection = GetNewConnection()

                Using conn As DbConnection = comm.Connection
                    comm.Connection.Open()
                    Using reader As DbDataReader = comm.ExecuteReader()
                        'reader will only have rows if certain groups will go over capacity
                        If reader.HasRows Then
                            While reader.Read
                                ' One line per over-capacity lock, in the order the procedure
                                ' returns them. For example, a group named North, a lock named
                                ' Lock 7 and 260 credentials give "(North) Lock 7: 260".
                                groupsOverCap.Add(String.Format("({0}) {1}: {2}", reader("DoorGroupName"), reader("LockName"), reader("CredentialsInLock")))
                            End While
                        End If
                    End Using
                    comm.Connection.Close()
                End Using
            End Using


            Return groupsOverCap

        End Function

        ''' <summary>
        ''' Calls SP to get the next BESTCard range Start
        ''' </summary>
        ''' <param name="site"></param>
        ''' <returns></returns>
        Public Shared Function GetNextBESTCardStart(ByVal site As Global.Valvivio.Site) As Integer
            ' Pass-through to the overload that takes a site ID.
            Return GetNextBESTCardStart(site.ID)
        End Function

        ''' <summary>
        ''' Returns 1 when the procedure returns no rows. If it returns several rows, the loop
        ''' leaves the value from the last row read. An exception from open or execute is not caught
        ''' and leaves the method.
        ''' </summary>
        Public Shared Function GetNextBESTCardStart(ByVal siteID As Guid) As Integer

            'default start at 1 in case SP fails or nothing is returned
            Dim nextBestCard As Integer = 1

            Using conn As DbConnection = GetNewConnection()
                Using comm As DbCommand = GetNewCommand("GetNextBESTCardStart", conn)
                    comm.CommandType = CommandType.StoredProcedure
                    comm.Parameters.Add(Common.CreateParameterWithValue("@SiteID", DbDataType.UniqueIdentifier, 16, siteID))

                    comm.Connection.Open()
                    Using reader As DbDataReader = comm.ExecuteReader()
                        If reader.HasRows Then
                            While reader.Read
                                ' A NULL NextCardRangeStart would make CInt throw, not fall back
                                ' to the default.
                                nextBestCard = CInt(reader("NextCardRangeStart"))
                            End While
                        End If
                    End Using
                    comm.Connection.Close()
                End Using
            End Using

            Return nextBestCard

        End Function

        ''' <summary>
        ''' Checks if any old guest ranges are going to overlap with the new BEST membership of the door.
        ''' </summary>
        ''' <param name="siteID">The ID of the site in question.</param>
        ''' <param name="doorGroup">The door group for which BEST doors will overlap.</param>
        ''' <param name="bestDoors">A list of BEST Doors to check if their guest ranges will overlap.</param>
        ''' <returns>An empty string if all is good, otherwise, a string of the problemed doors and conflicts</returns>
        Public Shared Function CheckGuestOverlap(ByVal siteID As Guid, ByVal doorGroup As Valvivio.BestDoorGroup, ByVal bestDoors As List(Of Valvivio.BestDoor), ByRef conflictCount As Integer) As String

            ' conflictCount is zeroed first, so the caller sees 0 if the procedure call below
            ' throws.
            Dim conflicts As New StringBuilder
            conflictCount = 0

            'Fill the data table that we will send to the SP
            Dim checkGuestRangeOverlapDataTable As DataTable = CreateCheckGuestRangeOverlapDataTable()
            For Each bd As Valvivio.BestDoor In bestDoors
                ' Only doors with guest operation enabled that are not common doors are sent. If
                ' none qualify, an empty table is still sent and any conflicts the procedure
                ' reports come from its own data.
                If (bd.EnableGuestOperation AndAlso Not bd.IsCommonDoor) Then
                    Dim row As DataRow = checkGuestRangeOverlapDataTable.NewRow
                    row(BestDoor.BESTGuestOverlapColumnName.BestDoorID.ToString) = bd.ID
                    row(BestDoor.BESTGuestOverlapColumnName.BestDoorGroup_ID.ToString) = bd.Parent.ID
                    row(BestDoor.BESTGuestOverlapColumnName.DoorName.ToString) = bd.Name
                    ' The door's GuestCardNumberStart is written to the FirstCardNumber column.
                    ' Stop values are derived from it when results are formatted.
                    row(BestDoor.BESTGuestOverlapColumnName.FirstCardNumber.ToString) = bd.GuestCardNumberStart
                    row(BestDoor.BESTGuestOverlapColumnName.GuestCardRange.ToString) = bd.GuestCardRange
                    checkGuestRangeOverlapDataTable.Rows.Add(row)
                End If
            Next

            'Execute the SP to get the results
            Dim checkGuestOverlapResults As New DataTable
            Using conn As DbConnection = GetNewConnection()
                Using comm As DbCommand = GetNewCommand("GetBESTGuestRangeConflicts", conn)
                    comm.CommandType = CommandType.StoredProcedure
                    comm.Parameters.Add(CreateParameterWithValue("@ProposedDoors", DbDataType.Table, checkGuestRangeOverlapDataTable))
                    comm.Parameters.Add(CreateParameterWithValue("@SiteID", DbDataType.UniqueIdentifier, 16, siteID))

                    ' The adapter opens the closed connection for the Fill and closes it again
                    ' afterwards. The Using blocks then dispose the command and connection.
                    Using da As DbDataAdapter = GetNewDataAdapter()
                        da.SelectCommand = comm
                        da.Fill(checkGuestOverlapResults)
                    End Using

                End Using
            End Using

            'Parse the results
            conflictCount = checkGuestOverlapResults.Rows.Count
            ' Each result row is one conflict. The count the caller gets is the number of rows,
            ' not the number of distinct doors.
            If conflictCount > 0 Then
                For Each row As DataRow In checkGuestOverlapResults.Rows
                    Dim rowString As New StringBuilder()

                    ' A door group not yet in the database can come back with an empty name. It is
                    ' replaced by doorGroup.Name only when the row's group ID matches the group
                    ' passed in; otherwise it stays empty.
                    Dim groupName As String = CStr(row(BestDoor.BESTGuestOverlapResultsColumnName.BestDoorGroupName.ToString))
                    'ensure group name is correct in case the group is not committed to the database
                    If String.IsNullOrEmpty(groupName) Then
                        If Equals(CType(row(BestDoor.BESTGuestOverlapResultsColumnName.BestDoorGroup_ID.ToString), Guid), doorGroup.ID) Then
                            groupName = doorGroup.Name
                        End If
                    End If

                    rowString.Append(Utils.GetResource("Problem") & ": ")
                    ' The Issue value from the procedure is used as a resource key, so each issue
                    ' code needs a matching resource entry.
                    rowString.AppendLine(Utils.GetResource(CStr(row(BestDoor.BESTGuestOverlapResultsColumnName.Issue.ToString))))
                    rowString.Append(Utils.GetResource("Name") & ": ")
                    rowString.AppendLine(String.Format("{0} [{1}]", row(BestDoor.BESTGuestOverlapResultsColumnName.DoorName.ToString), groupName))
                    rowString.Append(Utils.GetResource("GuestCardNumberStart") & ": ")
                    rowString.AppendLine(CStr(row(BestDoor.BESTGuestOverlapResultsColumnName.FirstCardNumber.ToString)))
                    rowString.Append(Utils.GetResource("GuestCardNumberStop") & ": ")
                    ' The last card in a range is start plus range minus one. For example, a start
                    ' of 100 with a range of 20 covers cards 100 through 119, so 119 is printed.
                    rowString.AppendLine(CStr(row(BestDoor.BESTGuestOverlapResultsColumnName.GuestCardRange.ToString) + _
                                         row(BestDoor.BESTGuestOverlapResultsColumnName.FirstCardNumber.ToString) - 1))

                    rowString.Append(Utils.GetResource("ConflictingDoorName") & ": ")
                    ' The conflicting door's group name is printed as returned. The empty-name
                    ' fallback above applies only to the door being checked.
                    rowString.AppendLine(String.Format("{0} [{1}]", row(BestDoor.BESTGuestOverlapResultsColumnName.ConflictDoorName.ToString), row(BestDoor.BESTGuestOverlapResultsColumnName.ConflictBestDoorGroupName.ToString)))
                    rowString.Append(Utils.GetResource("GuestCardNumberStart") & ": ")
                    rowString.AppendLine(CStr(row(BestDoor.BESTGuestOverlapResultsColumnName.ConflictFirstCardNumber.ToString)))
                    rowString.Append(Utils.GetResource("GuestCardNumberStop") & ": ")
                    rowString.AppendLine(CStr(row(BestDoor.BESTGuestOverlapResultsColumnName.ConflictGuestCardRange.ToString) + _
                                         row(BestDoor.BESTGuestOverlapResultsColumnName.ConflictFirstCardNumber.ToString) - 1))

                    ' rowString already ends with a line break, so AppendLine leaves a blank line
                    ' between conflicts.
                    conflicts.AppendLine(rowString.ToString)
                Next
            End If

            Return conflicts.ToString

        End Function

        ''' <summary>
        ''' Column names and types must match what CheckGuestOverlap writes into each row. The row
        ''' assignments use the same enum names.
        ''' </summary>
        Private Shared Function CreateCheckGuestRangeOverlapDataTable() As DataTable

            Dim checkGuestRangeOverlapDataTable As New DataTable()

            checkGuestRangeOverlapDataTable.Columns.Add(BestDoor.BESTGuestOverlapColumnName.BestDoorID.ToString, GetType(Guid))
            checkGuestRangeOverlapDataTable.Columns.Add(BestDoor.BESTGuestOverlapColumnName.BestDoorGroup_ID.ToString, GetType(Guid))
            checkGuestRangeOverlapDataTable.Columns.Add(BestDoor.BESTGuestOverlapColumnName.DoorName.ToString, GetType(String))
            checkGuestRangeOverlapDataTable.Columns.Add(BestDoor.BESTGuestOverlapColumnName.FirstCardNumber.ToString, GetType(Integer))
            checkGuestRangeOverlapDataTable.Columns.Add(BestDoor.BESTGuestOverlapColumnName.GuestCardRange.ToString, GetType(Integer))

            Return checkGuestRangeOverlapDataTable

        End Function

        Private Shared Function CreateBESTGuestRangeOverlapResultsTable() As DataTable

            Dim guestRangeOverlapTable As New DataTable()

            guestRangeOverlapTable.Columns.Add(BestDoor.BESTGuestOverlapResultsColumnName.BestDoorID.ToString, GetType(Guid))
            guestRangeOverlapTable.Columns.Add(BestDoor.BESTGuestOverlapResultsColumnName.BestDoorGroup_ID.ToString, GetType(Guid))
            guestRangeOverlapTable.Columns.Add(BestDoor.BESTGuestOverlapResultsColumnName.DoorName.ToString, GetType(String))
            guestRangeOverlapTable.Columns.Add(BestDoor.BESTGuestOverlapResultsColumnName.BestDoorGroupName.ToString, GetType(String))
            guestRangeOverlapTable.Columns.Add(BestDoor.BESTGuestOverlapResultsColumnName.FirstCardNumber.ToString, GetType(Integer))
            guestRangeOverlapTable.Columns.Add(BestDoor.BESTGuestOverlapResultsColumnName.GuestCardRange.ToString, GetType(Integer))
            guestRangeOverlapTable.Columns.Add(BestDoor.BESTGuestOverlapResultsColumnName.ConflictBestDoorID.ToString, GetType(Guid))
            guestRangeOverlapTable.Columns.Add(BestDoor.BESTGuestOverlapResultsColumnName.ConflictBestDoorGroup_ID.ToString, GetType(Guid))
            guestRangeOverlapTable.Columns.Add(BestDoor.BESTGuestOverlapResultsColumnName.ConflictDoorName.ToString, GetType(String))
            guestRangeOverlapTable.Columns.Add(BestDoor.BESTGuestOverlapResultsColumnName.ConflictBestDoorGroupName.ToString, GetType(String))
            guestRangeOverlapTable.Columns.Add(BestDoor.BESTGuestOverlapResultsColumnName.ConflictFirstCardNumber.ToString, GetType(Integer))
            guestRangeOverlapTable.Columns.Add(BestDoor.BESTGuestOverlapResultsColumnName.ConflictGuestCardRange.ToString, GetType(Integer))
            guestRangeOverlapTable.Columns.Add(BestDoor.BESTGuestOverlapResultsColumnName.SiteID.ToString, GetType(Guid))
            guestRangeOverlapTable.Columns.Add(BestDoor.BESTGuestOverlapResultsColumnName.Issue.ToString, GetType(String))

            Return guestRangeOverlapTable

        End Function

        ''' <summary>
        ''' Null arguments throw ArgumentException. An unreachable server, a schema that cannot be
        ''' loaded or a connection that will not open all return Nothing. Otherwise a filled table,
        ''' possibly with no rows, comes back, so callers must treat Nothing and an empty table
        ''' differently.
        ''' </summary>
        Friend Shared Function SearchRoomAvailability(ByVal principal As Global.Valvivio.ValvivioPrincipal,
                                                      ByVal dsc As DoorSearchCriteria) As DataTable

            If principal Is Nothing Then
                Throw New ArgumentException("Please provide a principal", "principal")
            End If

            If dsc Is Nothing Then
                Throw New ArgumentException("Please provide a search criteria", "dsc")
            End If

            ' If the server cannot be reached, return nothing
            If Not DatabaseState.CanConnect Then
                Return Nothing

                ' Refill the schema if it is not available
            ElseIf table.Columns.Count = 0 AndAlso Not Common.FillSchema(table) Then
                Return Nothing
            End If

            ' Get all of the best access information for a particular site.  This encompasses
            ' the best membership, lock type, chassis type, and the allocation of the cards 
            ' for each particular door.
            Dim doorInfoDataTable As New DataTable
            Dim sprocName As String = "GetBESTGuestRooms"
            ' The connection is opened once by Common.OpenConnection. Because it is already open,
            ' the adapter's Fill below uses it without closing it, and the Using closes it.
            Using c As DbConnection = Common.GetNewConnection()

                ' Check to see if we can open the connection
                If Not Common.OpenConnection(c) Then
                    Return Nothing
                End If

                ' Get all of the BEST door information
                Using comm As DbCommand = Common.GetNewCommand(sprocName, c)
                    comm.CommandType = CommandType.StoredProcedure

                    comm.Parameters.Add(Common.CreateParameter("@doorName",
                                                               DbDataType.NVarChar,
                                                               50))
                    ' An empty or missing filter is sent as DBNull rather than as an empty string.
                    ' String.Format("{0}", ...) leaves the text as it is.
                    comm.Parameters("@doorName").Value = If(Not String.IsNullOrEmpty(dsc.DoorName), String.Format("{0}", dsc.DoorName), DBNull.Value)

                    comm.Parameters.Add(Common.CreateParameter("@doorGroupName",
                                                              DbDataType.NVarChar,
                                                              50))
                    comm.Parameters("@doorGroupName").Value = If(Not String.IsNullOrEmpty(dsc.DoorGroupName), String.Format("{0}", dsc.DoorGroupName), DBNull.Value)

                    comm.Parameters.Add(Common.CreateParameter("@doorNotes",
                                                              DbDataType.NVarChar,
                                                              255))
                    comm.Parameters("@doorNotes").Value = If(Not String.IsNullOrEmpty(dsc.DoorNotes), String.Format("{0}", dsc.DoorNotes), DBNull.Value)

                    comm.Parameters.Add(Common.CreateParameter("@cardNumber",
                                                              DbDataType.NVarChar,
                                                              50))
                    comm.Parameters("@cardNumber").Value = If(Not String.IsNullOrEmpty(dsc.CardNumber), String.Format("{0}", dsc.CardNumber), DBNull.Value)


                    comm.Parameters.Add(Common.CreateParameter("@bestCardNumber",
                                                              DbDataType.Int,
                                                              4))
                    ' The card number is sent both as text and as an integer. Text that is not a
                    ' whole integer is sent as DBNull for the integer, leaving the text match.
                    Dim bestCardNumber As Integer
                    ' For example, "0042" is sent as text "0042" and as the integer 42. " 7 "
                    ' parses to 7, because TryParse allows surrounding whitespace. "12A" and
                    ' "99999999999" fail to parse, so only the text is sent.
                    comm.Parameters("@bestCardNumber").Value = If(Not String.IsNullOrEmpty(dsc.CardNumber) AndAlso Integer.TryParse(dsc.CardNumber, bestCardNumber), CObj(bestCardNumber), DBNull.Value)


                    comm.Parameters.Add(Common.CreateParameter("@personName",
                                                              DbDataType.NVarChar,
                                                              150))
                    comm.Parameters("@personName").Value = If(Not String.IsNullOrEmpty(dsc.PersonName), String.Format("{0}", dsc.PersonName), DBNull.Value)


                    comm.Parameters.Add(Common.CreateParameter("@ouccupationState",
                                                               DbDataType.Int,
                                                               4))
                    ' The occupation state is always sent as its integer value, whether or not
                    ' other filters are set.
                    comm.Parameters("@ouccupationState").Value = CInt(dsc.OccupationState)


                    comm.Parameters.Add(Common.CreateParameter("@siteID",
                                                               DbDataType.UniqueIdentifier,
                                                               16))
                    comm.Parameters("@siteID").Value = If(Equals(Guid.Empty, dsc.SiteID), DBNull.Value, dsc.SiteID)

                    Using da As DbDataAdapter = Common.GetNewDataAdapter(comm)

                        ' Columns come from whatever the procedure returns. This table is new and
                        ' separate from the shared door table.
                        da.Fill(doorInfoDataTable)

                    End Using
                End Using

            End Using

            Return doorInfoDataTable
        End Function

#End Region

    End Class

End Namespace
