' Wraps one DataRow holding a single reason text, checked by data annotations: required and at
' most 255 characters. Saving is split into parts: PreSave adds the row to a caller's batch list,
' SystemLogging writes the audit record, and SystemLoggingAccept or SystemLoggingReject settles it
' afterwards. Rejecting a reason whose row ends up Detached releases the shared DAL subscription
' and raises LoggingReasonRejectedEvent so an owner can drop the object.
Imports System.ComponentModel
Imports System.ComponentModel.DataAnnotations

Public Class LoggingReason
    Inherits UniqueBase

#Region "Events"

    Friend Delegate Sub LoggingReasonRejectedEventEventHandler(ByVal item As LoggingReason)
    Friend Event LoggingReasonRejectedEvent As LoggingReasonRejectedEventEventHandler

    Protected Shared ReadOnly ReasonEventArgs As New PropertyChangedEventArgs("Reason")

#End Region

#Region "Variables"

    Private _savedSystemTransaction As SystemTransaction = Nothing
    Private _deletedSystemTransaction As SystemTransaction = Nothing
    ''' <summary>
    ''' Built once with MemberName "Reason", so Validator.ValidateProperty checks the attributes on
    ''' the Reason property.
    ''' </summary>
    Private ReasonValidationContext = New ValidationContext(Me) With {.MemberName = "Reason"}

#End Region

#Region "Properties"

    <Required(ErrorMessageResourceType:=GetType(My.Resources.DataValidation), ErrorMessageResourceName:="RequiredReason"),
     StringLength(255, ErrorMessageResourceType:=GetType(My.Resources.DataValidation), ErrorMessageResourceName:="LengthReason")>
    Public Property Reason As String
        Get
            ' A DBNull column reads as an empty string, which ToString treats as having no reason.
            Return _row("Reason").ToString
        End Get
        Set(ByVal value As String)
            ' Throws ValidationException for an empty or over-length value before anything is
            ' recorded, so a rejected value leaves both the row and the history unchanged.
            Validator.ValidateProperty(value, ReasonValidationContext)
            _propertyHistory.Add("Reason", Reason, Me, False, "", True, Nothing)
            _row("Reason") = value
            OnPropertyChanged(ReasonEventArgs)
        End Set
    End Property

    Default Public Overloads Overrides ReadOnly Property Item(ByVal propertyName As String) As String
        Get
            Return MyBase.Item(propertyName)
        End Get
    End Property

    Public Overrides ReadOnly Property WasModified As Boolean
        Get
            Return _row.RowState <> DataRowState.Unchanged
        End Get
    End Property

#End Region

#Region "Constructors"

    Protected Friend Sub New(ByVal row As DataRow)
        MyBase.New(row)
        AddHandler DAL.LoggingReason.ModifiedRowDeletedEvent, AddressOf ModifiedRowDeletedEventHandler
    End Sub

    Protected Friend Sub New()
        MyBase.New(DAL.LoggingReason.Create)
        AddHandler DAL.LoggingReason.ModifiedRowDeletedEvent, AddressOf ModifiedRowDeletedEventHandler
    End Sub

#End Region

#Region "Methods"

    Friend Sub PreSave(ByVal rowsToSave As List(Of DataRow))
        MyBase.PreSave()
        DAL.LoggingReason.Add(_row)

        ' The row joins the batch only when it has pending changes, and only once, even if PreSave
        ' runs twice with the same list.
        If _row.RowState <> DataRowState.Unchanged AndAlso Not rowsToSave.Contains(_row) Then rowsToSave.Add(_row)
    End Sub

    Protected Friend Overrides Sub Delete()
        DAL.LoggingReason.Delete(_row)
    End Sub

    Protected Friend Overrides Sub CheckForChanges(ByVal maxRowVersion As Long)
        If OriginalRowVersion > maxRowVersion Then RaisePropertyChangedEvents()
    End Sub

    Public Overrides Sub RejectChanges()
        If _row.RowState <> DataRowState.Unchanged Then
            MyBase.RejectChanges()
            ' If the row is Detached after the base rejection, the item is dropped rather than
            ' refreshed; otherwise bindings are told to read the restored values again.
            If _row.RowState = DataRowState.Detached Then
                Release()
                RaiseEvent LoggingReasonRejectedEvent(Me)
            Else
                RaisePropertyChangedEvents()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Stops listening to the data layer's shared event. Called for an object that is dropped.
    ''' </summary>
    Friend Sub Release()
        RemoveHandler DAL.LoggingReason.ModifiedRowDeletedEvent, AddressOf ModifiedRowDeletedEventHandler
    End Sub

    Public Function IsAssigned() As Boolean
        Return DAL.LoggingReason.IsAssigned(ID)
    End Function

    Friend Sub SystemLogging(transaction As DbTransaction)
        Dim type As Valvivio.Enums.SystemTransactionType = Nothing

        ' Unlike LoggingFilter, an Added row also counts as Created here.
        If _row.RowState = DataRowState.Detached OrElse _row.RowState = DataRowState.Added Then
            type = Enums.SystemTransactionType.Created
        ElseIf _row.RowState = DataRowState.Deleted Then
            type = Enums.SystemTransactionType.Deleted
        Else
            type = Enums.SystemTransactionType.Updated
        End If

        If _savedSystemTransaction IsNot Nothing Then
            _savedSystemTransaction.RejectChanges()
        End If
        ' A pending deletion record takes priority; otherwise a record is built only when the
        ' history has entries.
        If _deletedSystemTransaction Is Nothing AndAlso _propertyHistory.Count > 0 Then
            _savedSystemTransaction = PropertyHistory.CreateSystemTransaction(type, New List(Of Object) From {Me}, _propertyHistory, Nothing, "", "")
            _savedSystemTransaction.Save(transaction)
        ElseIf _deletedSystemTransaction IsNot Nothing Then
            _deletedSystemTransaction.Save(transaction)
        End If
    End Sub

    Friend Sub SystemLoggingAccept()
        _propertyHistory.Clear()
        ' Deleted or detached objects stop receiving the shared deletion event once their changes
        ' are accepted.
        If _row.RowState = DataRowState.Deleted OrElse _row.RowState = DataRowState.Detached Then Release()
        If _savedSystemTransaction IsNot Nothing Then
            _savedSystemTransaction.AcceptChanges()
            _savedSystemTransaction = Nothing
        End If
        If _deletedSystemTransaction IsNot Nothing Then
            _deletedSystemTransaction.AcceptChanges()
            _deletedSystemTransaction = Nothing
        End If
    End Sub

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

    Public Overrides Function ToString() As String
        If Not String.IsNullOrEmpty(Reason) Then Return Reason
        Return MyBase.ToString
    End Function

    Private Sub ModifiedRowDeletedEventHandler(ByVal row As Data.DataRow)
        ' The event is shared by all instances, so only the one with a matching ID replaces its
        ' row.
        If Equals(row("ID"), Id) Then
            _row.Table.Rows.Remove(_row)
            _row = row
        End If
    End Sub

    Protected Overrides Sub RaisePropertyChangedEvents()
        MyBase.RaisePropertyChangedEvents()

        OnPropertyChanged(ReasonEventArgs)
    End Sub

#End Region

End Class
