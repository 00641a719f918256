' Reads and updates the application contact rows, where the ContactType column tells customer and
' dealer entries apart. The shared constructor builds one adapter: its select reads the whole
' table, and its only write path is the UpdateApplicationContact stored procedure, so this class
' neither inserts nor deletes rows. Populate refreshes the full table from the database and
' carries local pending edits through the merge. GetCustomerContact and GetDealerContact call
' Populate and wrap the first matching row, while Save sends one row through the adapter inside
' the caller's transaction.
Imports Valvivio.Enums
Imports System.Data.SqlClient
Imports System.Data.Common
Imports System.Runtime.CompilerServices

Namespace DAL
Friend Class ApplicationContact
  ''' <summary>
  ''' Shared across calls; its SelectCommand is locked so that only one Populate opens and fills
  ''' through its connection at a time.
  ''' </summary>
  Private Shared theAdapter As DbDataAdapter
  Private Shared tableName As String = "ApplicationContact"
  Private Shared table As DataTable

  Shared Sub New()
    theAdapter = CreateApplicationContactDataAdapter()
    table = CreateTableAndFillSchema(tableName)
  End Sub

  Private Shared Function CreateApplicationContactDataAdapter() As DbDataAdapter
    Dim da As DbDataAdapter = GetNewDataAdapter()

    Dim SelectCommand As DbCommand = GetNewCommand()
    Dim UpdateCommand As DbCommand = GetNewCommand()

    SelectCommand.CommandText = "SELECT * FROM ApplicationContact"
    SelectCommand.Connection = GetNewConnectionNoSQLServerCheck()
    da.SelectCommand = SelectCommand

    UpdateCommand.CommandText = "UpdateApplicationContact"
    UpdateCommand.CommandType = CommandType.StoredProcedure
    UpdateCommand.Parameters.Add(CreateParameter("@Name", DbDataType.NVarChar, 50, "Name", DataRowVersion.Current, False, ParameterDirection.Input))
    UpdateCommand.Parameters.Add(CreateParameter("@Address", DbDataType.NVarChar, 50, "Address", DataRowVersion.Current, False, ParameterDirection.Input))
    UpdateCommand.Parameters.Add(CreateParameter("@City", DbDataType.NVarChar, 50, "City", DataRowVersion.Current, False, ParameterDirection.Input))
    UpdateCommand.Parameters.Add(CreateParameter("@Province", DbDataType.NVarChar, 50, "Province", DataRowVersion.Current, False, ParameterDirection.Input))
    UpdateCommand.Parameters.Add(CreateParameter("@PostalCode", DbDataType.NVarChar, 50, "PostalCode", DataRowVersion.Current, False, ParameterDirection.Input))
    UpdateCommand.Parameters.Add(CreateParameter("@Country", DbDataType.NVarChar, 50, "Country", DataRowVersion.Current, False, ParameterDirection.Input))
    UpdateCommand.Parameters.Add(CreateParameter("@ContactName", DbDataType.NVarChar, 50, "ContactName", DataRowVersion.Current, False, ParameterDirection.Input))
    UpdateCommand.Parameters.Add(CreateParameter("@Telephone", DbDataType.NVarChar, 50, "Telephone", DataRowVersion.Current, True, ParameterDirection.Input))
    UpdateCommand.Parameters.Add(CreateParameter("@Email", DbDataType.NVarChar, 255, "Email", DataRowVersion.Current, True, ParameterDirection.Input))
    UpdateCommand.Parameters.Add(CreateParameter("@Fax", DbDataType.NVarChar, 50, "Fax", DataRowVersion.Current, True, ParameterDirection.Input))
    UpdateCommand.Parameters.Add(CreateParameter("@WebSite", DbDataType.NVarChar, 50, "WebSite", DataRowVersion.Current, True, ParameterDirection.Input))
    UpdateCommand.Parameters.Add(CreateParameter("@IsRegistered", DbDataType.Bit, 1, "IsRegistered", DataRowVersion.Current, False, ParameterDirection.Input))
    ' The parameters @DealerID and @ClientID are filled from the columns ValvivioDealerID and
    ' ValvivioClientID, so renaming either side must keep this mapping.
    UpdateCommand.Parameters.Add(CreateParameter("@DealerID", DbDataType.Int, 4, "ValvivioDealerID", DataRowVersion.Current, False, ParameterDirection.Input))
    UpdateCommand.Parameters.Add(CreateParameter("@ClientID", DbDataType.Int, 4, "ValvivioClientID", DataRowVersion.Current, False, ParameterDirection.Input))
    UpdateCommand.Parameters.Add(CreateParameter("@LastUpdate", DbDataType.DateTime, 8, "LastUpdate", DataRowVersion.Current, False, ParameterDirection.Input))
    UpdateCommand.Parameters.Add(CreateParameter("@LastUpdateBy", DbDataType.UniqueIdentifier, 16, "LastUpdateBy", DataRowVersion.Current, False, ParameterDirection.Input))
    ' Original values identify the row as it was loaded, so the procedure receives the ID and
    ' RowVersion from before the edit.
    UpdateCommand.Parameters.Add(CreateParameter("@Original_ID", DbDataType.UniqueIdentifier, 16, "ID", DataRowVersion.Original, False, ParameterDirection.Input))
    UpdateCommand.Parameters.Add(CreateParameter("@Original_RowVersion", DbDataType.Image, 8, "RowVersion", DataRowVersion.Original, False, ParameterDirection.Input))
    da.UpdateCommand = UpdateCommand

    Return da
  End Function

  ''' <summary>
  ''' Unlike the per-ID loaders, this reloads every row; without keepChanges, the fresh database
  ''' values replace local edits.
  ''' </summary>
  Friend Shared Sub Populate(Optional keepChanges As Boolean = False)
    If DatabaseState.CanConnect Then
      If Not (table.Columns.Count <> 0 OrElse FillSchema(table)) Then Exit Sub

      'Fill a temporary table so we have something to compare to
      Dim temp As DataTable = ds.Tables(tableName).Clone
      SyncLock theAdapter.SelectCommand
        Try
          ' If the connection cannot open, the error is logged and the database is flagged
          ' unreachable, which makes this call and later Populate calls skip the refresh.
          theAdapter.SelectCommand.Connection.Open()
        Catch ex As Exception
          LogError(ex.ToString)
          DatabaseState.CanConnect = False
          Exit Sub
        End Try

        Try
          theAdapter.Fill(temp)
        Finally
          theAdapter.SelectCommand.Connection.Close()
        End Try
      End SyncLock

      ' GetChanges returns Nothing when no row has pending edits, and in that case the fetched
      ' rows are merged as read.
      Dim changes As DataTable = table.GetChanges
      If changes IsNot Nothing Then
        ' The database rows are merged into the pending edits. With keepChanges True, the edited
        ' Current values stay and only the Original values take the database values; with False,
        ' the database values win.
        changes.Merge(temp, keepChanges)
        ' Copying the merged changes back over temp means the final merge into table carries them
        ' instead of the raw database read.
        temp.Merge(changes, False)
      End If
      SyncLock ds.Tables(tableName)
        table.Merge(temp, False, MissingSchemaAction.Ignore)
      End SyncLock
    End If
  End Sub

  Public Shared Function GetCustomerContact() As CustomerContact
    Populate(False)

    If table.Columns.Count = 0 Then Return Nothing
    ' The query is lazy, so Count and items(0) each enumerate it and each build a new
    ' CustomerContact; the object returned comes from the second pass.
    Dim items = (From row In ds.Tables(tableName) Where row("ContactType") = ApplicationContactType.Customer Select New CustomerContact(row))
    If items.Count > 0 Then
      Return items(0)
    Else
      Return Nothing
    End If
  End Function

  Public Shared Function GetDealerContact() As DealerContact
    Populate(False)

    If table.Columns.Count = 0 Then Return Nothing
    ' Same pattern as GetCustomerContact: the first row whose ContactType is Dealer is wrapped,
    ' and Nothing is returned when no row matches or the schema is missing.
    Dim items = (From row In ds.Tables(tableName) Where row("ContactType") = ApplicationContactType.Dealer Select New DealerContact(row))
    If items.Count > 0 Then
      Return items(0)
    Else
      Return Nothing
    End If
  End Function

  Public Shared Sub Save(row As DataRow, transaction As DbTransaction)
    ' A rejected new row is Detached and has no Original version; adding it back puts it in the
    ' table, marked Added, before it goes to Common.Save.
    If row.RowState = DataRowState.Detached AndAlso row.HasVersion(DataRowVersion.Original) = False Then
      'row has been created and then rejected
      ds.Tables(tableName).Rows.Add(row)
    End If

    Common.Save(row, theAdapter, transaction)
  End Sub

  Friend Shared Function GetMaxRowVersion() As Long
    ' Passes only the table name, unlike the per-ID overload that AntiPassback uses.
    Return Common.GetMaxRowVersion(tableName)
  End Function
End Class
End Namespace
