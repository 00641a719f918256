' Backs a dialog for duplicating a BEST door. It offers the site's door groups plus a leading
' create-new-group entry, the lock models allowed for the chosen group, and suggested names for
' the new group and doors. Picking a group option passes through DoorGroup, which rebuilds the
' lock model list and remaps TypeOfDoor when the lock type changes, and then refreshes the name
' suggestions. Suggested names keep following the selection until the user edits them, which two
' flags track. The constructor reads the site and its group list from the door's parent group, so
' that group and its site must exist.
Imports System.ComponentModel
Imports System.Windows
Imports Valvivio.Enums
Imports Valvivio.HelperClasses
Imports Valvivio.ResourceTools

''' <summary>
''' Pairs a display name with a door group for the group picker. A Value of Nothing stands for the
''' create-new-group entry that the constructor inserts first.
''' </summary>
Class SelectedBestDoorGroupOption
    Property Name As String
    Property Value As BestDoorGroup
End Class

Class DuplicateBESTDoorDialogViewModel
    Inherits DialogViewModel
    Implements INotifyPropertyChanged

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Dim _parentSite As Site
    Dim _doorToDuplicate As BestDoor
    ''' <summary>
    ''' Cleared and refilled in place rather than replaced, so views bound to DoorTypeOptions keep
    ''' the same collection instance.
    ''' </summary>
    Dim _doorTypeOptions As MTObservableCollection(Of BESTLocks)
    Dim _doorGroup As BestDoorGroup
    Dim _doorGroupOptions As MTObservableCollection(Of SelectedBestDoorGroupOption)
    Dim _typeOfDoor As BESTLocks
    Dim _selectedBestDoorGroupOption As SelectedBestDoorGroupOption
    Dim _newDoorGroupName As String
    Dim _newDoorsName As String
    Dim _duplicateDoorStartNumber As Integer?
    ''' <summary>
    ''' Set once the user types a group name. From then on, changing the selected group no longer
    ''' overwrites NewDoorGroupName.
    ''' </summary>
    Dim _newDoorGroupNameChanged As Boolean
    ''' <summary>
    ''' Set once the user types a doors name. From then on, neither selection changes nor group name
    ''' edits replace it.
    ''' </summary>
    Dim _newDoorsNameChanged As Boolean
    Dim _duplicateDoors As Boolean
    Dim _applyDoorSettingsToAll As Boolean

    Public Property ApplyDoorSettingsToAll As Boolean
        Get
            Return _applyDoorSettingsToAll
        End Get
        Set(value As Boolean)
            _applyDoorSettingsToAll = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("ApplyDoorSettingsToAll"))

            'If apply to all is checked, selected door group defaults to doors parent
            If _applyDoorSettingsToAll Then
                ' The Nothing check skips the create-new entry, and matching is by the ID of the
                ' original door's parent. Assigning through the property rather than the field
                ' makes the group, lock options and name suggestions follow.
                SelectedDoorGroupOption = _doorGroupOptions.FirstOrDefault(Function(dgo) dgo.Value IsNot Nothing AndAlso Object.Equals(dgo.Value.ID, _doorToDuplicate.Parent.ID))
            End If

            ' DoorGroupOptionEnabled is computed from this flag, so listeners are told to re-read
            ' it whenever the flag changes.
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("DoorGroupOptionEnabled"))
        End Set
    End Property

    Public Property DuplicateDoors As Boolean
        Get
            Return _duplicateDoors
        End Get
        Set(value As Boolean)
            _duplicateDoors = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("DuplicateDoors"))
        End Set
    End Property

    ''' <summary>
    ''' Unlike its neighbours, this auto-property raises no PropertyChanged when set.
    ''' </summary>
    Public Property NumberOfDoors As Integer

    Public Property TypeOfDoor As BESTLocks
        Get
            Return _typeOfDoor
        End Get
        Set(value As BESTLocks)
            _typeOfDoor = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("TypeOfDoor"))
        End Set

    End Property

    Public ReadOnly Property DoorTypeOptions As MTObservableCollection(Of BESTLocks)
        Get
            Return _doorTypeOptions
        End Get

    End Property

    Public ReadOnly Property DoorGroupOptions As MTObservableCollection(Of SelectedBestDoorGroupOption)
        Get
            Return _doorGroupOptions
        End Get
    End Property

    Public ReadOnly Property DoorToDuplicate As BestDoor
        Get
            Return _doorToDuplicate
        End Get
    End Property


    Public Property DuplicateDoorStartNumber As Integer?
        Get
            Return _duplicateDoorStartNumber
        End Get
        Set(value As Integer?)
            _duplicateDoorStartNumber = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("DuplicateDoorStartNumber"))
        End Set
    End Property

    Public Property SelectedDoorGroupOption As SelectedBestDoorGroupOption
        Get
            Return _selectedBestDoorGroupOption
        End Get
        Set(value As SelectedBestDoorGroupOption)
            _selectedBestDoorGroupOption = value
            ' Goes through the DoorGroup setter, so the lock model list and TypeOfDoor are updated
            ' before any names are suggested.
            DoorGroup = _selectedBestDoorGroupOption.Value

            If Not _newDoorGroupNameChanged Then
                'Update door group name appropriately
                If _selectedBestDoorGroupOption.Value Is Nothing Then
                    ' Suggests a name numbered one past the site's current group count. For
                    ' example, with 3 groups the name ends in "# 4".
                    _newDoorGroupName = String.Format("{0} # {1}", Utils.GetResource("BestDoorGroup"), _parentSite.BestDoorGroups.Count + 1)
                Else
                    _newDoorGroupName = _selectedBestDoorGroupOption.Value.Name
                End If
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("NewDoorGroupName"))

            End If

            If Not _newDoorsNameChanged Then
                'Update door name appropriately
                If _selectedBestDoorGroupOption.Value Is Nothing Then
                    ' Builds the group name, a dash, the Door resource and a trailing space. For
                    ' example, group "Lobby" gives "Lobby - Door ".
                    _newDoorsName = String.Format("{0} - {1} ", _newDoorGroupName, Utils.GetResource("Door"))
                Else
                    _newDoorsName = String.Format("{0} - {1} ", _selectedBestDoorGroupOption.Value.Name, Utils.GetResource("Door"))
                End If

                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("NewDoorsName"))

            End If

            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("SelectedDoorGroupOption"))
            ' This visibility is derived from the selection, so it is re-announced on every
            ' selection change.
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("NewDoorGroupSelectedVisiblity"))
        End Set
    End Property

    Public ReadOnly Property NewDoorGroupSelectedVisiblity As Visibility
        Get
            Dim v As Visibility = Visibility.Collapsed
            ' Visible only for the create-new entry. The getter reads the selection without a null
            ' check, so a selection must already be set.
            If _selectedBestDoorGroupOption.Value Is Nothing Then
                v = Visibility.Visible
            End If
            Return v
        End Get
    End Property

    Public Property DoorGroup As BestDoorGroup
        Get
            Return _doorGroup
        End Get
        Set(value As BestDoorGroup)
            ' Clearing the group offers every lock model. TypeOfDoor keeps its value, but its
            ' change is raised so bound views re-read it against the rebuilt list.
            If value Is Nothing Then
                _doorGroup = value
                _doorTypeOptions.Clear()
                _doorTypeOptions.Add(BESTLocks.XOR_T3)
                _doorTypeOptions.Add(BESTLocks.XOR_T2)
                _doorTypeOptions.Add(BESTLocks.CY_T3)
                _doorTypeOptions.Add(BESTLocks.CY_T2)
                _doorTypeOptions.Add(BESTLocks.IT65_MODULE)
                _doorTypeOptions.Add(BESTLocks.IT65_MODULE_OFFLINE)

                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("TypeOfDoor"))

            ElseIf _doorGroup Is Nothing AndAlso value IsNot Nothing OrElse _doorGroup IsNot Nothing AndAlso value Is Nothing OrElse (_doorGroup IsNot Nothing AndAlso value IsNot Nothing AndAlso value.LockType <> _doorGroup.LockType) Then
                _doorGroup = value
                _doorTypeOptions.Clear()

                If _doorGroup.LockType = BESTLockTypes.T2 Then
                    _doorTypeOptions.Add(BESTLocks.XOR_T3)
                    _doorTypeOptions.Add(BESTLocks.XOR_T2)

                    ' T2 groups allow only XOR models. CY_T3 and both IT65 models become XOR_T3,
                    ' and CY_T2 becomes XOR_T2. The mapping starts from the original door's model,
                    ' so an earlier user pick is replaced.
                    Select Case DoorToDuplicate.LockModel
                        Case BESTLocks.XOR_T3
                            TypeOfDoor = BESTLocks.XOR_T3
                        Case BESTLocks.XOR_T2
                            TypeOfDoor = BESTLocks.XOR_T2
                        Case BESTLocks.CY_T3
                            TypeOfDoor = BESTLocks.XOR_T3
                        Case BESTLocks.CY_T2
                            TypeOfDoor = BESTLocks.XOR_T2
                        Case BESTLocks.IT65_MODULE,
                            BESTLocks.IT65_MODULE_OFFLINE
                            TypeOfDoor = BESTLocks.XOR_T3
                    End Select
                Else
                    _doorTypeOptions.Add(BESTLocks.CY_T3)
                    _doorTypeOptions.Add(BESTLocks.CY_T2)
                    _doorTypeOptions.Add(BESTLocks.IT65_MODULE)
                    _doorTypeOptions.Add(BESTLocks.IT65_MODULE_OFFLINE)

                    ' Other lock types swap XOR models for the CY model with the same suffix and
                    ' keep CY and IT65 models unchanged.
                    Select Case DoorToDuplicate.LockModel
                        Case BESTLocks.XOR_T3
                            TypeOfDoor = BESTLocks.CY_T3
                        Case BESTLocks.XOR_T2
                            TypeOfDoor = BESTLocks.CY_T2
                        Case BESTLocks.CY_T3
                            TypeOfDoor = BESTLocks.CY_T3
                        Case BESTLocks.CY_T2
                            TypeOfDoor = BESTLocks.CY_T2
                        Case BESTLocks.IT65_MODULE
                            TypeOfDoor = BESTLocks.IT65_MODULE
                        Case BESTLocks.IT65_MODULE_OFFLINE
                            TypeOfDoor = BESTLocks.IT65_MODULE_OFFLINE
                    End Select
                End If

            Else
                _doorGroup = value
            End If
        End Set
    End Property

    Public ReadOnly Property DoorGroupOptionEnabled As Boolean
        Get
            ' The group picker is disabled while settings apply to all, because that setter forces
            ' the original door's group.
            Return Not ApplyDoorSettingsToAll
        End Get
    End Property


    Public Property NewDoorGroupName As String
        Get
            Return _newDoorGroupName
        End Get
        Set(value As String)
            _newDoorGroupName = value
            _newDoorGroupNameChanged = True

            If Not _newDoorsNameChanged Then
                'Perform auto suggestions until user decides to type door name
                If DoorGroup Is Nothing Then
                    _newDoorsName = String.Format("{0} - {1} ", _newDoorGroupName, Utils.GetResource("Door"))
                End If

                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("NewDoorsName"))
            End If

            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("NewDoorGroupName"))
        End Set
    End Property

    Public Property NewDoorsName As String
        Get
            Return _newDoorsName
        End Get
        Set(value As String)
            _newDoorsName = value
            _newDoorsNameChanged = True
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("NewDoorsName"))
        End Set
    End Property

    ''' <summary>
    ''' The door's parent group must be among its site's BestDoorGroups, otherwise no option matches
    ''' and the selection stays Nothing.
    ''' </summary>
    Public Sub New(doorToDuplicate As BestDoor)
        _doorToDuplicate = doorToDuplicate
        _doorTypeOptions = New MTObservableCollection(Of BESTLocks)

        ' The initial lock model list uses the same T2-versus-other split as the DoorGroup setter,
        ' but it is keyed on the door's DoorGroupType.
        If doorToDuplicate.DoorGroupType = BESTLockTypes.T2 Then
            _doorTypeOptions.Add(BESTLocks.XOR_T3)
            _doorTypeOptions.Add(BESTLocks.XOR_T2)
        Else
            _doorTypeOptions.Add(BESTLocks.CY_T3)
            _doorTypeOptions.Add(BESTLocks.CY_T2)
            _doorTypeOptions.Add(BESTLocks.IT65_MODULE)
            _doorTypeOptions.Add(BESTLocks.IT65_MODULE_OFFLINE)
        End If

        TypeOfDoor = doorToDuplicate.LockModel
        ' Set through the field, bypassing the DoorGroup setter, so the list built above and the
        ' door's own model stay in place.
        _doorGroup = doorToDuplicate.Parent
        _parentSite = _doorGroup.Parent
        ' The options mirror the site's groups in order, with the create-new entry at index 0.
        _doorGroupOptions = New MTObservableCollection(Of SelectedBestDoorGroupOption)(_parentSite.BestDoorGroups.Select(Function(dg) New SelectedBestDoorGroupOption With {.Name = dg.Name, .Value = dg}))
        _doorGroupOptions.Insert(0, New SelectedBestDoorGroupOption With {.Name = LocalizationExtension.GetResource("CreateNewDoorGroup", Nothing), .Value = Nothing})

        'Set the selected door group option from the current door group
        _selectedBestDoorGroupOption = _doorGroupOptions.FirstOrDefault(Function(dgo) dgo.Value = _doorGroup)

        'Set the initial new door name
        NewDoorsName = String.Format("{0} - {1} ", _selectedBestDoorGroupOption.Name, Utils.GetResource("Door"))
        ' Assigning NewDoorsName through its setter marked it as user-edited. Resetting the flag
        ' keeps the initial value a suggestion that later selection changes may replace.
        _newDoorsNameChanged = False

    End Sub

End Class
