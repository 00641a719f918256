' Keeps a cached copy of the PersonType table in the shared dataset and keeps that copy in step
' with the database. A shared adapter is built once, when the type is first used. It carries a
' plain select, stored-procedure insert and update commands, and a delete that checks RowVersion,
' and both Save and Populate go through it. Populate refetches every row, raises events for rows
' that disappeared or appeared, and merges only rows whose RowVersion is above the cache's current
' maximum. IsAssigned and the DataTable overload of GetPersonTypes bypass the cache and query the
' database on their own connections.
Imports System.Collections.ObjectModel
Imports System.Data.Common
Imports System.Linq
Imports System.Runtime.CompilerServices
Imports System.Windows.Forms
Imports Valvivio.Enums

Namespace DAL
Friend Class PersonType

    ''' <summary>
    ''' Used both as the key into the dataset's Tables and as the name passed to the shared row
    ''' helpers.
    ''' </summary>
    Private Shared tableName As String = "PersonType"

    ''' <summary>
    ''' Populate and GetPersonTypes treat zero columns here as meaning the schema has not been
    ''' loaded yet.
    ''' </summary>
    Private Shared table As DataTable

    ''' <summary>
    ''' Shared by every Populate and Save call, which is why Populate locks its SelectCommand while
    ''' filling.
    ''' </summary>
    Private Shared theAdapter As DbDataAdapter = CreatePersonTypeDataAdapter()

    Public Shared Event PersonTypeRemoved(ByVal id As Guid, ByVal e As EventArgs)
    Public Shared Event PersonTypeAdded(ByVal id As DataRow, ByVal e As EventArgs)
    ''' <summary>
    ''' Receives a detached copy of a row that the caller listed as modified but that no longer
    ''' exists in the database.
    ''' </summary>
    Public Shared Event ModifiedPersonTypeRemoved(ByVal row As DataRow)

    ''' <summary>
    ''' Within this class these IDs only decide the ordering in GetPersonTypes.
    ''' </summary>
    Public Shared VisitorID As Guid = New Guid("7e750688-7e00-5151-0000-007e7506887e")
    Public Shared EmployeeID As Guid = New Guid("7e750688-7e00-eeee-0000-007e7506887e")

    Shared Sub New()
        table = CreateTableAndFillSchema(tableName)
    End Sub

    Private Shared Function CreatePersonTypeDataAdapter() As DbDataAdapter
        Dim adapt As DbDataAdapter = GetNewDataAdapter()
        Dim selComm As DbCommand = GetNewCommand()
        Dim insertComm As DbCommand = GetNewCommand()
        Dim updComm As DbCommand = GetNewCommand()
        Dim delComm As DbCommand = GetNewCommand()

        '
        'SelectCommand
        '
        selComm.CommandText = "SELECT * FROM PersonType ORDER BY Name"
        selComm.Connection = GetNewConnection()
        adapt.SelectCommand = selComm

        '
        'InsertCommand
        '
        insertComm.CommandText = "InsertPersonType"
        insertComm.CommandType = CommandType.StoredProcedure
        ' Inserts send the current value of each listed column, and RowVersion has no insert
        ' parameter.
        insertComm.Parameters.Add(CreateParameter("@ID", DbDataType.UniqueIdentifier, 16, "ID", DataRowVersion.Current, False, ParameterDirection.Input))
        insertComm.Parameters.Add(CreateParameter("@Name", DbDataType.NVarChar, 50, "Name", DataRowVersion.Current, False, ParameterDirection.Input))
        insertComm.Parameters.Add(CreateParameter("@IsVisitor", DbDataType.Bit, 1, "IsVisitor", DataRowVersion.Current, False, ParameterDirection.Input))
        insertComm.Parameters.Add(CreateParameter("@EPlexPersonType", DbDataType.Int, 4, "EPlexPersonType", DataRowVersion.Current, False, ParameterDirection.Input))
        insertComm.Parameters.Add(CreateParameter("@SecurityLevel", DbDataType.Int, 4, "SecurityLevel", DataRowVersion.Current, False, ParameterDirection.Input))
        insertComm.Parameters.Add(CreateParameter("@LastUpdate", DbDataType.DateTime, 8, "LastUpdate", DataRowVersion.Current, False, ParameterDirection.Input))
        insertComm.Parameters.Add(CreateParameter("@LastUpdateBy", DbDataType.UniqueIdentifier, 16, "LastUpdateBy", DataRowVersion.Current, False, ParameterDirection.Input))
        adapt.InsertCommand = insertComm

        '
        'UpdateCommand
        '
        updComm.CommandText = "UpdatePersonType"
        updComm.CommandType = CommandType.StoredProcedure
        updComm.Parameters.Add(CreateParameter("@Name", DbDataType.NVarChar, 50, "Name", DataRowVersion.Current, False, ParameterDirection.Input))
        updComm.Parameters.Add(CreateParameter("@IsVisitor", DbDataType.Bit, 1, "IsVisitor", DataRowVersion.Current, False, ParameterDirection.Input))
        updComm.Parameters.Add(CreateParameter("@EPlexPersonType", DbDataType.Int, 4, "EPlexPersonType", DataRowVersion.Current, False, ParameterDirection.Input))
        updComm.Parameters.Add(CreateParameter("@SecurityLevel", DbDataType.Int, 4, "SecurityLevel", DataRowVersion.Current, False, ParameterDirection.Input))
        updComm.Parameters.Add(CreateParameter("@LastUpdate", DbDataType.DateTime, 8, "LastUpdate", DataRowVersion.Current, False, ParameterDirection.Input))
        updComm.Parameters.Add(CreateParameter("@LastUpdateBy", DbDataType.UniqueIdentifier, 16, "LastUpdateBy", DataRowVersion.Current, False, ParameterDirection.Input))
        ' The procedure gets the original ID and RowVersion rather than the current ones, so it
        ' can match the row as it was loaded, and the ID itself cannot be changed through an
        ' update.
        updComm.Parameters.Add(CreateParameter("@Original_ID", DbDataType.UniqueIdentifier, 16, "ID", DataRowVersion.Original, False, ParameterDirection.Input))
        updComm.Parameters.Add(CreateParameter("@Original_RowVersion", DbDataType.Image, 8, "RowVersion", DataRowVersion.Original, False, ParameterDirection.Input))
        adapt.UpdateCommand = updComm

        '
        'DeleteCommand
        '
        delComm.CommandText = "DELETE FROM PersonType WHERE ID = @Original_ID AND [RowVersion] = @Original_RowVersion"
        ' The delete matches only if RowVersion is unchanged since load. If another writer changed
        ' the row, zero rows are affected and the adapter reports a concurrency error.
        delComm.Parameters.Add(CreateParameter("@Original_ID", DbDataType.UniqueIdentifier, 16, "ID", DataRowVersion.Original, False, ParameterDirection.Input))
        delComm.Parameters.Add(CreateParameter("@Original_RowVersion", DbDataType.Image, 8, "RowVersion", DataRowVersion.Original, False, ParameterDirection.Input))
        adapt.DeleteCommand = delComm

        Return adapt
    End Function


    ''' <summary>
    ''' When keepChanges is set, local edits survive the refresh. modifiedIDs names rows whose
    ''' disappearance from the database should raise ModifiedPersonTypeRemoved.
    ''' </summary>
    Public Shared Sub Populate(Optional ByVal keepChanges As Boolean = False, Optional ByVal modifiedIDs As List(Of Guid) = Nothing)
        ' FillSchema is only tried while the cached table has no columns. If it fails, the refresh
        ' does nothing.
        If DatabaseState.CanConnect AndAlso _
            (table.Columns.Count <> 0 OrElse FillSchema(table)) Then

            ' Clone copies the schema and primary key but no rows, so the fetched rows can be
            ' looked up with Rows.Find.
            Dim personTypeTable As DataTable = ds.Tables(tableName).Clone

            SyncLock theAdapter.SelectCommand
                Try
                    theAdapter.SelectCommand.Connection.Open()
                Catch ex As Exception
                    LogError(ex.ToString)
                    DatabaseState.CanConnect = False
                    Exit Sub
                End Try
                Try
                    theAdapter.Fill(personTypeTable)
                Finally
                    theAdapter.SelectCommand.Connection.Close()
                End Try
            End SyncLock

            ' This query is deferred and is re-evaluated on each enumeration, so the loops below
            ' snapshot it with ToArray before removing rows.
            Dim existingRowsInDataset = From personType In ds.Tables(tableName)

            If keepChanges AndAlso Not modifiedIDs Is Nothing AndAlso modifiedIDs.Count > 0 Then
                For Each personType In existingRowsInDataset.Where(Function(r) r.RowState <> DataRowState.Deleted AndAlso modifiedIDs.Contains(r("ID"))).ToArray
                    If personTypeTable.Rows.Find(personType("ID")) Is Nothing Then
                        ' A copy is needed because the loop below removes the cached row, and the
                        ' copy keeps its values afterwards.
                        Dim newRow = ds.Tables(tableName).NewRow
                        For Each c In ds.Tables(tableName).Columns
                            newRow(c) = personType(c)
                        Next
                        RaiseEvent ModifiedPersonTypeRemoved(newRow)
                    End If
                Next
            End If

            ' Rows missing from the database are dropped from the cache, except rows added locally
            ' and not yet saved, which could not be in the database yet, and rows deleted locally
            ' and not yet saved.
            For Each personType In existingRowsInDataset.ToArray
                ' Deleted rows are tested first because reading the current ID of a deleted row
                ' throws.
                If personType.RowState <> DataRowState.Deleted AndAlso personTypeTable.Rows.Find(personType("ID")) Is Nothing _
                   And personType.RowState <> DataRowState.Added Then

                    ' Handlers get only the ID, and the event is raised before the row leaves the
                    ' table.
                    RaiseEvent PersonTypeRemoved(personType("ID"), New EventArgs)

                    SyncLock ds.Tables(tableName)
                    ds.Tables(tableName).Rows.Remove(personType)
                    End SyncLock
                End If
            Next

            ' Computed after the removals, over the rows still cached.
            Dim maxRowVersion As Long = Common.GetMaxRowVersion(existingRowsInDataset)

            ' Only rows newer than the cache are merged. For example, with a cached maximum of
            ' 500, fetched rows at 480 and 520 leave only the 520 row.
            Dim personTypeRows = New List(Of DataRow)(From personType In personTypeTable Where TimestampOperators.Compare(personType("RowVersion"), maxRowVersion) > 0)

            Dim rowsAlreadyInDataset As New List(Of DataRow)
            For Each row In personTypeRows.ToArray
                Dim id = row("ID")

                ' has person type already been added?
                Dim existingPersonType = existingRowsInDataset.FirstOrDefault(Function(x) Object.Equals(x("ID", If(x.RowState = DataRowState.Deleted, DataRowVersion.Original, DataRowVersion.Current)), id))

                ' Deleted rows are matched on their original ID, so a row deleted locally still
                ' counts as existing and raises no PersonTypeAdded.
                If existingPersonType Is Nothing Then
                    RaiseEvent PersonTypeAdded(row, New EventArgs)
                ElseIf keepChanges AndAlso existingPersonType.RowState = DataRowState.Unchanged Then
                    ' Under keepChanges, an unchanged cached row can be overwritten outright, so
                    ' it is moved to a list that is merged without preserving changes.
                    rowsAlreadyInDataset.Add(row)
                    personTypeRows.Remove(row)
                End If
            Next

            SyncLock ds.Tables(tableName)
                If rowsAlreadyInDataset.Count > 0 Then
                    ds.Merge(rowsAlreadyInDataset.ToArray, False, MissingSchemaAction.Ignore)
                End If

                If personTypeRows.Count > 0 Then
                    ' With keepChanges true, Merge keeps local modified values for the rows it
                    ' updates. Otherwise incoming values replace them.
                    ds.Merge(personTypeRows.ToArray, keepChanges, MissingSchemaAction.Ignore)
                End If
            End SyncLock

        End If
    End Sub

    ''' <summary>
    ''' Refreshes the cache first and returns an empty collection if the schema could not be loaded.
    ''' </summary>
    Friend Shared Function GetPersonTypes() As ObservableCollection(Of Valvivio.PersonType)
        Dim values As New ObservableCollection(Of Valvivio.PersonType)
        Populate()
        If table.Columns.Count = 0 Then Return values

        ' to match previously returned values...
        ' Employee, Visitor, then everyone else alphabetically
        Dim empVal = From row In ds.Tables(tableName) _
                     Where Object.Equals(row("ID"), EmployeeID) _
                     Select New Valvivio.PersonType(row)

        Dim vsitorVal = From row In ds.Tables(tableName) _
                        Where Object.Equals(row("ID"), VisitorID) _
                        Select New Valvivio.PersonType(row)

        ' Each of the three queries runs when its loop below enumerates it, and the rows come out
        ' in the cache's row order.
        Dim otherVals = From row In ds.Tables(tableName) _
                        Where Not (Object.Equals(row("ID"), EmployeeID) Or Object.Equals(row("ID"), VisitorID)) _
                        Select New Valvivio.PersonType(row)

        For Each personType In empVal
            values.Add(personType)
        Next

        For Each personType In vsitorVal
            values.Add(personType)
        Next

        For Each personType In otherVals
            values.Add(personType)
        Next

        Return values
    End Function

    Public Shared Sub Add(ByVal row As DataRow)
        AddRow(row, tableName)
    End Sub

    Public Shared Function Create() As DataRow
        Return CreateRow(tableName)
    End Function

    Public Shared Sub Delete(ByVal row As DataRow)
        DeleteRow(row)
    End Sub

    ''' <summary>
    ''' Looks only at the cache by primary key, with no database call, and returns Nothing when the
    ''' ID is not cached.
    ''' </summary>
    Public Shared Function Find(ByVal id As Guid) As DataRow
        Return ds.Tables(tableName).Rows.Find(id)
    End Function

    ''' <summary>
    ''' Passing the shared adapter makes the save use the insert, update and delete commands defined
    ''' above.
    ''' </summary>
    Public Shared Sub Save(ByVal row As DataRow, ByVal transaction As DbTransaction)
        Common.Save(row, theAdapter, transaction)
    End Sub

    Public Shared Sub Save(ByVal rows() As DataRow, ByVal transaction As DbTransaction)
        Common.Save(rows, theAdapter, transaction)
    End Sub

    Public Shared Function GetMaxRowVersion() As Long
        Return Common.GetMaxRowVersion(tableName)
    End Function

    Public Shared Sub AcceptChanges(ByVal row As DataRow)
        Common.AcceptChanges(row)
    End Sub

    Public Shared Sub AcceptChanges(ByVal rows() As DataRow)
        Common.AcceptChanges(rows)
    End Sub

    ''' <summary>
    ''' Returns True as soon as any Person row refers to the type. It uses its own connection rather
    ''' than the cache. A failed open is logged, clears CanConnect and returns False.
    ''' </summary>
    Public Shared Function IsAssigned(ByVal ID As Guid) As Boolean
        If DatabaseState.CanConnect Then
            Using Connection = GetNewConnection()

                Using sqlComm = GetNewCommand()
                    sqlComm.CommandText = "SELECT ID FROM Person WHERE PersonType_ID = @ID"
                    sqlComm.Connection = Connection
                    sqlComm.Parameters.Add(CreateParameterWithValue("@ID", DbDataType.UniqueIdentifier, 16, ID))
                    Try
                        Connection.Open()
                    Catch ex As Exception
                        LogError(ex.ToString)
                        DatabaseState.CanConnect = False
                        Return False
                    End Try

                    Using reader = sqlComm.ExecuteReader
                        If reader.HasRows Then
                            Return True
                        Else
                            Return False
                        End If
                    End Using
                End Using
            End Using
        End If
    End Function

    ''' <summary>
    ''' Builds a fresh ID and Name table straight from the database, separate from the cache, and
    ''' returns Nothing if the connection cannot be opened.
    ''' </summary>
    Public Shared Function GetPersonTypes(ByVal addAllTypes As Boolean) As DataTable
        If DatabaseState.CanConnect Then
            Const selectCommand As String = "SELECT ID, Name FROM PersonType ORDER BY Name"
            Dim ret As New DataTable()

            Using Connection = GetNewConnection()
                If Not OpenConnection(Connection) Then Return Nothing

                Using Sqlcomm = GetNewCommand(selectCommand, Connection)
                    Using adapt = GetNewDataAdapter(Sqlcomm)
                        adapt.Fill(ret)
                    End Using
                End Using
            End Using

            If addAllTypes Then
                Dim allRow As DataRow = ret.NewRow
                ' The extra row gets a new random ID on each call, so it matches no stored type.
                ' InsertAt 0 puts it first, ahead of the ORDER BY results.
                allRow("ID") = Guid.NewGuid
                allRow("Name") = Utils.GetResource("AllTypes")
                ret.Rows.InsertAt(allRow, 0)
            End If

            Return ret
        End If

    End Function

End Class
End Namespace
