Imports System.ComponentModel

''' <summary>
''' The floor masks of a KONE elevator panel, one for each floor of its bank.
''' </summary>
Public Class KONEMaskList
    Inherits HelperClasses.MTObservableCollection(Of KONEMask)

    Public Event ChildPropertyChanged(ByVal sender As Object)

    Private ReadOnly _parent As ECU
    Private ReadOnly _deletedItems As New List(Of KONEMask)

    Protected Friend Sub New(ByVal parent As ECU)
        MyBase.New(DAL.KONEMask.GetKONEMasks(parent))
        _parent = parent
        For Each m In Items
            AddHandler m.PropertyChanged, AddressOf MaskPropertyChanged
        Next
    End Sub

    Protected Overrides Sub InsertItem(index As Integer, item As KONEMask)
        MyBase.InsertItem(index, item)
        AddHandler item.PropertyChanged, AddressOf MaskPropertyChanged
    End Sub

    Protected Overrides Sub RemoveItem(index As Integer)
        Dim item = Me(index)
        If Not item.IsNew Then
            item.Delete()
            _deletedItems.Add(item)
        End If
        MyBase.RemoveItem(index)
    End Sub

    Private Sub MaskPropertyChanged(sender As Object, e As PropertyChangedEventArgs)
        RaiseEvent ChildPropertyChanged(sender)
    End Sub

    Friend Sub DeleteAllItems()
        For Each m In Items.ToList
            Remove(m)
        Next
    End Sub

    Friend Sub Save(ByVal transaction As DbTransaction)
        For Each m In _deletedItems
            m.Save(transaction)
        Next
        For Each m In Items
            m.Save(transaction)
        Next
    End Sub

    Friend Sub AcceptChanges()
        For Each m In _deletedItems
            m.AcceptChanges()
        Next
        _deletedItems.Clear()
        For Each m In Items
            m.AcceptChanges()
        Next
    End Sub

    Public Sub RejectChanges()
        For Each m In Items.ToList
            m.RejectChanges()
            If m.IsNew Then Items.Remove(m)
        Next
        For Each m In _deletedItems
            m.RejectChanges()
            Items.Add(m)
        Next
        _deletedItems.Clear()
        OnCollectionChanged(New Specialized.NotifyCollectionChangedEventArgs(Specialized.NotifyCollectionChangedAction.Reset))
    End Sub

    Public Sub Refresh(Optional ByVal keepChanges As Boolean = False)
        Dim maxRowVersion = DAL.KONEMask.GetMaxRowVersion(_parent.ID)
        DAL.KONEMask.Populate(_parent.ID, keepChanges, Items.Where(Function(m) m.WasModified).Select(Function(m) m.ID).ToList)
        Dim current = DAL.KONEMask.GetKONEMasks(_parent).ToList
        For Each m In Items.ToList
            If Not m.IsNew AndAlso Not current.Contains(m) Then Items.Remove(m)
        Next
        For Each m In current
            If Not Items.Contains(m) AndAlso Not _deletedItems.Contains(m) Then
                AddHandler m.PropertyChanged, AddressOf MaskPropertyChanged
                Items.Add(m)
            End If
        Next
        For Each m In Items
            m.CheckForChanges(maxRowVersion)
        Next
        OnCollectionChanged(New Specialized.NotifyCollectionChangedEventArgs(Specialized.NotifyCollectionChangedAction.Reset))
    End Sub

End Class
