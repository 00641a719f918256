' Builds cached option lists for a transaction settings screen on first use: event action choices,
' logging filter values, and, for each device type, the transaction values a device can report.
' The private _transactions getter builds the device list and the keyed dictionary together the
' first time it runs, and TransactionTypes and every per-device property read through it. The
' per-device properties return lists made of the same cached item objects, and each read clears
' the IsSelected flag on the items in that list, so selections do not carry across reads. Validate
' accepts every property.
Imports Valvivio.Enums

Friend Class TransactionSettingsViewModel
    Inherits ViewModelBase

    ''' <summary>
    ''' Keyed by DeviceType name, plus four extra partition keys; filled only by the _transactions
    ''' getter.
    ''' </summary>
    Dim _deviceTransactions As Dictionary(Of String, List(Of TransactionEnumListItem))
    Private transactionSettings As TransactionSettings
    Dim _eventActionTypes As List(Of ListItem)
    Dim _loggingFilterTypes As List(Of EnumListItem)
    ''' <summary>
    ''' Holds one entry per device type, in a fixed order that the _transactions getter relies on
    ''' when it reads entries by index.
    ''' </summary>
    Dim _transactionTypes As List(Of DeviceTransactionEnumListItem)

    Public ReadOnly Property EventActionTypes As List(Of ListItem)
        Get
            ' Built on the first read, after which the same list instance is returned.
            If _eventActionTypes Is Nothing Then
                _eventActionTypes = New List(Of ListItem)

                ' The first entry is a localized placeholder with an empty value, so a list bound
                ' to this starts on a prompt rather than on an action.
                _eventActionTypes.Add(New ListItem(ResourceTools.LocalizationExtension.GetResource("AddAction"), ""))
                ' Each remaining entry pairs an action type with its name string as the value.
                _eventActionTypes.Add(New ListItem(GetType(CommandAction), "CommandAction"))
                _eventActionTypes.Add(New ListItem(GetType(EmailAction), "EmailAction"))
                _eventActionTypes.Add(New ListItem(GetType(MapAction), "MapAction"))
                _eventActionTypes.Add(New ListItem(GetType(VideoAction), "VideoAction"))

            End If
            Return _eventActionTypes
        End Get
    End Property
    Public ReadOnly Property LoggingFilterTypes As List(Of EnumListItem)
        Get
            If _loggingFilterTypes Is Nothing Then
                _loggingFilterTypes = New List(Of EnumListItem)
                ' Adds one EnumListItem for each value defined on LoggingFilterType, in the order
                ' Enum.GetValues returns them.
                For Each enumVal In [Enum].GetValues(GetType(LoggingFilterType))
                    _loggingFilterTypes.Add(New EnumListItem(enumVal))
                Next
            End If
            Return _loggingFilterTypes
        End Get
    End Property

    ''' <summary>
    ''' Reads _transactions first, because that getter fills it as a side
    ''' effect.
    ''' </summary>
    Public ReadOnly Property TransactionTypes As List(Of DeviceTransactionEnumListItem)
        Get
            Dim built = _transactions
            Return _transactionTypes
        End Get
    End Property

    Private ReadOnly Property _transactions As Dictionary(Of String, List(Of TransactionEnumListItem))
        Get
            ' Both caches are rebuilt together when either one is missing, so they always describe
            ' the same item objects.
            If _deviceTransactions Is Nothing OrElse _transactionTypes Is Nothing Then

                _transactionTypes = New List(Of DeviceTransactionEnumListItem)
                ' Each item gets a device type and one value of that device's transaction enum;
                ' the lists read later come from each item's Enums property.
                _transactionTypes.Add(New DeviceTransactionEnumListItem(Enums.DeviceType.ACU, (Enums.PanelTransactions.PowerFail)))
                _transactionTypes.Add(New DeviceTransactionEnumListItem(Enums.DeviceType.Door, (Enums.DoorTransactions.AccessGranted)))
                ' CType(0, ...) supplies a value of the enum type without naming a member.
                _transactionTypes.Add(New DeviceTransactionEnumListItem(Enums.DeviceType.Reader, (CType(0, Enums.ReaderAndKeypadTransactions))))
                _transactionTypes.Add(New DeviceTransactionEnumListItem(Enums.DeviceType.AuxiliaryOutput, (CType(0, Enums.OutputTransactions))))
                _transactionTypes.Add(New DeviceTransactionEnumListItem(Enums.DeviceType.Input, (Enums.InputTransactions.Shunted)))
                _transactionTypes.Add(New DeviceTransactionEnumListItem(Enums.DeviceType.IOCBInput, (Enums.IOCBInputTransactions.Short)))
                _transactionTypes.Add(New DeviceTransactionEnumListItem(Enums.DeviceType.IOCBOutput, (Enums.IOCBOutputTransactions.Pulse)))
                _transactionTypes.Add(New DeviceTransactionEnumListItem(Enums.DeviceType.ECU, (Enums.PanelTransactions.PowerFail)))
                _transactionTypes.Add(New DeviceTransactionEnumListItem(Enums.DeviceType.Floor, (Enums.FloorTransactions.ValidRelease)))
                _transactionTypes.Add(New DeviceTransactionEnumListItem(Enums.DeviceType.ICU, (Enums.IntrusionPanelTransactions.AcFailure)))
                _transactionTypes.Add(New DeviceTransactionEnumListItem(Enums.DeviceType.IntrusionPartition, (Enums.IntrusionPartitionTransactions.Armed)))
                _transactionTypes.Add(New DeviceTransactionEnumListItem(Enums.DeviceType.IntrusionZone, (Enums.IntrusionZoneTransactions.Active)))
                _transactionTypes.Add(New DeviceTransactionEnumListItem(Enums.DeviceType.IntrusionArea, (Enums.IntrusionAreaTransactions.IntrusionAreaAlarm)))
                _transactionTypes.Add(New DeviceTransactionEnumListItem(Enums.DeviceType.EPlexDoor, (Enums.EPlexTransactions.ValidUnlock)))
                _transactionTypes.Add(New DeviceTransactionEnumListItem(Enums.DeviceType.BestDoor, (Enums.BestTransactions.AccessGranted)))

                ' The dictionary stores the very lists held by the items in _transactionTypes, so
                ' a change to an item made through one is visible through the other.
                _deviceTransactions = New Dictionary(Of String, List(Of TransactionEnumListItem))
                ' These indexes follow the Add order above: 0 is ACU, 1 is Door, and so on up to
                ' 14 for BestDoor. Reordering the Adds without updating these indexes would file
                ' lists under the wrong device.
                _deviceTransactions.Add(Enums.DeviceType.ACU.ToString, _transactionTypes(0).Enums)
                _deviceTransactions.Add(Enums.DeviceType.Door.ToString, _transactionTypes(1).Enums)
                _deviceTransactions.Add(Enums.DeviceType.Reader.ToString, _transactionTypes(2).Enums)
                _deviceTransactions.Add(Enums.DeviceType.AuxiliaryOutput.ToString, _transactionTypes(3).Enums)
                _deviceTransactions.Add(Enums.DeviceType.Input.ToString, _transactionTypes(4).Enums)
                _deviceTransactions.Add(Enums.DeviceType.IOCBInput.ToString, _transactionTypes(5).Enums)
                _deviceTransactions.Add(Enums.DeviceType.IOCBOutput.ToString, _transactionTypes(6).Enums)
                _deviceTransactions.Add(Enums.DeviceType.ECU.ToString, _transactionTypes(7).Enums)
                _deviceTransactions.Add(Enums.DeviceType.Floor.ToString, _transactionTypes(8).Enums)
                _deviceTransactions.Add(Enums.DeviceType.ICU.ToString, _transactionTypes(9).Enums)

                ' The partition's transactions are split into five lists by their integer value
                ' instead of being stored as one list.
                Dim intPartitionTransactionList = New List(Of TransactionEnumListItem)
                Dim intPartitionTransactionList9 = New List(Of TransactionEnumListItem)
                Dim intPartitionTransactionList10 = New List(Of TransactionEnumListItem)
                Dim intPartitionTransactionList11 = New List(Of TransactionEnumListItem)
                Dim intPartitionTransactionList12 = New List(Of TransactionEnumListItem)

                For Each trans In _transactionTypes(10).Enums
                    ' The split uses each value's underlying integer. Example: a value of 127
                    ' falls in 126 To 129 and goes to IntrusionPartition9, 124 goes to
                    ' IntrusionPartition10, and a value matching no case, such as 150, stays in
                    ' the main IntrusionPartition list.
                    Dim iVal As Integer = Convert.ToInt32(trans.TheEnum)
                    Dim t = CType(trans.TheEnum, IntrusionPartitionTransactions)
                    Select Case iVal
                        Case 126 To 129, 131 To 134, 139, 140 'partition 9
                            intPartitionTransactionList9.Add(trans)
                        Case 124, 125 'partition 10
                            intPartitionTransactionList10.Add(trans)
                        Case 122, 123 'partition 11
                            intPartitionTransactionList11.Add(trans)
                        Case 145, 146 'partition 12
                            intPartitionTransactionList12.Add(trans)
                        Case Else 'partitions 1-8
                            intPartitionTransactionList.Add(trans)
                    End Select
                Next

                ' Unlike the other devices, the IntrusionPartition key gets a new list, though
                ' that list holds the same item objects as _transactionTypes(10).
                _deviceTransactions.Add(Enums.DeviceType.IntrusionPartition.ToString, intPartitionTransactionList)

                ' These keys are literal strings, not DeviceType names, and the matching
                ' properties below look them up by the same strings.
                _deviceTransactions.Add("IntrusionPartition9", intPartitionTransactionList9)
                _deviceTransactions.Add("IntrusionPartition10", intPartitionTransactionList10)
                _deviceTransactions.Add("IntrusionPartition11", intPartitionTransactionList11)
                _deviceTransactions.Add("IntrusionPartition12", intPartitionTransactionList12)


                _deviceTransactions.Add(Enums.DeviceType.IntrusionZone.ToString, _transactionTypes(11).Enums)
                _deviceTransactions.Add(Enums.DeviceType.IntrusionArea.ToString, _transactionTypes(12).Enums)
                _deviceTransactions.Add(Enums.DeviceType.EPlexDoor.ToString, _transactionTypes(13).Enums)

                _deviceTransactions.Add(Enums.DeviceType.BestDoor.ToString, _transactionTypes(14).Enums)
            End If

            ' Dictionary.Add would throw on a repeated key, but the dictionary is recreated on
            ' each rebuild, so every key is added once.
            Return _deviceTransactions
        End Get
    End Property

    ''' <summary>
    ''' Each per-device property clears IsSelected on every item in its list before returning it, so
    ''' each read hands back an unselected list. Because the items are shared, this also clears them
    ''' as seen through TransactionTypes.
    ''' </summary>
    Public ReadOnly Property ACUTransactionTypes As List(Of TransactionEnumListItem)
        Get

            ' The key must equal the string added in _transactions; a mismatch would throw
            ' KeyNotFoundException.
            For Each trans In _transactions("ACU")
                trans.IsSelected = False
            Next
            Return _transactions("ACU")
        End Get
    End Property

    Public ReadOnly Property DoorTransactionTypes As List(Of TransactionEnumListItem)
        Get
            For Each trans In _transactions("Door")
                trans.IsSelected = False
            Next
            Return _transactions("Door")
        End Get
    End Property

    Public ReadOnly Property ReaderTransactionTypes As List(Of TransactionEnumListItem)
        Get
            For Each trans In _transactions("Reader")
                trans.IsSelected = False
            Next
            Return _transactions("Reader")
        End Get
    End Property

    Public ReadOnly Property AuxiliaryOutputTransactionTypes As List(Of TransactionEnumListItem)
        Get
            For Each trans In _transactions("AuxiliaryOutput")
                trans.IsSelected = False
            Next
            Return _transactions("AuxiliaryOutput")
        End Get
    End Property

    Public ReadOnly Property InputTransactionTypes As List(Of TransactionEnumListItem)
        Get
            For Each trans In _transactions("Input")
                trans.IsSelected = False
            Next
            Return _transactions("Input")
        End Get
    End Property

    Public ReadOnly Property IOCBInputTransactionTypes As List(Of TransactionEnumListItem)
        Get
            For Each trans In _transactions("IOCBInput")
                trans.IsSelected = False
            Next
            Return _transactions("IOCBInput")
        End Get
    End Property

    Public ReadOnly Property IOCBOutputTransactionTypes As List(Of TransactionEnumListItem)
        Get
            For Each trans In _transactions("IOCBOutput")
                trans.IsSelected = False
            Next
            Return _transactions("IOCBOutput")
        End Get
    End Property

    Public ReadOnly Property ECUTransactionTypes As List(Of TransactionEnumListItem)
        Get
            For Each trans In _transactions("ECU")
                trans.IsSelected = False
            Next
            Return _transactions("ECU")
        End Get
    End Property

    Public ReadOnly Property FloorTransactionTypes As List(Of TransactionEnumListItem)
        Get
            For Each trans In _transactions("Floor")
                trans.IsSelected = False
            Next
            Return _transactions("Floor")
        End Get
    End Property

    ''' <summary>
    ''' Reads the "ICU" entry, whose key comes from DeviceType.ICU.
    ''' </summary>
    Public ReadOnly Property IntrusionTransactionTypes As List(Of TransactionEnumListItem)
        Get
            For Each trans In _transactions("ICU")
                trans.IsSelected = False
            Next
            Return _transactions("ICU")
        End Get
    End Property

    ''' <summary>
    ''' Returns only the transactions that fell through to Case Else in the partition split.
    ''' </summary>
    Public ReadOnly Property IntrusionPartitionTransactionTypes As List(Of TransactionEnumListItem)
        Get
            For Each trans In _transactions("IntrusionPartition")
                trans.IsSelected = False
            Next
            Return _transactions("IntrusionPartition")
        End Get
    End Property

    ''' <summary>
    ''' Returns the partition values in 126 To 129, 131 To 134, 139 and 140.
    ''' </summary>
    Public ReadOnly Property IntrusionPartition9TransactionTypes As List(Of TransactionEnumListItem)
        Get
            For Each trans In _transactions("IntrusionPartition9")
                trans.IsSelected = False
            Next
            Return _transactions("IntrusionPartition9")
        End Get
    End Property

    ''' <summary>
    ''' Returns the partition values 124 and 125.
    ''' </summary>
    Public ReadOnly Property IntrusionPartition10TransactionTypes As List(Of TransactionEnumListItem)
        Get
            For Each trans In _transactions("IntrusionPartition10")
                trans.IsSelected = False
            Next
            Return _transactions("IntrusionPartition10")
        End Get
    End Property

    ''' <summary>
    ''' Returns the partition values 122 and 123.
    ''' </summary>
    Public ReadOnly Property IntrusionPartition11TransactionTypes As List(Of TransactionEnumListItem)
        Get
            For Each trans In _transactions("IntrusionPartition11")
                trans.IsSelected = False
            Next
            Return _transactions("IntrusionPartition11")
        End Get
    End Property

    ''' <summary>
    ''' Returns the partition values 145 and 146.
    ''' </summary>
    Public ReadOnly Property IntrusionPartition12TransactionTypes As List(Of TransactionEnumListItem)
        Get
            For Each trans In _transactions("IntrusionPartition12")
                trans.IsSelected = False
            Next
            Return _transactions("IntrusionPartition12")
        End Get
    End Property

    ''' <summary>
    ''' From here on, the lists are again the items' own Enums lists, stored directly without any
    ''' split.
    ''' </summary>
    Public ReadOnly Property IntrusionZoneTransactionTypes As List(Of TransactionEnumListItem)
        Get
            For Each trans In _transactions("IntrusionZone")
                trans.IsSelected = False
            Next
            Return _transactions("IntrusionZone")
        End Get
    End Property

    Public ReadOnly Property IntrusionAreaTransactionTypes As List(Of TransactionEnumListItem)
        Get
            For Each trans In _transactions("IntrusionArea")
                trans.IsSelected = False
            Next
            Return _transactions("IntrusionArea")
        End Get
    End Property

    Public ReadOnly Property EPlexDoorTransactionTypes As List(Of TransactionEnumListItem)
        Get
            For Each trans In _transactions("EPlexDoor")
                trans.IsSelected = False
            Next
            Return _transactions("EPlexDoor")
        End Get
    End Property

    ''' <summary>
    ''' BestDoor is read from index 14, the last item added.
    ''' </summary>
    Public ReadOnly Property BestDoorTransactionTypes As List(Of TransactionEnumListItem)
        Get
            For Each trans In _transactions("BestDoor")
                trans.IsSelected = False
            Next
            Return _transactions("BestDoor")
        End Get
    End Property

    ''' <summary>
    ''' No setup is needed, because all lists are built on first read.
    ''' </summary>
    Public Sub New()

    End Sub

    ''' <summary>
    ''' Accepts every property name, so validation never reports an error for this view model.
    ''' </summary>
    Public Overrides Function Validate(propertyName As String) As Boolean
        Return True
    End Function

End Class
