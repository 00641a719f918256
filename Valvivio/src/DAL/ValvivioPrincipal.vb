' Keeps a shared, in-memory copy of the ValvivioPrincipal table in the dataset ds in step with the
' database, and sends local edits back through one shared data adapter. The shared constructor
' checks the database version, builds the adapter and loads the schema before any member runs,
' then watches RowChanged so loaded rows raise NewPrincipalFound. Read paths fill a schema-only
' clone on a short-lived connection and then merge it into ds while holding a lock on
' ds.Tables(tableName). Populate and RefreshPrincipal raise PrincipalDeletedFromDatabase for
' principals the database no longer returns or marks Deleted. When Connection.Open fails in these
' methods, the error is logged and DatabaseState.CanConnect is cleared, and several methods then
' return early with Nothing, False or no change.
Imports System.Data.Common
Imports System.Text
Imports System.Threading
Imports Valvivio.Enums

Namespace DAL
Friend Class ValvivioPrincipal
	''' <summary>
	''' Shared by Populate, which uses its select command, and Save, which uses its insert, update
	''' and delete commands. Its select command keeps a single connection, so Populate locks on that
	''' command while it sets the parameter, opens, fills and closes.
	''' </summary>
	Shared theAdapter As DbDataAdapter
	Private Shared tableName As String = "ValvivioPrincipal"
	''' <summary>
	''' Principal table with its schema loaded. Populate merges fresh rows into it and Row_Changed
	''' watches it. Methods reload its schema through FillSchema when it has no columns.
	''' </summary>
	Private Shared table As DataTable


	Friend Shared Event PrincipalDeletedFromDatabase(principalID As Guid)
	Friend Shared Event NewPrincipalFound(row As DataRow)
	''' <summary>
	''' The adapter's select SQL excludes this same GUID literal, so a change here must be matched
	''' in that query.
	''' </summary>
	Public Shared ReadOnly DefaultPrincipalID As New Guid("afcba8ca-6327-4e6b-b7a5-dc04c7df884b")

	''' <summary>
	''' Runs once, before the first use of any shared member. The version check comes first, then
	''' the adapter, then the schema. The RowChanged handler is attached last, so rows added while
	''' the schema loads reach no handler.
	''' </summary>
	Shared Sub New()
		CheckDatabaseVersion(Nothing, Nothing)
		theAdapter = CreatePrincipalDataAdapter()

		'load the principal table schema
		table = CreateTableAndFillSchema(tableName)
		AddHandler table.RowChanged, AddressOf Row_Changed
	End Sub

	''' <summary>
	''' Counts non-deleted rows with this Identity_Name. When the database is unreachable it returns
	''' False, which is the same answer as "no match".
	''' </summary>
	Friend Shared Function SIDAlreadyExists(id As String) As Boolean
		If Not DatabaseState.CanConnect Then Return False

		Dim result As Boolean = False
		Using Connection As DbConnection = GetNewConnectionNoSQLServerCheck()
			Using command As DbCommand = GetNewCommand("SELECT Count(*) FROM ValvivioPrincipal WHERE Identity_Name = @Identity_Name AND Deleted = 0", Connection)
				command.Parameters.Add(CreateParameterWithValue("@Identity_Name", DbDataType.NVarChar, 50, "Identity_Name", id))

				Try
					Connection.Open()
				Catch ex As Exception
					ErrorManagement.LogError(ex.ToString())
					DatabaseState.CanConnect = False
					Return False
				End Try

				Using reader As DbDataReader = command.ExecuteReader()
					' reader(0) is the COUNT value, so any value above zero means an existing
					' account already uses the name.
					If reader.Read() Then result = (reader(0) > 0)
				End Using
			End Using
		End Using
		Return result
	End Function

	''' <summary>
	''' Finds the active, non-deleted row for a login name and merges it into ds. It returns the row
	''' found by primary key in ds, not the row in the temporary clone, so callers receive the
	''' shared row.
	''' </summary>
	Friend Shared Function GetPrincipalRow(username As String) As DataRow
		If Not DatabaseState.CanConnect Then Return Nothing

		If table.Columns.Count = 0 AndAlso Not FillSchema(table) Then
			Return Nothing
		End If

		' Clone copies the schema only, so the fill leaves the shared table untouched until the
		' merge.
		Dim principalTable As DataTable = ds.Tables(tableName).Clone()
		Using Connection As DbConnection = GetNewConnectionNoSQLServerCheck()
			Try
				Connection.Open()
			Catch ex As Exception
				ErrorManagement.LogError(ex.ToString())
				DatabaseState.CanConnect = False
				Return Nothing
			End Try
			Using command As DbCommand = GetNewCommand("SELECT * FROM ValvivioPrincipal WHERE Identity_Name = @Identity_Name AND Deleted = 0 AND IsActive = 1", Connection)
				command.Parameters.Add(CreateParameterWithValue("@Identity_Name", DbDataType.NVarChar, 50, username))
				Using adapter As DbDataAdapter = GetNewDataAdapter(command)
					adapter.Fill(principalTable)
					If principalTable.Rows.Count > 0 Then
						SyncLock ds.Tables(tableName)
							ds.Merge(principalTable, False, MissingSchemaAction.Ignore)
						End SyncLock
					End If
				End Using
			End Using

			' (HMM-758) This call kills any running sessions since they can become stale
			'           This is when the user authentication has changed/been updated
			Try
				' sp_KillSessions runs on every call that opens the connection, whether or not a
				' row was found. Its errors are logged and swallowed, so the lookup result is
				' still returned.
				Using command As DbCommand = GetNewCommand("sp_KillSessions", Connection)
					command.CommandType = CommandType.StoredProcedure
					command.ExecuteNonQuery()
				End Using
			Catch ex As Exception
				ErrorManagement.LogError(ex.ToString())
			End Try
		End Using

		Return If(principalTable.Rows.Count > 0, ds.Tables(tableName).Rows.Find(principalTable.Rows(0)("ID")), Nothing)
	End Function

	''' <summary>
	''' Unlike the login-name lookup, this query ignores Deleted and IsActive. The row it builds
	''' with NewRow is never added to ds, so it stays detached.
	''' </summary>
	Private Shared Function GetPrincipalRow(id As Guid) As DataRow
		If Not DatabaseState.CanConnect Then Return Nothing

		Using Connection As DbConnection = GetNewConnectionNoSQLServerCheck()
			Using command As DbCommand = GetNewCommand("SELECT * FROM ValvivioPrincipal WHERE ID = @ID", Connection)
				command.Parameters.Add(CreateParameterWithValue("@ID", DbDataType.UniqueIdentifier, 16, id))

				Try
					Connection.Open()
				Catch ex As Exception
					ErrorManagement.LogError(ex.ToString())
					DatabaseState.CanConnect = False
					Return Nothing
				End Try

				Using reader As DbDataReader = command.ExecuteReader()
					If reader.Read() Then
						Dim row As DataRow = ds.Tables("ValvivioPrincipal").NewRow()
						' Values are copied by ordinal, so the order of SELECT * columns must
						' match the column order of the ds table.
						For i As Integer = 0 To reader.FieldCount - 1
							If reader(i) IsNot Nothing Then
								row(i) = reader(i)
							End If
						Next
						Return row
					Else
						Return Nothing
					End If

				End Using

			End Using

		End Using
	End Function

	''' <summary>
	''' Builds a display object from the detached row read by ID. It returns Nothing when no row is
	''' found or the database cannot be reached.
	''' </summary>
	Friend Shared Function GetPrincipalForDisplay(ID As Guid) As Valvivio.ValvivioPrincipal
		Dim principal As Valvivio.ValvivioPrincipal = Nothing

		Dim row As DataRow = GetPrincipalRow(ID)
		If row IsNot Nothing Then principal = New Valvivio.ValvivioPrincipal(row)

		Return principal
	End Function

	Private Shared Function CreatePrincipalDataAdapter() As DbDataAdapter
		Dim da As DbDataAdapter = GetNewDataAdapter()

		Dim selectCommand As DbCommand = GetNewCommand()
		Dim insertCommand As DbCommand = GetNewCommand()
		Dim updateCommand As DbCommand = GetNewCommand()
		Dim deleteCommand As DbCommand = GetNewCommand()

		' Lists accounts with no site assignment or sharing at least one site with
		' @ValvivioPrincipal_ID. Deleted accounts and DefaultPrincipalID are excluded. DISTINCT
		' collapses the one row per shared site that the join gives.
		selectCommand.CommandText = "SELECT DISTINCT ValvivioPrincipal.* " &
			"FROM ValvivioPrincipal LEFT JOIN ValvivioPrincipalSites ON ValvivioPrincipal.ID = ValvivioPrincipalSites.ValvivioPrincipal_ID " &
			"WHERE (ValvivioPrincipalSites.ValvivioPrincipal_ID IS NULL OR " &
			"ValvivioPrincipalSites.Site_ID IN " &
			"           (SELECT Site_ID FROM ValvivioPrincipalSites " &
			"            WHERE ValvivioPrincipalSites.ValvivioPrincipal_ID = @ValvivioPrincipal_ID)) AND " &
			"ValvivioPrincipal.Deleted = 0 AND " &
			"ValvivioPrincipal.ID <> 'afcba8ca-6327-4e6b-b7a5-dc04c7df884b' " &
			"ORDER BY ValvivioPrincipal.Surname, ValvivioPrincipal.GivenName, ValvivioPrincipal.Identity_Name "
		' This connection is created once, together with the adapter. Populate opens and closes it
		' around each fill instead of creating a new one.
		selectCommand.Connection = GetNewConnectionNoSQLServerCheck()
		selectCommand.Parameters.Add(CreateParameter("@ValvivioPrincipal_ID", DbDataType.UniqueIdentifier, 16, "ValvivioPrincipal_ID", DataRowVersion.Current, False, ParameterDirection.Input))
		da.SelectCommand = selectCommand

		insertCommand.CommandText = "InsertValvivioPrincipal"
		insertCommand.CommandType = CommandType.StoredProcedure
		' Each parameter is mapped to a source column with DataRowVersion.Current, so during
		' Update the adapter reads the row's present values.
		insertCommand.Parameters.Add(CreateParameter("@ID", DbDataType.UniqueIdentifier, 16, "ID", DataRowVersion.Current, False, ParameterDirection.Input))
		insertCommand.Parameters.Add(CreateParameter("@Identity_Name", DbDataType.NVarChar, 50, "Identity_Name", DataRowVersion.Current, False, ParameterDirection.Input))
		insertCommand.Parameters.Add(CreateParameter("@Identity_Type", DbDataType.Int, 4, "Identity_Type", DataRowVersion.Current, False, ParameterDirection.Input))
		insertCommand.Parameters.Add(CreateParameter("@GivenName", DbDataType.NVarChar, 50, "GivenName", DataRowVersion.Current, False, ParameterDirection.Input))
		insertCommand.Parameters.Add(CreateParameter("@Surname", DbDataType.NVarChar, 50, "Surname", DataRowVersion.Current, False, ParameterDirection.Input))
		insertCommand.Parameters.Add(CreateParameter("@IsActive", DbDataType.Bit, 1, "IsActive", DataRowVersion.Current, False, ParameterDirection.Input))
		insertCommand.Parameters.Add(CreateParameter("@Comments", DbDataType.NVarChar, 255, "Comments", DataRowVersion.Current, True, ParameterDirection.Input))
		insertCommand.Parameters.Add(CreateParameter("@Email", DbDataType.NVarChar, 50, "Email", DataRowVersion.Current, True, ParameterDirection.Input))
		insertCommand.Parameters.Add(CreateParameter("@Photo_ID", DbDataType.UniqueIdentifier, 16, "Photo_ID", DataRowVersion.Current, True, ParameterDirection.Input))
		insertCommand.Parameters.Add(CreateParameter("@SecurityLevel", DbDataType.Int, 4, "SecurityLevel", DataRowVersion.Current, False, ParameterDirection.Input))
		insertCommand.Parameters.Add(CreateParameter("@LastUpdate", DbDataType.DateTime, 8, "LastUpdate", DataRowVersion.Current, False, ParameterDirection.Input))
		insertCommand.Parameters.Add(CreateParameter("@LastUpdateBy", DbDataType.UniqueIdentifier, 16, "LastUpdateBy", DataRowVersion.Current, False, ParameterDirection.Input))
		da.InsertCommand = insertCommand

		updateCommand.CommandText = "UpdateValvivioPrincipal"
		updateCommand.CommandType = CommandType.StoredProcedure
		updateCommand.Parameters.Add(CreateParameter("@Identity_Name", DbDataType.NVarChar, 50, "Identity_Name", DataRowVersion.Current, False, ParameterDirection.Input))
		updateCommand.Parameters.Add(CreateParameter("@Identity_Type", DbDataType.Int, 4, "Identity_Type", DataRowVersion.Current, False, ParameterDirection.Input))
		updateCommand.Parameters.Add(CreateParameter("@GivenName", DbDataType.NVarChar, 50, "GivenName", DataRowVersion.Current, False, ParameterDirection.Input))
		updateCommand.Parameters.Add(CreateParameter("@Surname", DbDataType.NVarChar, 50, "Surname", DataRowVersion.Current, False, ParameterDirection.Input))
		updateCommand.Parameters.Add(CreateParameter("@IsActive", DbDataType.Bit, 1, "IsActive", DataRowVersion.Current, False, ParameterDirection.Input))
		updateCommand.Parameters.Add(CreateParameter("@Comments", DbDataType.NVarChar, 255, "Comments", DataRowVersion.Current, True, ParameterDirection.Input))
		updateCommand.Parameters.Add(CreateParameter("@Email", DbDataType.NVarChar, 50, "Email", DataRowVersion.Current, True, ParameterDirection.Input))
		updateCommand.Parameters.Add(CreateParameter("@Photo_ID", DbDataType.UniqueIdentifier, 16, "Photo_ID", DataRowVersion.Current, True, ParameterDirection.Input))
		updateCommand.Parameters.Add(CreateParameter("@SecurityLevel", DbDataType.Int, 4, "SecurityLevel", DataRowVersion.Current, False, ParameterDirection.Input))
		updateCommand.Parameters.Add(CreateParameter("@LastUpdate", DbDataType.DateTime, 8, "LastUpdate", DataRowVersion.Current, False, ParameterDirection.Input))
		updateCommand.Parameters.Add(CreateParameter("@LastUpdateBy", DbDataType.UniqueIdentifier, 16, "LastUpdateBy", DataRowVersion.Current, False, ParameterDirection.Input))
		updateCommand.Parameters.Add(CreateParameter("@Deleted", DbDataType.Bit, 1, "Deleted", DataRowVersion.Current, False, ParameterDirection.Input))
		' These two parameters read the Original version, so the procedure receives the ID and
		' RowVersion as the row was loaded, even if the current values have changed.
		updateCommand.Parameters.Add(CreateParameter("@Original_ID", DbDataType.UniqueIdentifier, 16, "ID", DataRowVersion.Original, True, ParameterDirection.Input))
		updateCommand.Parameters.Add(CreateParameter("@Original_RowVersion", DbDataType.Image, 8, "RowVersion", DataRowVersion.Original, True, ParameterDirection.Input))
		da.UpdateCommand = updateCommand

		' A delete marks the principal Deleted = 1 rather than removing it. It then removes its
		' role, site and working-site links, its images and image lookups, and its view-filter
		' links. View-filter IDs are copied into a temp table before the links are removed. This
		' lets filters left with no principal at all, and their transaction-settings links, be
		' found and deleted afterwards.
		deleteCommand.CommandText =
			"Update ValvivioPrincipal Set Deleted=1 WHERE ID = @Original_ID; " &
				"Delete From [ValvivioPrincipalRoles] Where [ValvivioPrincipal_ID] = @Original_ID;" &
				"Delete From [ValvivioPrincipalSites] Where [ValvivioPrincipal_ID] = @Original_ID;" &
				"Delete From [ValvivioPrincipalWorkingSites] Where [ValvivioPrincipal_ID] = @Original_ID;" &
				"Delete From [ValvivioImage] Where [ID] in (Select ValvivioImage_ID From ImageLookup Where ImageLookup.[ObjectID]= @Original_ID)" &
				"Delete From [ImageLookup] Where [ObjectID] = @Original_ID;" &
				"Create Table #tempViewFilters(id uniqueidentifier not null); Insert Into #tempViewFilters Select [ViewFilter_ID] From [ViewFilterPrincipals] Where [ValvivioPrincipal_ID] = @Original_ID;" &
				"Delete From [ViewFilterPrincipals] Where [ValvivioPrincipal_ID] = @Original_ID; " &
				"Delete From [TransactionSettingsViewFilters] " &
				"    From [TransactionSettingsViewFilters] " &
				"Join ViewFilter on TransactionSettingsViewFilters.ViewFilter_ID=viewfilter.ID Where Not exists(select 1 from [ViewFilterPrincipals] Where [ViewFilterPrincipals].[ViewFilter_ID] = [ViewFilter].ID) " &
				"      And [ViewFilter].ID in (select * from #tempViewFilters); " &
				"Delete From [ViewFilter] Where Not exists(select 1 from [ViewFilterPrincipals] Where [ViewFilterPrincipals].[ViewFilter_ID] = [ViewFilter].ID) " &
				"     And [ViewFilter].ID in (select * from #tempViewFilters);" &
				"Drop table #tempViewFilters;"
		deleteCommand.Parameters.Add(CreateParameter("@Original_ID", DbDataType.UniqueIdentifier, 16, "ID", DataRowVersion.Original, False, ParameterDirection.Input))
		deleteCommand.Parameters.Add(CreateParameter("@Original_RowVersion", DbDataType.Image, 8, "RowVersion", DataRowVersion.Original, False, ParameterDirection.Input))
		da.DeleteCommand = deleteCommand

		Return da
	End Function

	''' <summary>
	''' Reloads every non-deleted principal that principalID can see: those with no site, or sharing
	''' a site with it. These rows are merged into the table. With preserveChanges, pending local
	''' edits survive the reload.
	''' </summary>
	Public Shared Sub Populate(principalID As Guid, preserveChanges As Boolean)

		If Not DatabaseState.CanConnect Then Exit Sub

		'Make sure the schema is loaded
		If table.Columns.Count = 0 AndAlso Not FillSchema(table) Then Exit Sub

		Dim principalTable As DataTable = ds.Tables(tableName).Clone()

		SyncLock theAdapter.SelectCommand
			If Not OpenConnection(theAdapter.SelectCommand.Connection) Then Return

			theAdapter.SelectCommand.Parameters("@ValvivioPrincipal_ID").Value = principalID
			Try
				theAdapter.Fill(principalTable)
			Catch ex As Exception
				ErrorManagement.LogError(ex.ToString())
				Return
			Finally
				theAdapter.SelectCommand.Connection.Close()
			End Try
		End SyncLock

		Dim changes As DataTable
		Dim changeBuilder As StringBuilder
		' Locally changed rows that fall outside the visible set are re-read by ID, so their
		' database state is merged as well. The ID is read with the version Common.LoadedVersion
		' picks for each row.
		If preserveChanges Then
			changes = ds.Tables(tableName).GetChanges()
			If changes IsNot Nothing Then
				changeBuilder = New StringBuilder()
				For Each changedRow As DataRow In changes.Rows
					If principalTable.Rows.Find(changedRow("ID", Common.LoadedVersion(changedRow))) Is Nothing Then
						' Builds a quoted, comma-separated ID list. For example, two rows give
						' "'g1','g2',", and the Remove call below trims the trailing comma to
						' "'g1','g2'".
						changeBuilder.Append(String.Format("'{0}',", CType(changedRow("ID", Common.LoadedVersion(changedRow)), Guid).ToString()))
					End If
				Next

				If changeBuilder.Length > 0 Then
					changeBuilder.Remove(changeBuilder.Length - 1, 1)
					Using connection As DbConnection = GetNewConnection()
						Using command As DbCommand = GetNewCommand(String.Format("SELECT * FROM ValvivioPrincipal WHERE ID IN ({0})", changeBuilder.ToString), connection)
							Using adapter As DbDataAdapter = GetNewDataAdapter(command)

								Try
									connection.Open()
								Catch ex As Exception
									ErrorManagement.LogError(ex.ToString())
									DatabaseState.CanConnect = False
									Return
								End Try

								adapter.Fill(principalTable)
							End Using
						End Using
					End Using
				End If
			End If
		End If

		' Each live local row that is missing from the fetched set, or fetched with Deleted set,
		' raises PrincipalDeletedFromDatabase. The local row itself is left in place here.
		SyncLock ds.Tables(tableName)
		For Each row As DataRow In ds.Tables(tableName).Rows
			If row.RowState = DataRowState.Deleted Then Continue For

			Dim changedRow As DataRow = principalTable.Rows.Find(row("ID"))
			If changedRow Is Nothing OrElse CBool(changedRow("Deleted")) Then
				RaiseEvent PrincipalDeletedFromDatabase(CType(row("ID"), Guid))
			End If
		Next
		End SyncLock

		' Pending local changes are first merged with the fresh rows using the caller's flag, then
		' copied back over the fetched rows. This way the final overwrite merge carries the edits
		' when preserveChanges is True, and the database values when it is False.
		Dim userChanges As DataTable = table.GetChanges
		If userChanges IsNot Nothing Then
			userChanges.Merge(principalTable, preserveChanges)
			principalTable.Merge(userChanges, False)
		End If

		SyncLock ds.Tables(tableName)
			table.Merge(principalTable, False, MissingSchemaAction.Ignore)
		End SyncLock
	End Sub

	''' <summary>
	''' Reloads one principal. It returns False when the database is unreachable or the principal is
	''' marked Deleted, and True otherwise, including when the database has no row for the ID.
	''' </summary>
	Public Shared Function RefreshPrincipal(principalID As Guid, preserveChanges As Boolean) As Boolean
		If Not DatabaseState.CanConnect Then Return False

		If table.Columns.Count = 0 AndAlso Not FillSchema(table) Then
			Return False
		End If

		Dim principalTable As DataTable = ds.Tables(tableName).Clone()
		Using Connection As DbConnection = GetNewConnection()
			Try
				Connection.Open()
			Catch ex As Exception
				ErrorManagement.LogError(ex.ToString())
				DatabaseState.CanConnect = False
				Return False
			End Try
			Using command As DbCommand = GetNewCommand("SELECT * FROM ValvivioPrincipal WHERE ID = @ID ", Connection)
				command.Parameters.Add(CreateParameterWithValue("@ID", DbDataType.UniqueIdentifier, 16, "ID", principalID))
				Using adapter As DbDataAdapter = GetNewDataAdapter(command)
					adapter.Fill(principalTable)
				End Using
			End Using
		End Using

		Dim changedRow As DataRow = principalTable.Rows.Find(principalID)
		' A principal deleted in the database is removed from the local table outright rather than
		' marked. Removing it means Save will not later send it as a delete. The method returns
		' False even when no local copy existed.
		If changedRow IsNot Nothing AndAlso changedRow("Deleted") = True Then
			Dim userRow As DataRow = table.Rows.Find(principalID)
			If userRow IsNot Nothing Then
				RaiseEvent PrincipalDeletedFromDatabase(principalID)
				SyncLock ds.Tables(tableName)
				table.Rows.Remove(userRow)
				End SyncLock
			End If
			Return False
		End If

		'compare the two tables
		Dim matchedChangedRows As New List(Of DataRow)
		' Where (True) keeps every fetched row, so this is a mutable copy that the loop below can
		' split.
		Dim rowsForMerge As New List(Of DataRow)(From r As DataRow In principalTable Where (True))

		For Each row As DataRow In rowsForMerge.ToArray()
			Dim originalRow As DataRow = ds.Tables(tableName).Rows.Find(row("ID"))
			' Example with preserveChanges True: if the local row is Unchanged, the fetched row is
			' merged with False and overwrites it, since there is nothing to keep. If the local
			' row is Modified, the fetched row stays in rowsForMerge and is merged with True,
			' keeping the edits. With preserveChanges False, every fetched row goes through
			' rowsForMerge with False.
			If originalRow IsNot Nothing AndAlso (preserveChanges And originalRow.RowState = DataRowState.Unchanged) Then
				matchedChangedRows.Add(row)
				rowsForMerge.Remove(row)
			End If
		Next

		SyncLock ds.Tables(tableName)
			If preserveChanges And matchedChangedRows.Count > 0 Then
				ds.Merge(matchedChangedRows.ToArray(), False, MissingSchemaAction.Ignore)
			End If

			If rowsForMerge.Count > 0 Then
				ds.Merge(rowsForMerge.ToArray(), preserveChanges, MissingSchemaAction.Ignore)
			End If
		End SyncLock
		Return True
	End Function

	''' <summary>
	''' Without the ActiveDirectory licence only UserDefined accounts are listed. The current user
	''' is always left out, so Thread.CurrentPrincipal must be a Valvivio.ValvivioPrincipal or the
	''' cast throws. The query is lazy and reads the table each time it is enumerated.
	''' </summary>
	Public Shared Function GetPrincipals(principalID As Guid) As IEnumerable(Of Valvivio.ValvivioPrincipal)
		Dim hasADPackage As Boolean = SoftwareRegistration.IsLicensedFor(LicenseType.ActiveDirectory)

		' preserveChanges is False, so database values replace pending local edits before the list
		' is built.
		Populate(principalID, False)
		Return (From row As DataRow In ds.Tables(tableName) Where (CType(row("ID"), Guid) <> CType(Thread.CurrentPrincipal, Valvivio.ValvivioPrincipal).ID) AndAlso (hasADPackage Or (Not hasADPackage And row("Identity_Type") = IdentityType.Valvivio))).Select(Function(row) (New Valvivio.ValvivioPrincipal(row)))
	End Function

	Public Shared Function Create() As DataRow
		Return CreateRow(tableName)
	End Function

	''' <summary>
	''' row.Delete only marks an attached row. The database work happens when the row is passed to
	''' Save, where the delete command marks the principal Deleted and clears its related rows.
	''' </summary>
	Public Shared Sub Delete(row As DataRow)
		row.Delete()
	End Sub

	Public Shared Sub Save(row As DataRow, transaction As DbTransaction)

		' A brand-new detached row has no Original version, so it is added to the shared table
		' first, letting the adapter insert it. A detached row that holds an Original version is
		' not re-added.
		If row.RowState = DataRowState.Detached AndAlso Not row.HasVersion(DataRowVersion.Original) Then
			ds.Tables(tableName).Rows.Add(row)
		End If
		Common.Save(row, theAdapter, transaction)
	End Sub

	''' <summary>
	''' Checks the cached table first, comparing the boxed Guid with Object.Equals. It falls back to
	''' the database by ID, and that lookup also returns deleted or inactive principals.
	''' </summary>
	Public Shared Function GetPrincipal(principalID As Guid) As Valvivio.ValvivioPrincipal
		Dim userPrincipal As Valvivio.ValvivioPrincipal = (From r As DataRow In ds.Tables(tableName) Where (Object.Equals(r("ID"), principalID))).Select(Function(row) (New Valvivio.ValvivioPrincipal(row))).ElementAtOrDefault(0)
		If userPrincipal Is Nothing Then
			userPrincipal = GetPrincipalForDisplay(principalID)
		End If

		Return userPrincipal
	End Function

	Friend Shared Function GetMaxRowVersion() As Long
		Return Common.GetMaxRowVersion(tableName)
	End Function

	''' <summary>
	''' Only an added row that is already Unchanged raises NewPrincipalFound. A row added through
	''' Rows.Add, as Save does for new rows, is in the Added state and raises nothing.
	''' </summary>
	Private Shared Sub Row_Changed(sender As Object, e As DataRowChangeEventArgs)
		Select Case e.Action
			Case DataRowAction.Add
				If e.Row.RowState = DataRowState.Unchanged Then RaiseEvent NewPrincipalFound(e.Row)
		End Select
	End Sub

	''' <summary>
	''' Checks the [Deleted] column in the database for the principal being updated
	''' </summary>
	''' <param name="id">Principal ID</param>
	''' <returns>TRUE = principal has been deleted</returns>
	Friend Shared Function PrincipalHasBeenDeleted(id As Guid) As Boolean
		Using Connection As DbConnection = GetNewConnection()
			Using command As DbCommand = GetNewCommand("SELECT [Deleted] FROM [ValvivioPrincipal] WHERE [ID] = @ID", Connection)
				command.Parameters.Add(CreateParameterWithValue("@ID", DbDataType.UniqueIdentifier, 16, "ID", id))
				Try
					Connection.Open()
				Catch ex As Exception
					ErrorManagement.LogError(ex.ToString())
					DatabaseState.CanConnect = False
					' If the database cannot be reached, the principal is reported as not deleted.
					Return False
				End Try

				' CloseConnection closes the connection when the reader is disposed, and SingleRow
				' reads at most one row.
				Using reader As DbDataReader = command.ExecuteReader(CommandBehavior.SingleRow Or CommandBehavior.CloseConnection)

					If reader.Read() Then
						Return CBool(reader("Deleted"))
					Else
						' An ID with no row in the database also counts as not deleted.
						Return False
					End If
				End Using
			End Using
		End Using
	End Function

	Public Shared Function PrincipalSoftwareConnectionsCount(identityName As String) As Integer
		' Searches only the locally cached table. A null name becomes an empty string, and quotes
		' are doubled for the filter expression, so O'Brien becomes 'O''Brien'. It returns 0 when
		' the name is not cached.
		Dim rows As DataRow() = table.Select(String.Format("Identity_Name='{0}'", If(identityName, "").Replace("'", "''")))
		If rows.Count > 0 Then
			Return SoftwareConnections.PrincipalSoftwareConnectionsCount(CType(rows(0)("ID"), Guid))
		End If
		Return 0
	End Function

	Public Shared Function InSiteNotSeenByUser(principalID As Guid) As Boolean
		'The only reason we ever need to call this method is to check if the principal we're working with has been assigned to a site that is
		' not also assigned to our current/logged-on principal so that we can make that site visible

		Dim result As Boolean = True 'assume all is good not to cause any issues
		' The left join pairs each site of the principal with the current user's row for the same
		' site. Rows where KPS.Site_ID is null are sites the user lacks. For example, if the
		' principal has sites A and B and the user has only A, site B is returned and the result
		' stays True.
		Dim sql = "SELECT KS.Site_ID " &
				  "FROM ValvivioPrincipalSites KS " &
				  "LEFT JOIN ValvivioPrincipalSites KPS ON KS.Site_ID = KPS.Site_ID AND KPS.ValvivioPrincipal_ID = @CurrentPrincipal_ID " &
				  "WHERE KS.ValvivioPrincipal_ID = @Principal_ID " &
				  "AND KPS.Site_ID IS NULL"
		Using Connection As DbConnection = GetNewConnection()
			Using command As DbCommand = GetNewCommand(sql, Connection)
				If Not OpenConnection(Connection) Then
					Return True 'assume all is good not to cause any issues
				End If

				command.Parameters.Add(CreateParameterWithValue("@Principal_ID", DbDataType.UniqueIdentifier, principalID))
				command.Parameters.Add(CreateParameterWithValue("@CurrentPrincipal_ID", DbDataType.UniqueIdentifier, CType(Thread.CurrentPrincipal, Valvivio.ValvivioPrincipal).ID))

				Using reader As DbDataReader = command.ExecuteReader()
					' No unmatched site, which also covers a principal with no sites, gives False.
					If Not reader.HasRows Then result = False

				End Using
			End Using
		End Using
		Return result
	End Function

End Class
End Namespace
