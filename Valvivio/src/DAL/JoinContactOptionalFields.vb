' Keeps an in-memory cache of contact-to-optional-field links in the shared dataset table and
' refreshes it one contact at a time from the database, raising add and delete events as links
' appear or vanish. A single shared data adapter, built once, does the per-contact select and the
' insert, update and delete writes. Populate locks that adapter's select command while it sets the
' parameter and opens the connection, so concurrent refreshes don't interfere.
' GetContactOptionalFields calls Populate first and then matches the cached links against the
' common and site field lists. Rows made with Create are attached through Add or Save and written
' by Common.Save under a caller-supplied transaction.
Imports System.Collections.ObjectModel
Imports System.Text

Namespace DAL
    Friend Class JoinContactOptionalFields

        ''' <summary>
        ''' Key used to find the cached table in Common.ds; the data rows live there, not in the
        ''' private table below.
        ''' </summary>
        Protected Shared tableName As String = "ContactOptionalFields"
        ''' <summary>
        ''' Holds only the schema. Populate checks its column count to retry filling the schema when
        ''' the first attempt failed.
        ''' </summary>
        Private Shared table As DataTable
        ''' <summary>
        ''' The initializer runs at type initialization, before the shared constructor body, so the
        ''' adapter exists before any handler can fire.
        ''' </summary>
        Protected Shared theAdapter As System.Data.Common.DbDataAdapter = CreateDataAdapter()

        Friend Shared Event RowAddedEvent(contactID As Guid, optionalFieldID As Guid)
        Friend Shared Event RowDeletedEvent(contactID As Guid, optionalFieldID As Guid)

        ''' <summary>
        ''' Handlers are attached once per application and never detached.
        ''' </summary>
        Shared Sub New()
            table = Common.CreateTableAndFillSchema(tableName)
            AddHandler JoinSiteOptionalFields.OptionalFieldSiteRemoved, AddressOf SiteOptionalFieldRemoved
            AddHandler JoinSiteOptionalFields.OptionalFieldSiteAdded, AddressOf SiteOptionalFieldAdded
        End Sub
        Private Shared Function CreateDataAdapter() As System.Data.Common.DbDataAdapter

            Dim dataAdapter = Common.GetNewDataAdapter()
            Dim SelectCommand As System.Data.Common.DbCommand = Common.GetNewCommand()
            Dim InsertCommand As System.Data.Common.DbCommand = Common.GetNewCommand()
            Dim UpdateCommand As System.Data.Common.DbCommand = Common.GetNewCommand()
            Dim deleteCommand As System.Data.Common.DbCommand = Common.GetNewCommand()

            ' The parameter value is set on each Populate call, under the lock on this command.
            SelectCommand.CommandText = "SELECT * FROM ContactOptionalFields WHERE Contact_ID = @Contact_ID"
            SelectCommand.Connection = Common.GetNewConnection()
            SelectCommand.Parameters.Add(Common.CreateParameter("@Contact_ID", Enums.DbDataType.UniqueIdentifier, 16, "Contact_ID", DataRowVersion.Current, False, ParameterDirection.Input))
            dataAdapter.SelectCommand = SelectCommand

            InsertCommand.CommandText = "InsertContactOptionalFields"
            InsertCommand.CommandType = System.Data.CommandType.StoredProcedure
            InsertCommand.Parameters.Add(Common.CreateParameter("@Contact_ID", Enums.DbDataType.UniqueIdentifier, 16, "Contact_ID", DataRowVersion.Current, False, ParameterDirection.Input))
            InsertCommand.Parameters.Add(Common.CreateParameter("@OptionalField_ID", Enums.DbDataType.UniqueIdentifier, 16, "OptionalField_ID", DataRowVersion.Current, False, ParameterDirection.Input))
            dataAdapter.InsertCommand = InsertCommand

            UpdateCommand.CommandText = "UpdateContactOptionalFields"
            UpdateCommand.CommandType = System.Data.CommandType.StoredProcedure
            UpdateCommand.Parameters.Add(Common.CreateParameter("@Contact_ID", Enums.DbDataType.UniqueIdentifier, 16, "Contact_ID", DataRowVersion.Current, False, ParameterDirection.Input))
            UpdateCommand.Parameters.Add(Common.CreateParameter("@OptionalField_ID", Enums.DbDataType.UniqueIdentifier, 16, "OptionalField_ID", DataRowVersion.Current, False, ParameterDirection.Input))
            ' Update passes both the current and the original key values, so the stored procedure
            ' can locate the stored row even when a key column was changed.
            UpdateCommand.Parameters.Add(Common.CreateParameter("@Original_Contact_ID", Enums.DbDataType.UniqueIdentifier, 16, "Contact_ID", DataRowVersion.Original, False, ParameterDirection.Input))
            UpdateCommand.Parameters.Add(Common.CreateParameter("@Original_OptionalField_ID", Enums.DbDataType.UniqueIdentifier, 16, "OptionalField_ID", DataRowVersion.Original, False, ParameterDirection.Input))
            dataAdapter.UpdateCommand = UpdateCommand

            ' Original values are used because a row marked Deleted has no Current version to
            ' read.
            deleteCommand.CommandText = "DELETE FROM ContactOptionalFields WHERE Contact_ID = @Original_Contact_ID AND OptionalField_ID = @Original_OptionalField_ID"
            deleteCommand.Parameters.Add(Common.CreateParameter("@Original_Contact_ID", Enums.DbDataType.UniqueIdentifier, 16, "Contact_ID", DataRowVersion.Original, False, ParameterDirection.Input))
            deleteCommand.Parameters.Add(Common.CreateParameter("@Original_OptionalField_ID", Enums.DbDataType.UniqueIdentifier, 16, "OptionalField_ID", DataRowVersion.Original, False, ParameterDirection.Input))
            dataAdapter.DeleteCommand = deleteCommand

            Return dataAdapter

        End Function
        ''' <summary>
        ''' When keepChanges and wasModified are both true, no refresh is done at all. Otherwise
        ''' keepChanges becomes Merge's preserveChanges flag for the newly fetched rows.
        ''' </summary>
        Public Shared Sub Populate(ByVal contactID As Guid, Optional ByVal keepChanges As Boolean = False, Optional wasModified As Boolean = False)

            ' While the database is flagged unreachable, the cached rows are left exactly as they
            ' are.
            If DbExtensions.DatabaseState.CanConnect = False Then
                Exit Sub
            End If

            If table.Columns.Count = 0 Then
                If Common.FillSchema(table) = False Then
                    Exit Sub
                End If
            End If

            If keepChanges = True And wasModified = True Then
                Exit Sub
            End If

            ' Cloning copies the schema, including the primary key, which the Rows.Find below
            ' requires.
            Dim tempDataTable As DataTable = Common.ds.Tables(tableName).Clone()

            SyncLock theAdapter.SelectCommand
                theAdapter.SelectCommand.Parameters("@Contact_ID").Value = contactID

                Try
                    ' A failed open clears CanConnect, so later Populate calls return early until
                    ' something sets it again.
                    theAdapter.SelectCommand.Connection.Open()
                Catch ex As Exception
                    ErrorManagement.LogError(ex.ToString)
                    DbExtensions.DatabaseState.CanConnect = False
                    Exit Sub
                End Try
                Try
                    ' Finally closes the connection even when Fill throws; the exception still
                    ' propagates.
                    theAdapter.Fill(tempDataTable)
                Finally
                    theAdapter.SelectCommand.Connection.Close()
                End Try
            End SyncLock

            ' The query is deferred and is evaluated again at each use, so the query at the rows
            ' list sees the cache after the removals below.
            Dim d = From row As DataRow In Common.ds.Tables(tableName)
                    Where row.RowState <> DataRowState.Deleted AndAlso Equals(row("Contact_ID"), contactID)
                    Select row

            'clean up
            For Each r As DataRow In d.ToArray()
                ' For example, if the cache holds fields A and B for this contact and the database
                ' returns A and C, B is removed here and C is added further down. The event fires
                ' before removal, so handlers can still find the row.
                If tempDataTable.Rows.Find(New Object() {r("Contact_ID"), r("OptionalField_ID")}) Is Nothing Then
                    RaiseEvent RowDeletedEvent(r("Contact_ID"), r("OptionalField_ID"))
                    'deleted site optional field
                    SyncLock Common.ds.Tables(tableName)
                    ' Rows.Remove discards the row instead of marking it Deleted, so no delete is
                    ' sent to the database on a later save.
                    Common.ds.Tables(tableName).Rows.Remove(r)
                    End SyncLock
                End If
            Next


            ' Picks the fetched rows whose key pair is not already cached. The cached rows are
            ' searched again for each fetched row.
            Dim rows As New List(Of DataRow)(From row As DataRow In tempDataTable.Rows
                                             Where d.FirstOrDefault(Function(x) Equals(x("Contact_ID"), row("Contact_ID")) And Equals(x("OptionalField_ID"), row("OptionalField_ID"))) Is Nothing
                                             Select row)

            SyncLock Common.ds.Tables(tableName)
                'add new rows in ds
                Common.ds.Merge(rows.ToArray(), keepChanges, MissingSchemaAction.Ignore)
            End SyncLock

            ' Events are raised after the merge and outside the lock, so handlers can already find
            ' the new rows in the dataset.
            For Each r As DataRow In rows
                RaiseEvent RowAddedEvent(r("Contact_ID"), r("OptionalField_ID"))
            Next
        End Sub

        ''' <summary>
        ''' Returns the matching common fields first, then the matching site fields. Each field ID
        ''' joins at most one link row, because the contact and field pair is the table key.
        ''' </summary>
        Public Shared Function GetContactOptionalFields(ByVal site As Global.Valvivio.Site, ByVal contactID As Guid) As ObservableCollection(Of OptionalField)

            ' Called with default arguments, so a refresh is attempted unless the database is
            ' flagged unreachable.
            Populate(contactID)

            Dim joinRows = From row As DataRow In Common.ds.Tables(tableName).Rows
                           Where row.RowState <> DataRowState.Deleted AndAlso CType(row("Contact_ID"), Guid) = contactID

            Dim optionalFields = From [field] In Valvivio.ApplicationSettings.CommonOptionalFields
                                 Join joinRow In joinRows
                                 On [field].ID Equals joinRow("OptionalField_ID")
                                 Select [field]

            Dim siteFields = From [field] In site.OptionalFields
                             Join joinRow In joinRows
                             On [field].ID Equals joinRow("OptionalField_ID")
                             Select [field]

            Dim result = New ObservableCollection(Of OptionalField)(optionalFields)
            For Each [field] In siteFields
                result.Add([field])
            Next
            Return result

        End Function
        ''' <summary>
        ''' The returned row stays detached, outside the table, until Add or Save attaches it.
        ''' </summary>
        Public Shared Function Create(ByVal contactID As System.Guid, optionalFieldID As Guid) As DataRow

            Dim row As DataRow = Common.ds.Tables(tableName).NewRow
            row.Item("Contact_ID") = contactID
            row.Item("OptionalField_ID") = optionalFieldID
            Return row

        End Function
        Public Shared Sub Add(ByVal row As System.Data.DataRow)

            ' A row that is already attached, or whose key pair is already present, is silently
            ' ignored.
            If row.RowState = DataRowState.Detached And Not Common.ds.Tables(tableName).Rows.Contains(New Object() {row.Item("Contact_ID"), row.Item("OptionalField_ID")}) Then
                Common.ds.Tables(tableName).Rows.Add(row)
            End If

        End Sub
        Public Shared Sub Delete(ByVal row As System.Data.DataRow)

            Common.DeleteRow(row)

        End Sub
        ''' <summary>
        ''' Removes the links for each given optional field ID across every contact, directly in the
        ''' database. The cached rows are left untouched. An empty list sends no command.
        ''' </summary>
        Public Shared Sub Delete(deletedIDs As List(Of Guid), transaction As System.Data.Common.DbTransaction)

            Dim builder As New StringBuilder
            For Each id In deletedIDs
                builder.Append($"'{id.ToString}',")
            Next

            If builder.Length > 0 Then

                ' Drops the trailing comma. For example, two IDs give 'id1','id2'.
                builder.Remove(builder.Length - 1, 1)
                Using c As System.Data.Common.DbCommand = Common.GetNewCommand()

                    c.CommandText = $"DELETE FROM ContactOptionalFields WHERE OptionalField_ID In ({builder.ToString})"
                    ' Uses the transaction's own connection so the command takes part in that
                    ' transaction.
                    c.Connection = transaction.Connection
                    c.Transaction = transaction
                    c.ExecuteNonQuery()

                End Using
            End If
        End Sub
        Public Shared Sub Save(ByVal row As System.Data.DataRow, transaction As System.Data.Common.DbTransaction)

            ' A newly created, still-detached row is attached first, so the adapter sees it as
            ' Added and runs the insert procedure.
            If row.RowState = DataRowState.Detached AndAlso Not row.HasVersion(DataRowVersion.Original) Then
                Common.ds.Tables(tableName).Rows.Add(row)
            End If
            Common.Save(row, theAdapter, transaction)

        End Sub
        Public Shared Sub Save(ByVal rows() As System.Data.DataRow, transaction As System.Data.Common.DbTransaction)

            For Each row As DataRow In rows
                If row.RowState = DataRowState.Detached AndAlso Not row.HasVersion(DataRowVersion.Original) Then
                    Common.ds.Tables(tableName).Rows.Add(row)
                End If
            Next
            ' Every detached new row is attached before the whole batch is handed to Common.Save.
            Common.Save(rows, theAdapter, transaction)

        End Sub
        Public Shared Sub AcceptChanges(ByVal row As System.Data.DataRow)

            Common.AcceptChanges(row)

        End Sub
        Public Shared Sub AcceptChanges(ByVal rows() As System.Data.DataRow)

            Common.AcceptChanges(rows)

        End Sub
        Public Shared Function Find(ByVal contactID As Guid, optionalFieldID As Guid) As DataRow

            Return Common.ds.Tables(tableName).Rows.Find(New Object() {contactID, optionalFieldID})

        End Function
        ''' <summary>
        ''' Searches all contacts and returns the first non-deleted link for the field, or Nothing
        ''' when there is none.
        ''' </summary>
        Public Shared Function FindByOptionalField(optionalFieldID As Guid) As DataRow

            Return (From r As DataRow In Common.ds.Tables(tableName).Rows
                    Where r.RowState <> DataRowState.Deleted AndAlso Equals(r("OptionalField_ID"), optionalFieldID)
                    Select r).FirstOrDefault()

        End Function
        ''' <summary>
        ''' Like the cleanup in Populate, this drops the row without marking it Deleted, so the
        ''' database row stays.
        ''' </summary>
        Public Shared Sub RemoveRowFromMemory(ByVal contactID As Guid, optionalFieldID As Guid)

            Dim row As DataRow = Find(contactID, optionalFieldID)
            If row IsNot Nothing Then
                Common.ds.Tables(tableName).Rows.Remove(row)
            End If

        End Sub
        ''' <summary>
        ''' Only raises delete events and leaves the cached rows in place. There is no RowState
        ''' filter, and each row's field ID is read through the version Common.LoadedVersion picks.
        ''' </summary>
        Private Shared Sub SiteOptionalFieldRemoved(SiteID As Guid, OptID As Guid)

            Dim rows = From r As DataRow In Common.ds.Tables(tableName)
                       Where CType(r("OptionalField_ID", Common.LoadedVersion(r)), Guid) = OptID
                       Select r

            For Each row In rows.ToList
                RaiseEvent RowDeletedEvent(row("Contact_ID"), row("OptionalField_ID"))
            Next
        End Sub
        ''' <summary>
        ''' Mirrors the removal handler, raising an add event for each cached link to the given
        ''' field.
        ''' </summary>
        Private Shared Sub SiteOptionalFieldAdded(SiteID As Guid, OptID As Guid)

            Dim rows = From r As DataRow In Common.ds.Tables(tableName)
                       Where CType(r("OptionalField_ID", Common.LoadedVersion(r)), Guid) = OptID
                       Select r

            For Each row In rows.ToList
                RaiseEvent RowAddedEvent(row("Contact_ID"), row("OptionalField_ID"))
            Next
        End Sub

    End Class
End Namespace
