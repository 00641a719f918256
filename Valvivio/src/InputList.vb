Option Explicit On
Option Infer On

Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Runtime.CompilerServices
Imports Valvivio.HelperClasses

Public Class InputList
    Inherits MTObservableCollection(Of Input)

    Private parent As Object
    Private deletedItems As New List(Of Input)
    Private _CommsInputRows As New List(Of DataRow)
    Private _getCommsPackages As Boolean = False
    Private _getCommsAssTZPackages As Boolean = False
    Public Event ItemChanged(sender As Object)


    ''' <summary>
    ''' A newly created list sets both flags, so the first Save queues packages for every input.
    ''' </summary>
    Protected Friend Sub New(acu As ACU, newInputs As ObservableCollection(Of Input))
        MyBase.New(newInputs)
        parent = acu
        _getCommsPackages = True
        _getCommsAssTZPackages = True

        For Each item In Items
            AddHandler item.PropertyChanged, AddressOf ItemWasChanged
        Next

        ' New rows that reach the shared input table after load are added to this list by
        ' RowChanged.
        AddHandler DAL.Input.RowChanged, AddressOf RowChanged

    End Sub

    ''' <summary>
    ''' A list loaded from the database starts with both flags off, so nothing is queued until
    ''' an item is edited.
    ''' </summary>
    Protected Friend Sub New(panel As ACU)
        MyBase.New(DAL.Input.GetInputs(panel))
        parent = panel

        For Each item In Items
            AddHandler item.PropertyChanged, AddressOf ItemWasChanged
        Next

        AddHandler DAL.Input.RowChanged, AddressOf RowChanged

    End Sub

    ''' <summary>
    ''' This shadows the base Add, because the input count is fixed when the list is created.
    ''' </summary>
    Public Overloads Sub Add(item As Input)
        Throw New InvalidOperationException("Cannot add inputs to an ACU")
    End Sub

    Public Overloads Function Remove(item As Input)
        Throw New InvalidOperationException("Cannot remove inputs from an ACU")
    End Function

    ''' <summary>
    ''' Deleted inputs are saved first. Packages and remaining inputs go into the same
    ''' transaction, so a rollback undoes all of them together.
    ''' </summary>
    Protected Friend Sub Save(transaction As DbTransaction)

        For Each deletedInput In deletedItems
            deletedInput.Delete()
            deletedInput.Save(transaction)
        Next

        ' A disabled panel gets no new packages. CA8WLS and CA150WLN panels never get input
        ' packages.
        If Not Equals(CType(parent, Panel).Status, Enums.PanelStatus.Disabled) Then
            If (TryCast(parent, Panel)).PanelType <> Enums.PanelType.CA8WLS AndAlso (TryCast(parent, Panel)).PanelType <> Enums.PanelType.CA150WLN Then
                ' KC2A, KC4A and KC8A panels get one package per modified input. Either flag
                ' is enough to trigger this.
                If (TryCast(parent, Panel)).PanelType = Enums.PanelType.KC2A OrElse (TryCast(parent, Panel)).PanelType = Enums.PanelType.KC4A OrElse (TryCast(parent, Panel)).PanelType = Enums.PanelType.KC8A Then
                    If _getCommsAssTZPackages OrElse _getCommsPackages Then
                        For Each itemModified In Items.Where(Function(i) i.WasModified)
                            _CommsInputRows.Add(Comms.CreateSolusInputPackageRow(itemModified))
                        Next
                    End If

                Else
                    If _getCommsAssTZPackages Then
                        ' This replaces the list rather than appending, so it must run before
                        ' the auxiliary rows below are added, or they would be lost.
                        _CommsInputRows = Comms.CreateAssignTZToInputsPackageRows(CType(parent, ACU))
                    End If

                    If _getCommsPackages Then
                        For Each aux As DataRow In Comms.CreateAuxInputPackageRow(CType(parent, Panel))
                            _CommsInputRows.Add(aux)
                        Next
                    End If
                End If
            End If
        End If

        ' These rows persist until AcceptChanges or RejectChanges clears them.
        For Each row In _CommsInputRows
            DAL.ServerPackage.Add(row)
            DAL.ServerPackage.Save(row, transaction)
        Next

        For Each item In Items
            item.Save(transaction)
        Next

    End Sub

    ''' <summary>
    ''' Call this only after the transaction commits. Clearing the flags and package rows means
    ''' the next Save sends only later edits.
    ''' </summary>
    Friend Sub AcceptChanges()

        For Each inputItem In deletedItems
            inputItem.AcceptChanges()
        Next

        For Each inputItem In Items
            inputItem.AcceptChanges()
        Next

        ' Package rows are accepted together with the items so both match the committed state.
        For Each row In _CommsInputRows
            DAL.ServerPackage.AcceptChanges(row)
        Next

        _getCommsPackages = False
        _getCommsAssTZPackages = False
        _CommsInputRows.Clear()
        deletedItems.Clear()

    End Sub

    ''' <summary>
    ''' GetType equality means the parent must be exactly an ACU, not a subclass. Items move to
    ''' deletedItems so Save deletes their rows and RejectChanges can restore them.
    ''' </summary>
    Friend Sub DeleteAllItems()
        Dim _Inputs As New List(Of DataRow)
        Dim _AssignedInputs As New List(Of DataRow)

        If parent.GetType = GetType(ACU) Then
            For Each inp As Input In Items
                inp.Delete()
                deletedItems.Add(inp)
            Next
            ' ClearItems empties the list without going through the Remove overload, which
            ' throws.
            ClearItems()
        Else
            Throw New InvalidOperationException("Cannot remove input from an ACU")
        End If

    End Sub

    ''' <summary>
    ''' Unless keepChanges is set, pending edits are discarded before reloading. Reloaded rows
    ''' reach the list through RowChanged.
    ''' </summary>
    Friend Sub Refresh(Optional keepChanges As Boolean = False, Optional modifiedGuids As List(Of Guid) = Nothing)
        If Not keepChanges Then RejectChanges()

        DAL.Input.Populate(CType(parent, ACU).ID, keepChanges, modifiedGuids)
    End Sub

    Friend Sub CheckForChanges(maxRowVersion As Long)
        For Each inputItem In Items
            inputItem.CheckForChanges(maxRowVersion)
        Next
    End Sub

    ''' <summary>
    ''' Inputs are numbered from 1. For example, numInputs = 8 gives inputs 1 to 8, and 0 or
    ''' less gives an empty list.
    ''' </summary>
    Public Shared Function Create(acu As ACU, numInputs As Integer) As InputList

        Dim newInputs As New ObservableCollection(Of Input)

        For i = 1 To numInputs
            Dim newInput As New Input(acu, CUInt(i))
            newInputs.Add(newInput)

        Next

        Return New InputList(acu, newInputs)
    End Function

    Public Sub RejectChanges()

        For Each deletedInput In deletedItems
            ' This goes through the base collection because this class's own Add always
            ' throws. Restored inputs are appended, so their order can differ from before the
            ' delete.
            CType(Me, Collection(Of Input)).Add(deletedInput)
        Next

        For Each inputItem In Items
            inputItem.RejectChanges()
        Next

        For Each row In _CommsInputRows
            DAL.ServerPackage.RejectChanges(row)
        Next

        _getCommsPackages = False
        _getCommsAssTZPackages = False
        _CommsInputRows.Clear()
        deletedItems.Clear()

    End Sub

    Private Sub ItemWasChanged(sender As Object, e As PropertyChangedEventArgs)
        ' Contains is a substring match, so any property whose name includes "Status" is
        ' skipped, along with the other listed names.
        If Not e.PropertyName.Contains("Status") And _
           Not e.PropertyName.Contains("ActiveCardCount") And _
           Not e.PropertyName.Contains("InactiveCardCount") AndAlso _
           Not e.PropertyName.Contains("LastRefreshed") AndAlso _
           Not e.PropertyName.Contains("SignalStrength") AndAlso _
           Not e.PropertyName.Contains("LockDownStatus") AndAlso _
           Not e.PropertyName.Contains("NetworkStatus") AndAlso _
           Not e.PropertyName.Contains("Dirty") AndAlso _
           Not e.PropertyName.Contains("SignalStrengthDecibels") AndAlso _
           Not e.PropertyName.Contains("BatteryStatus") AndAlso _
           Not e.PropertyName.Contains("BatteryVoltage") Then
            RaiseEvent ItemChanged(sender)
            ' An edit to AssignedTimeZone or Mode queues time-zone assignment packages. Any
            ' other edit that gets past the filter queues the general input packages.
            If e.PropertyName = "AssignedTimeZone" Or e.PropertyName = "Mode" Then
                _getCommsAssTZPackages = True
            Else
                _getCommsPackages = True
            End If

        End If

    End Sub

    Private Sub RowChanged(sender As Object, e As DataRowChangeEventArgs)
        Dim parentAcu As ACU
        parentAcu = TryCast(parent, ACU)

        If parentAcu IsNot Nothing Then

            ' Only rows that have just been added and already accepted, belong to this panel
            ' and have an ID not already in the list are wrapped. This stops a repopulate from
            ' adding the same input twice.
            If e.Action = DataRowAction.Add AndAlso _
               e.Row.RowState = DataRowState.Unchanged AndAlso _
               Equals(e.Row("Panel_ID"), parentAcu.ID) AndAlso _
               Me.FirstOrDefault(Function(x) Equals(x.ID, e.Row("ID"))) Is Nothing Then
                Dim newItem As New Input(e.Row, parentAcu)
                AddHandler newItem.PropertyChanged, AddressOf ItemWasChanged
                MyBase.Add(newItem)
            End If

        End If

    End Sub

End Class


Public Class IOCBList
    Inherits MTObservableCollection(Of IOCB)

    Private parent As Object
    Private _iocbType As Enums.IOCBType
    Private _CommsIOCBRows As New List(Of DataRow)
    Private _getCommsPackages As Boolean = False
    Private _getCommsAssTZPackages As Boolean = False
    Public Event ItemChanged(sender As Object)

    Protected Friend Sub New(acu As ACU, type As Enums.IOCBType, newIOCBs As IEnumerable(Of IOCB))
        MyBase.New(newIOCBs)
        parent = acu
        _iocbType = type
        _getCommsPackages = True
        _getCommsAssTZPackages = True

        For Each item In Items
            AddHandler item.PropertyChanged, AddressOf ItemWasChanged
        Next

        AddHandler DAL.IOCB.RowChanged, AddressOf RowChanged

    End Sub

    Protected Friend Sub New(panel As Panel, type As Enums.IOCBType)
        MyBase.New(DAL.IOCB.GetIOCBs(panel, type))
        parent = panel
        _iocbType = type

        For Each item In Items
            AddHandler item.PropertyChanged, AddressOf ItemWasChanged
        Next

        AddHandler DAL.IOCB.RowChanged, AddressOf RowChanged

    End Sub

    ' List of deleted IOCBs
    Private deletedItems As New List(Of IOCB)

    Public Overloads Sub Add(item As Object)
        Throw New InvalidOperationException("Cannot add IOCB to an ACU")
    End Sub

    Public Overloads Sub Add(item As IOCB)
        Throw New InvalidOperationException("Cannot add IOCB to an ACU")
    End Sub

    Public Overloads Function Remove(item As IOCB) As Boolean
        Throw New InvalidOperationException("Cannot remove IOCB from an ACU")
    End Function

    Friend Overloads Sub Delete(item As Object)
        Throw New InvalidOperationException("Cannot remove IOCB from an ACU")
    End Sub

    ''' <summary>
    ''' Saves all changes to the DB
    ''' </summary>
    Protected Friend Sub Save(transaction As DbTransaction)

        ' Delete all items in the deleted list
        For Each deletedItem In deletedItems
            deletedItem.Delete()

            deletedItem.Save(transaction)
        Next

        ' Unlike inputs, boards are saved before their packages are built.
        For Each item In Items
            item.Save(transaction)
        Next

        ' 20170503 if the status is disabled stop everything
        If Not Equals(CType(parent, Panel).Status, Enums.PanelStatus.Disabled) Then
            ' KC panels are checked first, so the CA8WLS and CA150WLN exclusion below applies
            ' only to the other panel types.
            If (TryCast(parent, Panel)).PanelType = Enums.PanelType.KC2A OrElse (TryCast(parent, Panel)).PanelType = Enums.PanelType.KC4A OrElse (TryCast(parent, Panel)).PanelType = Enums.PanelType.KC8A Then
                If _getCommsAssTZPackages OrElse _getCommsPackages Then
                    ' Only boards that match this list's own type and were modified produce a
                    ' package.
                    If _iocbType = Enums.IOCBType.Input Then
                        For Each itemModified In Items.Where(Function(i) i.Type = Enums.IOCBType.Input AndAlso i.WasModified)
                            _CommsIOCBRows.Add(Comms.CreateSolusIOCBInputPackageRow(itemModified))
                        Next
                    ElseIf _iocbType = Enums.IOCBType.Output Then
                        For Each itemModified In Items.Where(Function(i) i.Type = Enums.IOCBType.Output AndAlso i.WasModified)
                            _CommsIOCBRows.Add(Comms.CreateSolusIOCBOutputPackageRow(itemModified))
                        Next
                    End If

                End If

            ElseIf TryCast(parent, Panel).PanelType <> Enums.PanelType.CA8WLS AndAlso TryCast(parent, Panel).PanelType <> Enums.PanelType.CA150WLN Then

                If _getCommsAssTZPackages Then
                    _CommsIOCBRows = Comms.CreateAssignTZToIOCBPackageRows(CType(parent, ACU))
                End If
                If _getCommsPackages Then
                    ' Union keeps the time-zone rows from above and appends the timer rows,
                    ' dropping any row reference that appears twice.
                    _CommsIOCBRows = _CommsIOCBRows.Union(Comms.CreateIOCBTimerPackageRow(CType(parent, ACU))).ToList()
                End If
            End If
        End If

        For Each row In _CommsIOCBRows
            DAL.ServerPackage.Add(row)
            DAL.ServerPackage.Save(row, transaction)
        Next

    End Sub

    Friend Sub AcceptChanges()

        ' Accept changes for items in deleted list
        For Each deletedItem In deletedItems
            deletedItem.AcceptChanges()
        Next

        ' Accept changes for items in list
        For Each item In Items
            item.AcceptChanges()
        Next

        deletedItems.Clear()

        For Each row In _CommsIOCBRows
            DAL.ServerPackage.AcceptChanges(row)
        Next

        _CommsIOCBRows.Clear()
        _getCommsPackages = False
        _getCommsAssTZPackages = False

    End Sub

    Public Sub Refresh(Optional keepChanges As Boolean = False, Optional modifiedGuids As List(Of Guid) = Nothing)
        If Not keepChanges Then RejectChanges()

        ' The board type is passed as its integer value so only that type is reloaded.
        DAL.IOCB.Populate(CType(parent, ACU).ID, CInt(_iocbType), keepChanges, modifiedGuids)
    End Sub

    Friend Sub CheckForChanges(maxRowVersion As Long)
        For Each iocbItem In Items
            iocbItem.CheckForChanges(maxRowVersion)
        Next
    End Sub

    Friend Sub DeleteAllItems()
        Dim _AssignedIOCBs As New List(Of DataRow)
        If parent.GetType = GetType(ACU) Then

            For Each iocbItem In Items
                iocbItem.Delete()
                deletedItems.Add(iocbItem)
            Next
            ClearItems()
        Else
            Throw New InvalidOperationException("Cannot remove IOCB from an ACU")
        End If

    End Sub

    Public Shared Function Create(acu As ACU, type As Enums.IOCBType) As IOCBList

        Dim newIOCBs As New List(Of IOCB)
        ' KC2A, KC4A and KC8A panels get 16 boards. Every other panel type gets 64.
        Dim numIOCBs As Integer = 64
        If acu.PanelType = Enums.PanelType.KC2A Or _
            acu.PanelType = Enums.PanelType.KC4A Or _
            acu.PanelType = Enums.PanelType.KC8A Then
            numIOCBs = 16
        End If

        For i = 1 To numIOCBs
            Dim newIOCB As New IOCB(acu, CUInt(i), type)
            newIOCBs.Add(newIOCB)
        Next

        Return New IOCBList(acu, type, newIOCBs)
    End Function

    Public Sub RejectChanges()

        For Each deletedItem In deletedItems
            CType(Me, Collection(Of IOCB)).Add(deletedItem)
        Next
        deletedItems.Clear()
        For Each iocbItem In Items
            iocbItem.RejectChanges()
        Next

        For Each row In _CommsIOCBRows
            DAL.ServerPackage.RejectChanges(row)
        Next

        _CommsIOCBRows.Clear()
        _getCommsPackages = False
        _getCommsAssTZPackages = False

    End Sub

    Private Sub ItemWasChanged(sender As Object, e As PropertyChangedEventArgs)
        If Not e.PropertyName.Contains("Status") And _
           Not e.PropertyName.Contains("ActiveCardCount") And _
           Not e.PropertyName.Contains("InactiveCardCount") AndAlso _
           Not e.PropertyName.Contains("LastRefreshed") AndAlso _
           Not e.PropertyName.Contains("SignalStrength") AndAlso _
           Not e.PropertyName.Contains("LockDownStatus") AndAlso _
           Not e.PropertyName.Contains("NetworkStatus") AndAlso _
           Not e.PropertyName.Contains("Dirty") AndAlso _
           Not e.PropertyName.Contains("SignalStrengthDecibels") AndAlso _
           Not e.PropertyName.Contains("BatteryStatus") AndAlso _
           Not e.PropertyName.Contains("BatteryVoltage") Then
            RaiseEvent ItemChanged(sender)
            ' Only Timer and AssignedTimeZone set a flag. Other edits still raise ItemChanged
            ' but queue no packages on their own.
            If e.PropertyName = "Timer" Then
                _getCommsPackages = True
            ElseIf e.PropertyName = "AssignedTimeZone" Then
                _getCommsAssTZPackages = True
            End If

        End If
    End Sub

    Private Sub RowChanged(sender As Object, e As DataRowChangeEventArgs)

        ' Inputs and outputs share the DAL.IOCB table, so the Type check keeps each list to
        ' its own board type.
        If e.Action = DataRowAction.Add AndAlso _
           e.Row.RowState = DataRowState.Unchanged AndAlso _
            Equals(e.Row("Panel_ID"), CType(parent, Object).ID) AndAlso _
            e.Row("Type") = _iocbType AndAlso _
            Me.FirstOrDefault(Function(x) Equals(x.ID, e.Row("ID"))) Is Nothing Then
            Dim newItem As New IOCB(e.Row, CType(parent, ACU))
            AddHandler newItem.PropertyChanged, AddressOf ItemWasChanged
            MyBase.Add(newItem)
        End If
    End Sub

End Class
