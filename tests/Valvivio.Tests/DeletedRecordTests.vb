''' <summary>A record whose row was deleted before it is saved or its status read.</summary>
Public Class DeletedRecordTests

    Private Shared Function StoredRow() As DataRow
        Dim table As New DataTable
        table.Columns.Add("ID", GetType(Guid))
        table.Columns.Add("SecurityLevel", GetType(Integer))
        Dim row As DataRow = table.Rows.Add(Guid.NewGuid, 1)
        table.AcceptChanges()
        Return row
    End Function

    <Fact>
    Public Sub SavingARemovedCredentialKeepsItsDeletion()
        Dim row As DataRow = StoredRow()
        Dim credential As New Credential(row)
        row.Delete()

        credential.PreSave()

        Assert.Equal(DataRowState.Deleted, row.RowState)
    End Sub

    <Fact>
    Public Sub ADeletedOutputReadsNoTimedUnlock()
        Dim row As DataRow = StoredRow()
        Dim output As New AuxiliaryOutput(row, Nothing)
        row.Delete()

        Assert.Equal(Date.MinValue, output.TimedUnlockUntil)
    End Sub

End Class
