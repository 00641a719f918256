' Builds and exposes per-device lists of transaction items, for example for a screen where the
' user picks transactions to name. On first use, the private `_transactions` getter creates one
' `DeviceTransactionEnumListItem` per device type. It then maps each device type's enum name to
' that item's `Enums` list. Every public `...TransactionTypes` property reads that shared
' dictionary by a string key, clears the selection flags, and returns the same cached list.
' `TransactionTypes` shares the backing field but never triggers the build itself.
Imports Valvivio.Enums

Class CustomTransactionNameViewModel
    Inherits ViewModelBase
    ''' <summary>
    ''' Every property name is reported valid, so this view model never raises validation errors.
    ''' </summary>
    Public Overrides Function Validate(propertyName As String) As Boolean
        Return True
    End Function

    ''' <summary>
    ''' Assigned only inside the `_transactions` getter; it stays Nothing until one of the
    ''' per-device properties has been read.
    ''' </summary>
    Private _transactionTypes As List(Of DeviceTransactionEnumListItem)
    ''' <summary>
    ''' Reading this before any per-device property returns Nothing, because this getter does not
    ''' run the lazy build in `_transactions`.
    ''' </summary>
    Public ReadOnly Property TransactionTypes As List(Of DeviceTransactionEnumListItem)
        Get
            Return _transactionTypes
        End Get
    End Property

    ''' <summary>
    ''' Keys are `DeviceType` member names as produced by `ToString()`; the values are the `Enums`
    ''' lists of the items in `_transactionTypes`.
    ''' </summary>
    Private _deviceTransactions As Dictionary(Of String, List(Of TransactionEnumListItem))
    ''' <summary>
    ''' Lazily builds both collections together, so the dictionary entries always point at lists
    ''' owned by the current `_transactionTypes` items.
    ''' </summary>
    Private ReadOnly Property _transactions As Dictionary(Of String, List(Of TransactionEnumListItem))
        Get
            ' If either cache is missing, both are rebuilt from new instances, which replaces any
            ' lists handed out earlier.
            If _deviceTransactions Is Nothing OrElse TransactionTypes Is Nothing Then
                ' The order of these `Add` calls is a contract: the dictionary below reads items
                ' back by position, so inserting or reordering here requires matching index
                ' changes.
                _transactionTypes = New List(Of DeviceTransactionEnumListItem)()
                _transactionTypes.Add(New DeviceTransactionEnumListItem(DeviceType.ACU, New PanelTransactions()))
                _transactionTypes.Add(New DeviceTransactionEnumListItem(DeviceType.Door, New DoorTransactions()))
                _transactionTypes.Add(New DeviceTransactionEnumListItem(DeviceType.Reader, New ReaderAndKeypadTransactions()))
                _transactionTypes.Add(New DeviceTransactionEnumListItem(DeviceType.AuxiliaryOutput, New OutputTransactions()))
                _transactionTypes.Add(New DeviceTransactionEnumListItem(DeviceType.Input, New InputTransactions()))
                _transactionTypes.Add(New DeviceTransactionEnumListItem(DeviceType.IOCBInput, New IOCBInputTransactions()))
                _transactionTypes.Add(New DeviceTransactionEnumListItem(DeviceType.IOCBOutput, New IOCBOutputTransactions()))
                ' ECU uses the same transaction class as ACU, but gets its own instance.
                _transactionTypes.Add(New DeviceTransactionEnumListItem(DeviceType.ECU, New PanelTransactions()))
                _transactionTypes.Add(New DeviceTransactionEnumListItem(DeviceType.Floor, New FloorTransactions()))
                _transactionTypes.Add(New DeviceTransactionEnumListItem(DeviceType.ICU, New IntrusionPanelTransactions()))
                _transactionTypes.Add(New DeviceTransactionEnumListItem(DeviceType.IntrusionPartition, New IntrusionPartitionTransactions()))
                _transactionTypes.Add(New DeviceTransactionEnumListItem(DeviceType.IntrusionZone, New IntrusionZoneTransactions()))
                _transactionTypes.Add(New DeviceTransactionEnumListItem(DeviceType.IntrusionArea, New IntrusionAreaTransactions()))
                _transactionTypes.Add(New DeviceTransactionEnumListItem(DeviceType.EPlexDoor, New EPlexTransactions()))
                _transactionTypes.Add(New DeviceTransactionEnumListItem(DeviceType.BestDoor, New BestTransactions()))

                ' Each key pairs with the item added at the same position above. For example,
                ' `DeviceType.ACU.ToString()` yields "ACU", which maps to
                ' `_transactionTypes(0).Enums`, the panel list. `Dictionary.Add` would throw if
                ' two device types produced the same name.
                _deviceTransactions = New Dictionary(Of String, List(Of TransactionEnumListItem))()
                _deviceTransactions.Add(DeviceType.ACU.ToString(), _transactionTypes(0).Enums)
                _deviceTransactions.Add(DeviceType.Door.ToString(), _transactionTypes(1).Enums)
                _deviceTransactions.Add(DeviceType.Reader.ToString(), _transactionTypes(2).Enums)
                _deviceTransactions.Add(DeviceType.AuxiliaryOutput.ToString(), _transactionTypes(3).Enums)
                _deviceTransactions.Add(DeviceType.Input.ToString(), _transactionTypes(4).Enums)
                _deviceTransactions.Add(DeviceType.IOCBInput.ToString(), _transactionTypes(5).Enums)
                _deviceTransactions.Add(DeviceType.IOCBOutput.ToString(), _transactionTypes(6).Enums)
                _deviceTransactions.Add(DeviceType.ECU.ToString(), _transactionTypes(7).Enums)
                _deviceTransactions.Add(DeviceType.Floor.ToString(), _transactionTypes(8).Enums)
                _deviceTransactions.Add(DeviceType.ICU.ToString(), _transactionTypes(9).Enums)
                _deviceTransactions.Add(DeviceType.IntrusionPartition.ToString(), _transactionTypes(10).Enums)
                _deviceTransactions.Add(DeviceType.IntrusionZone.ToString(), _transactionTypes(11).Enums)
                _deviceTransactions.Add(DeviceType.IntrusionArea.ToString(), _transactionTypes(12).Enums)
                _deviceTransactions.Add(DeviceType.EPlexDoor.ToString(), _transactionTypes(13).Enums)
                _deviceTransactions.Add(DeviceType.BestDoor.ToString(), _transactionTypes(14).Enums)

            End If
            Return _deviceTransactions
        End Get
    End Property

    Public ReadOnly Property ACUTransactionTypes As List(Of TransactionEnumListItem)
        Get
            ' Ensures none selected on first load
            For Each e In _transactions("ACU")
                e.IsSelected = False
            Next
            ' Returns the cached list itself, not a copy, so callers that change `IsSelected`
            ' change the shared items.
            Return _transactions("ACU")
        End Get
    End Property

    Public ReadOnly Property DoorTransactionTypes As List(Of TransactionEnumListItem)
        Get
            ' Ensures none selected on first load
            For Each e In _transactions("Door")
                e.IsSelected = False
            Next
            ' The string literal must match the enum member name used as the key, or the
            ' dictionary indexer throws `KeyNotFoundException`.
            Return _transactions("Door")
        End Get
    End Property

    Public ReadOnly Property ReaderTransactionTypes As List(Of TransactionEnumListItem)
        Get
            ' Ensures none selected on first load
            For Each e In _transactions("Reader")
                e.IsSelected = False
            Next
            Return _transactions("Reader")
        End Get
    End Property

    Public ReadOnly Property AuxiliaryOutputTransactionTypes As List(Of TransactionEnumListItem)
        Get
            ' Ensures none selected on first load
            For Each e In _transactions("AuxiliaryOutput")
                e.IsSelected = False
            Next
            Return _transactions("AuxiliaryOutput")
        End Get
    End Property

    Public ReadOnly Property InputTransactionTypes As List(Of TransactionEnumListItem)
        Get
            ' Ensures none selected on first load
            For Each e In _transactions("Input")
                e.IsSelected = False
            Next
            Return _transactions("Input")
        End Get
    End Property

    Public ReadOnly Property IOCBInputTransactionTypes As List(Of TransactionEnumListItem)
        Get
            ' Ensures none selected on first load
            For Each e In _transactions("IOCBInput")
                e.IsSelected = False
            Next
            Return _transactions("IOCBInput")
        End Get
    End Property

    Public ReadOnly Property IOCBOutputTransactionTypes As List(Of TransactionEnumListItem)
        Get
            ' Ensures none selected on first load
            For Each e In _transactions("IOCBOutput")
                e.IsSelected = False
            Next
            Return _transactions("IOCBOutput")
        End Get
    End Property

    Public ReadOnly Property ECUTransactionTypes As List(Of TransactionEnumListItem)
        Get
            ' Ensures none selected on first load
            For Each e In _transactions("ECU")
                e.IsSelected = False
            Next
            Return _transactions("ECU")
        End Get
    End Property

    Public ReadOnly Property FloorTransactionTypes As List(Of TransactionEnumListItem)
        Get
            ' Ensures none selected on first load
            For Each e In _transactions("Floor")
                e.IsSelected = False
            Next

            Return _transactions("Floor")
        End Get
    End Property

    ''' <summary>
    ''' The public name differs from the key here: intrusion panel items are stored under the "ICU"
    ''' device type name.
    ''' </summary>
    Public ReadOnly Property IntrusionTransactionTypes As List(Of TransactionEnumListItem)
        Get
            ' Ensures none selected on first load
            For Each e In _transactions("ICU")
                e.IsSelected = False
            Next
            Return _transactions("ICU")
        End Get
    End Property

    ''' <summary>
    ''' Follows the same clear-then-return pattern, keyed by the `IntrusionPartition` enum name.
    ''' </summary>
    Public ReadOnly Property IntrusionPartitionTransactionTypes As List(Of TransactionEnumListItem)
        Get
            ' Ensures none selected on first load
            For Each e In _transactions("IntrusionPartition")
                e.IsSelected = False
            Next
            Return _transactions("IntrusionPartition")
        End Get
    End Property

    Public ReadOnly Property IntrusionZoneTransactionTypes As List(Of TransactionEnumListItem)
        Get
            ' Ensures none selected on first load
            For Each e In _transactions("IntrusionZone")
                e.IsSelected = False
            Next
            Return _transactions("IntrusionZone")
        End Get
    End Property

    Public ReadOnly Property IntrusionAreaTransactionTypes As List(Of TransactionEnumListItem)
        Get
            ' Ensures none selected on first load
            For Each e In _transactions("IntrusionArea")
                e.IsSelected = False
            Next
            Return _transactions("IntrusionArea")
        End Get
    End Property

    Public ReadOnly Property EPlexDoorTransactionTypes As List(Of TransactionEnumListItem)
        Get
            ' Ensures none selected on first load
            For Each e In _transactions("EPlexDoor")
                e.IsSelected = False
            Next
            Return _transactions("EPlexDoor")
        End Get
    End Property

    ''' <summary>
    ''' Adding a device type takes three matching changes: an item in `_transactionTypes`, a
    ''' dictionary entry at the same index, and a property like this one using the same key string.
    ''' </summary>
    Public ReadOnly Property BestDoorTransactionTypes As List(Of TransactionEnumListItem)
        Get
            ' Ensures none selected on first load
            For Each e In _transactions("BestDoor")
                e.IsSelected = False
            Next
            ' The second lookup hits the cache built by the first, so both reads return the same
            ' list instance.
            Return _transactions("BestDoor")
        End Get
    End Property


End Class
