Imports System.Data.Common
Imports Valvivio.Enums
Imports System.Linq

Namespace DAL
Friend Class JoinEmailActionPeople
  Protected Shared tableName As String = "EmailActionPeople"
  Protected Shared theAdapter As DbDataAdapter = CreateDataAdapter()
  Private Shared table As DataTable = CreateTableAndFillSchema(tableName)
  Private Shared Function CreateDataAdapter() As DbDataAdapter
    Dim adapter As DbDataAdapter               'the DbDataAdapter object
    Dim selectCommand As DbCommand      'the command object used to select records of this type
    Dim insertCommand As DbCommand      'the command object used to insert new records of this type
    Dim updateCommand As DbCommand      'the command object used when updating records of this type
    Dim deleteCommand As DbCommand      'the command object used to delete records of this type


    'create the adapter
    adapter = GetNewDataAdapter()

    'create the select command
    selectCommand = GetNewCommand()
    selectCommand.CommandText = "SELECT * FROM EmailActionPeople WHERE EmailAction_ID = @EmailAction_ID"
    selectCommand.Connection = GetNewConnection()
    selectCommand.Parameters.Add(CreateParameter("@EmailAction_ID", DbDataType.UniqueIdentifier, 16, "EmailAction_ID", DataRowVersion.Current, False, ParameterDirection.Input))
    adapter.SelectCommand = selectCommand

    'create the insert command
    insertCommand = GetNewCommand()
    insertCommand.CommandText = "InsertEmailActionPeople"
    insertCommand.CommandType = CommandType.StoredProcedure
    insertCommand.Parameters.Add(CreateParameter("@EmailAction_ID", DbDataType.UniqueIdentifier, 16, "EmailAction_ID", DataRowVersion.Current, False, ParameterDirection.Input))
    insertCommand.Parameters.Add(CreateParameter("@Person_ID", DbDataType.UniqueIdentifier, 16, "Person_ID", DataRowVersion.Current, False, ParameterDirection.Input))
    adapter.InsertCommand = insertCommand

    'create the update command
    updateCommand = GetNewCommand()
    updateCommand.CommandText = "UpdateEmailActionPeople"
    updateCommand.CommandType = CommandType.StoredProcedure
    updateCommand.Parameters.Add(CreateParameter("@EmailAction_ID", DbDataType.UniqueIdentifier, 16, "EmailAction_ID", DataRowVersion.Current, False, ParameterDirection.Input))
    updateCommand.Parameters.Add(CreateParameter("@Person_ID", DbDataType.UniqueIdentifier, 16, "Person_ID", DataRowVersion.Current, False, ParameterDirection.Input))
    ' Update and delete locate the row by its original key values, so a changed key still reaches
    ' the stored row.
    updateCommand.Parameters.Add(CreateParameter("@Original_EmailAction_ID", DbDataType.UniqueIdentifier, 16, "EmailAction_ID", DataRowVersion.Original, False, ParameterDirection.Input))
    updateCommand.Parameters.Add(CreateParameter("@Original_Person_ID", DbDataType.UniqueIdentifier, 16, "Person_ID", DataRowVersion.Original, False, ParameterDirection.Input))
    adapter.UpdateCommand = updateCommand

    'create the delete command
    deleteCommand = GetNewCommand()
    deleteCommand.CommandText = "DELETE FROM EmailActionPeople WHERE EmailAction_ID = @Original_EmailAction_ID AND Person_ID = @Original_Person_ID"
    deleteCommand.Parameters.Add(CreateParameter("@Original_EmailAction_ID", DbDataType.UniqueIdentifier, 16, "EmailAction_ID", DataRowVersion.Original, False, ParameterDirection.Input))
    deleteCommand.Parameters.Add(CreateParameter("@Original_Person_ID", DbDataType.UniqueIdentifier, 16, "Person_ID", DataRowVersion.Original, False, ParameterDirection.Input))
    adapter.DeleteCommand = deleteCommand

    Return adapter
  End Function
  Public Shared Sub Populate(emailActionID As Guid, Optional keepChanges As Boolean = False, Optional wasModified As Boolean = False)
    If DatabaseState.CanConnect Then
      ' If the schema is still empty and cannot be filled, nothing is loaded.
      If table.Columns.Count <> 0 OrElse FillSchema(table) Then

        ' No reload happens when the caller asks to keep changes and the rows were modified.
        If Not (keepChanges AndAlso wasModified) Then
          ' The clone keeps the cached table's primary key on EmailAction_ID and Person_ID, which
          ' the Rows.Find call below needs.
          Dim temp = ds.Tables(tableName).Clone, selectCmd = theAdapter.SelectCommand
          ' The select command is shared by all callers, so setting its parameter, filling and
          ' closing must not interleave.
          SyncLock selectCmd
            selectCmd.Parameters("@EmailAction_ID").Value = emailActionID
            'try to open the connection
            Try
              selectCmd.Connection.Open()
            Catch ex As Exception
              LogError(ex.ToString)
              ' Clearing the flag makes later Populate calls skip the database. The cache is left
              ' as it was.
              DatabaseState.CanConnect = False
              Return
            End Try
            Try
              theAdapter.Fill(temp)
            Finally
              selectCmd.Connection.Close()
            End Try
          End SyncLock

          ' Deleted rows are excluded because reading their fields throws. This query is re-run
          ' each time it is enumerated.
          Dim existingRows = From row In ds.Tables(tableName) Where row.RowState <> DataRowState.Deleted AndAlso Equals(row("EmailAction_ID"), emailActionID) Select row

          'remove rows that are not in the temp table
          For Each row In existingRows.ToArray
            If temp.Rows.Find(New Object() {row("EmailAction_ID"), row("Person_ID")}) Is Nothing Then
              RaiseEvent RowDeletedEvent(row("EmailAction_ID"), row("Person_ID"))
              ' Remove takes the row out entirely rather than marking it deleted, so a later save
              ' sends no delete for it.
              SyncLock ds.Tables(tableName)
              ds.Tables(tableName).Rows.Remove(row)
              End SyncLock
            End If
          Next

          'merge the temp table into the dataset
          Dim addedRows = New List(Of DataRow)(From row As DataRow In temp.Rows Where existingRows.FirstOrDefault(Function(x) Equals(x("Person_ID"), row("Person_ID"))) Is Nothing Select row)
          For Each row In addedRows
            ' The added events fire before the merge, so handlers cannot yet find these rows in
            ' the cache.
            RaiseEvent RowAddedEvent(row("EmailAction_ID"), row("Person_ID"))
          Next
          'merge is not thread-safe
          SyncLock ds.Tables(tableName)
            ' Columns that the cached table lacks are dropped. keepChanges is passed as
            ' preserveChanges.
            ds.Merge(addedRows.ToArray, keepChanges, MissingSchemaAction.Ignore)
          End SyncLock
        End If
      End If
    End If
  End Sub


  Friend Shared Event RowAddedEvent(emailActionID As Guid, personID As Guid)
  Friend Shared Event RowDeletedEvent(emailActionID As Guid, personID As Guid)
  ''' <summary>All people who should be copied or CC'ed on a given email alert action</summary>
  ''' <param name="emailAction">The email alert action</param>
  ''' <returns>A collection of people</returns>
  Public Shared Function GetEmailActionPeople(emailAction As Global.Valvivio.EmailAction) As IEnumerable(Of Global.Valvivio.Person)
    'reads email action people records from the database
    Populate(emailAction.ID)
    ' This throws if the current principal is not a ValvivioPrincipal. Only people known to it can
    ' appear in the result.
    Dim allPeople = CType(System.Threading.Thread.CurrentPrincipal, Global.Valvivio.ValvivioPrincipal).People, emailActionPeople = From row In ds.Tables(tableName) Where row.RowState <> DataRowState.Deleted

    'get all the people who are members of the specified email
    Dim result = From people In allPeople
                 Join emailActionPeopleRow In emailActionPeople On people.ID Equals emailActionPeopleRow("Person_ID")
                 Where Equals(emailActionPeopleRow("EmailAction_ID"), emailAction.ID)

    Return From x In result Select x.people
  End Function
  Public Shared Function Create(emailActionID As Guid, personID As Guid) As DataRow
    ' The row stays detached until Add or Save attaches it.
    Dim row = ds.Tables(tableName).NewRow
    row("EmailAction_ID") = emailActionID
    row("Person_ID") = personID
    Return row
  End Function
  ''' <summary>
  ''' Only detached rows whose key is not already cached are added. A duplicate is silently ignored.
  ''' </summary>
  Public Shared Sub Add(row As DataRow)
    'adds a new email action person record to the data source
    If CBool(row.RowState = DataRowState.Detached) And (Not ds.Tables(tableName).Rows.Contains(New Object() {row("EmailAction_ID"), row("Person_ID")})) Then ds.Tables(tableName).Rows.Add(row)
  End Sub
  Public Shared Sub Delete(row As DataRow)
    'deletes an email action person record from the data source
    DeleteRow(row)
  End Sub
  Public Shared Sub Save(row As DataRow, transaction As DbTransaction)
    'saves an email action person record
    If row.RowState = DataRowState.Detached AndAlso Not row.HasVersion(DataRowVersion.Original) Then
      ' Only rows fresh from Create are attached here. Rows that had an original version were
      ' already in a table.
      ds.Tables(tableName).Rows.Add(row)
    End If
    Valvivio.DAL.Common.Save(row, theAdapter, transaction)
  End Sub
  Public Shared Sub Save(rows() As DataRow, transaction As DbTransaction)
    'saves email action person records
    For Each row In rows
      If row.RowState = DataRowState.Detached AndAlso Not row.HasVersion(DataRowVersion.Original) Then
        ds.Tables(tableName).Rows.Add(row)
      End If
    Next row
    Valvivio.DAL.Common.Save(rows, theAdapter, transaction)
  End Sub
  Public Shared Sub AcceptChanges(row As DataRow)
    Valvivio.DAL.Common.AcceptChanges(row)
  End Sub
  Public Shared Sub AcceptChanges(rows() As DataRow)
    Valvivio.DAL.Common.AcceptChanges(rows)
  End Sub
  Public Shared Function Find(emailActionID As Guid, personID As Guid) As DataRow
    ' Returns Nothing when no row has this key pair.
    Return ds.Tables(tableName).Rows.Find(New Object() {emailActionID, personID})
  End Function
End Class
End Namespace
