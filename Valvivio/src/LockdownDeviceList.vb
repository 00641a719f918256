' Keeps the devices of one type attached to a single lockdown in an observable collection, and
' records which devices the user has added or removed since the last commit. Add and Remove update
' the pending lists. Save writes deletions, audit entries and every current device inside the
' caller's transaction. AcceptChanges after a commit, or RejectChanges to undo, must follow,
' because only those two clear the pending state. Rows that the data layer reports as added or
' removed arrive through the two event handlers, which bypass the pending lists.
Imports Valvivio.DAL
Imports Valvivio.Enums
Imports Valvivio.Extensions.ListExtensions
Imports System.Data.Common

Public Class LockdownDeviceList
    Inherits HelperClasses.MTObservableCollection(Of LockdownDevice)

#Region " Fields "

    ''' <summary>
    ''' The owning lockdown; its ID filters incoming rows and its name goes into every audit
    ''' message.
    ''' </summary>
    Private parent As Lockdown
    ''' <summary>
    ''' Devices removed since the last AcceptChanges or RejectChanges; Save deletes those that were
    ''' already stored.
    ''' </summary>
    Private removedItems As New List(Of LockdownDevice)
    ''' <summary>
    ''' Devices added since the last AcceptChanges or RejectChanges, not counting re-added ones that
    ''' were pending removal.
    ''' </summary>
    Public addedItems As New List(Of LockdownDevice)

    ''' <summary>
    ''' Audit entries built by Save for additions; the next field holds the removal entries.
    ''' </summary>
    Private _systemTransactions As New SystemTransactionList
    Private _deletedSystemTransactions As New SystemTransactionList

#End Region

#Region " Constructors "

    ''' <summary>
    ''' Loads the stored devices of the given type for the parent and subscribes to data-layer row
    ''' events so the list follows changes made elsewhere.
    ''' </summary>
    Protected Friend Sub New(parentLockdown As Lockdown, deviceType As LockdownDeviceType)
        MyBase.New(DAL.LockdownDevice.GetLockdownDevices(parentLockdown.ID, deviceType))
        parent = parentLockdown

        AddHandler DAL.LockdownDevice.LockdownDeviceAdded, AddressOf LockdownDeviceAdded
        AddHandler DAL.LockdownDevice.LockdownDeviceRemoved, AddressOf LockdownDeviceRemoved
    End Sub

#End Region

#Region " Private Methods "

    ''' <summary>
    ''' Runs within the caller's transaction and clears no pending list, so a failed transaction can
    ''' be followed by RejectChanges or another Save.
    ''' </summary>
    Friend Sub Save(transaction As System.Data.Common.DbTransaction)

        ' Audit entries left from an earlier Save that was not accepted are discarded first, so
        ' saving twice does not log each change twice.
        _deletedSystemTransactions.RejectChanges()
        _deletedSystemTransactions.Clear()

        _systemTransactions.RejectChanges()
        _systemTransactions.Clear()

        For Each item In removedItems
            ' A device that was never saved has no stored row to delete and no removal to log.
            If Not item.IsNew Then
                ' Types other than the four below keep this generic "Device:" prefix.
                Dim message = $"Device: {item.Name} removed from lockdown: {parent.Name}"
                Select Case item.DeviceType
                    Case LockdownDeviceType.Site
                        message = $"Site: {item.Name} removed from lockdown: {parent.Name}"
                    Case LockdownDeviceType.Panel
                        message = $"ACU: {item.Name} removed from lockdown: {parent.Name}"
                    Case LockdownDeviceType.EPlexDoor
                        message = $"E-Plex door: {item.Name} removed from lockdown: {parent.Name}"
                    Case LockdownDeviceType.TimeZone
                        message = $"Schedule: {item.Name} removed from lockdown: {parent.Name}"
                End Select
                _deletedSystemTransactions.Add(PropertyHistory.CreateSystemTransaction(SystemTransactionType.Removed, New List(Of Object)({item, parent}), Nothing, Nothing, message, parent.Name))
                item.Delete()
                item.Save(transaction)
            End If
        Next
        ' Added devices get PreSave and an audit entry here but are written by the loop over all
        ' items below.
        For Each item In addedItems
            item.PreSave()
            Dim message = $"Device: {item.Name} added to lockdown: {parent.Name}"
            Select Case item.DeviceType
                Case LockdownDeviceType.Site
                    message = $"Site: {item.Name} added to lockdown: {parent.Name}"
                Case LockdownDeviceType.Panel
                    message = $"ACU: {item.Name} added to lockdown: {parent.Name}"
                Case LockdownDeviceType.EPlexDoor
                    message = $"E-Plex door: {item.Name} added to lockdown: {parent.Name}"
                Case LockdownDeviceType.TimeZone
                    message = $"Schedule: {item.Name} added to lockdown: {parent.Name}"
            End Select
            _systemTransactions.Add(PropertyHistory.CreateSystemTransaction(SystemTransactionType.Added, New List(Of Object)({item, parent}), Nothing, Nothing, message, parent.Name))
        Next
        ' Every current device is saved, not just the added ones, so edits to existing devices are
        ' written too.
        For Each item In Items
            item.Save(transaction)
        Next

        _deletedSystemTransactions.Save(transaction)
        _systemTransactions.Save(transaction)

    End Sub

    ''' <summary>
    ''' Called after a successful commit; accepts the row state of removed and current devices and
    ''' empties the pending lists and audit entries.
    ''' </summary>
    Friend Sub AcceptChanges()
        For Each item In removedItems
            item.AcceptChanges()
        Next

        For Each item In Items
            item.AcceptChanges()
        Next

        removedItems.Clear()
        addedItems.Clear()

        _deletedSystemTransactions.AcceptChanges()
        _deletedSystemTransactions.Clear()

        _systemTransactions.AcceptChanges()
        _systemTransactions.Clear()

    End Sub

#End Region

#Region " Public Methods "

    Public Sub Refresh(Optional keepChanges As Boolean = False)
        DAL.LockdownDevice.Populate(parent.ID, keepChanges)
    End Sub

    Public Sub RejectChanges()

        ' MyBase.Remove and MyBase.Add skip the tracking in the shadowed methods, which would
        ' otherwise change addedItems and removedItems while they are being looped over.
        For Each item In addedItems
            Valvivio.DAL.LockdownDevice.RejectChanges(item.ID)
            MyBase.Remove(item)
        Next

        For Each item In removedItems
            Valvivio.DAL.LockdownDevice.RejectChanges(item.ID)
            MyBase.Add(item)
        Next

        addedItems.Clear
        removedItems.Clear

        _deletedSystemTransactions.RejectChanges()
        _deletedSystemTransactions.Clear()

        _systemTransactions.RejectChanges()
        _systemTransactions.Clear()
    End Sub

    Public Shadows Function Remove(item As LockdownDevice) As Boolean
        Dim index = IndexOf(item)
        If index >= 0 Then
            ' Removing a device that was only added since the last commit just cancels the add, so
            ' Add(X) then Remove(X) leaves both pending lists empty and Save does nothing for X.
            Dim addedIndex = addedItems.IndexOf(item)
            If addedIndex >= 0 Then
                addedItems.RemoveAt(addedIndex)
            Else
                removedItems.Add(item)
            End If
            ' RemoveAt goes to the base collection, so it does not re-enter this method.
            RemoveAt(index)
            Return True
        Else
            Return False
        End If
    End Function

    Public Shadows Sub Add(item As LockdownDevice)
        If item Is Nothing Then
            Throw New ArgumentNullException(paramName:=Nothing, message:="Please provide a lockdown device")
        ElseIf Contains(item) Then
            Throw New ArgumentException("This lockdown device already exists")
        Else
            ' Re-adding a device that is pending removal cancels the removal instead of logging it
            ' as added.
            Dim removedIndex = removedItems.IndexOf(item)
            If removedIndex >= 0 Then
                removedItems.RemoveAt(removedIndex)
            Else
                addedItems.Add(item)
            End If
            MyBase.Add(item)
        End If
    End Sub

    ''' <summary>
    ''' Marks and saves every current device as deleted, leaving the pending lists as they are.
    ''' </summary>
    Friend Sub Delete(transaction As DbTransaction)
        For Each item In Items
            item.Delete()
            item.Save(transaction)
        Next
    End Sub

    ''' <summary>
    ''' Goes through the shadowed Add, so the new device is tracked as added and written on the next
    ''' Save.
    ''' </summary>
    Public Function Create(deviceID As Guid, siteID As Guid, type As LockdownDeviceType, name As String, toggleOn As Boolean) As LockdownDevice
        Dim device = New LockdownDevice(parent, deviceID, siteID, type, name, toggleOn)
        Add(device)
        Return device
    End Function

#End Region

#Region " Event Handlers "

    ''' <summary>
    ''' Rows for other lockdowns are ignored; the device is added through MyBase.Add, so it is not
    ''' tracked as a user change.
    ''' </summary>
    Private Sub LockdownDeviceAdded(row As DataRow)
        If CType(row("Lockdown_ID"), Guid) = parent.ID Then
            MyBase.Add(New LockdownDevice(row))
        End If
    End Sub

    ''' <summary>
    ''' Matches on device ID alone and removes without tracking; an ID not in the list is ignored.
    ''' </summary>
    Private Sub LockdownDeviceRemoved(id As Guid, parent_ID As Guid)
        Dim index = Items.ToList.FindIndex(Function(x As LockdownDevice) Equals(x.ID, id))
        If index >= 0 Then RemoveAt(index)
    End Sub

#End Region

End Class
