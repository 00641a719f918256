' Keeps an in-memory table of links between escalations and auxiliary outputs in the shared
' dataset ds, and moves those links to and from the database through one shared data adapter.
' Populate loads one escalation's links into a scratch table, drops local rows the database no
' longer has, and merges in rows that are new, raising RowDeletedEvent or RowAddedEvent for each.
' GetEscalationOutputs calls Populate and then resolves the links to AuxiliaryOutput objects on a
' site's ACUs. Create, Add and Save build new rows and insert them, and the Find overloads and
' RemoveRowFromMemory work on memory only.
Imports Valvivio.Enums
Imports System.Data.Common
Imports System.Data.SqlClient
Imports System.Collections.ObjectModel

Namespace DAL
Friend Class JoinEscalationOutputs

  ''' <summary>
  ''' Shared initializers run in the order they appear, so this must come before the table field,
  ''' whose initializer reads it.
  ''' </summary>
  Protected Shared tableName As String = "EscalationOutputs"
  Protected Shared theAdapter As DbDataAdapter = CreateDataAdapter()
  Private Shared table As DataTable = Common.CreateTableAndFillSchema(tableName)

  ''' <summary>
  ''' Only the select command gets its own connection, which Populate opens and closes around each
  ''' fill. Update and delete read the Original row version so they can match the stored key after
  ''' it changes, and a deleted row still supplies its values.
  ''' </summary>
  Private Shared Function CreateDataAdapter() As DbDataAdapter

    'Create objects
    Dim newAdapter As DbDataAdapter = Common.GetNewDataAdapter
    Dim selectCommand As DbCommand = Common.GetNewCommand
    Dim insertCommand As DbCommand = Common.GetNewCommand
    Dim updateCommand As DbCommand = Common.GetNewCommand
    Dim deleteCommand As DbCommand = Common.GetNewCommand

    'Select
    selectCommand.CommandText = "SELECT * FROM EscalationOutputs WHERE Escalation_ID = @Escalation_ID"
    selectCommand.Connection = Common.GetNewConnection
    selectCommand.Parameters.Add(Common.CreateParameter("@Escalation_ID", DbDataType.UniqueIdentifier, 16, "Escalation_ID", DataRowVersion.Current, False, ParameterDirection.Input))
    newAdapter.SelectCommand = selectCommand

    'Insert
    insertCommand.CommandText = "InsertEscalationOutputs"
    insertCommand.CommandType = CommandType.StoredProcedure
    insertCommand.Parameters.Add(Common.CreateParameter("@Escalation_ID", DbDataType.UniqueIdentifier, 16, "Escalation_ID", DataRowVersion.Current, False, ParameterDirection.Input))
    insertCommand.Parameters.Add(Common.CreateParameter("@AuxiliaryOutput_ID", DbDataType.UniqueIdentifier, 16, "AuxiliaryOutput_ID", DataRowVersion.Current, False, ParameterDirection.Input))

    newAdapter.InsertCommand = insertCommand

    'Update
    updateCommand.CommandText = "UpdateEscalationOutputs"
    updateCommand.CommandType = CommandType.StoredProcedure
    updateCommand.Parameters.Add(Common.CreateParameter("@Escalation_ID", DbDataType.UniqueIdentifier, 16, "Escalation_ID", DataRowVersion.Current, False, ParameterDirection.Input))
    updateCommand.Parameters.Add(Common.CreateParameter("@AuxiliaryOutput_ID", DbDataType.UniqueIdentifier, 16, "AuxiliaryOutput_ID", DataRowVersion.Current, False, ParameterDirection.Input))
    updateCommand.Parameters.Add(Common.CreateParameter("@Original_Escalation_ID", DbDataType.UniqueIdentifier, 16, "Escalation_ID", DataRowVersion.Original, False, ParameterDirection.Input))
    updateCommand.Parameters.Add(Common.CreateParameter("@Original_AuxiliaryOutput_ID", DbDataType.UniqueIdentifier, 16, "AuxiliaryOutput_ID", DataRowVersion.Original, False, ParameterDirection.Input))
    newAdapter.UpdateCommand = updateCommand

    'Delete
    deleteCommand.CommandText = "DELETE FROM EscalationOutputs WHERE Escalation_ID = @Original_Escalation_ID AND AuxiliaryOutput_ID = @Original_AuxiliaryOutput_ID"
    deleteCommand.Parameters.Add(Common.CreateParameter("@Original_Escalation_ID", DbDataType.UniqueIdentifier, 16, "Escalation_ID", DataRowVersion.Original, False, ParameterDirection.Input))
    deleteCommand.Parameters.Add(Common.CreateParameter("@Original_AuxiliaryOutput_ID", DbDataType.UniqueIdentifier, 16, "AuxiliaryOutput_ID", DataRowVersion.Original, False, ParameterDirection.Input))
    newAdapter.DeleteCommand = deleteCommand

    Return newAdapter

  End Function

  ''' <summary>
  ''' keepChanges is passed to Merge as preserveChanges, and when it is set together with
  ''' wasModified the database is not read at all.
  ''' </summary>
  Public Shared Sub Populate(ByVal escalationID As Guid, Optional ByVal keepChanges As Boolean = False, Optional ByVal wasModified As Boolean = False)

    If DatabaseState.CanConnect Then

      'Fill an empty version of this table in the dataset so that we can get the 
      'schema info from the database without populating real data
      If table.Columns.Count = 0 Then
        'No need to continue; error has already been caught in this process
        If FillSchema(table) = False Then Exit Sub
      End If

      If keepChanges = True And wasModified Then
        Exit Sub 'Data is considered most current
      End If

      ' Clone copies columns and the primary key but no rows, so Rows.Find below can look up the
      ' two-part key.
      Dim tempTable As DataTable = ds.Tables(tableName).Clone

      ' The adapter's select command is shared, so setting its parameter and filling must happen
      ' under one lock or another thread could change the escalation being read.
      SyncLock theAdapter.SelectCommand
        theAdapter.SelectCommand.Parameters("@Escalation_ID").Value = escalationID

        Try

          theAdapter.SelectCommand.Connection.Open()

        Catch ex As Exception
          ErrorManagement.LogError(ex.ToString)
          ' Clearing CanConnect makes later Populate calls return at once until something sets it
          ' back.
          DatabaseState.CanConnect = False
          Exit Sub

        End Try

        'Fill the DataTable.
        Try
          theAdapter.Fill(tempTable)
        Finally
          theAdapter.SelectCommand.Connection.Close()
        End Try
      End SyncLock

      'Do a differential merge
      'In other words; remove rows that have been removed from the database.  This is necessary
      'in case an attempt to reconcile rows fails.  Otherwise we would be left with
      'orphan rows

      Dim currentRows As IEnumerable(Of DataRow) = From row As DataRow In ds.Tables(tableName).Rows Where row.RowState <> DataRowState.Deleted AndAlso Equals(row("Escalation_ID"), escalationID) Select row

      ' ToArray takes a snapshot because rows are removed inside the loop. Rows in the Added state
      ' are local and not yet saved, so they are kept even though the database lacks them.
      For Each EscalationOutputRow As DataRow In currentRows.ToArray

        If EscalationOutputRow.RowState <> DataRowState.Added AndAlso tempTable.Rows.Find(New Object() {EscalationOutputRow("Escalation_ID"), EscalationOutputRow("AuxiliaryOutput_ID")}) Is Nothing Then
          ' The event is raised before removal, so handlers can still read the row.
          RaiseEvent RowDeletedEvent(EscalationOutputRow("Escalation_ID"), EscalationOutputRow("AuxiliaryOutput_ID"))
          SyncLock ds.Tables(tableName)
          ' Remove, not Delete, takes the row out without queuing a database delete.
          ds.Tables(tableName).Rows.Remove(EscalationOutputRow)
          End SyncLock
        End If

      Next

      'Merge changes into our dataset, preserving any changes that
      'may have happened

      'Gather the newly added rows
      Dim addedRows As New List(Of DataRow)(From row As DataRow In tempTable.Rows Where currentRows.FirstOrDefault(Function(x) Equals(x("Escalation_ID"), row("Escalation_ID")) And Equals(x("AuxiliaryOutput_ID"), row("AuxiliaryOutput_ID"))) Is Nothing Select row)

      ' Example: memory holds A (Unchanged) and B (Added), and the database returns A and C. Only
      ' C is raised here and merged; A is not refreshed and B stays. Handlers run before C is in
      ' the table.
      For Each EscalationOutputRow As DataRow In addedRows
        RaiseEvent RowAddedEvent(EscalationOutputRow("Escalation_ID"), EscalationOutputRow("AuxiliaryOutput_ID"))
      Next

      SyncLock ds.Tables(tableName)
        ds.Merge(addedRows.ToArray, keepChanges, MissingSchemaAction.Ignore)
      End SyncLock

    End If

  End Sub


  ''' <summary>
  ''' Populate runs with its defaults, so the database is re-read each time. Results follow the
  ''' order of the ACUs, then each ACU's output order. Links to outputs not on any ACU of this site
  ''' are left out.
  ''' </summary>
  Public Shared Function GetEscalationOutputs(ByVal escalationID As Guid, ByVal site As Valvivio.Site) As ObservableCollection(Of Valvivio.AuxiliaryOutput)

    Populate(escalationID)

    Dim theACUs As IEnumerable(Of Valvivio.ACU) = From panel As Valvivio.Panel In site.Panels Where TypeOf panel Is Valvivio.ACU Select DirectCast(panel, Valvivio.ACU)
    Dim theJoinRows As IEnumerable(Of DataRow) = From row As DataRow In ds.Tables(tableName).Rows Where row.RowState <> DataRowState.Deleted AndAlso row("Escalation_ID") = escalationID

    Dim outputList As New ObservableCollection(Of Valvivio.AuxiliaryOutput)

    If theACUs IsNot Nothing AndAlso theJoinRows IsNot Nothing Then

      For Each acu As Valvivio.ACU In theACUs

        If acu.AuxiliaryOutputs IsNot Nothing Then
          Dim outputs = From output As Valvivio.AuxiliaryOutput In acu.AuxiliaryOutputs Join escalationOutputRow As DataRow In theJoinRows On output.ID Equals escalationOutputRow("AuxiliaryOutput_ID") Select output

          For Each op As Valvivio.AuxiliaryOutput In outputs
            outputList.Add(op)
          Next

        End If

      Next

    End If

    Return outputList

  End Function

  ''' <summary>
  ''' Create a new datarow
  ''' </summary>
  ''' <remarks>This function must not make use of the populate sub</remarks>
  Public Shared Function Create(ByVal escalationID As Guid, ByVal auxiliaryOutputID As Guid) As DataRow

    Dim row As DataRow = ds.Tables(tableName).NewRow

    row("Escalation_ID") = escalationID
    row("AuxiliaryOutput_ID") = auxiliaryOutputID

    Return row

  End Function

  ''' <summary>
  ''' Add a datarow created with the "Create" function to the datatable.
  ''' </summary>
  ''' <remarks>This function's design must remain without use of the populate sub because it replaces the existing datarow with a new one</remarks>
  Public Shared Sub Add(ByVal row As DataRow)

    ' A row that is already attached, or whose key is already present, is ignored without error.
    If row.RowState = DataRowState.Detached And ds.Tables(tableName).Rows.Contains(New Object() {row("Escalation_ID"), row("AuxiliaryOutput_ID")}) = False Then
      ds.Tables(tableName).Rows.Add(row)
    End If

  End Sub


  Public Shared Sub Delete(ByVal row As DataRow)

    Common.DeleteRow(row)

  End Sub

  ''' <summary>
  ''' Acts on the database within the given transaction, across every escalation, and returns the
  ''' number of rows deleted. The in-memory table is left as it is.
  ''' </summary>
  Public Shared Function Delete(ByVal auxiliaryOutputID As Guid, ByVal trans As DbTransaction) As Integer

    Using command As DbCommand = Common.GetNewCommand("DELETE FROM EscalationOutputs WHERE AuxiliaryOutput_ID = @AuxiliaryOutput_ID", trans.Connection)
      command.Parameters.Add(Common.CreateParameterWithValue("@AuxiliaryOutput_ID", DbDataType.UniqueIdentifier, 16, auxiliaryOutputID))
      command.Transaction = trans
      Return command.ExecuteNonQuery
    End Using

  End Function

  Public Shared Sub Save(ByVal row As DataRow, ByVal transaction As DbTransaction)

    ' A detached row with no Original version is one that was never in the table, such as one from
    ' Create. Adding it marks it Added so the adapter inserts it.
    If row.RowState = DataRowState.Detached AndAlso row.HasVersion(DataRowVersion.Original) = False Then
      'A row needs to be in the table in order to be saved
      ds.Tables(tableName).Rows.Add(row)
    End If
    Common.Save(row, theAdapter, transaction)

  End Sub

  Public Shared Sub Save(ByVal rows As DataRow(), ByVal transaction As DbTransaction)

    For Each row As DataRow In rows
      If row.RowState = DataRowState.Detached AndAlso row.HasVersion(DataRowVersion.Original) = False Then
        'A row needs to be in the table in order to be saved
        ds.Tables(tableName).Rows.Add(row)
      End If
    Next
    Common.Save(rows, theAdapter, transaction)

  End Sub

  Public Shared Sub AcceptChanges(ByVal row As DataRow)
    Common.AcceptChanges(row)
  End Sub

  Public Shared Sub AcceptChanges(ByVal rows() As DataRow)
    Common.AcceptChanges(rows)
  End Sub


  ''' <summary>
  ''' The query is lazy and is evaluated again against the table each time it is enumerated.
  ''' </summary>
  Public Shared Function Find(ByVal auxiliaryOutputID As Guid) As IEnumerable(Of DataRow)

    Return From row As DataRow In ds.Tables(tableName).Rows Where row.RowState <> DataRowState.Deleted AndAlso row("AuxiliaryOutput_ID") = auxiliaryOutputID

  End Function

  Public Shared Function Find(ByVal escalationID As Guid, ByVal auxiliaryOutputID As Guid) As DataRow

    ' Uses the primary key in the order escalation ID then output ID, and returns Nothing when no
    ' row matches.
    Return ds.Tables(tableName).Rows.Find(New Object() {escalationID, auxiliaryOutputID})

  End Function

  Friend Shared Event RowAddedEvent(ByVal escalationID As Guid, ByVal auxiliaryOutputID As Guid)
  Friend Shared Event RowDeletedEvent(ByVal escalationID As Guid, ByVal auxiliaryOutputID As Guid)

  ''' <summary>
  ''' Takes the row out of memory only: no database delete is queued and RowDeletedEvent is not
  ''' raised. Does nothing if the key is absent.
  ''' </summary>
  Public Shared Sub RemoveRowFromMemory(ByVal escalationID As Guid, ByVal auxiliaryOutputID As Guid)

    Dim row As DataRow = Find(escalationID, auxiliaryOutputID)
    If row IsNot Nothing Then
      ds.Tables(tableName).Rows.Remove(row)
    End If

  End Sub
End Class
End Namespace
