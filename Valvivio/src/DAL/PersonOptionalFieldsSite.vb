' Keeps each person's site-specific optional field values, meaning PersonOptionalFields rows whose
' Site_ID is set, in a cached DataTable and moves them to and from the database. An adapter built
' when the type loads supplies the select, insert, update and delete commands. Populate fetches
' one person's rows into a clone and merges them into either the cached table or a caller's
' working table, reconciling rows that no longer exist in the database. GetOptionalFieldValues and
' Create choose between the cached table and a separate copy depending on Person.IsInCommonTable,
' and Save writes single rows through the adapter.
Imports System.Data.Common
Imports System.Data.SqlClient
Imports System.Text


Namespace DAL
Friend Class PersonOptionalFieldsSite

    ''' <summary>
    ''' Used both to create the cached table and to look up rows in Common.ds for Find,
    ''' GetMaxRowVersion and the two site handlers.
    ''' </summary>
    Private Shared tableName As String = "PersonOptionalFieldsSite"
    Private Shared theAdapter As DbDataAdapter = CreatePersonOptionalFieldsDataAdapter()

    ''' <summary>
    ''' Must stay below tableName: shared field initializers run in textual order, so placing this
    ''' first would pass Nothing as the name.
    ''' </summary>
    Private Shared table As DataTable = Common.CreateTableAndFillSchema(tableName, "PersonOptionalFields")

    ''' <summary>
    ''' Runs once per type. RowDeleted is routed to Row_Changed too, but that handler acts only on
    ''' Add actions, so deletions raise nothing through it.
    ''' </summary>
    Shared Sub New()
        AddHandler table.RowChanged, AddressOf Row_Changed
        AddHandler table.RowDeleted, AddressOf Row_Changed
        AddHandler JoinSiteOptionalFields.OptionalFieldSiteRemoved, AddressOf SiteOptionalFieldRemoved
        AddHandler JoinSiteOptionalFields.OptionalFieldSiteAdded, AddressOf SiteOptionalFieldAdded
    End Sub

    ''' <summary>
    ''' Only the select command gets a connection here. The update uses optimistic concurrency: it
    ''' matches both ID and the row's original RowVersion, so if the row changed in the database
    ''' after it was read, zero rows are affected.
    ''' </summary>
    Private Shared Function CreatePersonOptionalFieldsDataAdapter() As DbDataAdapter

        Dim theAdapter = Common.GetNewDataAdapter
        Dim slctCmd As DbCommand = Common.GetNewCommand
        Dim inserCmd As DbCommand = Common.GetNewCommand
        Dim updtCmd As DbCommand = Common.GetNewCommand
        Dim delCmd As DbCommand = Common.GetNewCommand

        'select command
        slctCmd.CommandText = "SELECT * FROM PersonOptionalFields WHERE Person_ID = @Person_ID AND Site_ID IS NOT NULL"
        ' Rows with a null Site_ID are excluded, so every method that fills through this adapter
        ' sees only site-bound values.
        slctCmd.Connection = Common.GetNewConnection
        slctCmd.Parameters.Add(Common.CreateParameter("@Person_ID", Enums.DbDataType.UniqueIdentifier, 16, "Person_ID", _
                                                      DataRowVersion.Current, False, ParameterDirection.Input))
        theAdapter.SelectCommand = slctCmd

        'Insert command
        inserCmd.CommandText = "INSERT INTO PersonOptionalFields " & _
                               "(ID, Person_ID, OptionalField_ID, Site_ID, Value) " & _
                                "VALUES (@ID, @Person_ID, @OptionalField_ID, @Site_ID, @Value)"
        inserCmd.Parameters.Add(Common.CreateParameter("@ID", Enums.DbDataType.UniqueIdentifier, 16, "ID", _
                                                      DataRowVersion.Current, False, ParameterDirection.Input))
        inserCmd.Parameters.Add(Common.CreateParameter("@Person_ID", Enums.DbDataType.UniqueIdentifier, 16, "Person_ID", _
                                                       DataRowVersion.Current, False, ParameterDirection.Input))
        inserCmd.Parameters.Add(Common.CreateParameter("@OptionalField_ID", Enums.DbDataType.UniqueIdentifier, 16, "OptionalField_ID", _
                                                       DataRowVersion.Current, False, ParameterDirection.Input))
        inserCmd.Parameters.Add(Common.CreateParameter("@Site_ID", Enums.DbDataType.UniqueIdentifier, 16, "Site_ID", _
                                                       DataRowVersion.Current, True, ParameterDirection.Input))
        inserCmd.Parameters.Add(Common.CreateParameter("@Value", Enums.DbDataType.NVarChar, 100, "Value", _
                                                       DataRowVersion.Current, False, ParameterDirection.Input))

        theAdapter.InsertCommand = inserCmd

        'Update command
        updtCmd.CommandText = "UPDATE PersonOptionalFields SET " & _
                              "   Person_ID = @Person_ID, OptionalField_ID = @OptionalField_ID, Site_ID = @Site_ID, Value = @Value WHERE" & _
                              "  ID = @Original_ID AND [RowVersion] = @Original_RowVersion"
        updtCmd.Parameters.Add(Common.CreateParameter("@Person_ID", Enums.DbDataType.UniqueIdentifier, 16, "Person_ID", DataRowVersion.Current, False, ParameterDirection.Input))
        updtCmd.Parameters.Add(Common.CreateParameter("@OptionalField_ID", Enums.DbDataType.UniqueIdentifier, 16, "OptionalField_ID", DataRowVersion.Current, False, ParameterDirection.Input))
        updtCmd.Parameters.Add(Common.CreateParameter("@Site_ID", Enums.DbDataType.UniqueIdentifier, 16, "Site_ID", DataRowVersion.Current, True, ParameterDirection.Input))
        updtCmd.Parameters.Add(Common.CreateParameter("@Value", Enums.DbDataType.NVarChar, 100, "Value", DataRowVersion.Current, False, ParameterDirection.Input))
        updtCmd.Parameters.Add(Common.CreateParameter("@Original_ID", Enums.DbDataType.UniqueIdentifier, 16, "ID", DataRowVersion.Original, False, ParameterDirection.Input))
        ' Bound to the Original version, so the RowVersion compared is the one read from the
        ' database rather than any value set locally.
        updtCmd.Parameters.Add(Common.CreateParameter("@Original_RowVersion", Enums.DbDataType.Image, 8, "RowVersion", DataRowVersion.Original, False, ParameterDirection.Input))

        theAdapter.UpdateCommand = updtCmd

        'Delete command
        delCmd.CommandText = "DELETE FROM PersonOptionalFields WHERE ID = @Original_ID"
        ' Keys on the original ID, so a row already marked Deleted, which has no current values,
        ' still supplies its key.
        delCmd.Parameters.Add(Common.CreateParameter("@Original_ID", Enums.DbDataType.UniqueIdentifier, 16, "ID", DataRowVersion.Original, False, ParameterDirection.Input))
        delCmd.Parameters.Add(Common.CreateParameter("@Original_RowVersion", Enums.DbDataType.Image, 8, "RowVersion", DataRowVersion.Original, False, ParameterDirection.Input))

        theAdapter.DeleteCommand = delCmd

        Return theAdapter

    End Function

    ''' <summary>
    ''' Merges one person's site rows from the database into workingTable, or into the cached table
    ''' when workingTable is Nothing. It returns without changes if the database is flagged
    ''' unreachable or the schema cannot be loaded. With keepChanges, local edits listed in
    ''' modifiedIDs survive even when the database row is gone.
    ''' </summary>
    Public Shared Sub Populate(ByVal personID As Guid, ByVal workingTable As DataTable, Optional ByVal keepChanges As Boolean = False, Optional ByVal modifiedIDs As List(Of Guid) = Nothing)

        If DbExtensions.DatabaseState.CanConnect = False Then
            Return
        End If

        If table.Columns.Count = 0 Then
            If Common.FillSchema(table) = False Then
                Return
            End If
        End If

        If workingTable Is Nothing Then
            workingTable = table
        End If

        ' Lets Fill add any SELECT * columns that the clone lacks; the Merge below ignores those
        ' columns again.
        theAdapter.MissingSchemaAction = MissingSchemaAction.Add

        ' Clone copies the structure and primary key without rows, which Rows.Find on tempTable
        ' depends on.
        Dim tempTable As DataTable = workingTable.Clone

        'Fill tempTable
        SyncLock (theAdapter.SelectCommand)
            ' The select command, its parameter and its connection are shared by all callers. The
            ' lock stops another thread from overwriting @Person_ID or closing the connection
            ' between setting it and Fill.
            theAdapter.SelectCommand.Parameters("@Person_ID").Value = personID

            Try
                ' On failure CanConnect is cleared, so later Populate calls return at the first
                ' check and workingTable is left as it was.
                theAdapter.SelectCommand.Connection.Open()
            Catch ex As Exception
                ErrorManagement.LogError(ex.ToString)
                DbExtensions.DatabaseState.CanConnect = False
                Return
            End Try

            Try
                ' The Finally block closes the connection even when Fill throws; the exception
                ' still reaches the caller.
                theAdapter.Fill(tempTable)
            Finally
                theAdapter.SelectCommand.Connection.Close()
            End Try

        End SyncLock

        ' Collects the person's site rows as loaded, including Deleted rows, then adds Deleted
        ' rows again. A deleted row can therefore appear twice; once it is removed on the first
        ' pass it is Detached, and the check below skips it.
        Dim delRows As New List(Of DataRow)(workingTable.Select(String.Format("Person_ID = '{0}' AND Not(Site_ID is null)", personID), Nothing, DataViewRowState.OriginalRows))
        delRows.AddRange(workingTable.Select(String.Format("Person_ID = '{0}' AND NOT(Site_ID is null)", personID), Nothing, DataViewRowState.Deleted))
        For Each delRow As DataRow In delRows
            If delRow.RowState = DataRowState.Detached Then Continue For
            ' Reading the Default version of a Deleted row throws, and a Modified row's ID may
            ' have been edited, so the Original version gives the key as it was loaded.
            Dim vers As DataRowVersion = If(delRow.RowState = DataRowState.Deleted Or delRow.RowState = DataRowState.Modified, _
                                            DataRowVersion.Original, DataRowVersion.Default)

            Dim newRow As DataRow = tempTable.Rows.Find(delRow("ID", vers))
            ' The database no longer has this row. It is either kept as a local insert or dropped
            ' from the working table.
            If newRow Is Nothing And Not delRow.RowState = DataRowState.Added Then
                ' Value is captured before RejectChanges, which returns the row to Unchanged so
                ' that SetAdded is allowed. For example, a local edit of "B" over a database value
                ' of "A" ends up as an Added row holding "B", which Save will insert.
                If keepChanges And (modifiedIDs IsNot Nothing AndAlso modifiedIDs.Contains(CType(delRow("ID", vers), Guid))) Then
                    'keep the locally modified row as a new row
                    Dim workingRow As DataRow = workingTable.Rows.Find(delRow("ID", vers))
                    If workingRow IsNot Nothing Then
                        Dim value As String = CStr(workingRow("Value"))
                        workingRow.RejectChanges()
                        workingRow.SetAdded()
                        workingRow("Value") = value
                    End If
                Else
                    'remove from person
                    RaiseEvent PersonOptionalFieldDeleted(delRow("ID", DataRowVersion.Original), New EventArgs)

                    SyncLock workingTable
                    workingTable.Rows.Remove(delRow)
                    End SyncLock
                End If
            ElseIf newRow IsNot Nothing Then
                ' Only Modified rows pass this state test. Copying the local Value onto the
                ' fetched row makes that row Modified, so after the merge the working row keeps
                ' the user's Value while its original values, including RowVersion, come from the
                ' database.
                If keepChanges AndAlso (Not delRow.RowState = DataRowState.Unchanged And Not delRow.RowState = DataRowState.Added And _
                                        Not delRow.RowState = DataRowState.Detached And Not delRow.RowState = DataRowState.Deleted) Then
                    newRow("Value") = delRow("Value")
                End If
            End If
        Next

        SyncLock workingTable
            ' Rows are matched by primary key. With preserveChanges False, the fetched values
            ' replace the working values, and columns missing from workingTable are ignored.
            workingTable.Merge(tempTable, False, MissingSchemaAction.Ignore)
        End SyncLock

    End Sub

    Public Shared Event PersonOptionalFieldDeleted(ByVal id As Guid, ByVal e As EventArgs)
    ''' <summary>
    ''' Raises PersonOptionalFieldAdded only for rows that already have an Original version. A row
    ''' added with NewRow and Rows.Add has only a Current version, so it raises nothing.
    ''' </summary>
    Private Shared Sub Row_Changed(ByVal sender As Object, ByVal e As DataRowChangeEventArgs)
        Select Case e.Action
            Case DataRowAction.Add
                If e.Row.HasVersion(DataRowVersion.Original) Then
                    RaiseEvent PersonOptionalFieldAdded(e.Row, e)
                End If
        End Select
    End Sub
    Public Shared Event PersonOptionalFieldAdded(ByVal row As DataRow, ByVal e As EventArgs)
    Public Shared Event ModifiedPersonOptionalFieldRemoved(ByVal row As DataRow)

    ''' <summary>
    ''' The query is deferred: the filters and the PersonOptionalField wrappers run each time the
    ''' result is enumerated, while optFieldIds is fixed when the method is called. Object.Equals on
    ''' a boxed Guid never matches DBNull, so rows without a site are excluded.
    ''' </summary>
    Public Shared Function GetOptionalFieldValues(ByVal person As Global.Valvivio.Person,
                                                  ByVal site As Global.Valvivio.Site) As IEnumerable(Of PersonOptionalField)
        Dim siteID As Guid = site.ID
        Dim personID As Guid = person.ID
        If person.IsInCommonTable = True Then
            ' A person in the common table is refreshed in place, so the result reflects the
            ' cached table. Deleted rows must be filtered out because they can remain there.
            Populate(person.ID, table)

            Dim optFieldIds As New List(Of Guid)(From sopt In site.OptionalFields Select sopt.ID)

            Return From row As DataRow In table Where row.RowState <> DataRowState.Deleted Where row("Person_ID").Equals(personID) And _
                            Object.Equals(row("Site_ID"), siteID) And _
                            optFieldIds.Contains(CType(row("OptionalField_ID"), Guid)) Select New PersonOptionalField(row, person)

        Else

            ' A fresh clone keeps the cached table untouched. Because the clone starts empty and
            ' receives only fetched rows, it holds no Deleted rows to filter.
            Dim ttable As DataTable = table.Clone
            Populate(person.ID, ttable)

            Dim optFieldIds As New List(Of Guid)(From sopt In site.OptionalFields Select sopt.ID)

            Return From row As DataRow In ttable Where row("Person_ID").Equals(personID) And _
                   Object.Equals(row("Site_ID"), siteID) And _
                   optFieldIds.Contains(CType(row("OptionalField_ID"), Guid)) Select New PersonOptionalField(row, person)

        End If

    End Function
    Public Shared Function GetTableCopy() As DataTable
        ' Returns structure only; no rows are copied.
        Return table.Clone
    End Function

    ''' <summary>
    ''' Returns a row that is not yet attached to any table. Save later adds it to the table it came
    ''' from. workingTable is read only when the person is outside the common table.
    ''' </summary>
    Public Shared Function Create(ByVal person As Global.Valvivio.Person, ByVal workingTable As DataTable) As DataRow
        Dim row As DataRow

        'If the person is in the commmon table and we want to access it directly
        '  then add the row directly to the common tables datarow collection
        If person.IsInCommonTable = True Then
            row = Common.CreateRow(tableName)
        Else 'if the person is not in the common table only add the row to the working table
            row = workingTable.NewRow
            row("ID") = Guid.NewGuid
        End If

        Return row
    End Function

    Public Shared Sub Delete(ByVal row As DataRow)
        Common.DeleteRow(row)
    End Sub
    ''' <summary>
    ''' Deletes the rows of every person for the given optional field IDs, whatever their Site_ID.
    ''' An empty list sends no command, and the trailing comma is trimmed before the SQL is built.
    ''' It runs on the caller's open connection without a transaction.
    ''' </summary>
    Public Shared Sub Delete(ByVal conn As DbConnection, ByVal ids As List(Of Guid))
        If conn Is Nothing Then
            Throw New ArgumentNullException(Nothing, "Please provide a connection")
        End If

        Dim sb As New StringBuilder

        For Each id As Guid In ids
            sb.Append(String.Format("'{0}',", id.ToString))
        Next

        If sb.Length > 0 Then
            sb.Remove(sb.Length - 1, 1)

            Using slctCmd As DbCommand = Common.GetNewCommand
                slctCmd.CommandText = String.Format("DELETE FROM PersonOptionalFields WHERE OptionalField_ID In ({0})", sb.ToString)
                slctCmd.Connection = conn
                slctCmd.ExecuteNonQuery()
            End Using
        End If
    End Sub
    ''' <summary>
    ''' Removes this person's rows for the listed site IDs within the caller's transaction. An empty
    ''' list returns before any command is built.
    ''' </summary>
    Public Shared Sub RemoveSiteRowsPersonNotIn(ByVal conn As DbConnection, ByVal ids As List(Of Guid), ByVal personID As Guid, ByVal tr As DbTransaction)
        If conn Is Nothing Then
            Throw New ArgumentNullException(Nothing, "Please provide a connection")
        End If
        If ids.Count = 0 Then Return
        Dim sb As New StringBuilder
        Using slctCmd As DbCommand = Common.GetNewCommand()


            For Each id As Guid In ids
                If ids.Last = id Then
                    sb.Append(String.Format("'{0}'", id.ToString))
                Else
                    sb.Append(String.Format("'{0}',", id.ToString))
                End If
            Next

            slctCmd.CommandText = String.Format("DELETE FROM PersonOptionalFields WHERE Person_ID = '" + personID.ToString + "' AND Site_ID IN ({0})", sb.ToString)
            slctCmd.Connection = conn
            slctCmd.Transaction = tr
            slctCmd.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>
    ''' A detached row with no Original version is one made by Create or NewRow. It is added to its
    ''' own table so the adapter sees it as Added and sends an insert.
    ''' </summary>
    Public Shared Sub Save(ByVal row As DataRow, ByVal transaction As DbTransaction)

        If row.RowState = DataRowState.Detached AndAlso row.HasVersion(DataRowVersion.Original) = False Then
            row.Table.Rows.Add(row)
        End If

        Try
            Common.Save(row, theAdapter, transaction)
        Catch sqlEx As SqlException
            ' An Added row that fails with a SqlException is retried as an update. AcceptChanges
            ' followed by SetModified turns the insert into an UPDATE that keys on the row's
            ' current ID and RowVersion. If the retry fails, the row is put back to Added and the
            ' retry's exception is rethrown.
            If row.RowState = DataRowState.Added Then
                row.AcceptChanges()
                row.SetModified()
                Try
                    Common.Save(row, theAdapter, transaction)
                Catch ex2 As Exception
                    row.RejectChanges()
                    row.SetAdded()
                    Throw
                End Try
            Else
                Throw sqlEx
            End If
        End Try

    End Sub

    ''' <summary>
    ''' Considers only the person's non-deleted rows that have a Site_ID and passes them to
    ''' Common.GetMaxRowVersion.
    ''' </summary>
    Friend Shared Function GetMaxRowVersion(ByVal personID As Guid)
        Return Common.GetMaxRowVersion(From r As DataRow In Common.ds.Tables(tableName) Where r.RowState <> DataRowState.Deleted AndAlso _
                        Object.Equals(r("Person_ID"), personID) AndAlso _
                        IsDBNull(r("Site_ID")) = False)
    End Function

    ''' <summary>
    ''' Returns the first live row matching all three IDs, or Nothing. A row with a null Site_ID
    ''' never matches.
    ''' </summary>
    Public Shared Function Find(ByVal personID As Guid, ByVal optionalFieldID As Guid, ByVal siteID As Guid) As DataRow
        ' The shared table is keyed by ID alone, so the three columns are matched directly.
        Return (From r As DataRow In Common.ds.Tables(tableName) Where r.RowState <> DataRowState.Deleted AndAlso _
                Object.Equals(r("Person_ID"), personID) AndAlso _
                Object.Equals(r("OptionalField_ID"), optionalFieldID) AndAlso _
                Object.Equals(r("Site_ID"), siteID) Select r).FirstOrDefault
    End Function
    
    ''' <summary>
    ''' Matches on Original values, so unsaved added rows are ignored. ToList takes a snapshot
    ''' first, so handlers that change the table do not disturb the loop. Rows are only reported
    ''' here, never removed.
    ''' </summary>
    Private Shared Sub SiteOptionalFieldRemoved(ByVal SiteID As Guid, ByVal OptID As Guid)
        For Each row As DataRow In (From r As DataRow In Common.ds.Tables(tableName) Where r.HasVersion(DataRowVersion.Original) AndAlso CType(r("Site_ID", DataRowVersion.Original), Guid) = SiteID _
                                    AndAlso CType(r("OptionalField_ID", DataRowVersion.Original), Guid) = OptID Select r).ToList

            RaiseEvent PersonOptionalFieldDeleted(row("ID", DataRowVersion.Original), New EventArgs)

        Next
    End Sub

    ''' <summary>
    ''' Uses the same Original-version match as the removal handler, but passes each row itself to
    ''' PersonOptionalFieldAdded.
    ''' </summary>
    Private Shared Sub SiteOptionalFieldAdded(ByVal SiteID As Guid, ByVal OptID As Guid)
        For Each row As DataRow In (From r As DataRow In Common.ds.Tables(tableName) Where r.HasVersion(DataRowVersion.Original) AndAlso CType(r("Site_ID", DataRowVersion.Original), Guid) = SiteID _
                                    AndAlso CType(r("OptionalField_ID", DataRowVersion.Original), Guid) = OptID Select r).ToList

            RaiseEvent PersonOptionalFieldAdded(row, New EventArgs)

        Next
    End Sub
    ''' <summary>
    ''' Sends one batch: it creates #people, inserts one ID per record with single quotes doubled,
    ''' joins PersonOptionalFields to OptionalField and drops #people. Rows with and without a
    ''' Site_ID are both returned, with ID aliased as PersonOptionalFieldID.
    ''' </summary>
    Public Shared Function GetPeopleSiteOptinalFields(peopleRecords As IEnumerable(Of DataRow)) As DataTable
        Dim siteOptionalFIelds As DataTable = Nothing
        Dim personIds As New List(Of Guid)
        Dim sb As New StringBuilder

        sb.AppendLine("Create Table #people(id uniqueidentifier not null ); ")
        For Each r As DataRow In peopleRecords
            sb.AppendLine(String.Format("Insert Into #people (id) Values('{0}'); ", r("ID").ToString.Replace("'", "''")))
        Next
        Using conn As DbConnection = Common.GetNewConnection
            Try
                ' A failed open is logged and clears CanConnect, but execution continues. Fill
                ' then fails and logs too, and an empty table named PersonOptionalFieldsSite is
                ' returned.
                conn.Open()
            Catch ex As Exception
                ErrorManagement.LogError(ex.ToString)
                DbExtensions.DatabaseState.CanConnect = False
            End Try
            siteOptionalFIelds = New DataTable("PersonOptionalFieldsSite")
            Using ad As DbDataAdapter = Common.GetNewDataAdapter(String.Format("{0}
                                                    SELECT [PersonOptionalFields].[ID] as PersonOptionalFieldID
                                                          ,[PersonOptionalFields].[Person_ID]
                                                          ,[PersonOptionalFields].[OptionalField_ID]
                                                          ,[PersonOptionalFields].[Site_ID]
                                                          ,[PersonOptionalFields].[Value],
	                                                      [OptionalField].[Name]
                                                          ,[OptionalField].[Type]
                                                          ,[OptionalField].[IsGlobal]
	                                                    FROM [PersonOptionalFields]
                                                    JOIN [OptionalField] ON [OptionalField].ID = [PersonOptionalFields].OptionalField_ID
                                                    JOIN #people On [PersonOptionalFields].Person_ID = #people.ID;
                                                    Drop Table #people;", sb.ToString), conn)
                Try
                    ad.Fill(siteOptionalFIelds)
                Catch ex As Exception
                    ErrorManagement.LogError(ex.ToString)
                End Try
            End Using
        End Using
        ' With no people records the batch still runs, and the result has no rows.
        Return siteOptionalFIelds
    End Function
End Class
End Namespace
