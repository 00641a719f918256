''' <summary>
''' A router of a wireless gateway (table Router, keyed to its gateway by ParentNumber).
''' </summary>
Public Class Router
    Inherits TogglableDevice

    Private _savedSystemTransaction As SystemTransaction
    Private _deletedSystemTransaction As SystemTransaction

    Protected Friend Sub New(ByVal row As DataRow, ByVal parent As Gateway)
        MyBase.New(row, parent)
    End Sub

    Public Shadows ReadOnly Property Parent As Gateway
        Get
            Return CType(MyBase.Parent, Gateway)
        End Get
    End Property

    Friend Sub Save(ByVal transaction As DbTransaction)
        If _row.RowState = DataRowState.Unchanged Then Return
        Dim type = If(_row.RowState = DataRowState.Deleted, Enums.SystemTransactionType.Deleted, Enums.SystemTransactionType.Updated)
        DAL.Router.Save(_row, transaction)
        SaveStatusRow(transaction)
        If _deletedSystemTransaction IsNot Nothing Then
            _deletedSystemTransaction.Save(transaction)
        ElseIf _propertyHistory.Count > 0 Then
            _savedSystemTransaction = PropertyHistory.CreateSystemTransaction(type, New List(Of Object)({Me}), _propertyHistory)
            _savedSystemTransaction.Save(transaction)
        End If
    End Sub

    Protected Friend Overrides Sub Delete()
        If _deletedSystemTransaction Is Nothing Then _deletedSystemTransaction = PropertyHistory.CreateSystemTransaction(Enums.SystemTransactionType.Deleted, New List(Of Object)({Me}), Nothing, Nothing, String.Empty, Parent.Name & " - " & Name)
        MyBase.Delete()
        DAL.Router.Delete(_row)
    End Sub

    Friend Overrides Sub AcceptChanges()
        MyBase.AcceptChanges()
        If _row.RowState <> DataRowState.Detached Then DAL.Router.AcceptChanges(_row)
        _propertyHistory.Clear()
        If _savedSystemTransaction IsNot Nothing Then _savedSystemTransaction.AcceptChanges()
        If _deletedSystemTransaction IsNot Nothing Then _deletedSystemTransaction.AcceptChanges()
        _savedSystemTransaction = Nothing
        _deletedSystemTransaction = Nothing
    End Sub

    Friend Sub SystemLoggingReject()
        _propertyHistory.Clear()
        If _savedSystemTransaction IsNot Nothing Then _savedSystemTransaction.RejectChanges()
        _savedSystemTransaction = Nothing
        _deletedSystemTransaction = Nothing
    End Sub

End Class
