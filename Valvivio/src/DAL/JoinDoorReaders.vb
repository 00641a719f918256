Imports System.Data.Common
Imports Valvivio.Enums

Namespace DAL
''' <summary>
''' Links between doors and their readers (DoorReaders), cached in the shared dataset; writes are
''' built from the table schema on the first save.
''' </summary>
Friend Class JoinDoorReaders

    Private Shared tableName As String = "DoorReaders"
    Private Shared table As DataTable
    Private Shared theAdapter As DbDataAdapter = CreateDataAdapter()

    ''' <summary>Raised with the two IDs of a link the server no longer returns.</summary>
    Public Shared Event ReaderAssignmentRemoved(ByVal doorID As Guid, ByVal readerID As Guid)
    ''' <summary>Raised with the two IDs of a link that arrived from the server or was saved here.</summary>
    Public Shared Event ReaderAssignmentAdded(ByVal doorID As Guid, ByVal readerID As Guid)

    Shared Sub New()
        table = CreateTableAndFillSchema(tableName)
        AddHandler table.RowChanged, AddressOf Row_Changed
    End Sub

    Private Shared Function CreateDataAdapter() As DbDataAdapter
        Dim da As DbDataAdapter = GetNewDataAdapter()
        Dim selectCommand As DbCommand = GetNewCommand()
        selectCommand.CommandText = "SELECT * FROM [DoorReaders] WHERE (@Door_ID IS NULL OR Door_ID = @Door_ID) AND (@Reader_ID IS NULL OR Reader_ID = @Reader_ID)"
        selectCommand.Connection = GetNewConnection()
        selectCommand.Parameters.Add(CreateParameter("@Door_ID", DbDataType.UniqueIdentifier, 16, "Door_ID", DataRowVersion.Current, True, ParameterDirection.Input))
        selectCommand.Parameters.Add(CreateParameter("@Reader_ID", DbDataType.UniqueIdentifier, 16, "Reader_ID", DataRowVersion.Current, True, ParameterDirection.Input))
        da.SelectCommand = selectCommand
        Return da
    End Function

    Private Shared Sub Row_Changed(ByVal sender As Object, ByVal e As DataRowChangeEventArgs)
        If e.Action = DataRowAction.Add AndAlso e.Row.RowState = DataRowState.Unchanged Then RaiseEvent ReaderAssignmentAdded(CType(e.Row("Door_ID"), Guid), CType(e.Row("Reader_ID"), Guid))
    End Sub

    ''' <summary>
    ''' Reads the links of one Door_ID or one Reader_ID (Nothing leaves a side open) and merges them into the
    ''' shared table; links the server no longer has are dropped and reported. keepChanges keeps local edits.
    ''' </summary>
    Public Shared Sub Populate(ByVal doorID As Guid?, ByVal readerID As Guid?, Optional ByVal keepChanges As Boolean = False)
        If Not DatabaseState.CanConnect Then Exit Sub
        If table.Columns.Count = 0 AndAlso Not FillSchema(table) Then Exit Sub
        Dim fetched As DataTable = table.Clone
        SyncLock theAdapter.SelectCommand
            theAdapter.SelectCommand.Parameters("@Door_ID").Value = If(doorID.HasValue AndAlso doorID.Value <> Guid.Empty, CObj(doorID.Value), DBNull.Value)
            theAdapter.SelectCommand.Parameters("@Reader_ID").Value = If(readerID.HasValue AndAlso readerID.Value <> Guid.Empty, CObj(readerID.Value), DBNull.Value)
            If Not OpenConnection(theAdapter.SelectCommand.Connection) Then Exit Sub
            Try
                theAdapter.Fill(fetched)
            Finally
                theAdapter.SelectCommand.Connection.Close()
            End Try
        End SyncLock
        SyncLock table
            For Each row As DataRow In (From r As DataRow In table.Rows
                                        Where r.RowState = DataRowState.Unchanged AndAlso
                                              (Not doorID.HasValue OrElse doorID.Value = Guid.Empty OrElse Equals(r("Door_ID"), doorID.Value)) AndAlso
                                              (Not readerID.HasValue OrElse readerID.Value = Guid.Empty OrElse Equals(r("Reader_ID"), readerID.Value))).ToArray
                If Not fetched.AsEnumerable.Any(Function(f) Equals(f("Door_ID"), row("Door_ID")) AndAlso Equals(f("Reader_ID"), row("Reader_ID"))) Then
                    RaiseEvent ReaderAssignmentRemoved(CType(row("Door_ID"), Guid), CType(row("Reader_ID"), Guid))
                    table.Rows.Remove(row)
                End If
            Next
            table.Merge(fetched, keepChanges, MissingSchemaAction.Ignore)
        End SyncLock
    End Sub

    ''' <summary>Reads the links of one reader; wasModified is accepted for the callers' form.</summary>
    Public Shared Sub PopulateBasedOnReader(ByVal readerID As Guid, ByVal keepChanges As Boolean, Optional ByVal wasModified As Boolean = False)
        Populate(Nothing, readerID, keepChanges)
    End Sub

    ''' <summary>The door the reader is linked to; Guid.Empty when it has none.</summary>
    Public Shared Function FindDoorID(ByVal readerID As Guid) As Guid
        Dim row As DataRow = (From r As DataRow In table.Rows Where r.RowState <> DataRowState.Deleted AndAlso Equals(r("Reader_ID"), readerID)).FirstOrDefault
        Return If(row Is Nothing, Guid.Empty, CType(row("Door_ID"), Guid))
    End Function

    Public Shared Sub RejectChanges(ByVal row As DataRow)
        If row IsNot Nothing AndAlso row.RowState <> DataRowState.Detached Then row.RejectChanges()
    End Sub

    Public Shared Function Create(ByVal doorID As Guid, ByVal readerID As Guid) As DataRow
        Return CreateRow(tableName, "Door_ID", doorID, "Reader_ID", readerID)
    End Function

    Public Shared Function Find(ByVal doorID As Guid, ByVal readerID As Guid) As DataRow
        Return (From row As DataRow In table.Rows
                Where row.RowState <> DataRowState.Deleted AndAlso Equals(row("Door_ID"), doorID) AndAlso Equals(row("Reader_ID"), readerID)).FirstOrDefault
    End Function

    Public Shared Sub Add(ByVal row As DataRow)
        AddRow(row, tableName)
    End Sub

    Public Shared Sub Delete(ByVal row As DataRow)
        DeleteRow(row)
    End Sub

    Public Shared Sub Save(ByVal rows As DataRow(), ByVal transaction As DbTransaction)
        SyncLock theAdapter
            BuildWriteCommands(theAdapter, transaction)
            Common.Save(rows, theAdapter, transaction)
        End SyncLock
    End Sub

    Public Shared Sub AcceptChanges(ByVal rows As DataRow())
        Common.AcceptChanges(rows)
    End Sub

    ''' <summary>Tells the other lists about links saved here.</summary>
    Public Shared Sub RaiseEventsForRowsAdded(ByVal rows As DataRow())
        For Each row As DataRow In rows
            If row.RowState <> DataRowState.Deleted AndAlso row.RowState <> DataRowState.Detached Then RaiseEvent ReaderAssignmentAdded(CType(row("Door_ID"), Guid), CType(row("Reader_ID"), Guid))
        Next
    End Sub

End Class
End Namespace
