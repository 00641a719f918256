Imports System.Runtime.Serialization

''' <summary>
''' The schedule on which a group may reach one floor of an elevator bank.
''' </summary>
<DataContract> Public Class ElevatorGroupAccessLevel
    Inherits GroupAccessLevel

    Private _floor As Floor
    Private _savedSystemTransaction As SystemTransaction

    Protected Friend Sub New(ByVal row As DataRow, ByVal parent As Site)
        MyBase.New(row, parent)
    End Sub

    Protected Friend Sub New(ByVal floor As Floor, ByVal group As Group, ByVal parent As Site)
        MyBase.New(DAL.ElevatorGroupAccessLevel.Create, parent)
        _row("Site_ID") = parent.ID
        _floor = floor
        _row("Floor_ID") = floor.ID
        Me.Group = group
        Me.TimeZone = parent.DefaultTimeZone
    End Sub

    ''' <summary>
    ''' The floor, found among the floors of the site's banks.
    ''' </summary>
    <DataMember(Name:="Floor")>
    Public ReadOnly Property Floor As Floor
        Get
            If _floor Is Nothing Then
                _floor = CType(Parent, Site).Banks.SelectMany(Function(b) b.Floors).FirstOrDefault(Function(f) Object.Equals(f.ID, _row("Floor_ID")))
            End If
            Return _floor
        End Get
    End Property

    Friend ReadOnly Property FloorID As Guid
        Get
            Return CType(If(_row.RowState = DataRowState.Deleted, _row("Floor_ID", DataRowVersion.Original), _row("Floor_ID")), Guid)
        End Get
    End Property

    Protected Friend Overrides Sub Delete()
        DAL.ElevatorGroupAccessLevel.Delete(_row)
    End Sub

    Friend Sub SystemLogging(transaction As DbTransaction)
        If _propertyHistory.Count = 0 Then Return
        Dim operation = If(_row.RowState = DataRowState.Detached OrElse _row.RowState = DataRowState.Added, SystemTransactionType.Created, If(_row.RowState = DataRowState.Deleted, SystemTransactionType.Deleted, SystemTransactionType.Updated))
        _savedSystemTransaction = PropertyHistory.CreateSystemTransaction(operation, New List(Of Object)({Me}), _propertyHistory, CType(Parent, Site), "", Group.Name & " - " & If(Floor Is Nothing, String.Empty, Floor.Name))
        _savedSystemTransaction.Save(transaction)
    End Sub

    Friend Sub SystemLoggingAccept()
        _propertyHistory.Clear()
        If _savedSystemTransaction IsNot Nothing Then _savedSystemTransaction.AcceptChanges()
        _savedSystemTransaction = Nothing
    End Sub

    Friend Sub SystemLoggingReject()
        _propertyHistory.Clear()
        If _savedSystemTransaction IsNot Nothing Then _savedSystemTransaction.RejectChanges()
        _savedSystemTransaction = Nothing
    End Sub

End Class
