Imports System.ComponentModel

''' <summary>
''' A device and transaction type that an event setting applies to (table DeviceTransaction).
''' </summary>
Public Class DeviceTransaction
    Inherits UniqueBase

    ''' <summary>Raised when a new device transaction is rejected, so its list drops it.</summary>
    Friend Event DeviceTransactionRejected(ByVal sender As DeviceTransaction)

    Private _device As Device
    Private _savedSystemTransaction As SystemTransaction

    Protected Friend Sub New(ByVal row As DataRow, ByVal parent As TransactionSettings)
        MyBase.New(row, parent)
    End Sub

    ''' <summary>A new device transaction of the event setting.</summary>
    Protected Friend Sub New(ByVal device As Device, ByVal transactionType As [Enum], ByVal parent As TransactionSettings)
        MyBase.New(DAL.DeviceTransaction.Create(parent.ID, device.ID, transactionType), parent)
        _device = device
        Dim deviceType As Enums.DeviceType
        If [Enum].TryParse(device.GetType.Name, deviceType) Then _row("DeviceType") = CInt(deviceType)
        Dim deviceParent = TryCast(device.Parent, Base)
        If deviceParent IsNot Nothing Then _row("Parent_ID") = deviceParent.ID
    End Sub

    Private Function Value(column As String) As Object
        Dim v = _row(column, If(_row.RowState = DataRowState.Deleted, DataRowVersion.Original, DataRowVersion.Default))
        Return If(IsDBNull(v), Nothing, v)
    End Function

    ''' <summary>The device, found among the devices of the event setting's site.</summary>
    Public ReadOnly Property Device As Device
        Get
            If _device Is Nothing Then
                Dim site = TryCast(CType(Parent, TransactionSettings).Parent, Site)
                Dim deviceID = Value("Device_ID")
                If site IsNot Nothing Then
                    _device = SiteDevices(site).FirstOrDefault(Function(d) Object.Equals(d.ID, deviceID))
                End If
            End If
            Return _device
        End Get
    End Property

    Private Shared Iterator Function SiteDevices(site As Site) As IEnumerable(Of Device)
        For Each p As Panel In site.Panels
            Yield p
            Dim acu = TryCast(p, ACU)
            If acu IsNot Nothing Then
                For Each d In acu.Doors : Yield d : Next
                For Each r In acu.Readers : Yield r : Next
                If acu.Inputs IsNot Nothing Then
                    For Each i In acu.Inputs : Yield i : Next
                End If
                If acu.AuxiliaryOutputs IsNot Nothing Then
                    For Each o In acu.AuxiliaryOutputs : Yield o : Next
                End If
            End If
        Next
    End Function

    ''' <summary>
    ''' The transaction type, as a member of the transaction enum of the row's device type (ACU and
    ''' ECU both use PanelTransactions), so it compares equal to the enum value it was created from.
    ''' A device type without a transaction enum gives Nothing.
    ''' </summary>
    Public ReadOnly Property TransactionType As [Enum]
        Get
            Dim enumType As Type = Nothing
            Select Case CType(CInt(If(Value("DeviceType"), -1)), Enums.DeviceType)
                Case Enums.DeviceType.ACU, Enums.DeviceType.ECU : enumType = GetType(Enums.PanelTransactions)
                Case Enums.DeviceType.Door : enumType = GetType(Enums.DoorTransactions)
                Case Enums.DeviceType.Reader : enumType = GetType(Enums.ReaderAndKeypadTransactions)
                Case Enums.DeviceType.AuxiliaryOutput : enumType = GetType(Enums.OutputTransactions)
                Case Enums.DeviceType.Input : enumType = GetType(Enums.InputTransactions)
                Case Enums.DeviceType.IOCBInput : enumType = GetType(Enums.IOCBInputTransactions)
                Case Enums.DeviceType.IOCBOutput : enumType = GetType(Enums.IOCBOutputTransactions)
                Case Enums.DeviceType.Floor : enumType = GetType(Enums.FloorTransactions)
                Case Enums.DeviceType.ICU : enumType = GetType(Enums.IntrusionPanelTransactions)
                Case Enums.DeviceType.IntrusionPartition : enumType = GetType(Enums.IntrusionPartitionTransactions)
                Case Enums.DeviceType.IntrusionZone : enumType = GetType(Enums.IntrusionZoneTransactions)
                Case Enums.DeviceType.IntrusionArea : enumType = GetType(Enums.IntrusionAreaTransactions)
                Case Enums.DeviceType.EPlexDoor : enumType = GetType(Enums.EPlexTransactions)
                Case Enums.DeviceType.BestDoor : enumType = GetType(Enums.BestTransactions)
            End Select
            If enumType Is Nothing Then Return Nothing
            Return CType([Enum].ToObject(enumType, CInt(If(Value("TransactionType"), 0))), [Enum])
        End Get
    End Property

    ''' <summary>
    ''' The name of the event setting that already uses this device and transaction type; empty
    ''' when none does.
    ''' </summary>
    Public Shared Function CheckIfDeviceTransactionExists(ByVal device As Device, ByVal transactionType As [Enum]) As String
        Dim settingsID = DAL.DeviceTransaction.CheckIfDeviceTransactionExists(device, transactionType)
        If settingsID = Guid.Empty Then Return String.Empty
        Dim name As String = Nothing
        For Each s As Site In CType(Threading.Thread.CurrentPrincipal, ValvivioPrincipal).Sites
            Dim settings = s.TransactionSettings.FirstOrDefault(Function(t) t.ID = settingsID)
            If settings IsNot Nothing Then name = settings.Name : Exit For
        Next
        Return If(name, settingsID.ToString)
    End Function

    Public Overrides ReadOnly Property WasModified As Boolean
        Get
            Return _row.RowState <> DataRowState.Unchanged
        End Get
    End Property

    ''' <summary>Adds the row to those the list saves.</summary>
    Friend Overloads Sub PreSave(ByVal rowsToSave As List(Of DataRow))
        MyBase.PreSave()
        If _row.RowState = DataRowState.Detached Then DAL.DeviceTransaction.Add(_row)
        If Not rowsToSave.Contains(_row) Then rowsToSave.Add(_row)
    End Sub

    Protected Friend Overrides Sub Delete()
        DAL.DeviceTransaction.Delete(_row)
    End Sub

    ''' <summary>Marks the row deleted and adds it to those the list saves.</summary>
    Friend Overloads Sub Delete(ByVal rowsToSave As List(Of DataRow))
        Delete()
        If _row.RowState = DataRowState.Detached Then
            rowsToSave.Remove(_row)
        ElseIf Not rowsToSave.Contains(_row) Then
            rowsToSave.Add(_row)
        End If
    End Sub

    Friend Sub SystemLoggingSave(ByVal transaction As DbTransaction)
        If _row.RowState = DataRowState.Unchanged Then Return
        Dim type = If(_row.RowState = DataRowState.Deleted, Enums.SystemTransactionType.Removed, Enums.SystemTransactionType.Added)
        Dim deviceName = If(Device Is Nothing, String.Empty, Device.ToString)
        _savedSystemTransaction = PropertyHistory.CreateSystemTransaction(type, New List(Of Object)({Me}), Nothing, TryCast(CType(Parent, TransactionSettings).Parent, Site), deviceName, CType(Parent, TransactionSettings).Name)
        _savedSystemTransaction.Save(transaction)
    End Sub

    Friend Sub SystemLoggingAccept()
        If _savedSystemTransaction IsNot Nothing Then _savedSystemTransaction.AcceptChanges()
        _savedSystemTransaction = Nothing
    End Sub

    Friend Sub SystemLoggingReject()
        If _savedSystemTransaction IsNot Nothing Then _savedSystemTransaction.RejectChanges()
        _savedSystemTransaction = Nothing
    End Sub

    Public Overrides Sub RejectChanges()
        Dim wasNew = _row.RowState = DataRowState.Added OrElse _row.RowState = DataRowState.Detached
        MyBase.RejectChanges()
        If wasNew Then RaiseEvent DeviceTransactionRejected(Me)
    End Sub

    Protected Friend Overrides Sub CheckForChanges(ByVal maxRowVersion As Long)
        If OriginalRowVersion > maxRowVersion Then
            _device = Nothing
            RaisePropertyChangedEvents()
        End If
    End Sub

End Class
