' Loads, searches and changes people: it builds the data adapters for the Person table, fills
' person rows into the Person table of ds, and runs batched SQL for searches, bulk deletes, site
' enrolment changes and activation. Populate and PopulateMissingPeople fetch rows into a cloned
' table and pass them to MergePeopleIntoDataSet. That method removes deleted people, decides
' whether pending local edits survive, merges under a lock on the live table and raises
' PersonModified for rows whose RowVersion changed. RefreshPerson merges a single fetched row
' itself. Row-level writes go through Save and Delete on the shared adapter made once by
' CreatePersonDataAdapter. The bulk methods each assemble one multi-statement batch that also
' writes SystemTransaction audit rows, run on the caller's transaction or, in
' BulkActivateDeactivate, on a transaction of their own.
Imports System.Threading
Imports Valvivio.Enums
Imports Valvivio.Extensions
Imports System.Data
Imports System.Data.Common
Imports System.Data.SqlClient
Imports System.Text
Namespace DAL
Friend Class Person

#Region "Events"
  ''' <summary>
  ''' PersonDeleted is raised by RefreshPerson and MergePeopleIntoDataSet before the row is taken
  ''' out of the in-memory table, so a handler can still find the person's row while it runs.
  ''' </summary>
  Public Delegate Sub PersonDeletedEventHandler(ByVal id As Guid, ByVal e As EventArgs)
  Public Shared Event PersonDeleted As PersonDeletedEventHandler
  ''' <summary>
  ''' PersonAdded is raised only from Row_Changed; despite the parameter name, handlers receive the
  ''' added DataRow itself rather than its ID.
  ''' </summary>
  Public Delegate Sub PersonAddedEventHandler(ByVal id As DataRow, ByVal e As EventArgs)
  Public Shared Event PersonAdded As PersonAddedEventHandler
  Public Delegate Sub ModifiedPersonRemovedEventHandler(ByVal row As DataRow)
  Public Shared Event ModifiedPersonRemoved As ModifiedPersonRemovedEventHandler
  Public Delegate Sub ModifiedPersonRemovedIDEventHandler(ByVal ID As Guid)
  Public Shared Event ModifiedPersonRemovedID As ModifiedPersonRemovedIDEventHandler
  ''' <summary>
  ''' Raised once per person by the RowVersion comparison at the end of MergePeopleIntoDataSet,
  ''' carrying the ID read from the pre-merge copy of the row.
  ''' </summary>
  Public Delegate Sub PersonModifiedEventHandler(ByVal id As Guid)
  Public Shared Event PersonModified As PersonModifiedEventHandler
#End Region

#Region "Fields"

  ''' <summary>
  ''' Shared field initializers run in declaration order before the Shared Sub New body, so both
  ''' adapters and the table exist by the time the RowChanged handler is attached.
  ''' </summary>
  Private Shared peopleByVisitDataAdapter As DbDataAdapter = CreatePeopleByVisitDataAdapter()

  Private Shared tableName As String = "Person"

  Private Shared theAdapter As DbDataAdapter = CreatePersonDataAdapter()

  ''' <summary>
  ''' tableName must stay declared above this field: shared initializers run top to bottom, and if
  ''' this line ran first it would pass Nothing to CreateTableAndFillSchema.
  ''' </summary>
  Private Shared table As DataTable = Common.CreateTableAndFillSchema(Person.tableName)

  ''' <summary>
  ''' The handler is attached to the Person table found in ds under tableName; that table must
  ''' already exist when the class is first touched, because the name indexer of a
  ''' DataTableCollection returns Nothing for an unknown name and AddHandler would then fail.
  ''' </summary>
  Shared Sub New()
    AddHandler ds.Tables(tableName).RowChanged, AddressOf Row_Changed
  End Sub
#End Region

#Region "Methods"

  ''' <summary>
  ''' Creates the data adapter that takes care of the commands that interact with the person table.
  ''' </summary>
  ''' <returns>A dbDataAdapter object with the select, insert, update and delete commands for the Person table.</returns>
  Private Shared Function CreatePersonDataAdapter() As DbDataAdapter
    ' This adapter is built once and kept in theAdapter, which Save, Delete and SaveVisitor share;
    ' only Save with a directTable builds a separate one through this same function.
    Dim adapter As DbDataAdapter = GetNewDataAdapter()
    Dim selCommand As DbCommand = GetNewCommand()
    Dim insCommand As DbCommand = GetNewCommand()
    Dim updCommand As DbCommand = GetNewCommand()
    Dim delCommand As DbCommand = GetNewCommand()

    'Select command
    selCommand.CommandText = "SELECT DISTINCT Person.* " & _
                             "FROM Person " & _
                             "LEFT JOIN PersonSettingsBySite PSS ON Person.ID = PSS.Person_ID " & _
                             "LEFT JOIN ValvivioPrincipalWorkingSites KPS ON PSS.Site_ID = KPS.Site_ID " & _
                             "WHERE ((KPS.ValvivioPrincipal_ID = @ValvivioPrincipal_ID AND KPS.Session_ID = @Session_ID) " & _
                                    "OR PSS.Person_ID IS NULL) AND Deleted = 0 " & _
                             "ORDER BY Person.Surname, Person.GivenName"
    ' The select above returns non-deleted people who either have no PersonSettingsBySite row at
    ' all or are enrolled in a site listed for this principal and session. The LEFT JOINs keep
    ' unenrolled people, whose PSS.Person_ID is NULL. DISTINCT collapses the repeats that a person
    ' enrolled in several matching sites would otherwise produce.
    selCommand.Connection = GetNewConnection()
    ' Fill does not read SourceColumn, so these two parameters get no value from any row; their
    ' Value has to be assigned before the select runs.
    selCommand.Parameters.Add(CreateParameter("@ValvivioPrincipal_ID", DbDataType.UniqueIdentifier, 16, "ValvivioPrincipal_ID", DataRowVersion.Current, False, ParameterDirection.Input))
    selCommand.Parameters.Add(CreateParameter("@Session_ID", DbDataType.UniqueIdentifier, 16, "Session_ID", DataRowVersion.Current, False, ParameterDirection.Input))
    adapter.SelectCommand = selCommand

    'Insert command
    insCommand.CommandText = "InsertPerson"
    ' The insert procedure receives every value from the row's Current version, including ID, so
    ' the row must already carry its GUID (CreateDirect assigns one). Only MiddleName, Comment and
    ' Email are created as nullable.
    insCommand.CommandType = CommandType.StoredProcedure
    insCommand.Parameters.Add(CreateParameter("@ID", DbDataType.UniqueIdentifier, 16, "ID", DataRowVersion.Current, False, ParameterDirection.Input))
    insCommand.Parameters.Add(CreateParameter("@GivenName", DbDataType.NVarChar, 50, "GivenName", DataRowVersion.Current, False, ParameterDirection.Input))
    insCommand.Parameters.Add(CreateParameter("@MiddleName", DbDataType.NVarChar, 50, "MiddleName", DataRowVersion.Current, True, ParameterDirection.Input))
    insCommand.Parameters.Add(CreateParameter("@Surname", DbDataType.NVarChar, 50, "Surname", DataRowVersion.Current, False, ParameterDirection.Input))
    insCommand.Parameters.Add(CreateParameter("@PersonType_ID", DbDataType.UniqueIdentifier, 16, "PersonType_ID", DataRowVersion.Current, False, ParameterDirection.Input))
    insCommand.Parameters.Add(CreateParameter("@Accessibility", DbDataType.Bit, 1, "Accessibility", DataRowVersion.Current, False, ParameterDirection.Input))
    insCommand.Parameters.Add(CreateParameter("@IsActive", DbDataType.Bit, 1, "IsActive", DataRowVersion.Current, False, ParameterDirection.Input))
    ' Comment is sent as an Image parameter with size 0, so the length comes from the value rather
    ' than a fixed limit.
    insCommand.Parameters.Add(CreateParameter("@Comment", DbDataType.Image, 0, "Comment", DataRowVersion.Current, True, ParameterDirection.Input))
    insCommand.Parameters.Add(CreateParameter("@Email", DbDataType.NVarChar, 255, "Email", DataRowVersion.Current, True, ParameterDirection.Input))
    insCommand.Parameters.Add(CreateParameter("@SID", DbDataType.NVarChar, 50, "SID", DataRowVersion.Current, False, ParameterDirection.Input))
    insCommand.Parameters.Add(CreateParameter("@ADLinked", DbDataType.Bit, 1, "ADLinked", DataRowVersion.Current, False, ParameterDirection.Input))
    insCommand.Parameters.Add(CreateParameter("@CustomID", DbDataType.NVarChar, 255, "CustomID", DataRowVersion.Current, False, ParameterDirection.Input))
    insCommand.Parameters.Add(CreateParameter("@SecurityLevel", DbDataType.Int, 4, "SecurityLevel", DataRowVersion.Current, False, ParameterDirection.Input))
    insCommand.Parameters.Add(CreateParameter("@LastUpdate", DbDataType.DateTime, 8, "LastUpdate", DataRowVersion.Current, False, ParameterDirection.Input))
    insCommand.Parameters.Add(CreateParameter("@LastUpdateBy", DbDataType.UniqueIdentifier, 16, "LastUpdateBy", DataRowVersion.Current, False, ParameterDirection.Input))
    adapter.InsertCommand = insCommand


    'Update command
    updCommand.CommandText = "UpdatePerson"
    updCommand.CommandType = CommandType.StoredProcedure
    ' ID appears only as @Original_ID below, never as a current value, so changing a row's ID in
    ' memory is not written by the update procedure.
    updCommand.Parameters.Add(CreateParameter("@GivenName", DbDataType.NVarChar, 50, "GivenName", DataRowVersion.Current, False, ParameterDirection.Input))
    updCommand.Parameters.Add(CreateParameter("@MiddleName", DbDataType.NVarChar, 50, "MiddleName", DataRowVersion.Current, True, ParameterDirection.Input))
    updCommand.Parameters.Add(CreateParameter("@Surname", DbDataType.NVarChar, 50, "Surname", DataRowVersion.Current, False, ParameterDirection.Input))
    updCommand.Parameters.Add(CreateParameter("@PersonType_ID", DbDataType.UniqueIdentifier, 16, "PersonType_ID", DataRowVersion.Current, False, ParameterDirection.Input))
    updCommand.Parameters.Add(CreateParameter("@Accessibility", DbDataType.Bit, 1, "Accessibility", DataRowVersion.Current, False, ParameterDirection.Input))
    updCommand.Parameters.Add(CreateParameter("@IsActive", DbDataType.Bit, 1, "IsActive", DataRowVersion.Current, False, ParameterDirection.Input))
    updCommand.Parameters.Add(CreateParameter("@Comment", DbDataType.Image, 0, "Comment", DataRowVersion.Current, True, ParameterDirection.Input))
    updCommand.Parameters.Add(CreateParameter("@Email", DbDataType.NVarChar, 255, "Email", DataRowVersion.Current, True, ParameterDirection.Input))
    updCommand.Parameters.Add(CreateParameter("@SID", DbDataType.NVarChar, 50, "SID", DataRowVersion.Current, False, ParameterDirection.Input))
    updCommand.Parameters.Add(CreateParameter("@ADLinked", DbDataType.Bit, 1, "ADLinked", DataRowVersion.Current, False, ParameterDirection.Input))
    updCommand.Parameters.Add(CreateParameter("@CustomID", DbDataType.NVarChar, 255, "CustomID", DataRowVersion.Current, False, ParameterDirection.Input))
    updCommand.Parameters.Add(CreateParameter("@SecurityLevel", DbDataType.Int, 4, "SecurityLevel", DataRowVersion.Current, False, ParameterDirection.Input))
    updCommand.Parameters.Add(CreateParameter("@LastUpdate", DbDataType.DateTime, 8, "LastUpdate", DataRowVersion.Current, False, ParameterDirection.Input))
    updCommand.Parameters.Add(CreateParameter("@LastUpdateBy", DbDataType.UniqueIdentifier, 16, "LastUpdateBy", DataRowVersion.Current, False, ParameterDirection.Input))
    updCommand.Parameters.Add(CreateParameter("@Deleted", DbDataType.Bit, 1, "Deleted", DataRowVersion.Current, False, ParameterDirection.Input))
    ' Both parameters read the Original version: the procedure gets the ID as it was loaded and
    ' the RowVersion that the edit started from. RowVersion is never sent as a current value.
    updCommand.Parameters.Add(CreateParameter("@Original_ID", DbDataType.UniqueIdentifier, 16, "ID", DataRowVersion.Original, False, ParameterDirection.Input))
    updCommand.Parameters.Add(CreateParameter("@Original_RowVersion", DbDataType.Image, 8, "RowVersion", DataRowVersion.Original, False, ParameterDirection.Input))
    adapter.UpdateCommand = updCommand

    'Delete command
    delCommand.CommandText = "sp_deletePerson"
    ' A row in the Deleted state only has an Original version, which is why @personID reads
    ' Original; reading Current on such a row throws DeletedRowInaccessibleException.
    delCommand.CommandType = CommandType.StoredProcedure
    ' CommandTimeout is in seconds, so the delete procedure may run for up to five minutes before
    ' the command gives up.
    delCommand.CommandTimeout = 300
    delCommand.Parameters.Add(CreateParameter("@personID", DbDataType.UniqueIdentifier, 16, "ID", DataRowVersion.Original, False, ParameterDirection.Input))
    ' These two parameters have no source column, so the adapter cannot fill them from the row;
    ' Delete assigns them just before each delete runs.
    delCommand.Parameters.Add(CreateParameter("@principalID", DbDataType.UniqueIdentifier, 16))
    delCommand.Parameters.Add(CreateParameter("@workStation", DbDataType.NVarChar, 255))
    adapter.DeleteCommand = delCommand

    Return adapter

  End Function

  ''' <summary>
  ''' Creates the data adapter that takes care of getting the people linked to a visit.
  ''' </summary>
  ''' <returns>A dbDataAdapter object.</returns>
  Private Shared Function CreatePeopleByVisitDataAdapter() As DbDataAdapter
    ' Unlike the main select, this query has no Deleted filter, so deleted people linked to the
    ' visit come back too; Populate moves them into a separate table.
    Dim adapter As DbDataAdapter = GetNewDataAdapter
    Dim selCommand As DbCommand = GetNewCommand

    selCommand.CommandText = "SELECT Person.* " & _
                             "FROM   Person " & _
                                   "JOIN   PeopleByVisit " & _
                                            "ON Person.ID = PeopleByVisit.Person_ID " & _
                             "WHERE  PeopleByVisit.Visit_ID = @Visit_ID " & _
                             "ORDER BY Person.Surname, Person.GivenName"
    ' The connection is kept on the command and reused; Populate opens and closes it around each
    ' Fill while holding a lock on the command.
    selCommand.Connection = GetNewConnection
    selCommand.Parameters.Add(CreateParameter("@Visit_ID", DbDataType.UniqueIdentifier, 16, "Visit_ID", DataRowVersion.Current, False, ParameterDirection.Input))
    adapter.SelectCommand = selCommand

    CreatePeopleByVisitDataAdapter = adapter
  End Function

  ''' <summary>
  ''' Refresh a person from the database and automatically merge it into the dataset.
  ''' </summary>
  ''' <param name="personID">The guid of the person to refresh.</param>
  ''' <returns>True if the person was refreshed successfully, false otherwise.</returns>
  Public Shared Function RefreshPerson(ByVal personID As Guid, Optional ByVal keepChanges As Boolean = False) As Boolean
    ' Returns False when the database cannot be reached, when the schema cannot be loaded, or when
    ' the person is marked Deleted in the database; otherwise the fetched row is merged into the
    ' live table and True is returned.
    If Not DatabaseState.CanConnect Then Return False

    'check if table has schema
    If table.Columns.Count = 0 AndAlso Not FillSchema(table) Then Return False

    ' Clone copies the schema, including the primary key, so tempTable.Rows.Find can look up the
    ' fetched row by ID.
    Dim tempTable As DataTable = ds.Tables(tableName).Clone

    Dim qry As String = "SELECT * " & _
                        "FROM Person " & _
                        "WHERE ID = @PersonID"
    Using conn As DbConnection = GetNewConnection()
      If Not OpenConnection(conn) Then Return False
      Using comm As DbCommand = GetNewCommand(qry, conn)
        comm.Parameters.Add(CreateParameterWithValue("@PersonID", DbDataType.UniqueIdentifier, 16, "ID", personID))
        Using adapter As DbDataAdapter = GetNewDataAdapter(comm)
          adapter.Fill(tempTable)
        End Using
      End Using
    End Using

    ' Find uses the cloned primary key; qryRow stays Nothing when no Person row has this ID.
    Dim qryRow As DataRow = tempTable.Rows.Find(personID)
    If qryRow IsNot Nothing AndAlso qryRow("Deleted") = True Then
      'Person has been deleted

      'get the corresponding datarow in the global dataset
      Dim row As DataRow = table.Rows.Find(personID)
      If row IsNot Nothing Then
        'fire the deleted event
        RaiseEvent PersonDeleted(personID, New EventArgs)

        'remove the person from the in-memory table
        Try
          ' The IndexOutOfRangeException from Remove is ignored, so a row that is already gone
          ' does not stop the method from returning False.
          table.Rows.Remove(row)
        Catch ex As IndexOutOfRangeException
        End Try
      End If

      Return False
    Else
      ' When keepChanges is True and the live table has pending edits, the fetched row is merged
      ' into the copy of those changes with preserveChanges True. For example, a locally edited
      ' GivenName survives while columns the user did not touch take the database values. The
      ' result is then merged back with preserveChanges False. When keepChanges is False, the
      ' fetched values overwrite the copy before it goes back.
      Dim tableChanges As DataTable = ds.Tables(tableName).GetChanges()
      If tableChanges IsNot Nothing Then
        tableChanges.Merge(tempTable, keepChanges)
        ds.Tables(tableName).Merge(tableChanges, False, MissingSchemaAction.Ignore)
      Else
        ' With no pending changes in the live table, the fetched row is merged straight in;
        ' columns of tempTable that the live table lacks are ignored.
        ds.Tables(tableName).Merge(tempTable, False, MissingSchemaAction.Ignore)
      End If
      Return True
    End If
  End Function

  ''' <summary>
  ''' Fetches from the database only those people whose IDs appear in dataTableWithFilteredIDs but
  ''' are not yet in the Person table of ds. The input table needs an ID column of GUIDs.
  ''' </summary>
  Friend Shared Sub PopulateMissingPeople(ByVal dataTableWithFilteredIDs As DataTable)
    If DatabaseState.CanConnect = False Then
      Exit Sub
    End If
    Dim hasSchema As Boolean = True
    ' FillSchema is attempted only when the table still has no columns; if it fails, nothing is
    ' queried.
    If table.Columns.Count = 0 Then
      hasSchema = DAL.Common.FillSchema(table)
    End If

    If hasSchema = False Then
      Exit Sub
    End If


    Dim peopleIDsToRetrieve As New List(Of Guid)
    Dim theLock = New Object
    ' The rows are checked in parallel; the lookups only read the live table, while the shared
    ' list is written only inside SyncLock on theLock because List(Of T) does not support
    ' concurrent writers.
    Parallel.ForEach(dataTableWithFilteredIDs.AsEnumerable, Sub(row)
                                                              'Check if the id exists in the db table
                                                              If ds.Tables(tableName).Rows.Find(row("ID")) Is Nothing Then
                                                                'If not, we add the id to get its row
                                                                SyncLock (theLock)
                                                                  peopleIDsToRetrieve.Add(row("ID"))
                                                                End SyncLock
                                                              End If
                                                            End Sub)

    ' Returning here avoids a round trip when every referenced person is already in memory.
    If peopleIDsToRetrieve.Count = 0 Then
      Exit Sub
    End If

    ' The IDs go into a session temp table, one INSERT per ID, so any number of them can be sent
    ' in a single batch without one parameter each. Guid.ToString gives the hyphenated form, which
    ' SQL Server converts to uniqueidentifier.
    Dim sbTempTableIDs As New StringBuilder
    sbTempTableIDs.Append("Create Table #personIDs(ID uniqueidentifier not null ); ")
    For Each personID As Guid In peopleIDsToRetrieve
      sbTempTableIDs.Append(String.Format("Insert Into #personIDs (ID) Values('{0}'); ", personID.ToString))
    Next
    ' The RIGHT JOIN keeps one output row for every requested ID, matching Person rows by ID.
    sbTempTableIDs.Append("Select * From Person Right Join #personIDs On Person.ID = #personIDs.ID;")

    Dim tempTable As DataTable = ds.Tables(tableName).Clone

    Using conn As DbConnection = GetNewConnection()
      If Not OpenConnection(conn) Then Exit Sub
      Using comm As DbCommand = GetNewCommand(sbTempTableIDs.ToString, conn)
        Using adapter As DbDataAdapter = GetNewDataAdapter(comm)
          adapter.Fill(tempTable)
        End Using
      End Using
    End Using

    ' Nothing is passed as the deleted-rows table and both keep-changes flags are False, so the
    ' fetched values overwrite any matching rows in memory.
    MergePeopleIntoDataSet(tempTable, Nothing, False, False)

  End Sub

  ''' <summary>
  ''' Add or Update people in the global dataset using the passed temp table
  ''' </summary>
  ''' <param name="databaseTable">The temp table to add/update</param>
  ''' <param name="deletedDataRowsTable">Table with people that need to be marked as deleted</param>
  ''' <param name="keepChanges">Set to true to keep unchanged rows in the global dataset</param>
  ''' <param name="concurrencyKeepChanges">Should we keep changes that other users have made as well, true=ValvivioManage, false=OPC</param>
  ''' <remarks>In AddOrUpdate method, if needed then delete (calls the deleted person event)
  ''' In this method, if needed then updates</remarks>
  Friend Shared Sub MergePeopleIntoDataSet(ByVal databaseTable As DataTable, ByVal deletedDataRowsTable As DataTable, ByVal keepchanges As Boolean, ByVal concurrencyKeepChanges As Boolean)
    ' The whole method holds the lock on the live Person table, so two merges cannot interleave,
    ' and readers that lock the same object wait for a consistent table.
    SyncLock ds.Tables(tableName)
      Dim tableChanges As DataTable
      Dim tempTable As DataTable = ds.Tables(tableName).Clone
      ' The clone is replaced by a Copy of the incoming rows, so the rows removed from tempTable
      ' below never touch the caller's databaseTable, which is still compared at the end.
      tempTable = databaseTable.Copy
      Dim holdUnchangedRows As DataTable = ds.Tables(tableName).Clone
      ' This copy is taken before any removal or merge; the RowVersion comparison at the end needs
      ' the values the live table held before this call.
      holdUnchangedRows = ds.Tables(tableName).Copy 'need to keep any changed fields here

      If deletedDataRowsTable IsNot Nothing Then

        ' The join selects the live rows whose ID appears in deletedDataRowsTable. ToList below
        ' materialises them first, because removing rows from a table while its rows are still
        ' being enumerated would throw.
        Dim rows = (From existingRow In ds.Tables(tableName).AsEnumerable
                    Join deletedrow In deletedDataRowsTable.AsEnumerable
                    On existingRow("ID") Equals deletedrow("ID")
                    Select existingRow)

        For Each row As DataRow In rows.ToList
          If row.RowState <> DataRowState.Detached Then
            ' The event fires first, and Credential.Populate is then called for the same ID, both
            ' before the row is removed, so listeners still see the person in the table.
            RaiseEvent PersonDeleted(row("ID", DataRowVersion.Original), New EventArgs)
            Try
              Credential.Populate(row("ID", DataRowVersion.Original), False, Nothing)

              'remove the row in the in-memory table
              ds.Tables(tableName).Rows.Remove(row)
            Catch ex As IndexOutOfRangeException
            End Try
          End If
        Next

      End If

      ' GetChanges returns only Added, Modified and Deleted rows, and Nothing when the table has
      ' no pending edits, which the checks below rely on.
      tableChanges = ds.Tables(tableName).GetChanges()
      If keepchanges OrElse concurrencyKeepChanges Then
        If tableChanges IsNot Nothing Then
          Dim modifiedDataRowsToDefer As New List(Of DataRow)
          ' For each locally Modified or Deleted person, the matching incoming row is found by the
          ' row's Original ID. It is deferred only when concurrencyKeepChanges is False, meaning
          ' the local edit must win over the database copy.
          Parallel.ForEach(tableChanges.AsEnumerable, Sub(row)
                                                        If row.RowState = DataRowState.Modified Or row.RowState = DataRowState.Deleted Then
                                                          Dim originalRow As DataRow = tempTable.Rows.Find(row("ID", DataRowVersion.Original))
                                                          If originalRow IsNot Nothing Then
                                                            If Not concurrencyKeepChanges Then ' we do not want to overwrite any changes made, except by ourselves
                                                              SyncLock (modifiedDataRowsToDefer)
                                                                modifiedDataRowsToDefer.Add(originalRow)
                                                              End SyncLock

                                                            End If
                                                          End If
                                                        End If
                                                      End Sub)
          ' Delete followed by AcceptChanges removes each deferred row from tempTable entirely.
          ' For example, with keepchanges True and concurrencyKeepChanges False, a person whose
          ' GivenName was edited locally is no longer in tempTable, so the merge below leaves that
          ' edit untouched.
          For i As Integer = modifiedDataRowsToDefer.Count - 1 To 0 Step -1 'DEFER any changes that the tableChanges table holds to the ds.tables(tablename), so users changes aren't just lost
            modifiedDataRowsToDefer(i).Delete()
            modifiedDataRowsToDefer(i).AcceptChanges()
          Next

          ' With concurrencyKeepChanges True, the pending local rows are merged over the fetched
          ' ones with preserveChanges False, so tempTable carries the local values for those
          ' people and the merge below writes them back unchanged.
          If concurrencyKeepChanges Then
            tempTable.Merge(tableChanges, False)
          End If
        End If
      End If

      ' The same thread already holds this lock from the outer SyncLock; Monitor locks are
      ' re-entrant, so this nested lock does not block.
      SyncLock ds.Tables(tableName)

        ' BeginLoadData turns off notifications, index maintenance and constraint checks during
        ' the merge; EndLoadData turns them back on and checks the constraints, throwing if the
        ' merged rows break one.
        ds.Tables(tableName).BeginLoadData()

        ' Rows are matched on the primary key. When both flags are False, nothing was deferred and
        ' the fetched values replace the matching in-memory rows, losing any local edits.
        ds.Tables(tableName).Merge(tempTable, False, MissingSchemaAction.Ignore)

        ds.Tables(tableName).EndLoadData()

      End SyncLock

      ' A person is reported as modified when it was in the live table before this merge, is
      ' present in databaseTable, and either had no RowVersion locally or has a RowVersion that
      ' Compare says differs. People seen for the first time raise no PersonModified. Deferred
      ' rows still count, because the comparison uses databaseTable rather than tempTable.
      Dim people = From orow In holdUnchangedRows.AsEnumerable
                   Join dbrow In databaseTable.AsEnumerable
                   On orow("ID") Equals dbrow("ID")
                   Where (dbrow.RowState <> DataRowState.Deleted And IsDBNull(orow("RowVersion"))) OrElse (dbrow.RowState <> DataRowState.Deleted AndAlso TimestampOperators.Compare(dbrow("RowVersion"), orow("RowVersion")) <> 0)
                   Select orow

      For Each peopleID As DataRow In people.ToList
        RaiseEvent PersonModified(peopleID("id"))
      Next


    End SyncLock

  End Sub

  ''' <summary>
  ''' Populates the people that are linked to a visit.
  ''' </summary>
  ''' <param name="visit">The visit for which to populate the people.</param>
  ''' <returns>Returns two datble objects with people. Area 1 contains the not deleted people and array 2 contains the deleted people</returns>
  ''' <remarks>Always call this method after populating an object on which Person depends; visits or sites.</remarks>
  Friend Shared Function Populate(ByVal visit As Valvivio.Visit, Optional ByVal keepChanges As Boolean = False) As DataTable()
    ' Loads every person linked to the visit, merges the non-deleted ones into ds, removes the
    ' deleted ones from memory and then refreshes the visit's join. Returns Nothing when the
    ' database cannot be reached or the connection fails to open.
    If DatabaseState.CanConnect = False Then Return Nothing


    'check if table has schema
    If table.Columns.Count = 0 AndAlso Not FillSchema(table) Then Return Nothing

    'Create a temporary table to hold the new entries.
    Dim tempTable As DataTable = ds.Tables(tableName).Clone

    'added locking mechanism so other threads wait as well when one thread fires the query that filles the table
    SyncLock peopleByVisitDataAdapter.SelectCommand
      ' The lock is needed because the adapter, its @Visit_ID parameter and its connection are
      ' shared fields; without it, another thread could change the visit ID or close the
      ' connection between this assignment and the Fill.
      peopleByVisitDataAdapter.SelectCommand.Parameters("@Visit_ID").Value = visit.ID
      Try
        ' On failure the error is logged and DatabaseState.CanConnect is set to False, so later
        ' calls skip the database until something resets it.
        peopleByVisitDataAdapter.SelectCommand.Connection.Open()
      Catch ex As Exception
        ErrorManagement.LogError(ex.ToString())
        DatabaseState.CanConnect = False
        Return Nothing
      End Try
      Try
        peopleByVisitDataAdapter.Fill(tempTable)
      Finally
        ' The Finally closes the shared connection even when Fill throws, so the next caller can
        ' open it again.
        peopleByVisitDataAdapter.SelectCommand.Connection.Close()
      End Try
    End SyncLock

    'Get all entries that were already in the table from before and transfer old deleted ones.
    Dim tempTableDeleted As DataTable = ds.Tables(tableName).Clone
    ' DataTable.Select returns an array of rows, so removing each row from tempTable inside the
    ' loop does not disturb the iteration. ImportRow copies the row together with its values and
    ' state.
    For Each dr As DataRow In tempTable.Select("Deleted = True")
      tempTableDeleted.ImportRow(dr)
      tempTable.Rows.Remove(dr)
    Next

    ' Both flags get the same keepChanges value, so a True here takes the branch where local
    ' pending values overwrite the fetched rows, not the branch that drops fetched rows.
    MergePeopleIntoDataSet(tempTable, tempTableDeleted, keepChanges, keepChanges)

    'now that we merged the people into the data set, call the PopulateJoin method for the visits dataTable
    'so we can correctly set the visitor property on the visit object
    DAL.Visit.PopulateJoin(visit, keepChanges)

    ' Element 0 holds the non-deleted people that were merged and element 1 the deleted ones that
    ' were removed from memory.
    Return New DataTable() {tempTable, tempTableDeleted}
  End Function

#Region "GetPerson"
  ''' <summary>
  ''' Get a valvivio Person object from the memory.
  ''' </summary>
  ''' <param name="id">The Guid to retrieve.</param>
  ''' <returns>The valvivio Person object.</returns>
  Public Shared Function GetPerson(ByVal id As Guid) As Valvivio.Person
    ' Only the in-memory pool is searched; Object.Equals compares the boxed GUID values, and
    ' Nothing is returned when no pooled person has this ID.
    Return PersonPool.AllPeople.FirstOrDefault(Function(x) Object.Equals(x.ID, id))
  End Function

  ''' <summary>
  ''' Get a valvivio Person object from the database.
  ''' </summary>
  ''' <param name="id">The Guid to retrieve</param>
  ''' <returns>The valvivio Person object</returns>
  Public Shared Function GetPersonFromDb(ByVal id As Guid) As Valvivio.Person
    If Not DatabaseState.CanConnect Then Return Nothing

    'check if table has schema
    If table.Columns.Count = 0 AndAlso Not FillSchema(table) Then Return Nothing

    Dim foundPerson As Valvivio.Person = Nothing

    ' The pool is checked first, so the database is queried only when the person is not already in
    ' memory.
    foundPerson = GetPerson(id)

    If foundPerson Is Nothing Then

      ' This local ds is a new DataSet that shadows the ds used elsewhere in the class, so rows
      ' loaded here never enter the Person table of the shared ds.
      Dim ds As New DataSet()
      Using conn As DbConnection = GetNewConnection()
        Try
          conn.Open()
        Catch ex As Exception
          ErrorManagement.LogError(ex.ToString())
          DatabaseState.CanConnect = False
          Return Nothing
        End Try

        Using comm As DbCommand = GetNewCommand("SELECT * FROM Person WHERE ID = @ID", conn)
          comm.Parameters.Add(CreateParameterWithValue("@ID", DbDataType.UniqueIdentifier, 16, id))
          Using adapter As DbDataAdapter = GetNewDataAdapter(comm)
            adapter.Fill(ds)
          End Using
        End Using
      End Using

      ' Fill creates the first table of the local DataSet from the query result, and the first
      ' Person built from its rows becomes the result.
      Dim _person = (From row As DataRow In ds.Tables(0)
                     Select New Valvivio.Person(row))

      If Not _person Is Nothing Then
        foundPerson = _person(0)
      End If

    End If

    Return foundPerson
  End Function

  ''' <summary>
  ''' Get a valvivio Person object from the database.
  ''' </summary>
  ''' <param name="id">The Guid to retrieve</param>
  ''' <returns>The valvivio Person object</returns>
  Public Shared Function GetPersonRowFromDb(ByVal id As Guid) As DataRow
    ' Returns a row from a standalone DataTable, detached from the live Person table, or Nothing
    ' when no row matches or the connection cannot be opened.
    If Not DatabaseState.CanConnect Then Return Nothing

    'check if table has schema
    If table.Columns.Count = 0 AndAlso Not FillSchema(table) Then Return Nothing

    Dim ds As New DataTable()
    Using conn As DbConnection = GetNewConnection()
      Try
        conn.Open()
      Catch ex As Exception
        ErrorManagement.LogError(ex.ToString())
        DatabaseState.CanConnect = False
        Return Nothing
      End Try

      Using comm As DbCommand = GetNewCommand("SELECT * FROM Person WHERE ID = @ID", conn)
        comm.Parameters.Add(CreateParameterWithValue("@ID", DbDataType.UniqueIdentifier, 16, id))
        Using adapter As DbDataAdapter = GetNewDataAdapter(comm)
          adapter.Fill(ds)
        End Using
      End Using
    End Using

    Dim _row As DataRow = Nothing
    If ds.Rows.Count > 0 Then
      _row = ds.Rows(0)
    End If

    Return _row
  End Function

  ''' <summary>
  ''' Get a Person table row filtered by some site id
  ''' </summary>
  Public Shared Function GetPersonRowFromDb(ByVal id As Guid, ByVal site_ID As Guid, ByVal transaction As DbTransaction) As DataRow
    ' This overload reads through the transaction's connection and opens no connection of its own,
    ' so it must be called while that transaction is still open.
    If Not DatabaseState.CanConnect Then Return Nothing

    'check if table has schema
    If table.Columns.Count = 0 AndAlso Not FillSchema(table) Then Return Nothing

    Dim ds As New DataTable()
    Using comm As DbCommand = GetNewCommand("SELECT * FROM Person WHERE ID = @ID", transaction.Connection)
      ' With SqlClient, a command on a connection that has a pending local transaction must carry
      ' that transaction, or execution fails.
      comm.Transaction = transaction

      comm.Parameters.Add(CreateParameterWithValue("@ID", DbDataType.UniqueIdentifier, 16, id))
      Using adapter As DbDataAdapter = GetNewDataAdapter(comm)
        adapter.Fill(ds)
      End Using
    End Using

    Dim _row As DataRow = Nothing
    If ds.Rows.Count > 0 Then
      _row = ds.Rows(0)
    End If

    Return _row
  End Function
#End Region
  ''' <summary>
  ''' Gets all people that are deleted.
  ''' </summary>
  ''' <returns>An IEnumerable of Person objects that include the deleted people.</returns>
  Public Shared Function GetDeletedPeople() As IEnumerable(Of Valvivio.Person)
    ' The SQL is built according to the principal's role: a principal in ViewVisitorsOnly gets a
    ' join to PersonType and sees only deleted people whose type is a visitor type.
    If Not DatabaseState.CanConnect Then Return Enumerable.Empty(Of Valvivio.Person)
    Dim ds As New DataTable()

    Using conn As DbConnection = GetNewConnection()
      Dim qry As String = "SELECT * FROM Person "

      ' Thread.CurrentPrincipal must be a ValvivioPrincipal, otherwise the cast throws. Principals
      ' in the ViewVisitorsOnly role only see visitor types.
      If CType(Thread.CurrentPrincipal, Global.Valvivio.ValvivioPrincipal).IsInRole("ViewVisitorsOnly") Then
        qry &= "INNER JOIN PersonType ON PersonType.ID = Person.PersonType_ID " & _
          "WHERE Deleted = 1 AND PersonType.IsVisitor = 1 "

      Else
        qry &= "WHERE Deleted = 1 "
      End If
      qry &= "ORDER BY Surname, GivenName"

      Using adapter As DbDataAdapter = GetNewDataAdapter(qry, conn)
        Try
          conn.Open()
        Catch ex As Exception
          ErrorManagement.LogError(ex.ToString())
          DatabaseState.CanConnect = False
          Return Enumerable.Empty(Of Valvivio.Person)
        End Try
        adapter.Fill(ds)
      End Using
    End Using

    ' The query is deferred: a new Person object is built from each loaded row every time the
    ' result is enumerated, while the DataTable itself was filled once above.
    Return (From row As DataRow In ds.Rows.Cast(Of Object)
           Select New Valvivio.Person(row))
  End Function

  ''' <summary>
  ''' Gets all people that are deleted and satisfy some criteria.
  ''' </summary>
  ''' <param name="principal">The ValvivioPrincipal executing the request.</param>
  ''' <param name="psc">PersonSearchCriteria</param>
  ''' <returns>An IEnumerable of Person objects that include the deleted people.</returns>
  Public Shared Function GetDeletedPeople(principal As Valvivio.ValvivioPrincipal, psc As PersonSearchCriteria) As IEnumerable(Of Valvivio.Person)
    ' The criteria are cloned before IncludeDeletedPeople is set, so the caller's object is left
    ' unchanged. A missing psc is replaced by new PersonSearchCriteria(True).
    Dim criteria As PersonSearchCriteria
    If psc Is Nothing Then
      criteria = New PersonSearchCriteria(True)
    Else
      criteria = psc.Clone
    End If

    criteria.IncludeDeletedPeople = True

    ' With IncludeDeletedPeople set, GetPeople filters on Person.Deleted = 1 and applies the same
    ' site, session and other filters it uses for live people.
    Return From row As DataRow In GetPeople(principal, criteria)
           Select New Valvivio.Person(row)
  End Function
  ''' <summary>
  ''' Gets all people that are deleted and satisfy some criteria.
  ''' </summary>
  ''' <param name="psc">PersonSearchCriteria</param>
  ''' <returns>An IEnumerable of Person objects that include the deleted people.</returns>
  Public Shared Function GetDeletedPeopleForReport(psc As PersonSearchCriteria) As IEnumerable(Of Valvivio.Person)
    ' A missing psc raises ArgumentException. A connection failure returns Nothing, while a
    ' known-unreachable database returns an empty sequence.
    If psc Is Nothing Then Throw New ArgumentException("Please provide a search criteria", "psc")

    If Not DatabaseState.CanConnect Then Return Enumerable.Empty(Of Valvivio.Person)

    'check if table has schema
    If table.Columns.Count = 0 AndAlso Not FillSchema(table) Then Return Nothing

    ' The ID column is declared as the primary key before Fill, so a row whose ID is already in
    ' the table updates that row instead of adding a second one.
    Dim _criteriaTable As New DataTable
    _criteriaTable.Columns.Add("ID", GetType(Guid))
    _criteriaTable.PrimaryKey = New DataColumn() {_criteriaTable.Columns(0)}
    Dim joinstr As String = String.Empty
    Dim wherestr As String = "WHERE Person.Deleted = 1 "

    Using conn As DbConnection = GetNewConnection()
      Try
        conn.Open()
      Catch ex As Exception
        ErrorManagement.LogError(ex.ToString())
        DatabaseState.CanConnect = False
        Return Nothing
      End Try

      Using comm As DbCommand = GetNewCommand
        comm.Connection = conn
        If psc.PersonType IsNot Nothing Then
          wherestr &= "AND PersonType_ID = @PersonType_ID "
          comm.Parameters.Add(CreateParameterWithValue("@PersonType_ID", DbDataType.UniqueIdentifier, psc.PersonType.ID))
        End If
        'Any employees/contractors/temps only returns the People whose PersonType IsVisitor = 0,  AnyVisitorsPersonType People whose PersonType IsVisitor = 1
        If CType(Thread.CurrentPrincipal, Global.Valvivio.ValvivioPrincipal).IsInRole("ViewVisitorsOnly") Then
          joinstr &= "INNER JOIN PersonType ON PersonType.ID = Person.PersonType_ID "
          wherestr &= "AND PersonType.IsVisitor = 1 "
        End If

        ' The name is lower-cased and wrapped in % wildcards, then matched against each name part
        ' and the full "given surname" or "given middle surname" forms. The parameter size of 154
        ' fits three 50-character names, two spaces and two wildcards. For example, "Ann Lee"
        ' becomes "%ann lee%" and matches GivenName Ann with Surname Lee through the concatenated
        ' form.
        If Not String.IsNullOrWhiteSpace(psc.Name) Then
          ' The three-part form is tested only when MiddleName is not NULL, because concatenating
          ' a NULL yields NULL under SQL Server's default settings.
          wherestr &= "AND (GivenName LIKE @Name OR MiddleName LIKE @Name OR Surname LIKE @Name OR (GivenName + ' ' + Surname) LIKE @Name OR (NOT(MiddleName IS NULL) AND (GivenName + ' ' + MiddleName + ' ' + Surname) LIKE @Name)) "
          comm.Parameters.Add(CreateParameterWithValue("@Name", DbDataType.NVarChar, 154, "%" & psc.Name.ToLower & "%"))
        End If
        ' The credential tables are joined only when a card number or PIN is given, so people
        ' without any credential history are not dropped from other searches.
        If Not String.IsNullOrWhiteSpace(psc.CardNumber) OrElse Not String.IsNullOrWhiteSpace(psc.PINNumber) Then
          joinstr &= "JOIN PersonCredentialsHistory ON Person.ID = PersonCredentialsHistory.Person_ID " & _
                       "JOIN Credential ON PersonCredentialsHistory.Credential_ID = Credential.ID "

          If Not String.IsNullOrWhiteSpace(psc.CardNumber) Then
            ' Card-number matches exclude credentials of type PINOnly; the PIN is matched without
            ' lower-casing.
            wherestr &= "AND Credential.Number LIKE @CredentialNumber AND Credential.Type != @PINOnly "
            comm.Parameters.Add(CreateParameterWithValue("@PINOnly", DbDataType.Int, 4, CredentialType.PINOnly))
            comm.Parameters.Add(CreateParameterWithValue("@CredentialNumber", DbDataType.NVarChar, 22 + 30, "%" & psc.CardNumber.ToLower & "%"))
          End If

          If Not String.IsNullOrWhiteSpace(psc.PINNumber) Then
            wherestr &= "AND Credential.PIN LIKE @PIN "
            comm.Parameters.Add(CreateParameterWithValue("@PIN", DbDataType.NVarChar, 7, "%" & psc.PINNumber & "%"))
          End If
        End If
        ' The dates become whole days: the start is taken at 00:00:00 and the end at 23:59:59,
        ' each passed through ConvertDateToUTCDate. A range of one day therefore covers that day's
        ' full span, bounds included by BETWEEN.
        If psc.SelectedDates Then
          wherestr &= "AND Person.LastUpdate BETWEEN @StartDate AND @EndDate"
          Dim startDate As DateTime = ConvertDateToUTCDate(New Date(psc.StartDate.Year, psc.StartDate.Month, psc.StartDate.Day, 0, 0, 0))
          Dim endDate As DateTime = ConvertDateToUTCDate(New Date(psc.EndDate.Year, psc.EndDate.Month, psc.EndDate.Day, 23, 59, 59))
          comm.Parameters.Add(CreateParameterWithValue("@StartDate", DbDataType.DateTime, startDate))
          comm.Parameters.Add(CreateParameterWithValue("@EndDate", DbDataType.DateTime, endDate))
        End If

        ' DISTINCT removes the repeats produced when a person has several credential history rows
        ' matching the joins.
        comm.CommandText = String.Format("SELECT DISTINCT Person.* FROM Person {0} {1} ORDER BY Surname, GivenName", joinstr, wherestr)
        Using adapter As DbDataAdapter = GetNewDataAdapter(comm)

          adapter.Fill(_criteriaTable)
        End Using
      End Using
    End Using

    Return (From _row As DataRow In _criteriaTable.Rows.Cast(Of Object)
           Select New Valvivio.Person(_row))
  End Function

  ''' <summary>
  ''' Get a collection of deleted Person objects.
  ''' </summary>
  ''' <param name="psc">PersonSearchCriteria.</param>
  ''' <returns>An IEnumerable of Person objects</returns>
  ''' <remarks>This function is going to be used by the Delete People screen and therefore the storedprocedure check for RLS is not invokes as the deleted people can belong to sites that the current user doesn't have access to.</remarks>
  Public Shared Function GetDeletedPeople(psc As PersonSearchCriteria) As IEnumerable(Of Valvivio.Person)
    ' Checks psc and the connection state in the same way as GetDeletedPeopleForReport.
    If psc Is Nothing Then Throw New ArgumentException("Please provide a search criteria", "psc")

    If Not DatabaseState.CanConnect Then Return Enumerable.Empty(Of Valvivio.Person)

    'check if table has schema
    If table.Columns.Count = 0 AndAlso Not FillSchema(table) Then Return Nothing

    Dim _criteriaTable As New DataTable
    _criteriaTable.Columns.Add("ID", GetType(Guid))
    _criteriaTable.PrimaryKey = New DataColumn() {_criteriaTable.Columns(0)}
    Dim selectStr As String = "SELECT ID FROM Person WITH (NOLOCK)"
    Dim joinstr As String = String.Empty
    Dim wherestr As String = "WHERE Deleted = 1 "

    ' selects visitors or selects employees only
    If CType(Thread.CurrentPrincipal, Global.Valvivio.ValvivioPrincipal).IsInRole("ViewVisitorsOnly") Then
      joinstr &= "INNER JOIN PersonType ON PersonType.ID = Person.PersonType_ID "
      wherestr &= "AND PersonType.IsVisitor = 1 "
    End If

    'Set up the search criteria
    Using comm As DbCommand = GetNewCommand
      If psc.PersonType IsNot Nothing Then
        wherestr &= "AND PersonType_ID = @PersonType_ID "
        comm.Parameters.Add(CreateParameterWithValue("@PersonType_ID", DbDataType.UniqueIdentifier, 16, psc.PersonType.ID))
      ElseIf psc.AnyEmployeePersonType Then
        joinstr &= "LEFT OUTER JOIN PersonType WITH (NOLOCK) ON PersonType.ID = Person.PersonType_ID "
        wherestr &= "AND PersonType.IsVisitor = 0  "
      ElseIf psc.AnyVisitorPersonType Then
        joinstr &= "LEFT OUTER JOIN PersonType WITH (NOLOCK) ON PersonType.ID = Person.PersonType_ID "
        wherestr &= "AND PersonType.IsVisitor = 1 "
      End If

      If Not String.IsNullOrWhiteSpace(psc.Name) Then
        wherestr &= "AND (Person.GivenName LIKE @Name OR Person.MiddleName LIKE @Name OR Person.Surname LIKE @Name OR (GivenName + ' ' + Surname) LIKE @Name OR (NOT(MiddleName IS NULL) AND (GivenName + ' ' + MiddleName + ' ' + Surname) LIKE @Name)) "
        comm.Parameters.Add(CreateParameterWithValue("@Name", DbDataType.NVarChar, 154, "%" & psc.Name.ToLower & "%"))
      End If
      If Not String.IsNullOrWhiteSpace(psc.CardNumber) OrElse Not String.IsNullOrWhiteSpace(psc.PINNumber) Then
        joinstr &= "JOIN PersonCredentialsHistory pc WITH (NOLOCK) ON Person.ID = PersonCredentialsHistory.Person_ID " & _
                     "JOIN Credential WITH (NOLOCK) ON PersonCredentialsHistory.Credential_ID = Credential.ID "

        If Not String.IsNullOrWhiteSpace(psc.CardNumber) Then
          wherestr &= "AND Credential.Number LIKE @CredentialNumber AND Credential.Type != @PINOnly "
          comm.Parameters.Add(CreateParameterWithValue("@PINOnly", DbDataType.Int, 4, CredentialType.PINOnly))
          comm.Parameters.Add(CreateParameterWithValue("@CredentialNumber", DbDataType.NVarChar, 22 + 30, "%" & psc.CardNumber.ToLower & "%"))
        End If

        If Not String.IsNullOrWhiteSpace(psc.PINNumber) Then
          wherestr &= "AND Credential.PIN LIKE @PIN "
          comm.Parameters.Add(CreateParameterWithValue("@PIN", DbDataType.NVarChar, 7, "%" & psc.PINNumber & "%"))
        End If
      End If

      comm.CommandText = String.Format("{0}{1}{2}", selectStr, joinstr, wherestr)
    End Using

    ' The result is built from the rows of the shared table field, creating a new Person for each
    ' row on every enumeration.
    Return From _row As DataRow In table.Rows.Cast(Of Object)
           Select New Valvivio.Person(_row)
  End Function


#End Region

#Region "Root"

  ''' <summary>
  ''' Creates a new Person object. Note that this object is not added to the principal's list until it's saved to the database.
  ''' </summary>
  ''' <returns>The new person.</returns>
  Public Shared Function Create() As DataRow
    ' CreateRow is given the Person table's name, so the new row follows the schema of that table.
    Return CreateRow(tableName)
  End Function

  ''' <summary>
  ''' Creates a new Person object. Note that this object is not added to the principal's list until it's saved to the database.
  ''' </summary>
  ''' <returns>The new person.</returns>
  Public Shared Function CreateDirect() As DataRow
    ' The row is created from a throwaway clone, so it is detached, follows the Person schema and
    ' belongs to neither table nor ds; only ID is filled in, with a new GUID, and the other
    ' columns keep their schema defaults.
    Dim dr1 As DataRow = table.Clone().NewRow()
    dr1("ID") = Guid.NewGuid()
    Return dr1
  End Function

#End Region

#Region "Delete"

  ''' <summary>
  ''' Deletes a person li object
  ''' </summary>
  ''' <param name="row">Datarow to be deleted</param>
  Public Shared Sub Delete(ByVal row As DataRow)
    ' Thread.CurrentPrincipal must be a ValvivioPrincipal, otherwise this cast throws.
    theadapter.DeleteCommand.Parameters("@principalID").Value = CType(Thread.CurrentPrincipal, Global.Valvivio.ValvivioPrincipal).ID
    ' Both values are stored on the shared adapter's delete command because those parameters have
    ' no source column; they must be set before DeleteRow runs the delete procedure.
    theadapter.DeleteCommand.Parameters("@workStation").Value = Environment.MachineName
    Common.DeleteRow(row)
  End Sub

#End Region

#Region "Save"

  ''' <summary>
  ''' Save the person to the database using the main adapter.
  ''' </summary>
  ''' <param name="row">DataRow of the person object. The save will add or update the object depending on the internal condition.</param>
  Public Shared Sub Save(ByVal row As DataRow, ByVal transaction As DbTransaction)
    Save(row, transaction, Nothing)
  End Sub

  ''' <summary>
  ''' Save the person to the database. Overload has an extra param to pass a datatable into which the row can be stored - used when a direct upload is being done
  ''' </summary>
  ''' <param name="row"></param>
  ''' <param name="directTable"></param>
  Public Shared Sub Save(ByVal row As DataRow, ByVal transaction As DbTransaction, ByVal directTable As DataTable)
    ' A row is added to a table only when it is Detached and has no Original version, i.e. a
    ' brand-new row. A row that was loaded and later removed keeps its Original version and is not
    ' added again.
    If directTable Is Nothing Then
      If row.RowState = DataRowState.Detached AndAlso Not row.HasVersion(DataRowVersion.Original) Then
        ' Add the Person to the Dataset
        ds.Tables(tableName).Rows.Add(row)
      End If

      Common.Save(row, theadapter, transaction)
    Else
      ' A fresh adapter is built for each direct save, so the command objects shared by theAdapter
      ' are not used for rows kept in a separate direct table.
      Dim adapter As DataAdapter = CreatePersonDataAdapter()
      If row.RowState = DataRowState.Detached AndAlso Not row.HasVersion(DataRowVersion.Original) Then
        ' Add the Person to the DirectTable
        directTable.Rows.Add(row)
      End If

      Common.Save(row, adapter, transaction)
    End If
  End Sub


#End Region

#Region "Other custom code"

  ''' <summary>
  ''' Checks whether the principal has the right to view the person. This check is made on the database.
  ''' </summary>
  ''' <param name="personID">The person to check.</param>
  ''' <returns>True if the principal has the right to view the person, false otherwise.</returns>
  Friend Shared Function PrincipalCanSeePerson(personID As Guid) As Boolean
    ' Returns False when the database is unavailable or the connection fails to open. Otherwise it
    ' returns the result of counting rows that make the person visible to the current principal in
    ' the current session.
    If Not DatabaseState.CanConnect Then Return False

    Dim hasRights As Boolean = False

    ' A person counts as visible when it has no PersonSettingsBySite row, or has one in a site
    ' listed for this principal and session. For example, a person enrolled only in a site outside
    ' the principal's working sites yields a row where KPS is NULL but PSBS is not, so the count
    ' is 0 and the result is False. An unknown ID also counts 0.
    Dim qry As String = "SELECT COUNT(Person.ID) AS Number " & _
                        "FROM Person " & _
                        "LEFT JOIN PersonSettingsBySite PSBS ON Person.ID = PSBS.Person_ID " & _
                        "LEFT JOIN ValvivioPrincipalWorkingSites KPS ON PSBS.Site_ID = KPS.Site_ID " & _
                        "WHERE ((KPS.ValvivioPrincipal_ID = @Principal_ID AND KPS.Session_ID = @Session_ID) " & _
                               "OR PSBS.Person_ID IS NULL) AND Person.ID = @Person_ID"

    Using conn As DbConnection = GetNewConnection()
      Using comm As DbCommand = GetNewCommand(qry, conn)
        comm.Parameters.Add(CreateParameterWithValue("@Principal_ID", DbDataType.UniqueIdentifier, DirectCast(Thread.CurrentPrincipal, Global.Valvivio.ValvivioPrincipal).ID))
        comm.Parameters.Add(CreateParameterWithValue("@Session_ID", DbDataType.UniqueIdentifier, DirectCast(Thread.CurrentPrincipal, Global.Valvivio.ValvivioPrincipal).SessionID))
        comm.Parameters.Add(CreateParameterWithValue("@Person_ID", DbDataType.UniqueIdentifier, personID))

        If Not OpenConnection(conn) Then Return False
        Using reader As DbDataReader = comm.ExecuteReader

          If reader.Read() Then
            ' Only a count above zero grants visibility; if the reader returns no row, hasRights
            ' keeps its initial False.
            hasRights = reader("Number") > 0
          Else
            'No rows? Should not happen but return false.

          End If
        End Using
      End Using
    End Using

    Return hasRights
  End Function

  ''' <summary>
  ''' Get people depending on the search criterias.
  ''' </summary>
  ''' <param name="principal">Principal asking for the data.</param>
  ''' <param name="psc">Search criterias.</param>
  ''' <returns>A DataTable containing the people corresponding to the search criterias.</returns>
  ''' <remarks>The task of filtering the people from the people from the database is done by the database.</remarks>
  Friend Shared Function GetPeople(principal As Global.Valvivio.ValvivioPrincipal, psc As PersonSearchCriteria) As DataTable
    ' Builds one batch: it selects matching people into #People, narrows that temp table with
    ' DELETE statements for the credential, group, expiry, optional-field and no-credential
    ' filters, and finally selects the survivors. Nothing is returned when the database is
    ' unavailable or the schema cannot be loaded.
    If principal Is Nothing Then Throw New ArgumentException("Please provide a principal", "principal")
    If psc Is Nothing Then Throw New ArgumentException("Please provide a search criteria", "psc")

    If Not DatabaseState.CanConnect Then Return Nothing

    'check if table has schema
    If table.Columns.Count = 0 AndAlso Not FillSchema(table) Then Return Nothing

    Dim _table As DataTable
    Dim joinstr As String = String.Empty
    Dim wherestr1 As String = String.Empty
    Dim wherestr2 As String = String.Empty
    Dim tempTableStatement As String = String.Empty

    Using conn As DbConnection = GetNewConnection()
      If Not OpenConnection(conn) Then Return Nothing

      Using comm As DbCommand = GetNewCommand
        Dim selectstr As String = "SELECT DISTINCT Person.* FROM Person WITH (NOLOCK) "
        Dim selectstr2 As String = selectstr

        ' The inner joins keep only people enrolled in a site that appears in
        ' ValvivioPrincipalWorkingSites. The session filter in wherestr2 narrows this to the
        ' caller's session.
        selectstr &= "JOIN PersonSettingsBySite WITH (NOLOCK) " & _
                     "ON Person.ID = PersonSettingsBySite.Person_ID " & _
                     "JOIN ValvivioPrincipalWorkingSites kpws WITH (NOLOCK) " & _
                     "ON PersonSettingsBySite.Site_ID = kpws.Site_ID "

        ' selectstr2 finds people with no site enrolment: the LEFT JOIN leaves
        ' PersonSettingsBySite NULL for them, and the query below adds
        ' "PersonSettingsBySite.Person_ID IS NULL" to keep only those.
        selectstr2 &= "LEFT JOIN PersonSettingsBySite WITH (NOLOCK) " & _
                      "ON Person.ID = PersonSettingsBySite.Person_ID "

        ' wherestr1 is shared by both halves of the union, so every filter added to it applies to
        ' enrolled and unenrolled people alike.
        If psc.IncludeDeletedPeople Then
          wherestr1 = "WHERE Person.Deleted = 1 "
        Else
          wherestr1 = "WHERE Person.Deleted = 0 "
        End If

        If Not String.IsNullOrWhiteSpace(psc.CustomPersonIdentifier) Then
          If psc.ExactMatchCustomPersonIdentifier Then
            ' An exact match compares CustomID with equality; otherwise the value is wrapped in %
            ' for a contains match. Both forms use the same @CustomID parameter name, so only one
            ' is ever added.
            wherestr1 &= "And Person.CustomID = @CustomID "
            comm.Parameters.Add(CreateParameterWithValue("@CustomID", DbDataType.NVarChar, 255, String.Format("{0}", psc.CustomPersonIdentifier)))
          Else
            wherestr1 &= "And Person.CustomID LIKE @CustomID "
            comm.Parameters.Add(CreateParameterWithValue("@CustomID", DbDataType.NVarChar, 255, String.Format("%{0}%", psc.CustomPersonIdentifier)))
          End If
        End If

        ' The session filter goes into wherestr2, which only the enrolled half of the query uses.
        ' WorkingSite further restricts that half to one site, while unenrolled people still come
        ' back from the other half.
        If Not psc.NoSite Then
          wherestr2 &= "AND kpws.Session_ID = @Session_ID "
          comm.Parameters.Add(CreateParameterWithValue("@Session_ID", DbDataType.UniqueIdentifier, 16, principal.SessionID))

          If psc.WorkingSite IsNot Nothing Then
            wherestr2 &= "AND PersonSettingsBySite.Site_ID = @Site_ID "
            comm.Parameters.Add(CreateParameterWithValue("@Site_ID", DbDataType.UniqueIdentifier, 16, psc.WorkingSite.ID))
          End If
        End If

        If Not String.IsNullOrWhiteSpace(psc.SiteName) Then
          ' joinstr is used in both halves, so joining [Site] on PersonSettingsBySite.Site_ID
          ' drops the unenrolled half, which has no Site_ID to join on.
          joinstr &= "JOIN [Site] ON PersonSettingsBySite.Site_ID = [Site].ID "
          wherestr1 &= "AND [Site].Name LIKE @SiteName "
          comm.Parameters.Add(CreateParameterWithValue("@SiteName", DbDataType.NVarChar, 52, "%" & psc.SiteName.ToLower & "%"))
        ElseIf psc.SiteIDs.Count > 0 Then
          ' Each site ID gets its own parameter, named by position. For example, three IDs give
          ' "IN (@Site_ID0,@Site_ID1,@Site_ID2)" with the values added in the same order; these
          ' names differ from the @Site_ID used for WorkingSite.
          Dim paramNames As String() = psc.SiteIDs.Select(Function(s, i) "@Site_ID" + i.ToString()).ToArray()
          Dim inClause As String = String.Join(",", paramNames)
          wherestr1 &= String.Format("AND [PersonSettingsBySite].Site_ID IN ({0}) ", inClause)

          For i As Integer = 0 To paramNames.Length - 1
            comm.Parameters.Add(CreateParameterWithValue(paramNames(i), DbDataType.UniqueIdentifier, psc.SiteIDs(i)))
          Next
        End If

        ' A specific person type takes precedence; otherwise the employee or visitor choice joins
        ' PersonType and filters on IsVisitor 0 or 1, and when none is set, types are not
        ' filtered.
        If psc.PersonType IsNot Nothing Then
          wherestr1 &= "AND Person.PersonType_ID = @PersonType_ID "
          comm.Parameters.Add(CreateParameterWithValue("@PersonType_ID", DbDataType.UniqueIdentifier, 16, psc.PersonType.ID))
        ElseIf psc.AnyEmployeePersonType Then
          joinstr &= "JOIN PersonType ON PersonType.ID = Person.PersonType_ID "
          wherestr1 &= "AND PersonType.IsVisitor = 0 "
        ElseIf psc.AnyVisitorPersonType Then
          joinstr &= "JOIN PersonType ON PersonType.ID = Person.PersonType_ID "
          wherestr1 &= "AND PersonType.IsVisitor = 1 "
        End If

        ' When the combined Name is given, GivenName, Surname and MiddleName are ignored. Each
        ' separate name is lower-cased and matched as a contains pattern.
        If String.IsNullOrWhiteSpace(psc.Name) Then
          If Not String.IsNullOrWhiteSpace(psc.GivenName) Then
            wherestr1 &= "AND Person.GivenName LIKE @GivenName "
            comm.Parameters.Add(CreateParameterWithValue("@GivenName", DbDataType.NVarChar, 52, "%" & psc.GivenName.ToLower & "%"))
          End If

          If Not String.IsNullOrWhiteSpace(psc.Surname) Then
            wherestr1 &= "AND Person.Surname LIKE @Surname "
            comm.Parameters.Add(CreateParameterWithValue("@Surname", DbDataType.NVarChar, 52, "%" & psc.Surname.ToLower & "%"))
          End If

          If Not String.IsNullOrWhiteSpace(psc.MiddleName) Then
            wherestr1 &= "AND Person.MiddleName LIKE @MiddleName "
            comm.Parameters.Add(CreateParameterWithValue("@MiddleName", DbDataType.NVarChar, 52, "%" & psc.MiddleName.ToLower & "%"))
          End If
        Else
          wherestr1 &= "AND (GivenName LIKE @Name OR MiddleName LIKE @Name OR Surname LIKE @Name OR GivenName + ' ' + Surname LIKE @Name OR (MiddleName IS NOT NULL AND GivenName + ' ' + MiddleName + ' ' + Surname LIKE @Name)) "
          comm.Parameters.Add(CreateParameterWithValue("@Name", DbDataType.NVarChar, 154, "%" & psc.Name.ToLower & "%"))
        End If

        ' Visits are joined only when today's visits are requested or a non-negative VisitType is
        ' given; a negative VisitType neither joins nor filters by status.
        If psc.TodaysVisitsOnly = True Or (psc.VisitType.HasValue AndAlso psc.VisitType.Value >= 0) Then
          joinstr &= "JOIN PeopleByVisit ON Person.ID = PeopleByVisit.Person_ID " & _
                     "JOIN Visit ON PeopleByVisit.Visit_ID = Visit.ID "

          If psc.TodaysVisitsOnly = True Then
            ' The date parts of Visit.Arrival and the current UTC time are compared, so "today"
            ' follows the UTC calendar day rather than local time.
            wherestr1 &= "AND CAST(Visit.Arrival AS Date) = CAST(GETUTCDATE() AS Date) "
          End If

          If psc.VisitType.HasValue Then
            If psc.VisitType.Value >= 0 Then
              wherestr1 &= "AND Visit.Status = @VisitStatus "
              comm.Parameters.Add(CreateParameterWithValue("@VisitStatus", DbDataType.Int, 4, psc.VisitType.Value))
            End If
          End If
        End If

        ' Each bound is optional and inclusive, and each date passes through ConvertDateToUTCDate
        ' before being compared with LastUpdate.
        If psc.LastUpdatedStartDate.HasValue Then
          wherestr1 &= "AND Person.LastUpdate >=  @LastUpdateStart "
          comm.Parameters.Add(CreateParameterWithValue("@LastUpdateStart", DbDataType.DateTime, 8, ConvertDateToUTCDate(psc.LastUpdatedStartDate.Value)))
        End If

        If psc.LastUpdatedEndDate.HasValue Then
          wherestr1 &= "AND Person.LastUpdate <= @LastUpdateEnd "
          comm.Parameters.Add(CreateParameterWithValue("@LastUpdateEnd", DbDataType.DateTime, 8, ConvertDateToUTCDate(psc.LastUpdatedEndDate.Value)))
        End If

        ' With SearchPeopleOnly only Person.IsActive is checked. Otherwise a person also matches
        ' through any credential's IsActive: an inactive person with one active credential matches
        ' ActiveOnly here, but not when SearchPeopleOnly is set.
        If psc.SearchPeopleOnly Then
          If psc.AnyActiveType = ActiveType.ActiveOnly Then
            wherestr1 &= "AND Person.IsActive = 1 "
          ElseIf psc.AnyActiveType = ActiveType.InactiveOnly Then
            wherestr1 &= "AND Person.IsActive = 0 "
          Else
            'we want both so nothing to do here
          End If
        Else
          If psc.AnyActiveType = ActiveType.ActiveOnly OrElse
            psc.AnyActiveType = ActiveType.InactiveOnly Then
            joinstr &= "LEFT JOIN PersonCredentials ON Person.ID = PersonCredentials.Person_ID " & _
            "LEFT JOIN [Credential] ON PersonCredentials.Credential_ID = [Credential].ID "

            'we want people OR credentials active as long as one of the two is active
            If psc.AnyActiveType = ActiveType.ActiveOnly Then
              wherestr1 &= "AND (Person.IsActive = 1 OR [Credential].IsActive = 1) "
            Else
              wherestr1 &= "AND (Person.IsActive = 0 OR [Credential].IsActive = 0) "
            End If
          End If
        End If

        ' The requested IDs are written into #PeopleIDs, one INSERT each, ahead of the main
        ' SELECT. Their join is put at the front of joinstr so both halves of the union keep only
        ' those people.
        If psc.Person_IDs.Count > 0 Then
          Dim _IDs As String = "CREATE TABLE #PeopleIDs (Person_ID uniqueidentifier NOT NULL); "
          For Each _person_ID As Guid In psc.Person_IDs
            _IDs &= "INSERT INTO #PeopleIDs (Person_ID) VALUES ('" & _person_ID.ToString() & "'); "
          Next
          tempTableStatement = _IDs
          joinstr = "JOIN #PeopleIDs ON Person.ID = #PeopleIDs.Person_ID " & joinstr
        End If

        Dim Qrystr As String = String.Empty

        If psc.NoSite Then
          ' With NoSite, only the unenrolled half runs and no session parameter is used. The
          ' derived table needs an alias (aa) to be a valid source for SELECT INTO.
          Qrystr = String.Format("{3}SELECT * INTO #People FROM ({0}{1}{2} AND PersonSettingsBySite.Person_ID IS NULL) aa; ", selectstr2, joinstr, wherestr1, tempTableStatement)
        Else
          ' The enrolled half (selectstr + joins + wherestr1 + wherestr2) is combined by UNION
          ' with the unenrolled half, which reuses the same joins and wherestr1. UNION also
          ' removes people returned by both halves.
          Qrystr = String.Format("{5}SELECT * INTO #People FROM ({0}{1}{2}{3} UNION {4}{1}{2} AND PersonSettingsBySite.Person_ID IS NULL) aa; ", selectstr, joinstr, wherestr1, wherestr2, selectstr2, tempTableStatement)
        End If

        If psc.Person_IDs.Count > 0 Then
          Qrystr &= "DROP TABLE #PeopleIDs; "
        End If

        ' The card, PIN, group and expiry filters run only when NoSite is False. Each DELETE keeps
        ' in #People only people who have a credential matching that filter, so several filters
        ' combine as AND.
        If Not psc.NoSite Then
          If Not String.IsNullOrWhiteSpace(psc.CardNumber) Then
            Qrystr &= "DELETE FROM #People " & _
              "WHERE ID NOT IN ( " & _
                "SELECT PersonCredentials.Person_ID " & _
                "FROM PersonCredentials " & _
                "JOIN #People p ON PersonCredentials.Person_ID = p.ID " & _
                "JOIN [Credential] ON PersonCredentials.Credential_ID = [Credential].ID " & _
                "WHERE [Credential].Number LIKE @CardNumber AND [Credential].Type != @PINOnly); "

            comm.Parameters.Add(CreateParameterWithValue("@PINOnly", DbDataType.Int, 4, CredentialType.PINOnly))
            comm.Parameters.Add(CreateParameterWithValue("@CardNumber", DbDataType.NVarChar, 52, "%" & psc.CardNumber.ToLower & "%"))
          End If

          If Not String.IsNullOrWhiteSpace(psc.PINNumber) Then
            Qrystr &= "DELETE FROM #People " & _
              "WHERE ID NOT IN ( " & _
                "SELECT PersonCredentials.Person_ID " & _
                "FROM PersonCredentials " & _
                "JOIN #People p ON PersonCredentials.Person_ID = p.ID " & _
                "JOIN [Credential] ON PersonCredentials.Credential_ID = [Credential].ID " & _
                "WHERE [Credential].PIN LIKE @PIN); "

            comm.Parameters.Add(CreateParameterWithValue("@PIN", DbDataType.NVarChar, 7, "%" & psc.PINNumber & "%"))
          End If

          ' The group-name filter and the group-ID filter below both keep only people with a
          ' credential in a matching group at any site listed in CredentialSiteGroups.
          If Not String.IsNullOrWhiteSpace(psc.GroupName) Then
            Qrystr &= "DELETE FROM #People " & _
              "WHERE ID NOT IN ( " & _
                "SELECT DISTINCT PersonCredentials.Person_ID " & _
                "FROM PersonCredentials " & _
                "JOIN #People p ON PersonCredentials.Person_ID = p.ID " & _
                "JOIN CredentialSiteGroups ON PersonCredentials.Credential_ID = CredentialSiteGroups.Credential_ID " & _
                  "LEFT JOIN ValvivioPrincipalWorkingSites ON CredentialSiteGroups.Site_ID = ValvivioPrincipalWorkingSites.Site_ID " & _
                  "JOIN [Group] ON CredentialSiteGroups.Group_ID = [Group].ID " & _
                "WHERE [Group].Name LIKE @GroupName); "

            comm.Parameters.Add(CreateParameterWithValue("@GroupName", DbDataType.NVarChar, 52, "%" & psc.GroupName.ToLower & "%"))
          End If

          If psc.Group IsNot Nothing Then
            Qrystr &= "DELETE FROM #People " & _
              "WHERE ID NOT IN ( " & _
                "SELECT DISTINCT PersonCredentials.Person_ID " & _
                "FROM PersonCredentials " & _
                "JOIN #People p ON PersonCredentials.Person_ID = p.ID " & _
                "JOIN CredentialSiteGroups ON PersonCredentials.Credential_ID = CredentialSiteGroups.Credential_ID " & _
                  "LEFT JOIN ValvivioPrincipalWorkingSites ON CredentialSiteGroups.Site_ID = ValvivioPrincipalWorkingSites.Site_ID " & _
                "WHERE CredentialSiteGroups.Group_ID = @Group_ID); "

            comm.Parameters.Add(CreateParameterWithValue("@Group_ID", DbDataType.UniqueIdentifier, 16, psc.Group.ID))
          End If

          ' The expiry filter applies only when both dates are given. It keeps people with any
          ' credential whose ValidTo at some site falls within the range, bounds included.
          If psc.ExpiryStartDate.HasValue Then
            If psc.ExpiryEndDate.HasValue Then
              Qrystr &= "DELETE FROM #People " & _
                "WHERE ID NOT IN ( " & _
                  "SELECT PersonCredentials.Person_ID " & _
                  "FROM PersonCredentials " & _
                  "JOIN #People p ON PersonCredentials.Person_ID = p.ID " & _
                  "JOIN [Credential] ON PersonCredentials.Credential_ID = [Credential].ID " & _
                    "JOIN CredentialSettingsBySite ON PersonCredentials.Credential_ID = CredentialSettingsBySite.Credential_ID " & _
                      "LEFT JOIN ValvivioPrincipalWorkingSites ON CredentialSettingsBySite.Site_ID = ValvivioPrincipalWorkingSites.Site_ID " & _
                  "WHERE CredentialSettingsBySite.ValidTo BETWEEN @ExpiryStart AND @ExpiryEnd); "
              comm.Parameters.Add(CreateParameterWithValue("@ExpiryStart", DbDataType.DateTime, 8, psc.ExpiryStartDate))
              comm.Parameters.Add(CreateParameterWithValue("@ExpiryEnd", DbDataType.DateTime, 8, psc.ExpiryEndDate))
            End If
          End If
        End If

        ' The optional-field filter runs for every search, NoSite included, and keeps people with
        ' any optional field whose value contains the text.
        If Not String.IsNullOrWhiteSpace(psc.OptionalField) Then
          Qrystr &= "DELETE FROM #People " & _
            "WHERE ID NOT IN ( " & _
              "SELECT PersonOptionalFields.Person_ID " & _
              "FROM PersonOptionalFields " & _
              "JOIN #People p ON PersonOptionalFields.Person_ID = p.ID " & _
              "WHERE Value LIKE @OptionalFieldValue); "
          comm.Parameters.Add(CreateParameterWithValue("@OptionalFieldValue", DbDataType.NVarChar, 52, "%" & psc.OptionalField.ToLower & "%"))

        End If

        ' This pass removes everyone who has at least one PersonCredentials row, leaving only
        ' people without credentials.
        If psc.PeopleWithoutCredentials Then
          Qrystr &= "DELETE FROM #People " & _
              "WHERE ID IN ( " & _
              "SELECT PersonCredentials.Person_ID " & _
              "FROM PersonCredentials " & _
              "JOIN #People p ON PersonCredentials.Person_ID = p.ID); "

        End If

        ' When only IDs are wanted, the result table has just a primary-key ID column; otherwise
        ' it clones the live Person schema so the rows can be merged into ds.
        If psc.ReturnOnlyIDs Then
          Qrystr &= "; " & _
                    "SELECT ID FROM #People; " & _
                    "DROP TABLE #People;"
          _table = New DataTable
          _table.Columns.Add("ID", GetType(Guid))
          _table.PrimaryKey = New DataColumn() {_table.Columns(0)}
        Else
          Qrystr &= "; " & _
                    "SELECT * FROM #People; " & _
                    "DROP TABLE #People;"
          _table = ds.Tables(tableName).Clone
        End If
        comm.CommandText = Qrystr
        comm.Connection = conn

        Using adapter As DbDataAdapter = GetNewDataAdapter(comm)
          ' The INSERT, DELETE and DROP statements return no result set, so the final SELECT from
          ' #People is the one Fill loads.
          adapter.Fill(_table)
        End Using
      End Using
    End Using
    Return _table
  End Function

#Region "Bulk methods"

  ''' <summary>
  ''' Deletes a list of people
  ''' </summary>
  ''' <param name="peopleIDs">The list of people to be deleted</param>
  ''' <param name="fullUpload">If this is false only a dbUpdate is done else the person info is removed from all the device</param>
  ''' <param name="principalID">ID of the principal executing the delete operation</param>
  ''' <param name="transaction">A transaction object</param>
  Public Shared Sub DeletePeople(peopleIDs As List(Of Guid), fullUpload As Boolean, principalID As Guid, transaction As DbTransaction)

    ' The whole deletion runs as one batch on the caller's transaction, so a failure in any
    ' statement can be rolled back with the rest.
    Dim _sql As New StringBuilder()

    ' @personIDs uses the IDsTable type so it can be passed as a table parameter to the upload and
    ' package procedures below. Each GUID is written as a quoted literal.
    _sql.Append("DECLARE @personIDs IDsTable ")
    For Each _id As Guid In peopleIDs
      _sql.Append(String.Format("INSERT INTO @personIDs (ID) VALUES ('{0}'); ", _id.ToString))
    Next

    _sql.Append("CREATE TABLE #tempSystemTransaction( " & _
                   "   [ID] [uniqueidentifier] NOT NULL, " & _
                   "   [TransactionDate] [datetime] NOT NULL, " & _
                   "   [Type] [int] NOT NULL, " & _
                   "   [ValvivioPrincipal_ID] [uniqueidentifier] NOT NULL,  " & _
                   "   [Workstation] [nvarchar](255) NOT NULL, " & _
                   "   [DescriptionFormat] [nvarchar](max) NOT NULL,  " & _
                   "   [ObjectType] [nvarchar](255) NOT NULL, " & _
                   "   [ObjectString] [nvarchar](255) NULL, " & _
                   "   [ObjectID] [uniqueidentifier] NOT NULL); ")

    ' Only people not yet marked Deleted are logged. For example, with three IDs of which one is
    ' already deleted, two audit entries are written, yet all three get Deleted = 1 and a new
    ' LastUpdate below.
    _sql.Append("INSERT INTO #tempSystemTransaction " & _
                  "   (ID, TransactionDate, [Type], ValvivioPrincipal_ID, Workstation, DescriptionFormat, ObjectType, ObjectString, ObjectID) " & _
                  "    SELECT NEWID(), GETUTCDATE(), 1, @PrincipalID, @Workstation, '', 'Person', Person.GivenName + ' ' + Person.Surname, Person.ID " & _
                  "   FROM Person JOIN @personIDs personIDs ON personIDs.ID = Person.ID WHERE Person.Deleted = 0; ")
    ' The temp table keeps each generated NEWID() next to the person's ID, so the
    ' SystemTransaction row and its SystemTransactionItems row share the same transaction ID even
    ' though SystemTransaction has no ObjectID column.
    _sql.Append("INSERT INTO SystemTransaction " & _
                  "   (ID, TransactionDate, [Type], ValvivioPrincipal_ID, Workstation, DescriptionFormat, ObjectType, ObjectString) " & _
                  "   SELECT ID, TransactionDate, [Type], ValvivioPrincipal_ID, Workstation, DescriptionFormat, ObjectType, ObjectString " & _
                  "   FROM #tempSystemTransaction; ")

    _sql.Append("INSERT INTO SystemTransactionItems (SystemTransaction_ID, [Type], ObjectID, ListPosition) " & _
                  "   SELECT tempTrans.ID, tempTrans.[Type], tempTrans.ObjectID, 0 FROM #tempSystemTransaction tempTrans; ")

    _sql.Append("DROP TABLE #tempSystemTransaction;")

    ' The upload or package procedure runs before Person.Deleted is set, while the people still
    ' appear as not deleted.
    If fullUpload Then
      _sql.Append("EXEC [sp_PeopleFullUpload] @PeopleIDs = @personIDs; ")
    Else
      _sql.Append("EXEC [sp_PeoplePackages] @PeopleIDs = @personIDs, @UpdateType = 'D'; ")
    End If

    _sql.Append("UPDATE Person " & _
                  "   SET Deleted = 1, LastUpdate = GETUTCDATE(), LastUpdateBy = @principalID " & _
                  "   FROM Person JOIN @personIDs personIDs ON Person.ID = personIDs.ID; ")

    ' Devices are marked dirty only when a non-deleted DoorGroup exists, and only those linked
    ' through an EPlex group access level whose time zone is not the NA time zone, for credentials
    ' of these people whose person type has EPlexPersonType above -1.
    _sql.Append("IF EXISTS (SELECT TOP 1 * FROM DoorGroup WHERE Deleted = 0) " & _
                  "UPDATE DeviceStatus SET Dirty = 1 " & _
                  "   FROM CredentialSettingsBySite CSBS " & _
                  "   INNER JOIN CredentialSiteGroups csg ON csg.Credential_ID = CSBS.Credential_ID AND csg.Site_ID = CSBS.Site_ID " & _
                  "   INNER JOIN EPlexGroupAccessLevel EGAL ON EGAL.Group_ID = csg.Group_ID AND EGAL.TimeZone_ID != @NA_TimeZone_ID " & _
                  "   INNER JOIN DeviceStatus DS ON DS.Device_ID = EGAL.EPlexDoor_ID " & _
                  "   INNER JOIN [Group] grp ON grp.ID = csg.Group_ID " & _
                  "   INNER JOIN [PersonCredentials] pc ON pc.Credential_ID = csg.Credential_ID " & _
                  "   INNER JOIN [Person] p ON p.ID = pc.Person_ID " & _
                  "   INNER JOIN [PersonType] pt ON pt.ID = p.PersonType_ID " & _
                  "   INNER JOIN @personIDs personIDs ON personIDs.ID = p.ID " & _
                  "   WHERE grp.IsEPlex = 1 AND pt.EPlexPersonType > -1; ")

    ' The people's credentials are soft-deleted through PersonCredentials, which must still exist
    ' here; the PersonCredentials links themselves are removed a few statements later.
    _sql.Append("UPDATE [Credential] " & _
                  "   SET Deleted = 1, LastUpdate = GETUTCDATE(), LastUpdateBy = @principalID " & _
                  "   FROM [Credential] " & _
                  "   JOIN PersonCredentials ON PersonCredentials.Credential_ID = [Credential].ID " & _
                  "   JOIN @personIDs personIDs ON PersonCredentials.Person_ID = personIDs.ID; ")
    'setting persons credentialhistories removed
    _sql.Append("UPDATE PersonCredentialsHistory " & _
                  "   SET Removed = GETUTCDATE() " & _
                  "   FROM PersonCredentialsHistory JOIN @personIDs personIDs ON personIDs.ID = PersonCredentialsHistory.Person_ID; ")

    'Clean up all related fields
    _sql.Append("DELETE FROM PersonCredentials " & _
                  "   FROM PersonCredentials JOIN @personIDs personIDs ON personIDs.ID = PersonCredentials.Person_ID; ")

    _sql.Append("DELETE FROM PersonOptionalFields " & _
                  "   FROM PersonOptionalFields JOIN @personIDs personIDs ON personIDs.ID = PersonOptionalFields.Person_ID; ")

    _sql.Append("DELETE FROM ResponseInstructionContacts " & _
                  "   FROM ResponseInstructionContacts " & _
                  "   JOIN Contact ON ResponseInstructionContacts.Contact_ID = Contact.ID " & _
                  "   JOIN @personIDs personIDs ON Contact.Person_ID = personIDs.ID; ")

    _sql.Append("DELETE FROM ContactOptionalFields " & _
                  "   FROM ContactOptionalFields " & _
                  "   JOIN Contact ON ContactOptionalFields.Contact_ID = Contact.ID " & _
                  "   JOIN @personIDs personIDs ON Contact.Person_ID = personIDs.ID; ")

    _sql.Append("DELETE FROM Contact " & _
                  "   FROM Contact JOIN @personIDs personIDs ON personIDs.ID = Contact.Person_ID; ")

    _sql.Append("DELETE FROM EmailActionPeople " & _
                  "   FROM EmailActionPeople JOIN @personIDs personIDs ON personIDs.ID = EmailActionPeople.Person_ID; ")

    ' This removes CredentialSiteGroups rows for every credential marked Deleted, not only for the
    ' credentials of the people in this batch.
    _sql.Append("DELETE FROM CredentialSiteGroups " & _
                  "   WHERE Credential_ID IN (SELECT ID FROM [Credential] WHERE Deleted = 1); ")
    'delete the valvivio images which do not get packaged as the default (no need for accumulating old photos)
    _sql.Append("DECLARE @imageIDs TABLE (ID uniqueidentifier NOT NULL); " & _
                "INSERT INTO @imageIDs " & _
                "	SELECT ValvivioImage_ID " & _
                "	FROM ImageLookup " & _
                "   JOIN @personIDs personIDs ON personIDs.ID = ImageLookup.ObjectID " & _
                "	WHERE [Default] = 0; ")
    ' @imageIDs is filled from ImageLookup before ImageLookup rows are deleted. The lookup is the
    ' only link from a person to an image, so deleting it first would leave no IDs to delete from
    ' ValvivioImage.
    _sql.Append("DELETE FROM ImageLookup " & _
                "	FROM ImageLookup JOIN @imageIDs i ON ImageLookup.ValvivioImage_ID = i.ID; ")

    _sql.Append("DELETE FROM ValvivioImage " & _
                  "	FROM ValvivioImage JOIN @imageIDs i ON ValvivioImage.ID = i.ID; ")

    ' Report filters whose Filter_ID is one of these people are removed. The next statement
    ' removes filters pointing at the people's credentials.
    _sql.Append("DELETE FROM TransactionReportFilter " & _
                  "   FROM TransactionReportFilter JOIN @personIDs personIDs ON personIDs.ID = TransactionReportFilter.Filter_ID; ")

    _sql.Append("DELETE FROM TransactionReportFilter " & _
                  "   FROM TransactionReportFilter " & _
                  "   JOIN PersonCredentials ON PersonCredentials.Credential_ID = TransactionReportFilter.Filter_ID " & _
                  "   JOIN @personIDs personIDs ON PersonCredentials.Person_ID = personIDs.ID; ")
    ' Every report that has no filter row with FilterType 2 or 14 left is set to AllPeople = 1.
    _sql.Append("UPDATE TransactionReport " & _
                  "	SET	AllPeople = 1 " & _
                  "	WHERE TransactionReport.ID NOT IN  " & _
                  "(SELECT TransactionReportFilter.TransactionReport_ID " & _
                  "										FROM TransactionReportFilter WHERE FilterType IN (2, 14));")


    ' The command runs on the transaction's connection and must carry that transaction; the
    ' parameters supply the principal, machine name and NA time zone ID that the batch refers to.
    Using comm As DbCommand = GetNewCommand(_sql.ToString, transaction.Connection, 0)
      comm.Parameters.Add(CreateParameterWithValue("@principalID", DbDataType.UniqueIdentifier, 16, principalID))
      comm.Parameters.Add(CreateParameterWithValue("@workStation", DbDataType.NVarChar, 255, Environment.MachineName))
      comm.Parameters.Add(CreateParameterWithValue("@NA_TimeZone_ID", DbDataType.UniqueIdentifier, 16, TimeZone.NATimeZoneID))
      comm.Transaction = transaction
      comm.ExecuteNonQuery()
    End Using
  End Sub


  ''' <summary>
  ''' Adds a list of Person objects to a site.
  ''' </summary>
  ''' <param name="people">The list of person objects to be added to the site.</param>
  ''' <param name="siteID">The ID of the site to which people needs to be added.</param>
  ''' <param name="siteName">Name of the site 'cause PSBS table only has the ID.</param>
  ''' <param name="principalID">Principal ID of the user who is performing the operation.</param>
  ''' <param name="transaction">Need the transaction object so that all the people's settings by site changes are recorded as successful or a fail.</param>
  Public Shared Sub BulkAddToSite(people As List(Of Valvivio.Person), siteID As Guid, siteName As String, principalID As Guid, transaction As DbTransaction)

    'Note: we are doing the sitename as string because we are always going to have the siteName in hand at all the places in the UI where
    'bulk add is invoked, that way we don't have to retreive the site to get to the name... would rather live without the sotredprocedures
    'used in L4 dbobject methods.

    Dim _sql As String = "DECLARE @PeopleIDs TABLE (ID uniqueidentifier NOT NULL);" & _
                        "DECLARE @SystemTransaction TABLE (ID uniqueidentifier NOT NULL, Site_ID uniqueidentifier NULL, " & _
                         "         TransactionDate datetime NOT NULL, [Type] int NOT NULL, ValvivioPrincipal_ID uniqueidentifier NOT NULL, " & _
                         "         Workstation nvarchar(255) NOT NULL, DescriptionFormat nvarchar(max) NOT NULL, " & _
                         "         ObjectType nvarchar(255) NOT NULL, ObjectString nvarchar(255) NULL, ObjectID uniqueidentifier);"

    'people that are already in the site should not have an entry inside PersonSettingsBySite so the statement is only updated with person ids who are not already in the Site
    For Each personID As Guid In (From p As Valvivio.Person In people
                                 Select p.ID)

      ' Each person is queued only if it has no PersonSettingsBySite row for the site yet, so
      ' already-enrolled people get neither a duplicate enrolment nor an audit entry. For example,
      ' with three people of whom one is already enrolled, @PeopleIDs holds two IDs.
      _sql &= String.Format("IF NOT EXISTS (SELECT Person_ID, Site_ID FROM PersonSettingsBySite WHERE Person_ID = '{0}' AND Site_ID = @SiteID) INSERT INTO @PeopleIDs (ID) VALUES ('{0}');", personID.ToString)
    Next


    ' One audit entry of Type 5 is prepared per queued person, with a description naming the
    ' person and the site; they are written into SystemTransaction later in the same batch.
    _sql &= "INSERT INTO @SystemTransaction(ID, Site_ID, TransactionDate, [Type], ValvivioPrincipal_ID, Workstation, " & _
        "       DescriptionFormat, ObjectType, ObjectString, ObjectID) " & _
        "	    SELECT NEWID(), @siteID, GETUTCDATE(), 5, @principalID, @workstation, " & _
        "           Person.GivenName + ' ' + Person.Surname + ' added to site ' + @siteName, 'Person', " & _
        "           Person.GivenName + ' ' + Person.Surname, p.ID " & _
        "       FROM @PeopleIDs p JOIN Person ON p.ID = Person.ID;"

    ' Enrolment inserts only the queued IDs, then LastUpdate and LastUpdateBy are set on those
    ' people.
    _sql &= "INSERT INTO PersonSettingsBySite (Person_ID, Site_ID) SELECT ID, @siteID FROM @PeopleIDs;"

    _sql &= "UPDATE Person SET LastUpdate = GETUTCDATE(), LastUpdateBy = @principalID " & _
              "FROM Person JOIN @PeopleIDs p ON Person.ID = p.ID; "

    _sql &= "INSERT INTO SystemTransaction(ID, Site_ID, TransactionDate, [Type], ValvivioPrincipal_ID, Workstation, " & _
        "       DescriptionFormat, ObjectType, ObjectString) " & _
        "	    SELECT ID, Site_ID, TransactionDate, [Type], ValvivioPrincipal_ID, Workstation, " & _
        "           DescriptionFormat, ObjectType, ObjectString FROM @SystemTransaction;"

    ' Each audit entry gets two items: the person at ListPosition 0 and the site at ListPosition
    ' 1. The two queued people from the example give two transactions and four items.
    _sql &= "INSERT INTO SystemTransactionItems (SystemTransaction_ID, [Type], ObjectID, ListPosition) " & _
        "	    SELECT ID, ObjectType, ObjectID, 0 FROM @SystemTransaction;" & _
        "INSERT INTO SystemTransactionItems (SystemTransaction_ID, [Type], ObjectID, ListPosition) " & _
        "	    SELECT ID, 'Site', @siteID, 1 FROM @SystemTransaction;"

    ' All statements run as one batch inside the caller's transaction, so enrolment and audit
    ' succeed or fail together.
    Using comm As DbCommand = GetNewCommand(_sql, transaction.Connection, 0)

      comm.Parameters.Add(CreateParameterWithValue("@siteID", DbDataType.UniqueIdentifier, 16, siteID))
      comm.Parameters.Add(CreateParameterWithValue("@siteName", DbDataType.NVarChar, 100, siteName))
      comm.Parameters.Add(CreateParameterWithValue("@principalID", DbDataType.UniqueIdentifier, 16, principalID))
      comm.Parameters.Add(CreateParameterWithValue("@workStation", DbDataType.NVarChar, 255, Environment.MachineName))
      comm.Transaction = transaction
      comm.ExecuteNonQuery()
    End Using

  End Sub

  ''' <summary>
  ''' Removes a list of people from a site by deleting any entry in the the tables PersonSettingsBySite, CredentialSettingsBySite and CredentialSiteGroups.
  ''' </summary>
  ''' <param name="personIDs">The list of IDs to be removed from the Site</param>
  ''' <param name="siteID">SiteID from which the people are to be removed.</param>
  ''' <param name="siteName">Name of the site 'cause PSBS table only has the ID.</param>
  ''' <param name="principalID">Principal ID of the user who is performing the operation.</param>
  ''' <param name="transaction">A transaction so that the operation can be rolledback on an exception.</param>
  Public Shared Sub BulkRemoveFromSite(personIDs As List(Of Guid), siteID As Guid, siteName As String, FullUpload As Boolean, principalID As Guid, transaction As DbTransaction)

    'Note: we are doing the sitename as string because we are always going to have the siteName in hand at all the places in the UI where
    'bulk remove is invoked, that way we don't have to retreive the site to get to the name... would rather live without the sotredprocedures
    'used in L4 dbobject methods.

    Dim _sql As String = "DECLARE @PeopleIDs TABLE (ID uniqueidentifier NOT NULL);" & _
                        "DECLARE @Credentials TABLE (ID uniqueidentifier NOT NULL, CredentialName nvarchar(100) NOT NULL);" & _
                        "DECLARE @CredentialGroups TABLE (Credential_ID uniqueidentifier NOT NULL, " & _
                         "         Group_ID uniqueidentifier NOT NULL, GroupName nvarchar(50) NOT NULL);" & _
                        "DECLARE @Groups TABLE (ID uniqueidentifier NOT NULL, GroupDesc nvarchar(MAX) NOT NULL);" & _
                        "DECLARE @SystemTransaction TABLE (ID uniqueidentifier NOT NULL, Site_ID uniqueidentifier NULL, " & _
                         "         TransactionDate datetime NOT NULL, [Type] int NOT NULL, ValvivioPrincipal_ID uniqueidentifier NOT NULL, " & _
                         "         Workstation nvarchar(255) NOT NULL, DescriptionFormat nvarchar(max) NOT NULL, " & _
                         "         ObjectType nvarchar(255) NOT NULL, ObjectString nvarchar(255) NULL, ObjectID uniqueidentifier);"

    ' Every listed ID is queued without checking enrolment; people not enrolled in the site simply
    ' match no rows in the DELETE statements below.
    For Each personID As Guid In personIDs
      _sql &= String.Format("INSERT INTO @PeopleIDs (ID) VALUES ('{0}');", personID.ToString)
    Next

    ' Only non-deleted credentials are collected. The display name is the Number followed by " - "
    ' and the Name, or the Number alone when Name is NULL.
    _sql &= "INSERT INTO @Credentials (ID, CredentialName) " & _
        "       SELECT [Credential].ID, [Credential].Number + IIF([Credential].Name IS NULL,'',' - ' + [Credential].Name) " & _
        "       FROM [Credential] JOIN PersonCredentials ON [Credential].ID = PersonCredentials.Credential_ID " & _
        "       JOIN @PeopleIDs p ON PersonCredentials.Person_ID = p.ID WHERE [Credential].Deleted = 0;"

    _sql &= "INSERT INTO @CredentialGroups (Credential_ID, Group_ID, GroupName) " & _
        "	    SELECT c.ID, [Group].ID, [Group].Name " & _
        "	    FROM [Group] JOIN CredentialSiteGroups ON [Group].ID = CredentialSiteGroups.Group_ID " & _
        "            AND CredentialSiteGroups.Site_ID = @siteID " & _
        "	    JOIN @Credentials c ON CredentialSiteGroups.Credential_ID = c.ID;"

    ' FOR XML PATH('') joins the group names of each credential into one string, each name
    ' preceded by CR LF. .value('.', ...) turns the XML back into plain text so characters are not
    ' entity-escaped. @Groups.ID holds the Credential_ID, and the ORDER BY does not fix the order
    ' of the names within a credential.
    _sql &= "INSERT INTO @Groups " & _
        "       SELECT DISTINCT cg2.Credential_ID, " & _
        "       (SELECT CHAR(13) + CHAR(10) + cg1.GroupName " & _
        "        FROM @CredentialGroups cg1 	     WHERE cg1.Credential_ID = cg2.Credential_ID " & _
        "        ORDER BY cg1.Credential_ID " & _
        "        FOR XML PATH (''), TYPE).value('.','nvarchar(MAX)') AS GroupList " & _
        "       FROM @CredentialGroups cg2;"

    ' Three kinds of audit entries are prepared: Type 6 for each person removed, Type 6 for each
    ' credential whose site settings are removed, and Type 3 for each credential removed from
    ' groups, with the group list appended to the description.
    _sql &= "INSERT INTO @SystemTransaction(ID, Site_ID, TransactionDate, [Type], ValvivioPrincipal_ID, Workstation, " & _
        "       DescriptionFormat, ObjectType, ObjectString, ObjectID) " & _
        "	    SELECT NEWID(), @siteID, GETUTCDATE(), 6, @principalID, @workstation, " & _
        "           Person.GivenName + ' ' + Person.Surname + ' removed from site ' + @siteName, 'Person', " & _
        "           Person.GivenName + ' ' + Person.Surname, p.ID " & _
        "       FROM @PeopleIDs p JOIN Person ON p.ID = Person.ID;"

    _sql &= "INSERT INTO @SystemTransaction(ID, Site_ID, TransactionDate, [Type], ValvivioPrincipal_ID, Workstation, " & _
        "       DescriptionFormat, ObjectType, ObjectString, ObjectID) " & _
        "	    SELECT NEWID(), @siteID, GETUTCDATE(), 6, @principalID, @workstation, " & _
        "           'Settings for credential ' + CredentialName + ' removed from site ' + @siteName, " & _
        "           'Credential', CredentialName, ID " & _
        "	    FROM @Credentials;"

    _sql &= "INSERT INTO @SystemTransaction(ID, Site_ID, TransactionDate, [Type], ValvivioPrincipal_ID, Workstation, " & _
        "       DescriptionFormat, ObjectType, ObjectString, ObjectID) " & _
        "       SELECT NEWID(), @siteID, GETUTCDATE(), 3, @principalID, @workstation, " & _
        "           'Credential ' + CredentialName + ' in site ' + @siteName + ' removed from groups:' + g.GroupDesc, " & _
        "	        'Credential', CredentialName, c.ID " & _
        "       FROM @Credentials c JOIN @Groups g ON c.ID = g.ID;"
    'delete all credential site groups without regard to deleted state of group - it is job of
    'CredentialSiteGroup trigger to decide what to do with access records
    _sql &= "DELETE FROM CredentialSiteGroups " & _
        "       FROM CredentialSiteGroups JOIN @Credentials c ON CredentialSiteGroups.Credential_ID = c.ID " & _
        "       WHERE CredentialSiteGroups.Site_ID = @siteID;"

    ' Only rows for this site are deleted; the people's credential settings, group links and
    ' enrolments in other sites stay as they are.
    _sql &= "DELETE FROM CredentialSettingsBySite " & _
        "       FROM CredentialSettingsBySite JOIN @Credentials c ON CredentialSettingsBySite.Credential_ID = c.ID " & _
        "       WHERE CredentialSettingsBySite.Site_ID = @siteID;"

    _sql &= "DELETE FROM PersonSettingsBySite " & _
        "       FROM PersonSettingsBySite JOIN @PeopleIDs p ON PersonSettingsBySite.Person_ID = p.ID " & _
        "       WHERE PersonSettingsBySite.Site_ID = @siteID;"


    _sql &= "UPDATE Person SET LastUpdate = GETUTCDATE(), LastUpdateBy = @principalID " & _
              "FROM Person JOIN @PeopleIDs p ON Person.ID = p.ID; "

    _sql &= "INSERT INTO SystemTransaction(ID, Site_ID, TransactionDate, [Type], ValvivioPrincipal_ID, Workstation, " & _
        "       DescriptionFormat, ObjectType, ObjectString) " & _
        "	    SELECT ID, Site_ID, TransactionDate, [Type], ValvivioPrincipal_ID, Workstation, " & _
        "           DescriptionFormat, ObjectType, ObjectString FROM @SystemTransaction;"

    ' Person entries get the person at position 0 and the site at position 1. Every credential
    ' entry gets the credential at position 0, and each Type 3 credential entry also gets one
    ' position-1 item per group it was removed from.
    _sql &= "INSERT INTO SystemTransactionItems (SystemTransaction_ID, [Type], ObjectID, ListPosition) " & _
        "	    SELECT ID, ObjectType, ObjectID, 0 FROM @SystemTransaction WHERE ObjectType = 'Person';" & _
        "INSERT INTO SystemTransactionItems (SystemTransaction_ID, [Type], ObjectID, ListPosition) " & _
        "	    SELECT ID, 'Site', @siteID, 1 FROM @SystemTransaction WHERE ObjectType = 'Person';" & _
        "INSERT INTO SystemTransactionItems (SystemTransaction_ID, [Type], ObjectID, ListPosition) " & _
        "	    SELECT ID, ObjectType, ObjectID, 0 FROM @SystemTransaction st WHERE ObjectType = 'Credential';" & _
        "INSERT INTO SystemTransactionItems (SystemTransaction_ID, [Type], ObjectID, ListPosition) " & _
        "       SELECT ID, 'Group', cg.Group_ID, 1 " & _
        "       FROM @SystemTransaction st JOIN @CredentialGroups cg ON st.ObjectID = cg.Credential_ID" & _
        "       WHERE ObjectType = 'Credential' AND [Type] = 3;"


    ' FullUpload runs the site-wide upload procedure; otherwise only the collected credentials are
    ' packaged for this site with UpdateType 'D'.
    If FullUpload Then
      _sql &= "EXEC [sp_SiteFullUpload] @SiteID =  @siteID;"
    Else

      _sql &= "DECLARE @Sites IDsTable; "
      _sql &= "INSERT INTO @Sites (ID) VALUES (@siteID); "

      _sql &= "DECLARE @CredentialIDs IDsTable; "
      _sql &= "INSERT INTO @CredentialIDs SELECT ID FROM @Credentials; "
      _sql &= "EXEC [sp_CredentialsSitesPackages] @CredentialIDs = @CredentialIDs, @SiteIDs = @Sites, @UpdateType = 'D';"

    End If

    Using comm As DbCommand = GetNewCommand(_sql, transaction.Connection, 0)

      comm.Parameters.Add(CreateParameterWithValue("@siteID", DbDataType.UniqueIdentifier, 16, siteID))
      comm.Parameters.Add(CreateParameterWithValue("@siteName", DbDataType.NVarChar, 100, siteName))
      comm.Parameters.Add(CreateParameterWithValue("@principalID", DbDataType.UniqueIdentifier, 16, principalID))
      comm.Parameters.Add(CreateParameterWithValue("@workStation", DbDataType.NVarChar, 255, Environment.MachineName))
      comm.Transaction = transaction
      comm.ExecuteNonQuery()
    End Using

    ' When site enrolment is enforced, people left with no site are removed in the same
    ' transaction, after the removal batch has run.
    If Global.Valvivio.ApplicationSettings.AppSettings.EnforcePeopleSiteEnrollment Then
      DeletePeopleNotInSite(transaction)
    End If

  End Sub

  ''' <summary>
  ''' Does nothing when People is Nothing or empty. Otherwise it touches LastUpdate for every listed
  ''' person, applies each supported property update, and logs one Updated entry per non-deleted
  ''' person, all in one batch on the caller's transaction.
  ''' </summary>
  Public Shared Sub BulkUpdate(settings As PersonBulkUpdateSettings, transaction As DbTransaction)
    If Not settings.People Is Nothing AndAlso Not settings.People.Count = 0 Then

      Dim comm As DbCommand = transaction.Connection.CreateCommand()
      Dim sql As New StringBuilder
      Dim systemTransactionDescription As New StringBuilder

      sql.Append("Create Table #tempSystemTransaction(" & _
                   "[ID] [uniqueidentifier] NOT NULL," & _
                   "[Site_ID] [uniqueidentifier] NULL," & _
                   "[TransactionDate] [datetime] NOT NULL," & _
                   "[Type] [int] NOT NULL," & _
                   "[ValvivioPrincipal_ID] [uniqueidentifier] NOT NULL," & _
                   "[Workstation] [nvarchar](255) NOT NULL," & _
                   "[DescriptionFormat] [nvarchar](max) NOT NULL," & _
                   "[ObjectType] [nvarchar](255) NOT NULL," & _
                   "[ObjectString] [nvarchar](255) NULL, " & _
                   "[ObjectID] uniqueidentifier);" & _
                " ")

      sql.Append("DECLARE @personIDs IDsTable; ")

      ' Each person's GUID is written as a literal INSERT into the @personIDs table variable,
      ' which later statements join against.
      For Each _person_ID As Guid In (From p As Valvivio.Person In settings.People
                                      Select p.ID)
        sql.Append(String.Format("Insert Into @personIDs (id) Values('{0}'); ", _person_ID.ToString))
      Next

      sql.Append("Update Person " & _
                    "Set LastUpdate = GETUTCDATE(), LastUpdateBy = @PrincipalID " & _
                    "From Person Join @personIDs personIDs On personIDs.ID = Person.ID; ")

      ' Only the property name "IsActive" has a Case here; other entries add no SQL and no
      ' description text. The audit entries are written whatever the entries were, so their
      ' description can be empty.
      For Each propertyToUpdate In settings.UpdateSettings
        Select Case propertyToUpdate.PropertyToUpdate
          Case "IsActive"
            systemTransactionDescription.Append(String.Format("Is Active Set To: {0}", propertyToUpdate.Value))
            'add in a packaging call to server after the transaction completes - Package either a full upload or deactivate people
            Dim sqlPeoplePackages As String = "EXEC [sp_PeoplePackages] @PeopleIDs = @personIDs, @UpdateType = 'U'; "

            sql.Append("Update [Person] Set IsActive = @IsActive " & _
                       "From [Person] Join @personIDs personIDs On personIDs.ID = [Person].ID; ")


            comm.Parameters.Add(CreateParameter("@IsActive", DbDataType.Bit, 1, "IsActive",
                            DataRowVersion.Current, False, ParameterDirection.Input))
            ' The value is set directly on the parameter; the source column given to
            ' CreateParameter is not read by ExecuteNonQuery.
            comm.Parameters("@IsActive").Value = propertyToUpdate.Value

            ' People are packaged with UpdateType 'U' only when FullUpload is False; with
            ' FullUpload set, this batch queues no package or upload call.
            If Not settings.FullUpload Then
              sql.Append(sqlPeoplePackages)
            End If
        End Select

      Next

      ' Audit entries are written only for people not marked Deleted. The temp table carries
      ' ObjectID so the same generated ID links each SystemTransaction row to its item.
      sql.Append("Insert Into #tempSystemTransaction " & _
                        " ([ID],[Site_ID],[TransactionDate],[Type],[ValvivioPrincipal_ID],[Workstation],[DescriptionFormat],[ObjectType],[ObjectString],[ObjectID]) " & _
                        " Select NEWID(), NULL, GETUTCDATE(), @Type, @PrincipalID, @Workstation, @DescriptionFormat, 'Person', (pt.GivenName + ' ' + pt.Surname), pt.ID " & _
                        " From Person pt Join @personIDs personIDs on personIDs.ID = pt.ID Where pt.Deleted = 0; " & _
                   "Insert Into SystemTransaction " & _
                        " ([ID],[Site_ID],[TransactionDate],[Type],[ValvivioPrincipal_ID],[Workstation],[DescriptionFormat],[ObjectType],[ObjectString]) " & _
                   "Select [ID],[Site_ID],[TransactionDate],[Type],[ValvivioPrincipal_ID],[Workstation],[DescriptionFormat],[ObjectType],[ObjectString] " & _
                        " From #tempSystemTransaction; " & _
                   "Insert Into [SystemTransactionItems] " & _
                        " ([SystemTransaction_ID], [Type], [ObjectID], [ListPosition]) Select tempTrans.ID, tempTrans.[Type], tempTrans.[ObjectID], 0 From #tempSystemTransaction tempTrans; ")

      sql.Append("Drop Table #tempSystemTransaction;  ")

      comm.CommandText = sql.ToString
      ' The audit type is SystemTransactionType.Updated, and the description collected from the
      ' handled entries is sent as a single nvarchar parameter.
      comm.Parameters.Add(CreateParameterWithValue("@Type", DbDataType.Int, 4, SystemTransactionType.Updated))
      comm.Parameters.Add(CreateParameterWithValue("@PrincipalID", DbDataType.UniqueIdentifier, 16, CType(Thread.CurrentPrincipal, Global.Valvivio.ValvivioPrincipal).ID))
      comm.Parameters.Add(CreateParameterWithValue("@Workstation", DbDataType.NVarChar, 255, My.Computer.Name))
      comm.Parameters.Add(CreateParameterWithValue("@DescriptionFormat", DbDataType.NVarChar, 0, systemTransactionDescription.ToString))


      comm.Transaction = transaction
      comm.CommandTimeout = 0
      comm.ExecuteNonQuery()
      comm.Dispose()
      comm = Nothing
    End If
  End Sub

  ''' <summary>
  ''' Returns True only when the batch ran and its transaction committed. It returns False when the
  ''' connection cannot be opened or when any statement fails, in which case the transaction is
  ''' rolled back and the error logged.
  ''' </summary>
  Public Shared Function BulkActivateDeactivate(peopleIDs As List(Of Guid), activate As Boolean, doFullUpload As Boolean) As Boolean
    Dim success As Boolean = False

    ' The IDs go into an IDsTable table variable so they can be passed to the upload and package
    ' procedures as a table parameter.
    Dim sql As String = "DECLARE @personIDs IDsTable; "
    For Each id As Guid In peopleIDs
      sql &= String.Format("INSERT INTO @personIDs (ID) VALUES ('{0}');", id.ToString)
    Next

    sql &= "UPDATE Person " & _
              "SET LastUpdate = GETUTCDATE(), LastUpdateBy = @PrincipalID, IsActive = @IsActive " & _
              "FROM Person JOIN @personIDs personIDs ON personIDs.ID = Person.ID;"

    'add in a packaging call to server after the transaction completes - Package either a full upload or deactivate people
    If doFullUpload Then
      sql &= "EXEC [sp_PeopleFullUpload] @PeopleIDs = @personIDs; "
    Else
      sql &= "EXEC [sp_PeoplePackages] @PeopleIDs = @personIDs, @UpdateType = 'U'; "
    End If


    'Look for all affected access levels, and mark devices dirty so tempcred lists are corrected on a peoplefullupload
    'N.B. do not do this remarked clause after the transaction is closed - it must happen in same transaction, to prevent the server
    'sending deviceStatus request after we have done the peoplefullupload but before we mark the devices as dirty
    sql &= "IF EXISTS (SELECT TOP 1 * FROM DoorGroup WHERE Deleted = 0) " & _
            "UPDATE DeviceStatus SET Dirty = 1 " & _
            "FROM CredentialSettingsBySite " & _
            "INNER JOIN CredentialSiteGroups ON CredentialSiteGroups.Credential_ID = CredentialSettingsBySite.Credential_ID " & _
                   "       AND CredentialSiteGroups.Site_ID = CredentialSettingsBySite.Site_ID " & _
            "INNER JOIN EPlexGroupAccessLevel ON EPlexGroupAccessLevel.Group_ID = CredentialSiteGroups.Group_ID " & _
                   "       AND EPlexGroupAccessLevel.TimeZone_ID != @NATimeZone_ID " & _
            "INNER JOIN DeviceStatus ON DeviceStatus.Device_ID = EPlexGroupAccessLevel.EPlexDoor_ID " & _
            "INNER JOIN [Group] ON [Group].ID = CredentialSiteGroups.Group_ID " & _
            "INNER JOIN PersonCredentials ON PersonCredentials.Credential_ID = CredentialSiteGroups.Credential_ID " & _
            "INNER JOIN Person ON Person.ID = PersonCredentials.Person_ID " & _
            "INNER JOIN PersonType ON PersonType.ID = Person.PersonType_ID " & _
            "INNER JOIN @personIDs personIDs ON personIDs.ID = Person.ID " & _
            "WHERE [Group].IsEPlex = 1 AND PersonType.EPlexPersonType > -1; "


    ' Unlike BulkUpdate, the audit select here has no Deleted filter, so every listed person with
    ' a Person row gets an entry.
    sql &= "CREATE TABLE #tempSystemTransaction(" & _
              "   ID uniqueidentifier NOT NULL, " & _
              "   TransactionDate datetime NOT NULL," & _
              "   [Type] int NOT NULL, " & _
              "   ValvivioPrincipal_ID uniqueidentifier NOT NULL," & _
              "   Workstation nvarchar(255) NOT NULL," & _
              "   DescriptionFormat nvarchar(max) NOT NULL," & _
              "   ObjectType nvarchar(255) NOT NULL," & _
              "   ObjectString nvarchar(255) NULL," & _
              "   ObjectID uniqueidentifier);" & _
            "INSERT INTO #tempSystemTransaction " & _
              "   (ID, TransactionDate, [Type], ValvivioPrincipal_ID, Workstation, DescriptionFormat, " & _
              "    ObjectType, ObjectString, ObjectID) " & _
              "SELECT NEWID(), GETUTCDATE(), @Type, @PrincipalID, @Workstation, @DescriptionFormat, " & _
              "   @ObjectType, (pt.GivenName + ' ' + pt.Surname), pt.ID " & _
              "FROM Person pt JOIN @personIDs personIDs ON personIDs.ID = pt.ID; " & _
            "INSERT INTO SystemTransaction " & _
            "      (ID, TransactionDate, [Type], ValvivioPrincipal_ID, Workstation, DescriptionFormat, ObjectType, ObjectString)" & _
            "SELECT ID, TransactionDate, [Type], ValvivioPrincipal_ID, Workstation, DescriptionFormat, ObjectType, ObjectString " & _
            "FROM #tempSystemTransaction; " & _
            "INSERT INTO SystemTransactionItems " & _
            "   (SystemTransaction_ID, [Type], ObjectID, ListPosition)" & _
            "SELECT tempTrans.ID, tempTrans.[Type], tempTrans.ObjectID, 0 FROM #tempSystemTransaction tempTrans;" & _
            "DROP TABLE #tempSystemTransaction;"

    Using conn As DbConnection = GetNewConnection()
      If Not OpenConnection(conn) Then Return False

      Using comm As DbCommand = GetNewCommand(sql, conn, 0)
        ' The connection, command and transaction belong to this method alone, so the activation,
        ' packaging, device flags and audit rows commit or roll back together.
        Using tran As DbTransaction = conn.BeginTransaction
          Try
            comm.Transaction = tran

            comm.Parameters.Add(CreateParameterWithValue("@IsActive", DbDataType.Bit, 1, activate))
            comm.Parameters.Add(CreateParameterWithValue("@Type", DbDataType.Int, 4, SystemTransactionType.Updated))
            comm.Parameters.Add(CreateParameterWithValue("@ObjectType", DbDataType.NVarChar, 255, "Person"))
            comm.Parameters.Add(CreateParameterWithValue("@PrincipalID", DbDataType.UniqueIdentifier, 16, CType(Thread.CurrentPrincipal, Global.Valvivio.ValvivioPrincipal).ID))
            comm.Parameters.Add(CreateParameterWithValue("@Workstation", DbDataType.NVarChar, 255, My.Computer.Name))
            comm.Parameters.Add(CreateParameterWithValue("@DescriptionFormat", DbDataType.NVarChar, 0, String.Format("Is Active Set To: {0}", activate)))
            comm.Parameters.Add(CreateParameterWithValue("@NATimeZone_ID", DbDataType.UniqueIdentifier, 16, TimeZone.NATimeZoneID))

            comm.ExecuteNonQuery()

            tran.Commit()
            success = True
          Catch ex As Exception
            'log and rollback
            tran.Rollback()
            ' The logged text is the exception text, a newline, the stack trace and another
            ' newline.
            ErrorManagement.LogError(String.Format("{1}{0}{2}{0}", Environment.NewLine, ex.ToString, ex.StackTrace))
          End Try
        End Using
      End Using
    End Using

    Return success
  End Function

#End Region

  ''' <summary>
  ''' Raises the PersonAdded event when a row is added to the person table in an unchanged state.
  ''' </summary>
  Private Shared Sub Row_Changed(ByVal sender As Object, ByVal e As DataRowChangeEventArgs)
    ' Only Add actions on rows already in the Unchanged state raise PersonAdded. A new row added
    ' through Rows.Add in Save is in the Added state at this point, so it raises no event.
    Select Case e.Action
      Case DataRowAction.Add
        If e.Row.RowState = DataRowState.Unchanged Then
          RaiseEvent PersonAdded(e.Row, New EventArgs)
        End If
    End Select
  End Sub

  ''' <summary>
  ''' Reads the Deleted flag straight from the database. Returns False both when no row has this ID
  ''' and when the connection cannot be opened, so False alone does not prove the person exists.
  ''' </summary>
  Friend Shared Function PersonHasBeenDeleted(ByVal id As Guid) As Boolean

    Using conn As DbConnection = GetNewConnection()
      Using comm As DbCommand = GetNewCommand("SELECT [Deleted] FROM [Person] WHERE [ID] = @ID", conn)
        comm.Parameters.Add(CreateParameterWithValue("@ID", DbDataType.UniqueIdentifier, 16, "ID", id))
        Try
          conn.Open()
        Catch ex As Exception
          ErrorManagement.LogError(ex.ToString())
          DatabaseState.CanConnect = False
          Return False
        End Try

        ' CloseConnection closes the connection when the reader is disposed, and SingleRow tells
        ' the provider that at most one row is expected.
        Using reader As DbDataReader = comm.ExecuteReader(CommandBehavior.CloseConnection Or CommandBehavior.SingleRow)
          If reader.Read Then
            Return CType(reader("Deleted"), Boolean)
          Else
            Return False
          End If
        End Using
      End Using
    End Using
  End Function

  Friend Shared Sub SaveVisitor(ByVal personID As Guid, ByVal transaction As DbTransaction)
    ' The person is looked up in the shared table field through a Select filter on the ID text,
    ' and the first match is taken.
    Dim row As DataRow = table.Select(String.Format("ID = '{0}'", personID)).FirstOrDefault

    If row IsNot Nothing AndAlso row.RowState = DataRowState.Unchanged Then
      ' Only an Unchanged row is written. SetModified makes the adapter run the update procedure
      ' with the current values and the RowVersion as loaded; AcceptChanges then returns the row
      ' to Unchanged. Rows with pending edits or no match are left alone.
      row.SetModified()
      Common.Save(row, theadapter, transaction)
      row.AcceptChanges()
    End If
  End Sub

  ''' <summary>
  ''' Returns True when at least one PersonSettingsBySite row links the person to the site. Returns
  ''' False when there is none, when the database is flagged unreachable, or when the connection
  ''' fails to open.
  ''' </summary>
  Public Shared Function IsEnrolledInSite(personID As Guid, siteID As Guid) As Boolean
    If Not DatabaseState.CanConnect Then
      Return False
    End If

    Dim ds As New DataSet()
    Using conn As DbConnection = GetNewConnection()
      Using comm As DbCommand = GetNewCommand("SELECT Person_ID FROM PersonSettingsBySite WHERE Person_ID=@Person_ID AND Site_ID=@Site_ID", conn)
        comm.Parameters.Add(CreateParameterWithValue("@Person_ID", DbDataType.UniqueIdentifier, 16, personID))
        comm.Parameters.Add(CreateParameterWithValue("@Site_ID", DbDataType.UniqueIdentifier, 16, siteID))
        Try
          conn.Open()
        Catch ex As Exception
          ErrorManagement.LogError(ex.ToString())
          DatabaseState.CanConnect = False
          Return False
        End Try

        Using adapter As DbDataAdapter = GetNewDataAdapter(comm)
          adapter.Fill(ds)
        End Using
      End Using
    End Using
    If ds.Tables.Item(0).Rows.Count > 0 Then
      Return True
    Else
      Return False
    End If
  End Function

  ''' <summary>
  ''' The procedure runs in the caller's transaction. Thread.CurrentPrincipal must be a
  ''' ValvivioPrincipal.
  ''' </summary>
  Public Shared Sub DeletePeopleNotInSite(transaction As DbTransaction)
    Dim comm As DbCommand = transaction.Connection.CreateCommand()
    comm.Transaction = transaction
    comm.CommandType = CommandType.StoredProcedure
    comm.CommandText = "sp_deletePeopleNotInSite"
    comm.Parameters.Add(CreateParameterWithValue("@principalID", DbDataType.UniqueIdentifier, 16, CType(Thread.CurrentPrincipal, Global.Valvivio.ValvivioPrincipal).ID))
    comm.Parameters.Add(CreateParameterWithValue("@Workstation", DbDataType.NVarChar, 255, My.Computer.Name))
    comm.ExecuteNonQuery()
  End Sub

  ''' <summary>
  ''' Checks the visible people in the personsettingsbysite table if all the visible people exist in packagedpersonsettingsbysite table
  ''' </summary>
  ''' <param name="personID">the id of that person to be checked</param>
  ''' <returns>true if the person is in the site but is not visible or false</returns>
  ''' <remarks>This feature is not road mapped, RLS visible</remarks>
  Public Shared Function InSiteNotSeenByUser(personID As Guid) As Boolean
    Return JoinPersonSettingsBySite.InSiteNotSeenByUser(personID)
  End Function

  ''' <summary>
  ''' Returns True when a non-deleted person has exactly this CustomID. No match or a failed
  ''' connection gives False.
  ''' </summary>
  Public Shared Function CustomPersonIDExists(ByVal id As String) As Boolean

    Using conn As DbConnection = GetNewConnection()

      Using comm As DbCommand = GetNewCommand("SELECT CustomID FROM [Person] WHERE [CustomID] = @CustomID And Deleted = 0", conn)
        comm.Parameters.Add(CreateParameterWithValue("@CustomID", DbDataType.NVarChar, 255, "CustomID", id))

        Try
          conn.Open()
        Catch ex As Exception
          ErrorManagement.LogError(ex.ToString())
          DatabaseState.CanConnect = False
          Return False
        End Try

        Using reader As DbDataReader = comm.ExecuteReader(CommandBehavior.CloseConnection Or CommandBehavior.SingleRow)
          If reader.Read Then
            ' The If yields an Integer that is converted to Boolean on return: 1 becomes True and
            ' 0 becomes False.
            Return If(IsDBNull(reader("CustomID")), 0, 1)
          Else
            Return False
          End If
        End Using
      End Using
    End Using
  End Function

#Region "JALVARO"

  ''' <summary>
  ''' Returns distinct non-deleted people who hold a non-deleted credential in any group at the
  ''' given site. It opens its own connection without checking DatabaseState, so connection errors
  ''' propagate to the caller.
  ''' </summary>
  Friend Shared Function JalvaroPeopleInSite(site As Valvivio.Site) As DataTable
    Dim qry As String = "SELECT DISTINCT Person.* " & _
      "FROM Person " & _
        "INNER JOIN PersonCredentials ON PersonCredentials.Person_ID = Person.ID " & _
        "INNER JOIN [Credential] On [Credential].ID = PersonCredentials.Credential_ID " & _
        "INNER JOIN CredentialSiteGroups csg On csg.Credential_ID = [Credential].ID " & _
        "INNER JOIN [Group] grp On grp.ID = csg.Group_ID " & _
      "WHERE csg.Site_ID = @Site_ID AND Person.Deleted = 0 AND [Credential].Deleted = 0"


    Dim tempTable As New DataTable

    Using conn As DbConnection = GetNewConnection(), comm As DbCommand = GetNewCommand(qry, conn)
      comm.Parameters.Add(CreateParameterWithValue("@Site_ID", DbDataType.UniqueIdentifier, 16, site.ID))
      comm.Connection.Open()
      Using reader As DbDataReader = comm.ExecuteReader
        ' Load builds the table's columns from the reader, so the result has no primary key or
        ' schema taken from the Person table of ds.
        tempTable.Load(reader)
      End Using
    End Using

    Return tempTable
  End Function

  ''' <summary>
  ''' Runs inside the caller's transaction and returns distinct non-deleted people with a
  ''' non-deleted credential in any of the listed groups; the group IDs are sent through an IDsTable
  ''' table variable.
  ''' </summary>
  Friend Shared Function JalvaroPeopleAssignedToChangedGroup(groupIDs As List(Of Guid), transaction As DbTransaction) As DataTable
    Dim sql As New StringBuilder

    sql.Append("DECLARE @groupIDs IDsTable; ")

    For Each groupID As Guid In groupIDs
      sql.Append(String.Format("INSERT INTO @groupIDs (id) VALUES('{0}'); ", groupID.ToString))
    Next

    sql.Append("SELECT DISTINCT Person.*
                                FROM Person INNER JOIN PersonCredentials ON PersonCredentials.Person_ID = Person.ID
	                                INNER JOIN [Credential] On [Credential].ID = PersonCredentials.Credential_ID
	                                INNER JOIN CredentialSiteGroups csg On csg.Credential_ID = [Credential].ID
	                                INNER JOIN [Group] grp On grp.ID = csg.Group_ID
	                                INNER JOIN @groupIDs ChangedGroups ON ChangedGroups.ID = grp.ID
                                WHERE Person.Deleted = 0 AND [Credential].Deleted = 0;")

    Dim tempTable As New DataTable

    Using comm As DbCommand = GetNewCommand(sql.ToString, transaction.Connection)
      comm.Transaction = transaction
      Using reader As DbDataReader = comm.ExecuteReader
        tempTable.Load(reader)
      End Using
    End Using

    Return tempTable
  End Function

  ''' <summary>
  ''' Declared without an As clause, so the caller receives an Object holding the DataTable. It
  ''' returns distinct non-deleted people linked to any of the given credential IDs, read inside the
  ''' caller's transaction.
  ''' </summary>
  Friend Shared Function GetPersonRowFromCredentialIDs(credentialIDs As List(Of Guid), transaction As DbTransaction)
    Dim sql As New StringBuilder

    sql.AppendLine("DECLARE @credentialIDs IDsTable;")

    For Each credentialID As Guid In credentialIDs
      sql.AppendLine(String.Format("INSERT INTO @credentialIDs (ID) VALUES ('{0}');", credentialID.ToString))
    Next

    sql.Append("SELECT DISTINCT Person.*
                                FROM Person INNER JOIN PersonCredentials ON PersonCredentials.Person_ID = Person.ID	                                
	                                INNER JOIN @credentialIDs credentialIDs ON credentialIDs.ID = PersonCredentials.Credential_ID
                                WHERE Person.Deleted = 0;")

    Dim tempTable As New DataTable

    Using comm As DbCommand = GetNewCommand(sql.ToString, transaction.Connection)
      comm.Transaction = transaction
      Using reader As DbDataReader = comm.ExecuteReader
        tempTable.Load(reader)
      End Using
    End Using

    Return tempTable
  End Function

#End Region

#End Region

End Class
End Namespace
