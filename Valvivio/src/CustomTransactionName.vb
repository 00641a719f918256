' Wraps one data row that gives a custom display name to a pair of device type and transaction
' type, and links edits of that row to system-log entries. The Name setter validates the value,
' records the old value in the property history, writes the row and raises a change notification.
' TransactionType reads the stored number back as the enum type that belongs to DeviceType.
' PreSave and Delete pass the row to the data layer. Within a database transaction,
' SystemLoggingSave writes the log entry, and SystemLoggingAccept or SystemLoggingReject must
' follow to finish or roll it back and clear the history.
Imports System.ComponentModel
Imports System.ComponentModel.DataAnnotations
Imports Valvivio.DAL
Imports Valvivio.Enums

Public Class CustomTransactionName
    Inherits UniqueBase
#Region "Fields"
    ''' <summary>
    ''' One shared event-args instance is reused for every Name notification, so no new object is
    ''' made on each change.
    ''' </summary>
    Protected Shared ReadOnly NameEventArgs As New PropertyChangedEventArgs(NameOf(Name))

    Private _savedSystemTransaction As SystemTransaction = Nothing
    Private _deletedSystemTransaction As SystemTransaction = Nothing

    ''' <summary>
    ''' Points validation at the Name member, so ValidateProperty checks the Required and
    ''' StringLength(50) attributes on that property.
    ''' </summary>
    Private NameValidationContext = New ValidationContext(Me, Nothing, Nothing) With {.MemberName = NameOf(Name)}
#End Region

#Region "Properties"
    Public ReadOnly Property DeviceType As DeviceType
        Get
            ' The stored integer is converted implicitly to the DeviceType enum.
            Return CInt(_row("DeviceType"))
        End Get
    End Property

    <Required(ErrorMessageResourceName:="RequiredName", ErrorMessageResourceType:=GetType(My.Resources.DataValidation))>
    <StringLength(50, ErrorMessageResourceName:="LengthName", ErrorMessageResourceType:=GetType(My.Resources.DataValidation))>
    Public Property Name As String
        Get
            Return _row("Name").ToString
        End Get
        Set
            ' Validation runs first and throws ValidationException on an empty or over-long name,
            ' so a rejected value leaves both the history and the row unchanged.
            Validator.ValidateProperty(Value, NameValidationContext)
            ' Reading Name here captures the old value before the row is overwritten.
            _propertyHistory.Add("Name", Name, Me)
            _row("Name") = Value
            OnPropertyChanged(NameEventArgs)
        End Set
    End Property

    ''' <summary>
    ''' The raw column value is typed by DeviceType, so enum-resource lookups resolve the right
    ''' name; for example, a Door row gives a DoorTransactions value. ACU and ECU both map to
    ''' PanelTransactions.
    ''' </summary>
    Public ReadOnly Property TransactionType As [Enum]
        Get
            Select Case DeviceType
                Case Valvivio.Enums.DeviceType.ACU
                    Return CType(_row("TransactionType"), PanelTransactions)
                Case Valvivio.Enums.DeviceType.Door
                    Return CType(_row("TransactionType"), Enums.DoorTransactions)
                Case Valvivio.Enums.DeviceType.Reader
                    Return CType(_row("TransactionType"), Enums.ReaderAndKeypadTransactions)
                Case Valvivio.Enums.DeviceType.AuxiliaryOutput
                    Return CType(_row("TransactionType"), Enums.OutputTransactions)
                Case Valvivio.Enums.DeviceType.Input
                    Return CType(_row("TransactionType"), Enums.InputTransactions)
                Case Valvivio.Enums.DeviceType.IOCBInput
                    Return CType(_row("TransactionType"), Enums.IOCBInputTransactions)
                Case Valvivio.Enums.DeviceType.IOCBOutput
                    Return CType(_row("TransactionType"), Enums.IOCBOutputTransactions)
                Case Valvivio.Enums.DeviceType.ECU
                    Return CType(_row("TransactionType"), Enums.PanelTransactions)
                Case Valvivio.Enums.DeviceType.Floor
                    Return CType(_row("TransactionType"), Enums.FloorTransactions)
                Case Valvivio.Enums.DeviceType.ICU
                    Return CType(_row("TransactionType"), IntrusionPanelTransactions)
                Case Valvivio.Enums.DeviceType.IntrusionPartition
                    Return CType(_row("TransactionType"), IntrusionPartitionTransactions)
                Case Valvivio.Enums.DeviceType.IntrusionZone
                    Return CType(_row("TransactionType"), IntrusionZoneTransactions)
                Case Valvivio.Enums.DeviceType.IntrusionArea
                    Return CType(_row("TransactionType"), IntrusionAreaTransactions)
                Case Valvivio.Enums.DeviceType.EPlexDoor
                    Return CType(_row("TransactionType"), EPlexTransactions)
                Case Valvivio.Enums.DeviceType.BestDoor
                    Return CType(_row("TransactionType"), BestTransactions)
                Case Else
                    Return _row("TransactionType")
            End Select
        End Get
    End Property

    Default Public Overrides ReadOnly Property Item(propertyName As String) As String
        Get
            Return MyBase.Item(propertyName)
        End Get
    End Property

    Public Overrides ReadOnly Property WasModified As Boolean
        Get
            ' Added, Modified, Deleted and Detached rows all count as modified.
            Return _row.RowState <> DataRowState.Unchanged
        End Get
    End Property
#End Region

#Region "Events"
    Friend Event CustomTransactionNameRejectedEvent(item As CustomTransactionName)
#End Region

#Region "Constructors"
    Protected Friend Sub New(row As DataRow)
        MyBase.New(row)
        ' The event is shared by all instances, so each handler checks the ID before acting.
        AddHandler DAL.CustomTransactionName.ModifiedRowDeletedEvent, AddressOf ModifiedRowDeletedEventHandler
    End Sub

    Protected Friend Sub New()
        MyBase.New(DAL.CustomTransactionName.Create())
        AddHandler DAL.CustomTransactionName.ModifiedRowDeletedEvent, AddressOf ModifiedRowDeletedEventHandler
    End Sub

    ''' <summary>
    ''' Only the device and transaction type are set here; Name stays empty until the caller assigns
    ''' it.
    ''' </summary>
    Public Sub New(deviceType As DeviceType, transactionType As [Enum])
        MyBase.New(DAL.CustomTransactionName.Create())
        _row("DeviceType") = deviceType
        _row("TransactionType") = transactionType
        AddHandler DAL.CustomTransactionName.ModifiedRowDeletedEvent, AddressOf ModifiedRowDeletedEventHandler
    End Sub
#End Region

#Region "Methods"
    ''' <summary>
    ''' Registers the row with the data layer, then adds it to the caller's batch only when it has
    ''' changes; the Contains check keeps repeated calls from adding it twice.
    ''' </summary>
    Public Sub PreSave(rowsToSave As List(Of DataRow))
        MyBase.PreSave()
        DAL.CustomTransactionName.Add(_row)

        If _row.RowState <> DataRowState.Unchanged AndAlso rowsToSave.Contains(_row) = False Then rowsToSave.Add(_row)
    End Sub

    Protected Friend Overrides Sub Delete()
        DAL.CustomTransactionName.Delete(_row)
    End Sub

    Protected Friend Overrides Sub CheckForChanges(maxRowVersion As Long)
        ' A row whose original version is newer than the highest version seen before the reload
        ' was changed elsewhere, so bindings are told to reread every property.
        If OriginalRowVersion > maxRowVersion Then RaisePropertyChangedEvents()
    End Sub

    Public Overrides Sub RejectChanges()
        ' An unchanged row has nothing to undo, so no notifications are raised.
        If _row.RowState = DataRowState.Unchanged Then Exit Sub
        MyBase.RejectChanges()
        ' Rejecting an added row detaches it, so the owner is told to drop this object; for other
        ' rows the restored values are announced instead.
        If _row.RowState = DataRowState.Detached Then
            RaiseEvent CustomTransactionNameRejectedEvent(Me)
        Else
            RaisePropertyChangedEvents()
        End If
    End Sub

    ''' <summary>
    ''' Delegates to the data layer and returns its string result unchanged.
    ''' </summary>
    Public Shared Function CustomNameExists(deviceType As DeviceType, transactionType As [Enum]) As String
        Return DAL.CustomTransactionName.CustomNameExists(deviceType, transactionType)
    End Function
#End Region

#Region "ToString"
    Public Overrides Function ToString() As String
        ' With no name set, the base representation is shown instead of an empty string.
        If String.IsNullOrEmpty(Name) Then
            Return MyBase.ToString()
        Else
            Return Name
        End If
    End Function
#End Region


#Region "System Transactions"
    ''' <summary>
    ''' Picks the log type from the row state before saving: Detached gives Created, Deleted gives
    ''' Deleted, and any other state gives Updated.
    ''' </summary>
    Friend Sub SystemLoggingSave(transaction As DbTransaction)
        Dim tt = New SystemTransactionType
        If _row.RowState = DataRowState.Detached Then
            tt = SystemTransactionType.Created
        ElseIf _row.RowState = DataRowState.Deleted Then
            tt = SystemTransactionType.Deleted
        Else
            tt = SystemTransactionType.Updated
        End If

        ' A log entry left from an earlier attempt is rolled back first, so a retried save does
        ' not keep a stale entry.
        If _savedSystemTransaction IsNot Nothing Then
            _savedSystemTransaction.RejectChanges()
        End If

        ' Nothing is logged when no property was edited.
        If _deletedSystemTransaction Is Nothing AndAlso _propertyHistory.Count > 0 Then
            ' A new row is logged as a text summary of name, device and transaction; an existing
            ' row is logged from its property history.
            If IsNew() Then
                Dim sb As New System.Text.StringBuilder
                sb.Append($"Name: {Name}{Environment.NewLine}")
                sb.AppendLine($"Device: {Utils.GetEnumResource(DeviceType)}")
                sb.AppendLine($"Transaction: {Utils.GetEnumResource(TransactionType)}{Environment.NewLine}")
                _savedSystemTransaction = PropertyHistory.CreateSystemTransaction(tt, New List(Of Object)({Me}), Nothing, Nothing, sb.ToString, "")
            Else
                _savedSystemTransaction = PropertyHistory.CreateSystemTransaction(tt, New List(Of Object)({Me}), _propertyHistory, Nothing, "", "")
            End If
            _savedSystemTransaction.Save(transaction)
        ElseIf _deletedSystemTransaction IsNot Nothing Then
            _deletedSystemTransaction.Save(transaction)
        End If
    End Sub

    ''' <summary>
    ''' Call after the database transaction commits; it clears the edit history and finishes and
    ''' releases any pending log entries.
    ''' </summary>
    Friend Sub SystemLoggingAccept()
        _propertyHistory.Clear()
        If _savedSystemTransaction IsNot Nothing Then
            _savedSystemTransaction.AcceptChanges()
            _savedSystemTransaction = Nothing
        End If

        If _deletedSystemTransaction IsNot Nothing Then
            _deletedSystemTransaction.AcceptChanges()
            _deletedSystemTransaction = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Call after a rollback; it discards pending log entries so the next save starts fresh.
    ''' </summary>
    Friend Sub SystemLoggingReject()
        _propertyHistory.Clear()
        If _savedSystemTransaction IsNot Nothing Then
            _savedSystemTransaction.RejectChanges()
            _savedSystemTransaction = Nothing
        End If

        If _deletedSystemTransaction IsNot Nothing Then
            _deletedSystemTransaction.RejectChanges()
            _deletedSystemTransaction = Nothing
        End If
    End Sub
#End Region

    ''' <summary>
    ''' When the data layer replaces a deleted row that has this ID, the old row is taken out of its
    ''' table and the wrapper adopts the new one.
    ''' </summary>
    Private Sub ModifiedRowDeletedEventHandler(row As DataRow)
        If Object.Equals(row("ID"), ID) Then
            _row.Table.Rows.Remove(_row)
            _row = row
        End If
    End Sub

    ''' <summary>
    ''' Adds Name to the notifications the base class raises.
    ''' </summary>
    Protected Overrides Sub RaisePropertyChangedEvents()
        MyBase.RaisePropertyChangedEvents()
        OnPropertyChanged(NameEventArgs)
    End Sub
End Class
