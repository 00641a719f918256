' Holds the observable cameras of one video device and logs pending edits until they are saved,
' accepted or rejected. Add and Remove record cameras in addedRows and deletedItems, and adding
' then removing the same camera, or the reverse, cancels the entry. Save writes deletions first
' and then the remaining cameras inside the caller's transaction, and AcceptChanges then clears
' both logs. Rows added or deleted in the data layer for the same device arrive through shared
' events and change the list without being logged.
Imports System.ComponentModel

Public Class CameraList
    Inherits HelperClasses.MTObservableCollection(Of Camera)

    Public Delegate Sub ItemChangedEventHandler(sender As Camera)
    Public Event ItemChanged As ItemChangedEventHandler

    Private maxRowVersion As Long
    Private parent As VideoDevice
    Private addedRows As New List(Of Camera)
    Private deletedItems As New List(Of Camera)

    Protected Friend Sub New(parentVideoDevice As VideoDevice)
        ' The list starts with the device's stored cameras, so those are never in addedRows; the
        ' handlers below receive events for every device's rows and filter by parent.
        MyBase.New(DAL.Camera.GetCameras(parentVideoDevice))
        parent = parentVideoDevice

        AddHandler DAL.Camera.RowAddedEvent, AddressOf RowAddedEventHandler

        AddHandler DAL.Camera.RowDeletedEvent, AddressOf RowDeletedEventHandler

        For Each c As Camera In Items
            AddHandler c.PropertyChanged, AddressOf ItemHasChanged
            AddHandler c.CameraRejectedEvent, AddressOf CameraRejectedEventHandler
        Next

    End Sub

    Public Overloads Sub Add(ByVal item As Camera)
        If item Is Nothing Then
            Throw New ArgumentNullException(Nothing, "Please provide a camera")
        End If
        ' A null or duplicate camera throws instead of being logged twice.
        If Me.Contains(item) Then Throw New ArgumentException("This camera already exists")

        'Check if there was an item added, then deleted
        Dim deletedIndex As Integer
        ' A camera that is still in deletedItems was removed earlier, so adding it back only
        ' cancels that deletion.
        deletedIndex = deletedItems.IndexOf(item)
        If deletedIndex >= 0 Then
            deletedItems.RemoveAt(deletedIndex)
        Else
            addedRows.Add(item)
        End If

        'Add class handling and propagate row
        RemoveHandler item.PropertyChanged, AddressOf ItemHasChanged
        RemoveHandler item.CameraRejectedEvent, AddressOf CameraRejectedEventHandler
        ' Remove leaves the handlers attached, so they are detached first; otherwise a re-added
        ' camera would raise ItemChanged twice per change.
        AddHandler item.PropertyChanged, AddressOf ItemHasChanged
        AddHandler item.CameraRejectedEvent, AddressOf CameraRejectedEventHandler
        MyBase.Add(item)

    End Sub

    Friend Shared Function Create(ByVal parentVideoDevice As VideoDevice, ByVal numberOfCameras As Integer) As CameraList
        Dim c As New CameraList(parentVideoDevice)

        ' Numbers run from 1, e.g. 3 gives cameras 1, 2 and 3, each logged in addedRows; zero or a
        ' negative count adds none.
        For i As Integer = 1 To numberOfCameras
            c.Add(New Camera(parentVideoDevice, i))
        Next

        Return c

    End Function

    Public Overloads Function Remove(ByVal item As Camera) As Boolean

        If item Is Nothing Then
            Throw New ArgumentNullException(Nothing, "Please provide a camera")
        End If
        ' An absent camera returns False and leaves the logs unchanged.
        If Not Contains(item) Then Return False

        'Check if this was added to the list, then removed
        Dim addedIndex As Integer
        ' A camera added since the last accept is only dropped from addedRows, so Save never sees
        ' it.
        addedIndex = addedRows.IndexOf(item)
        If addedIndex >= 0 Then
            addedRows.RemoveAt(addedIndex)
        Else
            'add to deleted Rows
            deletedItems.Add(item)
        End If

        Return MyBase.Remove(item)

    End Function

    Protected Friend Sub Save(ByVal transaction As DbTransaction)

        ' Deleted cameras are marked for deletion again before saving, so they are written in the
        ' same transaction ahead of the current items.
        For Each c As Camera In deletedItems
            c.Delete()
            c.Save(transaction)
        Next

        For Each c As Camera In Items
            c.Save(transaction)
        Next

    End Sub

    ''' <summary>
    ''' Deletes all rows.  Used for external updates only in experience settings.  Will not delete video device.
    ''' </summary>
    Friend Sub Delete()
        ' Every camera is moved into deletedItems, so the next Save deletes them all.
        For Each c As Camera In Items
            c.Delete()
            deletedItems.Add(c)
        Next

        MyBase.ClearItems()
    End Sub

    Friend Sub AcceptChanges()

        For Each c As Camera In deletedItems
            c.AcceptChanges()
        Next

        For Each c As Camera In Items
            c.AcceptChanges()
        Next

        addedRows.Clear()
        deletedItems.Clear()
    End Sub

    Friend Sub Refresh(Optional ByVal keepChanges As Boolean = False, Optional ByVal modifiedIDs As List(Of Guid) = Nothing)

        ' The version is read before repopulating so that CheckForChanges can compare each camera
        ' against it.
        maxRowVersion = DAL.Camera.GetMaxRowVersion(parent.ID)

        DAL.Camera.Populate(parent.ID, keepChanges, modifiedIDs)

        CheckForChanges()

    End Sub

    Friend Sub CheckForChanges()
        For Each c As Camera In Items
            c.CheckForChanges(maxRowVersion)
        Next
    End Sub

    Public Sub RejectChanges()
        ' Added cameras are dropped and deleted ones are restored, so the list returns to its last
        ' accepted contents.
        For Each indCamera As Camera In addedRows
            indCamera.RejectChanges()
            MyBase.Remove(indCamera)
        Next

        addedRows.Clear()

        For Each indCamera As Camera In deletedItems
            MyBase.Add(indCamera)
        Next

        deletedItems.Clear()

        ' A snapshot is enumerated because a camera's RejectChanges can raise CameraRejectedEvent,
        ' whose handler removes it from this collection.
        For Each indCamera As Camera In Items.ToList
            indCamera.RejectChanges()
        Next
    End Sub

    'Row Changes in List
    Private Sub RowAddedEventHandler(ByVal row As DataRow, ByVal e As EventArgs)
        ' Only rows for this device are taken, and an ID already in the list is skipped.
        If DirectCast(row("VideoDevice_ID"), Guid) = parent.ID Then
            'Make sure the camera doesn't already exist
            If Items.FirstOrDefault(Function(x) x.ID = DirectCast(row("ID"), Guid)) Is Nothing Then
                Dim c As New Camera(row, parent)
                AddHandler c.PropertyChanged, AddressOf ItemHasChanged
                AddHandler c.CameraRejectedEvent, AddressOf CameraRejectedEventHandler
                MyBase.Add(c)
            End If
        End If
    End Sub

    Private Sub RowDeletedEventHandler(ByVal sender As Guid, ByVal e As EventArgs)

        ' Items are matched by ID, and an unknown ID is ignored.
        Dim index = Items.ToList.FindIndex(Function(x) Object.Equals(x.ID, sender))
        If index >= 0 Then
            MyBase.RemoveAt(index)
        End If
    End Sub

    Private Sub CameraRejectedEventHandler(ByVal item As Camera)
        MyBase.Remove(item)
    End Sub

    Private Sub ItemHasChanged(ByVal sender As Object, ByVal e As PropertyChangedEventArgs)

        ' Refresh timestamps are not treated as user changes.
        If e.PropertyName = "LastRefreshed" Then Exit Sub

        RaiseEvent ItemChanged(DirectCast(sender, Camera))
    End Sub
End Class
