Imports System.Data.Common
Imports EplexTools.ADO.MSSQL

Namespace DAL

Partial Friend Class JoinSiteGroups

    ''' <summary>
    ''' The site's groups are loaded first, so GetSiteGroups can join the links to group rows.
    ''' </summary>
    Public Shared Sub Populate(id As Guid, preserveChanges As Boolean)
        ' Like the response-instruction Populate, this does nothing while DatabaseState.CanConnect
        ' is False, and a failed open below sets it to False for later calls.
        If DatabaseState.CanConnect Then

            ' The schema is fetched here when the shared constructor left the table without
            ' columns; if that fails, nothing is loaded and GetSiteGroups returns an empty result.
            If table.Columns.Count = 0 Then
                If Not FillSchema(table) Then Return
            End If

            Group.Populate(id, preserveChanges, Nothing)

            ' Clone copies the columns but no rows, so the fill goes into a scratch table and the
            ' shared table changes only inside the Merge lock.
            Dim joinTable = table.Clone

            ' The select command and its connection are shared, so setting the parameter, opening,
            ' filling and closing must not interleave between threads.
            SyncLock theAdapter.SelectCommand
                theAdapter.SelectCommand.Parameters("@Site_ID").Value = id
                Try
                    theAdapter.SelectCommand.Connection.Open()
                Catch ex As Exception
                    ' On a failed open, nothing is merged and the groups loaded above stay in
                    ' memory.
                    ErrorManagement.LogError(ex.ToString)
                    DatabaseState.CanConnect = False
                    Return
                End Try

                ' Finally closes the connection even when Fill throws; the exception still leaves
                ' the method.
                Try
                    theAdapter.Fill(joinTable)
                Finally
                    theAdapter.SelectCommand.Connection.Close()
                End Try
            End SyncLock

            SyncLock table
                ' preserveChanges False lets database values overwrite pending local edits on
                ' matching rows.
                table.Merge(joinTable, False)
            End SyncLock

            joinTable.Dispose()

        End If
    End Sub

    Public Shared Function GetSiteGroups(site As Global.Valvivio.Site) As IEnumerable(Of Global.Valvivio.Group)
        Populate(site.ID, False)

        ' Either table can still lack columns here, for example when its schema fetch failed.
        If table.Columns.Count = 0 OrElse ds.Tables("Group").Columns.Count = 0 Then Return Enumerable.Empty(Of Global.Valvivio.Group)()

        ' The query is deferred, so the join and the Site_ID filter see the tables as they are
        ' when the result is enumerated.
        Return From otherTableRow In ds.Tables("Group").AsEnumerable
                   Join joinTableRow In ds.Tables(tableName).AsEnumerable
                   On otherTableRow("ID") Equals joinTableRow("Group_ID")
                   Where Nullable.Equals(joinTableRow("Site_ID"), site.ID)
                   Select New Global.Valvivio.Group(otherTableRow, site)
    End Function

    ''' <summary>
    ''' The new row stays detached until Add; Save here does not attach it.
    ''' </summary>
    Public Shared Function Create(firstColumnID As Guid, secondColumnID As Guid) As DataRow
        Dim row As DataRow = ds.Tables(tableName).NewRow()
        row(firstColumnName) = firstColumnID
        row(secondColumnName) = secondColumnID
        Return row
    End Function

    ''' <summary>
    ''' Key values go in primary-key order, site then group. The result is Nothing when no row
    ''' matches.
    ''' </summary>
    Public Shared Function Find(siteID As Guid, groupID As Guid) As DataRow
        Return ds.Tables(tableName).Rows.Find(New Object() {siteID, groupID})
    End Function


    ''' <summary>
    ''' Detached rows are not attached here, unlike JoinResponseInstructionContacts.Save.
    ''' </summary>
    Public Shared Sub Save(rows() As DataRow, transaction As DbTransaction)
        Common.Save(rows, theAdapter, transaction)
    End Sub

    Public Shared Sub Delete(rowACU As DataRow)
        DeleteRow(rowACU)
    End Sub

    ''' <summary>
    ''' No duplicate check here, unlike JoinResponseInstructionContacts.Add.
    ''' </summary>
    Public Shared Sub Add(row As DataRow)
        AddRow(row, tableName)
    End Sub

    Public Shared Sub AcceptChanges(row As DataRow)
        Common.AcceptChanges(row)
        ' After its changes are accepted, a row whose Deleted column is True is removed from
        ' memory.
        If CBool(row("Deleted")) Then row.Table.Rows.Remove(row)
    End Sub

    Public Shared Sub AcceptChanges(rows() As DataRow)
        Common.AcceptChanges(rows)
        ' Removal starts only after every row in the array has had its changes accepted.
        For Each row In rows
            If CBool(row("Deleted")) Then row.Table.Rows.Remove(row)
        Next
    End Sub

End Class
End Namespace
