Imports System.ComponentModel

''' <summary>
''' The BEST doors of a door group.
''' </summary>
Public Class BestDoorList
    Inherits HelperClasses.MTObservableCollection(Of BestDoor)

    Public Event ItemChanged(ByVal sender As Object)

    Private ReadOnly _parent As BestDoorGroup
    Private ReadOnly _deletedItems As New List(Of BestDoor)

    Protected Friend Sub New(ByVal parent As BestDoorGroup)
        MyBase.New(DAL.BestDoor.GetBestDoors(parent))
        _parent = parent
        For Each d In Items
            AddHandler d.PropertyChanged, AddressOf DoorPropertyChanged
        Next
    End Sub

    Protected Overrides Sub InsertItem(index As Integer, item As BestDoor)
        MyBase.InsertItem(index, item)
        AddHandler item.PropertyChanged, AddressOf DoorPropertyChanged
    End Sub

    Private Sub DoorPropertyChanged(sender As Object, e As PropertyChangedEventArgs)
        RaiseEvent ItemChanged(sender)
    End Sub

    Public ReadOnly Property WasModified As Boolean
        Get
            Return _deletedItems.Count > 0 OrElse Items.Any(Function(d) d.WasModified)
        End Get
    End Property

    ''' <summary>
    ''' Removes every door; saved ones are marked deleted and written by Save.
    ''' </summary>
    Friend Sub DeleteAllItems()
        For Each d In Items.ToList
            If Not d.IsNew Then
                d.Delete()
                _deletedItems.Add(d)
            End If
            MyBase.Remove(d)
        Next
    End Sub

    Friend Sub PreSave()
        For Each d In Items
            d.PreSave()
        Next
    End Sub

    ''' <summary>
    ''' Writes the changed BestDoor rows of the list's door group.
    ''' </summary>
    Friend Sub Save(ByVal transaction As DbTransaction)
        PreSave()
        Dim ids = Items.Concat(_deletedItems).Select(Function(d) d.ID).ToList
        Dim rows = (From r As DataRow In DAL.Common.ds.Tables("BestDoor").Rows
                    Where r.RowState <> DataRowState.Unchanged AndAlso ids.Contains(CType(If(r.RowState = DataRowState.Deleted, r("ID", DataRowVersion.Original), r("ID")), Guid))).ToArray
        DAL.BestDoor.Save(rows, transaction)
    End Sub

    Friend Sub AcceptChanges()
        For Each d In _deletedItems
            d.AcceptChanges()
        Next
        _deletedItems.Clear()
        For Each d In Items
            d.AcceptChanges()
        Next
    End Sub

    Public Sub RejectChanges()
        For Each d In _deletedItems
            d.RejectChanges()
            MyBase.Add(d)
        Next
        _deletedItems.Clear()
        For Each d In Items.ToList
            d.RejectChanges()
            If d.IsNew Then MyBase.Remove(d)
        Next
    End Sub

    Public Sub Refresh(Optional ByVal keepChanges As Boolean = False, Optional ByVal modifiedIDs As List(Of Guid) = Nothing)
        DAL.BestDoor.Populate(_parent.ID, keepChanges, modifiedIDs)
        Dim current = DAL.BestDoor.GetBestDoors(_parent).ToList
        For Each d In Items.ToList
            If Not d.IsNew AndAlso Not current.Contains(d) Then MyBase.Remove(d)
        Next
        For Each d In current
            If Not Items.Contains(d) AndAlso Not _deletedItems.Contains(d) Then MyBase.Add(d)
        Next
    End Sub

    Friend Sub CheckForChanges(ByVal maxRowVersion As Long)
        For Each d In Items
            d.CheckForChanges(maxRowVersion)
        Next
    End Sub

End Class
