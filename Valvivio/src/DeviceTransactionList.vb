Imports System.Data.Common

''' <summary>Represents both a device and a specific transaction type that this device can perform.  This list contains all valid transaction types for the device</summary>
Public Class DeviceTransactionList
    Inherits HelperClasses.MTObservableCollection(Of DeviceTransaction)

#Region "Member Variables"
    ''' <summary>
    ''' The owning settings. Its ID filters the shared DAL events and scopes refresh and accept.
    ''' </summary>
    Private parent As TransactionSettings

    Private maxRowVersion As Int64

    'These collection will contain all items which have been added / deleted since the last AcceptChanges / Reject
    'was called
    Private _addedItems As New List(Of DeviceTransaction)
    ''' <summary>
    ''' _addedItems and _deletedItems net out against each other: an item is never in both, and
    ''' adding back a removed item clears its entry.
    ''' </summary>
    Private _deletedItems As New List(Of DeviceTransaction)

    'Items which have been added / deleted and need to be saved to the database
    Private _rowsToSave As New List(Of DataRow)
#End Region

#Region "Constructors"
    ''' <summary>
    ''' The DAL events are shared by every list, so each handler checks the parent ID before acting.
    ''' </summary>
    Protected Friend Sub New(ByVal parentTransactionSettings As TransactionSettings)
        MyBase.New(DAL.DeviceTransaction.GetDeviceTransactions(parentTransactionSettings))

        'Keep a local copy of the parent
        parent = parentTransactionSettings

        'Add the handlers for when rows are added / deleted due to a refresh from the database
        AddHandler DAL.DeviceTransaction.RowAddedEvent, AddressOf RowAddedEventHandler
        AddHandler DAL.DeviceTransaction.RowDeletedEvent, AddressOf RowDeletedEventHandler

        'Add the rejected handler to all items already created
        For Each item As DeviceTransaction In Items
            AddHandler item.DeviceTransactionRejected, AddressOf DeviceTransactionRejectedEventHandler
        Next
    End Sub
#End Region

#Region "Add / Delete (includes event handlers for DAL Add/delete)"
    ''' <summary>
    ''' A non-empty result from the existence check names the conflicting transaction type. Any
    ''' failure in Add is logged and reported as the same ArgumentException.
    ''' </summary>
    Public Function Create(ByVal device As Device, ByVal transactionType As [Enum]) As DeviceTransaction
        Dim existingTransactionType As String = DeviceTransaction.CheckIfDeviceTransactionExists(device, transactionType)

        If Not String.IsNullOrEmpty(existingTransactionType) Then
            Throw New ArgumentException(String.Format("{0}: {1}", Utils.GetResource("DeviceAndTransationUsed"), existingTransactionType))
        End If

        'Go ahead and create the new device transaction
        Dim newDeviceTransaction As New DeviceTransaction(device, transactionType, parent)

        Try
            Me.Add(newDeviceTransaction)
        Catch ex As Exception
            ErrorManagement.LogWarning(ex.ToString)
            Throw New ArgumentException(String.Format("{0}: {1}", Utils.GetResource("DeviceAndTransationUsed"), existingTransactionType))
        End Try

        Return newDeviceTransaction
    End Function

    Public Shadows Sub Add(ByVal item As DeviceTransaction)
        If item Is Nothing Then
            Throw New ArgumentNullException(Nothing, "Please provide a device and transaction type")
        End If

        If Me.Contains(item) Then
            Throw New ArgumentException("This device and transaction type already exists")
        End If

        'Now check to see if this object previously existed.  If it did
        'then it was deleted and has just been restored and does not need
        'to be added
        Dim index As Integer = _deletedItems.IndexOf(item)
        ' Adding back an item removed since the last accept cancels the removal instead of
        ' recording an addition. For example, remove A then add A leaves both tracking lists
        ' empty.
        If index >= 0 Then
            'It did previously exist.  Remove this item from the list being deleted
            _deletedItems.RemoveAt(index)
        Else
            'This is a new object.  Mark it for saving
            _addedItems.Add(item)
        End If

        'Add handler so that if the item is rejected we can delete it from the list
        AddHandler item.DeviceTransactionRejected, AddressOf Me.DeviceTransactionRejectedEventHandler

        'Mark this object for save
        item.PreSave(_rowsToSave)

        ' Tracking and the row entry are set up before the item becomes visible in the collection.
        MyBase.Add(item)
    End Sub

    Public Shadows Sub Remove(ByVal item As DeviceTransaction)
        If item Is Nothing Then
            Throw New ArgumentNullException(Nothing, "Please provide a device and transaction type")
        End If

        ' Removing an item that is not in the list does nothing.
        If Me.Contains(item) Then
            Dim index As Integer = _addedItems.IndexOf(item)
            ' An item added and removed before AcceptChanges cancels out and is never logged as
            ' deleted.
            If index >= 0 Then
                'This was a new Item which was not previously saved.  Remove it
                'from the list
                _addedItems.RemoveAt(index)
            Else
                _deletedItems.Add(item)
            End If

            item.Delete(_rowsToSave)
            MyBase.Remove(item)
        End If
    End Sub

    ''' <summary>
    ''' Keep this tracking logic the same as in Remove(item). A transactionType of Nothing only
    ''' matches items whose type is Nothing, because the match uses Object.Equals.
    ''' </summary>
    Public Shadows Sub Remove(ByVal device As Device, ByVal transactionType As [Enum])
        If device Is Nothing Then
            Throw New ArgumentNullException(Nothing, "Please provide a device")
        End If

        Dim item As DeviceTransaction = Items.FirstOrDefault(Function(x As DeviceTransaction) x.Device = device And Object.Equals(x.TransactionType, transactionType))

        If Not item Is Nothing Then
            'The item exists
            Dim index As Integer = _addedItems.IndexOf(item)
            If index >= 0 Then
                'This was a new Item which was not previously saved.  Remove it
                'from the list
                _addedItems.RemoveAt(index)
            Else
                _deletedItems.Add(item)
            End If

            item.Delete(_rowsToSave)
            MyBase.Remove(item)
        End If
    End Sub
#End Region

#Region "Database Calls"
    ''' <summary>
    ''' Deleted items are logged first because they are no longer in Items. The tracking lists are
    ''' cleared later, by AcceptChanges after the caller commits.
    ''' </summary>
    Friend Overloads Sub Save(ByVal transaction As DbTransaction)
        For Each deviceTransaction As DeviceTransaction In _deletedItems
            deviceTransaction.SystemLoggingSave(transaction)
        Next

        For Each deviceTransaction As DeviceTransaction In Items
            deviceTransaction.SystemLoggingSave(transaction)
        Next

        DAL.DeviceTransaction.Save(_rowsToSave.ToArray, transaction)
    End Sub

    Protected Friend Overloads Sub Delete()
        ' Iterates a copy because Remove changes Items during the loop.
        For Each x As DeviceTransaction In Items.ToArray
            Remove(x)
        Next
    End Sub

    Friend Overloads Sub AcceptChanges()
        ' Called after commit. Clearing the tracking lists makes the saved state the new baseline.
        DAL.DeviceTransaction.AcceptChanges(_rowsToSave.ToArray, parent.ID)

        'Accept changes in the logging details
        For Each item As DeviceTransaction In Items
            item.SystemLoggingAccept()
        Next

        'Clear out all items added and deleted
        _addedItems.Clear()
        _deletedItems.Clear()

        'Clear out list of rows which need to be saved
        _rowsToSave.Clear()
    End Sub

    'Get the new values after the database has been refreshed
    Friend Overloads Sub Refresh(Optional ByVal keepChanges As Boolean = False, Optional ByVal modifiedIDs As List(Of Guid) = Nothing)
        ' Captured before repopulating so CheckForChanges compares against the pre-refresh
        ' version.
        Dim maxRowVersion As Int64 = DAL.DeviceTransaction.GetMaxRowVersion(parent.ID)

        'Refresh Device Groups
        DAL.DeviceTransaction.Populate(parent.ID, keepChanges, modifiedIDs)

        'Check for changes
        Call CheckForChanges(maxRowVersion)
    End Sub

    Friend Overloads Sub CheckForChanges(ByVal maxRowVersion As Int64)
        For Each deviceTransaction As DeviceTransaction In Items
            deviceTransaction.CheckForChanges(maxRowVersion)
        Next
    End Sub

    Public Overloads Sub RejectChanges()
        ' Iterates a copy so the tracking lists can change during the loop.
        For Each item As DeviceTransaction In _addedItems.ToList
            item.RejectChanges()
        Next
        _addedItems.Clear()

        For Each item As DeviceTransaction In _deletedItems.ToList
            ' MyBase.Add skips the tracking in Add, so restored items are not recorded as new.
            MyBase.Add(item)
        Next
        _deletedItems.Clear()

        ' Iterates a copy so DeviceTransactionRejectedEventHandler can remove items during the
        ' loop.
        For Each item As DeviceTransaction In Items.ToArray
            item.SystemLoggingReject()
            item.RejectChanges()
        Next
        _rowsToSave.Clear()
    End Sub

    'Occures when a row of the same TransactionSetting is added 
    'but this instance does not know about it
    Private Sub RowAddedEventHandler(ByVal row As DataRow, ByVal e As EventArgs)
        'Get the id
        Dim deviceAndTransactionID As Guid = CType(row("TransactionSettings_ID"), Guid)

        'We only need to add this device transaction if the parent is the same 
        'and if we already do not have it in our collection
        If deviceAndTransactionID = Me.parent.ID Then
            ' Rows from other sources are added with MyBase.Add, so they are not tracked as local
            ' additions or saved again.
            Dim dt As DeviceTransaction = Items.FirstOrDefault(Function(x As DeviceTransaction) x.ID = CType(row("ID"), Guid))

            If dt Is Nothing Then
                'Item is not in the collection.  Add it
                MyBase.Add(New DeviceTransaction(row, parent))
            End If

        End If
    End Sub

    ''' <summary>
    ''' sender is the ID of the deleted row.
    ''' </summary>
    Private Sub RowDeletedEventHandler(ByVal sender As Guid, ByVal transactionSettingsID As Guid, ByVal e As EventArgs)
        'Only process this event if the row being deleted is the same as ours
        If Object.Equals(transactionSettingsID, Me.parent.ID) Then
            Dim dt As DeviceTransaction = Items.FirstOrDefault(Function(x As DeviceTransaction) x.ID = sender)

            If dt Is Nothing Then
                'This deviceAndTransactions was not in our list.  It could have been in a recently deleted item
                Dim dtDeleted As DeviceTransaction = _deletedItems.FirstOrDefault(Function(x As DeviceTransaction) Object.Equals(x.ID, sender))

                ' A row this list had already removed was deleted in the database as well, so the
                ' pending delete is dropped rather than saved.
                If Not dtDeleted Is Nothing Then
                    'The item was previously deleted by us.  Thus, we can remove it from the delete list
                    '(accept changes) and not add it again.
                    dtDeleted.RejectChanges()

                    'Find the row and remove it
                    _rowsToSave.Remove(_rowsToSave.Find(Function(x) x.RowState <> DataRowState.Deleted AndAlso Object.Equals(x("ID"), sender)))
                    Me._deletedItems.Remove(dtDeleted)
                End If
            Else
                'The deviceAndTransaction was in our list
                Dim index As Integer = _addedItems.IndexOf(dt)
                If index >= 0 Then
                    'The item was added locally and has also been deleted in the database,
                    'so it no longer needs to be tracked as added
                    _addedItems.RemoveAt(index)
                End If
                ' MyBase.Remove keeps an item deleted elsewhere off _deletedItems, so it is not
                ' logged as a delete.
                MyBase.Remove(dt)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Removes through MyBase without touching the tracking lists, which RejectChanges clears
    ''' itself.
    ''' </summary>
    Private Sub DeviceTransactionRejectedEventHandler(ByVal item As DeviceTransaction)
        Dim index As Integer = MyBase.IndexOf(item)

        If index >= 0 Then
            'Remove the item from the list
            MyBase.RemoveAt(index)
        End If
    End Sub
#End Region

End Class
