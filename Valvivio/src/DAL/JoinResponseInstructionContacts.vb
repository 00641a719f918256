' Loads, caches and saves the links between response instructions and contacts in a shared data
' set table, and turns them into contact objects. Populate fills a scratch copy of the table from
' the database and merges in only the links not already held locally.
' GetResponseInstructionContacts refreshes this table and the contact table, then joins them in
' memory.
Imports System.Data.Common
Imports System.Threading
Imports EplexTools.ADO.MSSQL

Namespace DAL

Partial Friend Class JoinResponseInstructionContacts

    ''' <summary>
    ''' Does nothing while the database is marked unreachable, or when keepChanges and wasModified
    ''' are both true.
    ''' </summary>
    Public Shared Sub Populate(responseInstructionID As Guid, Optional keepChanges As Boolean = False, Optional wasModified As Boolean = False)

        If DatabaseState.CanConnect Then

            ' No columns means the schema was never loaded; if loading it fails again, the method
            ' gives up.
            If table.Columns.Count = 0 Then
                If Not FillSchema(table) Then
                    Return
                End If
            End If

            If keepChanges And wasModified Then Return

            Dim joinRows As List(Of DataRow)
            ' Clone copies only the schema, so the fill lands in an empty scratch table rather
            ' than the shared one.
            Dim joinResponseInstructionContactsTable As DataTable = ds.Tables(tableName).Clone()

            ' The adapter and its select command are shared, so setting the parameter, opening,
            ' filling and closing all happen under one lock.
            SyncLock theAdapter.SelectCommand
                theAdapter.SelectCommand.Parameters("@ResponseInstruction_ID").Value = responseInstructionID
                Try
                    theAdapter.SelectCommand.Connection.Open()
                Catch ex As Exception
                    ErrorManagement.LogError(ex.ToString)
                    ' Marks the database unreachable, so later calls return at once until the flag
                    ' is set back.
                    DatabaseState.CanConnect = False
                    Return
                End Try

                Try
                    theAdapter.Fill(joinResponseInstructionContactsTable)
                Finally
                    theAdapter.SelectCommand.Connection.Close()
                End Try
            End SyncLock

            ' This query is deferred and evaluated again for each fetched row, so it sees the
            ' shared table as it stands at that moment; deleted rows are excluded.
            Dim rowsWithJoinID = ds.Tables(tableName).AsEnumerable.
                    Where(Function(row) Not row.RowState = DataRowState.Deleted AndAlso
                        Nullable.Equals(row("ResponseInstruction_ID"), responseInstructionID))

            ' Keeps only fetched links whose contact is not already held for this instruction.
            ' With local (R, C1) and fetched (R, C1), (R, C2), only (R, C2) is merged.
            joinRows =
                joinResponseInstructionContactsTable.AsEnumerable.
                    Where(Function(row) rowsWithJoinID.FirstOrDefault(Function(x) Nullable.Equals(x("Contact_ID"), row("Contact_ID"))) Is Nothing).
                    Select(Function(row) row).ToList

            SyncLock ds.Tables(tableName)
                ' Columns missing from the shared table are ignored; keepChanges decides whether
                ' pending local values survive the merge.
                ds.Merge(joinRows.ToArray, keepChanges, MissingSchemaAction.Ignore)
            End SyncLock
        End If
    End Sub

    ''' <summary>
    ''' The result is deferred. Thread.CurrentPrincipal must be a ValvivioPrincipal when it is
    ''' enumerated, or DirectCast throws. A contact with no matching person gets Nothing.
    ''' </summary>
    Public Shared Function GetResponseInstructionContacts(responseInstruction As Global.Valvivio.ResponseInstruction) As IEnumerable(Of Global.Valvivio.Contact)
        Populate(responseInstruction.ID)
        Contact.Populate(responseInstruction.ID, False, False)

        ' A missing schema in either table means nothing could be loaded, so an empty sequence is
        ' returned.
        If table.Columns.Count = 0 OrElse ds.Tables("Contact").Columns.Count = 0 Then Return Enumerable.Empty(Of Global.Valvivio.Contact)()

        Return From contactRow In ds.Tables("Contact").AsEnumerable
                   Join responseInstructionContactsRow In ds.Tables(tableName).AsEnumerable
                   On contactRow("ID") Equals responseInstructionContactsRow("Contact_ID")
                   Where Nullable.Equals(responseInstructionContactsRow("ResponseInstruction_ID"), responseInstruction.ID)
                   Select New Global.Valvivio.Contact(contactRow, responseInstruction, DirectCast(Thread.CurrentPrincipal, Global.Valvivio.ValvivioPrincipal).People.FirstOrDefault(Function(x) Nullable.Equals(x.ID, contactRow("Person_ID"))))
    End Function

    Public Shared Function Create(responseInstructionID As Guid, contactID As Guid) As DataRow
        ' The new row is detached; it enters the table only through Add or Save.
        Dim row As DataRow = ds.Tables(tableName).NewRow()
        row("ResponseInstruction_ID") = responseInstructionID
        row("Contact_ID") = contactID
        Return row
    End Function

    Public Shared Sub Add(row As DataRow)
        ' Rows.Contains searches by primary key, so a pair already present is skipped without
        ' error.
        If Not ds.Tables(tableName).Rows.Contains(New Object() {row("ResponseInstruction_ID"), row("Contact_ID")}) Then
            AddRow(row, tableName)
        End If

    End Sub

    Public Shared Sub Delete(row As DataRow)
        DeleteRow(row)
    End Sub

    Public Shared Sub Save(row As DataRow, transaction As DbTransaction)
        ' A row never attached has no original version, so it is added to the table and the
        ' adapter inserts it. A removed row that has an original version is not re-added.
        If row.RowState = DataRowState.Detached AndAlso Not row.HasVersion(DataRowVersion.Original) Then ds.Tables(tableName).Rows.Add(row)
        Common.Save(row, theAdapter, transaction)
    End Sub

    Public Shared Sub Save(rows() As DataRow, transaction As DbTransaction)
        For Each row In rows
            If row.RowState = DataRowState.Detached AndAlso Not row.HasVersion(DataRowVersion.Original) Then ds.Tables(tableName).Rows.Add(row)
        Next
        Common.Save(rows, theAdapter, transaction)
    End Sub

    Public Shared Sub AcceptChanges(row As DataRow)
        Common.AcceptChanges(row)
    End Sub

    Public Shared Sub AcceptChanges(rows() As DataRow)
        Common.AcceptChanges(rows)
    End Sub

    Public Shared Function Find(responseInstructionID As Guid, contactID As Guid) As DataRow
        ' Returns Nothing when no row has this key pair.
        Return ds.Tables(tableName).Rows.Find(New Object() {responseInstructionID, contactID})
    End Function

    Public Shared Function Find(responseInstructionID As Guid) As IEnumerable(Of DataRow)
        ' This query is deferred; each row's stored value is cast to Guid before comparing.
        Return From row As DataRow In ds.Tables(tableName).Rows
               Where CType(row("ResponseInstruction_ID"), Guid) = responseInstructionID
    End Function
End Class

End Namespace
