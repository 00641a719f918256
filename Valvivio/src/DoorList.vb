''' <summary>
''' The doors of an ACU. Door rows are written by Save together with each door's dual custody
''' settings; deleted doors are kept until the deletes are accepted.
''' </summary>
Public Class DoorList
    Inherits HelperClasses.MTObservableCollection(Of Door)

    Public Event ItemChanged(ByVal sender As Object)

    Private ReadOnly _parent As ACU
    Private ReadOnly _deletedItems As New List(Of Door)

    Protected Friend Sub New(ByVal parent As ACU)
        MyBase.New(DAL.Door.GetDoors(parent))
        _parent = parent
        For Each d In Items
            AddHandler d.PropertyChanged, AddressOf DoorPropertyChanged
        Next
    End Sub

    ''' <summary>
    ''' The doors of a new ACU, numbered from 1.
    ''' </summary>
    Friend Shared Function Create(ByVal parent As ACU, ByVal numberOfDoors As Integer) As DoorList
        Dim list As New DoorList(parent)
        For i As Integer = 1 To numberOfDoors
            list.Add(New Door(parent, String.Format("{0} #{1}", Utils.GetResource("Door"), i), i))
        Next
        Return list
    End Function

    Protected Overrides Sub InsertItem(index As Integer, item As Door)
        MyBase.InsertItem(index, item)
        AddHandler item.PropertyChanged, AddressOf DoorPropertyChanged
    End Sub

    Private Sub DoorPropertyChanged(sender As Object, e As ComponentModel.PropertyChangedEventArgs)
        RaiseEvent ItemChanged(sender)
    End Sub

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

    ''' <summary>
    ''' Writes the changed door rows of the ACU; with saveDualCustody also each door's dual custody
    ''' settings and status rows.
    ''' </summary>
    Friend Sub Save(ByVal transaction As DbTransaction, Optional ByVal saveDualCustody As Boolean = False)
        For Each d In Items
            d.PreSave()
        Next
        Dim rows = (From r As DataRow In DAL.Common.ds.Tables("Door").Rows
                    Where r.RowState <> DataRowState.Unchanged AndAlso Object.Equals(If(r.RowState = DataRowState.Deleted, r("Panel_ID", DataRowVersion.Original), r("Panel_ID")), _parent.ID)).ToArray
        DAL.Door.Save(rows, transaction)
        For Each d In Items
            d.SaveStatusRow(transaction)
            If saveDualCustody Then d.SaveDualCustody(transaction)
        Next
        AddModifiedReaderListsToDatabase()
    End Sub

    ''' <summary>
    ''' Rebuilds each door's list of assigned readers from the ACU's readers.
    ''' </summary>
    Friend Sub AddModifiedReaderListsToDatabase()
        For Each d In Items
            d.RefreshAssignedReaders(True)
        Next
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
        DAL.Door.Populate(_parent.ID, keepChanges, modifiedIDs)
        Dim current = DAL.Door.GetDoors(_parent).ToList
        For Each d In Items.ToList
            If Not d.IsNew AndAlso Not current.Contains(d) Then MyBase.Remove(d)
        Next
        For Each d In current
            If Not Items.Contains(d) Then MyBase.Add(d)
        Next
        For Each d In Items
            d.RefreshAssignedReaders(keepChanges)
            d.RefreshDualCustody(keepChanges)
            d.RefreshFPIGroupRange(keepChanges)
        Next
    End Sub

    Friend Sub CheckForChanges(ByVal maxRowVersion As Long)
        For Each d In Items
            d.CheckForChanges(maxRowVersion)
        Next
    End Sub

    Public Function Validate(Optional ByVal validationErrors As List(Of ValvivioValidationError) = Nothing) As Boolean
        If validationErrors Is Nothing Then validationErrors = New List(Of ValvivioValidationError)
        For Each d In Items
            d.Validate(validationErrors)
        Next
        Return validationErrors.Count = 0
    End Function

End Class
