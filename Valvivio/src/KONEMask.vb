Imports System.ComponentModel

''' <summary>
''' The state of one floor on a KONE elevator panel (table KONEMask: Panel_ID, Floor_Number,
''' State, Destination_Front, Destination_Rear).
''' </summary>
Public Class KONEMask
    Inherits UniqueBase

    Protected Friend Sub New(ByVal row As DataRow, ByVal parent As ECU)
        MyBase.New(row, parent)
    End Sub

    Protected Friend Sub New(ByVal parent As ECU, ByVal floorNumber As Integer, ByVal state As Enums.State)
        MyBase.New(DAL.KONEMask.Create, parent)
        _row("Panel_ID") = parent.ID
        _row("Floor_Number") = floorNumber
        _row("State") = CInt(state)
        _row("Destination_Front") = False
        _row("Destination_Rear") = False
    End Sub

    Public ReadOnly Property FloorNumber As Integer
        Get
            Return CInt(_row("Floor_Number", If(_row.RowState = DataRowState.Deleted, DataRowVersion.Original, DataRowVersion.Default)))
        End Get
    End Property

    Public Property State As Enums.State
        Get
            Return CType(CInt(_row("State")), Enums.State)
        End Get
        Set(value As Enums.State)
            _propertyHistory.Add("State", State, Me)
            _row("State") = CInt(value)
            OnPropertyChanged(New PropertyChangedEventArgs("State"))
        End Set
    End Property

    Public Overrides ReadOnly Property WasModified As Boolean
        Get
            Return _row.RowState <> DataRowState.Unchanged
        End Get
    End Property

    Friend Sub Save(ByVal transaction As DbTransaction)
        If _row.RowState = DataRowState.Unchanged Then Return
        If _row.RowState = DataRowState.Detached Then DAL.KONEMask.Add(_row)
        DAL.KONEMask.Save(_row, transaction)
    End Sub

    Protected Friend Overrides Sub Delete()
        DAL.KONEMask.Delete(_row)
    End Sub

    Friend Sub AcceptChanges()
        If _row.RowState <> DataRowState.Detached Then DAL.KONEMask.AcceptChanges(_row)
        _propertyHistory.Clear()
    End Sub

    Protected Friend Overrides Sub CheckForChanges(ByVal maxRowVersion As Long)
        If OriginalRowVersion > maxRowVersion Then RaisePropertyChangedEvents()
    End Sub

End Class
