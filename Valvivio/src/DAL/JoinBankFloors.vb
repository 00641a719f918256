' Keeps the local copy of the bank-to-floor link table in step with the database. A shared data
' adapter is built once by the shared constructor and carries the select command, the
' stored-procedure insert and update, and the plain SQL delete. Populate fetches one bank's links
' into a cloned table and reconciles them with the local rows according to keepChanges and
' wasModified. It then merges the fetched rows into Common.ds and raises RowDeletedEvent and
' RowAddedEvent for links that disappeared or appeared. GetBankFloors runs Floor.Populate and
' Populate before joining both tables into Floor objects, and the save methods hand the shared
' adapter to Common.
Imports System.Data.Common
Imports Valvivio.Enums

Namespace DAL
''' <summary>
''' Every member is Shared, so all callers share one adapter, one private table and the dataset
''' table Common.ds.Tables(tableName).
''' </summary>
Friend Class JoinBankFloors

#Region "Constructors"

    ''' <summary>
    ''' The shared constructor runs once, before any member is first used, so theAdapter and table
    ''' already exist when Populate, Create or Save run.
    ''' </summary>
    Shared Sub New()
        theAdapter = CreateDataAdapter()
        table = Common.CreateTableAndFillSchema(tableName)
    End Sub

#End Region

#Region "Constants"

    ''' <summary>
    ''' Serves only as the key into Common.ds.Tables and for schema creation; the SQL text below
    ''' spells the table name out separately.
    ''' </summary>
    Protected Const tableName As String = "BankFloors"

#End Region

#Region "Variables"

    ''' <summary>
    ''' Only Create adds rows to this table; every other method reads and writes
    ''' Common.ds.Tables(tableName).
    ''' </summary>
    Private Shared table As DataTable
    Protected Shared theAdapter As DbDataAdapter

#End Region

#Region "Methods"

#Region "Creator"

    ''' <summary>
    ''' Maps each command parameter to a source column and row version, so the adapter can take
    ''' parameter values straight from the rows passed to Common.Save.
    ''' </summary>
    Private Shared Function CreateDataAdapter() As DbDataAdapter
        'Create the TableAdapter.
        Dim da As DbDataAdapter = Common.GetNewDataAdapter()
        ' select command
        Dim selectCommand As DbCommand = Common.GetNewCommand()
        selectCommand.CommandText = "SELECT * FROM BankFloors WHERE Bank_ID = @Bank_ID"
        selectCommand.Connection = Common.GetNewConnection()
        ' Size 16 is the byte length of a Guid, which matches the UniqueIdentifier type used for
        ' both key columns.
        selectCommand.Parameters.Add(Common.CreateParameter("@Bank_ID", DbDataType.UniqueIdentifier, 16, "Bank_ID",
                                                            DataRowVersion.Current, False, ParameterDirection.Input))
        da.SelectCommand = selectCommand
        ' insert command
        Dim insertCommand As DbCommand = Common.GetNewCommand()
        ' Insert sends only the two key columns because the link row holds no other data this
        ' adapter writes.
        insertCommand.CommandText = "InsertBankFloors"
        insertCommand.CommandType = CommandType.StoredProcedure
        insertCommand.Parameters.Add(Common.CreateParameter("@Bank_ID", DbDataType.UniqueIdentifier, 16, "Bank_ID",
                                                            DataRowVersion.Current, False, ParameterDirection.Input))
        insertCommand.Parameters.Add(Common.CreateParameter("@Floor_ID", DbDataType.UniqueIdentifier, 16, "Floor_ID",
                                                            DataRowVersion.Current, False, ParameterDirection.Input))
        da.InsertCommand = insertCommand
        ' update command
        Dim updateCommand As DbCommand = Common.GetNewCommand()
        updateCommand.CommandText = "UpdateBankFloors"
        updateCommand.CommandType = CommandType.StoredProcedure
        updateCommand.Parameters.Add(Common.CreateParameter("@Bank_ID", DbDataType.UniqueIdentifier, 16, "Bank_ID",
                                                            DataRowVersion.Current, False, ParameterDirection.Input))
        updateCommand.Parameters.Add(Common.CreateParameter("@Floor_ID", DbDataType.UniqueIdentifier, 16, "Floor_ID",
                                                            DataRowVersion.Current, False, ParameterDirection.Input))
        ' Update passes both the current and the original key values, so a row whose Bank_ID or
        ' Floor_ID changed can still be located by the key it had when it was loaded.
        updateCommand.Parameters.Add(Common.CreateParameter("@Original_Bank_ID", DbDataType.UniqueIdentifier, 16,
                                                            "Bank_ID", DataRowVersion.Original, False,
                                                            ParameterDirection.Input))
        updateCommand.Parameters.Add(Common.CreateParameter("@Original_Floor_ID", DbDataType.UniqueIdentifier, 16,
                                                            "Floor_ID", DataRowVersion.Original, False,
                                                            ParameterDirection.Input))
        da.UpdateCommand = updateCommand
        ' delete command
        Dim deleteCommand As DbCommand = Common.GetNewCommand()
        ' Delete binds only original versions because a deleted DataRow no longer has a current
        ' version to read.
        deleteCommand.CommandText =
            "DELETE FROM BankFloors WHERE Bank_ID = @Original_Bank_ID AND Floor_ID = @Original_Floor_ID"
        deleteCommand.Parameters.Add(Common.CreateParameter("@Original_Bank_ID", DbDataType.UniqueIdentifier, 16,
                                                            "Bank_ID", DataRowVersion.Original, False,
                                                            ParameterDirection.Input))
        deleteCommand.Parameters.Add(Common.CreateParameter("@Original_Floor_ID", DbDataType.UniqueIdentifier, 16,
                                                            "Floor_ID", DataRowVersion.Original, False,
                                                            ParameterDirection.Input))
        da.DeleteCommand = deleteCommand
        ' return the new data adapter
        Return da
    End Function

#End Region

#Region "Populate"

    ''' <summary>
    ''' keepChanges keeps local edits when they can be reconciled; wasModified also runs the
    ''' changed-row pass and protects unchanged rows that the server no longer has.
    ''' </summary>
    Public Shared Sub Populate(bankID As Guid, keepChanges As Boolean, ByVal wasModified As Boolean)
        ' When offline it returns at once and leaves the local rows exactly as they were.
        If Not DbExtensions.DatabaseState.CanConnect Then Return

        'Can we just fill the schema?
        If table.Columns.Count = 0 Then
            ' If no schema can be loaded, the method stops, because the clone and the key lookups
            ' below need the table's columns and primary key.
            If Not Common.FillSchema(table) Then Exit Sub
        End If
        ' Fill the table and add its rows to the dataset
        Dim fromServer As DataTable = Common.ds.Tables(tableName).Clone()
        ' The lock keeps a concurrent Populate from replacing @Bank_ID or closing the shared
        ' connection between setting the value and the Fill.
        SyncLock theAdapter.SelectCommand
            theAdapter.SelectCommand.Parameters("@Bank_ID").Value = bankID
            Try
                ' If the connection fails to open, CanConnect is set to False, so later calls
                ' return at the first check until something else sets it back.
                theAdapter.SelectCommand.Connection.Open()
            Catch ex As Exception
                ErrorManagement.LogError(ex.ToString)
                DbExtensions.DatabaseState.CanConnect = False
                Exit Sub
            End Try
            Try
                theAdapter.Fill(fromServer)
            Finally
                ' The Finally closes the connection even when Fill throws, leaving the shared
                ' command ready for the next call.
                theAdapter.SelectCommand.Connection.Close()
            End Try
        End SyncLock

        ' retrieve all rows for the given Bank_ID that are not deleted
        Dim unmodifiedLocalRows As New List(Of DataRow)(Common.ds.Tables(tableName).Select(
                                                        String.Format("Bank_ID = '{0}'", bankID), Nothing,
                                                        DataViewRowState.CurrentRows))
        ' retrieve the deleted rows
        unmodifiedLocalRows.AddRange(Common.ds.Tables(tableName).Select(
                                     String.Format("Bank_ID = '{0}'", bankID), Nothing, DataViewRowState.Deleted))
        ' if keeping changes only delete unmodified rows
        If keepChanges Then
            ' remove changed rows from fromServer
            If wasModified Then
                ' GetChanges returns copies of the Added, Modified and Deleted rows, so these are
                ' only used to read key values; the live row is found again by key.
                Dim changedLocalRows As New List(Of DataRow)
                Dim changes As DataTable = Common.ds.Tables(tableName).GetChanges()
                If changes IsNot Nothing Then
                    ' retrieve new and modified rows
                    changedLocalRows.AddRange(changes.Select(String.Format("Bank_ID = '{0}'", bankID)))
                    ' retrieve the deleted rows
                    changedLocalRows.AddRange(changes.Select(
                                              String.Format("Bank_ID = '{0}'", bankID), Nothing,
                                              DataViewRowState.Deleted))
                End If
                ' Version choice: a row whose Floor_ID was edited locally from A to B is looked up
                ' on the server under A, its original key, because B is not there yet.
                For Each changedLocalRow As DataRow In changedLocalRows
                    ' retrieve the original row
                    Dim version As DataRowVersion = If(changedLocalRow.RowState = DataRowState.Deleted Or
                                                       changedLocalRow.RowState = DataRowState.Modified,
                                                       DataRowVersion.Original, DataRowVersion.Default)
                    ' does this row exist on server side
                    Dim fromServerRow = fromServer.Rows.Find(New Object() _
                                                                 {changedLocalRow("Bank_ID", version),
                                                                  changedLocalRow("Floor_ID", version)})
                    ' Only rows the server no longer has need handling here; a row still on the
                    ' server is handled by the loop over local rows below.
                    If fromServerRow Is Nothing Then
                        ' A locally Modified row that the server deleted is turned into an Added
                        ' row holding the local values, so the next save inserts it again instead
                        ' of updating a missing row.
                        If Not ((changedLocalRow.RowState = DataRowState.Added) Or
                                (changedLocalRow.RowState = DataRowState.Deleted)) Then
                            Dim localRow As DataRow
                            ' row deleted on server and modified on client, put it in Conflict
                            localRow = CType(Common.ds.Tables(tableName).Rows.Find(
                                                 New Object() {changedLocalRow("Bank_ID", version),
                                                               changedLocalRow("Floor_ID", version)}), DataRow)
                            If localRow IsNot Nothing Then
                                ' create a conflict record by first duplicating the local row
                                Dim conflictRow As DataRow = Common.ds.Tables(tableName).NewRow()
                                For Each column As DataColumn In Common.ds.Tables(tableName).Columns
                                    ' assign all columns except read-only
                                    If Not column.ReadOnly Then
                                        conflictRow(column.ColumnName) = localRow(column.ColumnName)
                                    End If
                                Next
                                ' update original, set duplicate local values, enter into error state. 
                                localRow.RejectChanges()
                                ' SetAdded is allowed only on an Unchanged row, which is why
                                ' RejectChanges has to run first; the copied values are then
                                ' written back over the restored originals.
                                localRow.SetAdded()
                                For Each column As DataColumn In Common.ds.Tables(tableName).Columns
                                    ' assign original values to non read-only columns
                                    If Not column.ReadOnly Then
                                        localRow(column.ColumnName) = conflictRow(column.ColumnName)
                                    End If
                                Next
                            End If
                        Else
                            ' A local delete of a row the server also dropped needs no round trip,
                            ' so the deleted rows are removed outright and no DELETE is sent; a
                            ' locally Added row is left as it is.
                            If changedLocalRow.RowState = DataRowState.Deleted Then
                                RaiseEvent RowDeletedEvent(
                                    CType(changedLocalRow("Bank_ID", DataRowVersion.Original), Guid),
                                    CType(changedLocalRow("Floor_ID", DataRowVersion.Original), Guid))
                                ' Removing the deleted rows detaches them, and the loop over local
                                ' rows below skips Detached rows, so they are not handled twice.
                                SyncLock Common.ds.Tables(tableName)
                                For Each deletedLocalRow As DataRow In Common.ds.Tables(tableName).Select(
                                        String.Format("Bank_ID = '{0}' AND Floor_ID = '{1}'",
                                                      changedLocalRow("Bank_ID", version),
                                                      changedLocalRow("Floor_ID", version)),
                                        Nothing, DataViewRowState.Deleted)
                                    Common.ds.Tables(tableName).Rows.Remove(deletedLocalRow)
                                Next
                                End SyncLock
                            End If
                        End If
                    End If
                Next
            End If
        End If

        ' manage concurrency for the rest of the unmodified rows
        For Each unmodifiedLocalRow As DataRow In unmodifiedLocalRows
            ' The local rows were gathered before the changed-row pass, which may have removed
            ' some of them, so Detached rows are skipped.
            If Not (unmodifiedLocalRow.RowState = DataRowState.Detached) Then
                ' retrieve the original row
                Dim version As DataRowVersion = If(unmodifiedLocalRow.RowState = DataRowState.Deleted Or
                                                   unmodifiedLocalRow.RowState = DataRowState.Modified,
                                                   DataRowVersion.Original, DataRowVersion.Default)
                Dim fromServerRow = fromServer.Rows.Find(New Object() _
                                                             {unmodifiedLocalRow("Bank_ID", version),
                                                              unmodifiedLocalRow("Floor_ID", version)})
                ' A row the server lacks and that was not added locally has been deleted on the
                ' server.
                If fromServerRow Is Nothing And Not (unmodifiedLocalRow.RowState = DataRowState.Added) Then
                    ' row deleted on server, just delete on client
                    If keepChanges And wasModified And unmodifiedLocalRow.RowState = DataRowState.Unchanged Then
                        ' With keepChanges and wasModified, an Unchanged row is re-marked as Added
                        ' so a later save writes it back instead of losing it.
                        Dim localRow As DataRow = Common.ds.Tables(tableName).Rows.Find(
                            New Object() {unmodifiedLocalRow("Bank_ID", version),
                                          unmodifiedLocalRow("Floor_ID", version)})
                        If localRow IsNot Nothing Then
                            localRow.SetAdded()
                        End If
                    Else
                        ' Otherwise handlers are told first, while the original key values can
                        ' still be read, and then the row is removed without marking it for
                        ' deletion.
                        RaiseEvent RowDeletedEvent(CType(unmodifiedLocalRow("Bank_ID", DataRowVersion.Original), Guid),
                                                   CType(unmodifiedLocalRow("Floor_ID", DataRowVersion.Original),
                                                         Guid))
                        SyncLock Common.ds.Tables(tableName)
                        Common.ds.Tables(tableName).Rows.Remove(unmodifiedLocalRow)
                        End SyncLock
                    End If
                Else
                    ' row found
                    If fromServerRow IsNot Nothing Then
                        ' Edited columns are copied onto the fetched row, so the Merge below keeps
                        ' the local value as current while the server value becomes the original.
                        If keepChanges Then
                            ' update row with changes
                            If wasModified Then
                                For Each column As DataColumn In Common.ds.Tables(tableName).Columns
                                    ' update all changed columns except read-only
                                    If Not column.ReadOnly AndAlso Common.ColumnWasChanged(unmodifiedLocalRow,
                                                                                           column) Then
                                        fromServerRow(column.ColumnName) = unmodifiedLocalRow(column.ColumnName)
                                    End If
                                Next
                            End If
                        End If
                    End If
                End If
            End If
        Next

        ' List of Guids to notify outside code that there are new rows
        Dim newRowsOnClientSide As New List(Of Guid)

        ' look for added rows on the server side and add them
        For Each serverRow In fromServer.Rows
            Dim serverBankID = serverRow("Bank_ID")
            Dim serverFloorID = serverRow("Floor_ID")
            ' A server row with no matching non-detached local row, compared by original key for
            ' deleted or modified rows, is new to this client.
            If unmodifiedLocalRows.FirstOrDefault(Function(x)
                                                      Dim version As DataRowVersion = If(x.RowState = DataRowState.Deleted Or
                                                                                         x.RowState = DataRowState.Modified,
                                                                                         DataRowVersion.Original,
                                                                                         DataRowVersion.Default)
                                                      Return (Not x.RowState = DataRowState.Detached) AndAlso
                                                          (Object.Equals(x("Bank_ID", version), serverBankID) And
                                                           Object.Equals(x("Floor_ID", version), serverFloorID))
                                                  End Function) Is Nothing Then
                ' Only the Floor_ID is kept, because every fetched row belongs to bankID.
                newRowsOnClientSide.Add(CType(serverFloorID, Guid))
            End If
        Next
        ' merge server table with client
        SyncLock Common.ds.Tables(tableName)
            ' With preserveChanges False, fetched values overwrite matching local rows and unknown
            ' rows are added; columns missing from the dataset table are ignored.
            Common.ds.Tables(tableName).Merge(fromServer, False, MissingSchemaAction.Ignore)
        End SyncLock

        ' tell outside code that there are new rows
        For Each newRowFloorID In newRowsOnClientSide
            ' Raised after the merge, so handlers already find the new link rows in the dataset.
            RaiseEvent RowAddedEvent(bankID, newRowFloorID, Floor.Find(newRowFloorID))
        Next
    End Sub

    ''' <summary>
    ''' Only floors linked through non-deleted BankFloors rows of this bank are returned, each
    ''' wrapped in a new Floor together with the bank.
    ''' </summary>
    Public Shared Function GetBankFloors(bank As Global.Valvivio.Bank) As IEnumerable(Of Global.Valvivio.Floor)
        'We Need to make sure Floors\BankFloors is populated With all related recodeds next.
        Call Floor.Populate(bank.ID, False, Nothing)
        ' keepChanges True with wasModified False keeps the changed columns of rows still on the
        ' server and skips the conflict pass for changed rows.
        Call Populate(bank.ID, True, False)
        'Next we use a query to join both tables so we have a record set of Floor and BankFloors.
        Dim FloorTable = Common.ds.Tables("Floor").AsEnumerable()
        ' Deleted rows are filtered out first, because reading a column of a deleted row throws.
        Dim BankFloorsTable = Common.ds.Tables(tableName).AsEnumerable().Where(
            Function(r) r.RowState <> DataRowState.Deleted)
        'Join the two tables together on the floor ID and keep the rows of the given bank
        Dim FinalResult = From floorRow In FloorTable
                          Join bankFloorRow In BankFloorsTable
                          On floorRow("ID") Equals bankFloorRow("Floor_ID")
                          Where Object.Equals(bankFloorRow("Bank_ID"), bank.ID)
                          Select New Valvivio.Floor(floorRow, bank)
        ' The query is deferred: the join runs when the caller enumerates it, against the table
        ' contents at that time.
        Return FinalResult
    End Function

#End Region

#Region "Create"

    ''' <summary>
    ''' Calling Create twice with the same pair returns the same row, and the key columns of an
    ''' existing row are left unchanged.
    ''' </summary>
    Public Shared Function Create(bankID As Guid, floorID As Guid) As DataRow
        'Try To find an existing row.
        Dim row As DataRow = Find(bankID, floorID)
        'Check If we have a row
        If row Is Nothing Then
            ' The row is built from the dataset table's schema but added to the private table
            ' field.
            row = Common.ds.Tables(tableName).NewRow
            'Set the primary keys only  for a new row.
            row("Bank_ID") = bankID
            row("Floor_ID") = floorID
            'Add the row to the local Table.
            table.Rows.Add(row)
        End If
        ' Return the new \ existing row
        Return row
    End Function
    ''' <summary>
    ''' Adds through Common.AddRow only when no row with this (Bank_ID, Floor_ID) key is present, so
    ''' duplicates are ignored.
    ''' </summary>
    Public Shared Sub Add(row As DataRow)
        ' look if row is already in the dataset
        If Not Common.ds.Tables(tableName).Rows.Contains(New Object() _
                                                         {row("Bank_ID"), row("Floor_ID")}) Then
            'If not, add it
            Common.AddRow(row, tableName)
        End If
    End Sub

#End Region

#Region "Delete"

    ''' <summary>
    ''' The deletion itself is done by Common.DeleteRow.
    ''' </summary>
    Public Shared Sub Delete(row As DataRow)
        Common.DeleteRow(row)
    End Sub

#End Region

#Region "Save"

    ''' <summary>
    ''' The shared adapter goes to Common.Save, so the stored procedures and the delete statement
    ''' built in CreateDataAdapter are the commands used.
    ''' </summary>
    Public Shared Sub Save(row As DataRow, transaction As DbTransaction)
        Common.Save(row, theAdapter, transaction)
    End Sub

    ''' <summary>
    ''' Same as the single-row overload, for a batch of rows in one transaction.
    ''' </summary>
    Public Shared Sub Save(rows() As DataRow, transaction As DbTransaction)
        Common.Save(rows, theAdapter, transaction)
    End Sub

#End Region

#Region "AcceptChanges"

    ''' <summary>
    ''' The work is done by Common.AcceptChanges.
    ''' </summary>
    Public Shared Sub AcceptChanges(row As DataRow)
        Common.AcceptChanges(row)
    End Sub

    ''' <summary>
    ''' The work is done by Common.AcceptChanges for every row in the array.
    ''' </summary>
    Public Shared Sub AcceptChanges(rows() As DataRow)
        Common.AcceptChanges(rows)
    End Sub

#End Region

#Region "Find"

    ''' Find the bank floor row from given parameters.
    ''' <param name="bankID">Unique Id for a bank</param>
    ''' <param name="floorID">Unique Id for a given floor</param>
    ''' <returns>DataRow or nothing if not found</returns>
    Public Shared Function Find(bankID As Guid, floorID As Guid) As DataRow
        ' Looks the row up by the composite primary key, with values in key order (Bank_ID,
        ' Floor_ID).
        Return Common.ds.Tables(tableName).Rows.Find(New Object() {bankID, floorID})
    End Function

    ''' <summary>
    ''' The result is deferred; the RowState test comes first and AndAlso stops before it reads
    ''' Bank_ID of a deleted row, which would throw.
    ''' </summary>
    Public Shared Function Find(bankID As Guid) As IEnumerable(Of DataRow)
        Return From row As DataRow In Common.ds.Tables(tableName).Rows
               Where row.RowState <> DataRowState.Deleted AndAlso CType(row("Bank_ID"), Guid) = bankID
    End Function

    ''' <summary>
    ''' Returns only the first live link for the floor, or Nothing; if a floor is linked to several
    ''' banks, the others are not returned.
    ''' </summary>
    Public Shared Function FindByFloor(floorID As Guid) As DataRow
        Return Common.ds.Tables(tableName).AsEnumerable().FirstOrDefault(
            Function(row) row.RowState <> DataRowState.Deleted AndAlso CType(row("Floor_ID"), Guid) = floorID)
    End Function

#End Region

#End Region

#Region "Events"

    ''' <summary>
    ''' Raised by Populate after the merge, once for each link the server has and this client did
    ''' not.
    ''' </summary>
    Friend Shared Event RowAddedEvent(bankID As Guid, floorID As Guid, floorRow As DataRow)
    ''' <summary>
    ''' Raised by Populate with the original key values, just before a link row is removed locally.
    ''' </summary>
    Friend Shared Event RowDeletedEvent(bankID As Guid, floorID As Guid)

#End Region

End Class
End Namespace
