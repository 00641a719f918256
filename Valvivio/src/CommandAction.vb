' Wraps one command-action data row that belongs to a parent set of transaction settings, and
' exposes its validated Command text. Each setter validates the value, records the old value in
' the property history, writes the row and raises a change notification, and the PropertyChanged
' handler turns that into the modified flag. Save writes the row and then an audit transaction,
' built either from the recorded history or by Delete. AcceptChanges or RejectChanges must follow
' to commit or undo both and to clear the history. Refresh reloads the rows from the data layer
' and raises change events when the stored row version has moved ahead.
Imports System.ComponentModel
Imports System.ComponentModel.DataAnnotations
Imports System.Collections.Specialized

Public Class CommandAction
  Inherits EventAction

#Region "Constructors"
  ''' <summary>
  ''' Wraps an existing row, so the modified flag starts False, unlike in the new-row constructor.
  ''' </summary>
  Protected Friend Sub New(row As DataRow, parentTransactionSettings As TransactionSettings)
    MyBase.New(row, parentTransactionSettings, Enums.EventActionType.CommandAction)
    AddHandler PropertyChanged, AddressOf PropertyHasChanged
    AddHandler DAL.CommandAction.ModifiedRowDeletedEvent, AddressOf ModifiedRowDeletedEventHandler
  End Sub

  Protected Friend Sub New(parentTransactionSettings As TransactionSettings)
    ' Creates a fresh row with an all-day schedule and marks the action modified, so it counts as
    ' unsaved until AcceptChanges.
    MyBase.New(DAL.CommandAction.Create, parentTransactionSettings, Enums.EventActionType.CommandAction)
    TimeZone = TimeZone.AllDay
    _row("DuringTimeZone") = True
    AddHandler PropertyChanged, AddressOf PropertyHasChanged
    AddHandler DAL.CommandAction.ModifiedRowDeletedEvent, AddressOf ModifiedRowDeletedEventHandler
    _wasModified = True
  End Sub
#End Region

#Region "Properties"
#Region "Property Change Event Arguments"
  Protected Shared ReadOnly CommandEventArgs As New PropertyChangedEventArgs("Command")
#End Region

#Region "Value Data Annotations Validation Contexts"
  ''' <summary>
  ''' Names the Command member so Validator.ValidateProperty applies the Required and StringLength
  ''' attributes declared on that property.
  ''' </summary>
  Private CommandValidationContext = New ValidationContext(Me) With {.MemberName = "Command"}
#End Region

#Region "Values"
  <Required(ErrorMessageResourceName:="RequiredCommand", ErrorMessageResourceType:=GetType(My.Resources.DataValidation))>
  <StringLength(255, ErrorMessageResourceName:="LengthCommand", ErrorMessageResourceType:=GetType(My.Resources.DataValidation))>
  Public Property Command As String
    Get
      Return _row("Command").ToString
    End Get
    Set(value As String)
      ' Throws a ValidationException for an empty value or one over 255 characters before anything
      ' is recorded, so a rejected value leaves both the row and the history unchanged.
      Validator.ValidateProperty(value, CommandValidationContext)
      ' Records the value held before the write, read through the getter.
      _propertyHistory.Add("Command", Command, Me)
      _row("Command") = value
      OnPropertyChanged(CommandEventArgs)
    End Set
  End Property
#End Region

  Default Public Overrides ReadOnly Property Item(propertyName As String) As String
    Get
      Return MyBase.Item(propertyName)
    End Get
  End Property

  Friend Event CommandActionRejectedEvent(sender As CommandAction)

  Private _wasModified As Boolean
  Public Overrides ReadOnly Property WasModified As Boolean
    Get
      Return _wasModified
    End Get
  End Property

  Protected ModifiedRowDeleted As Boolean
#End Region

#Region "Methods"
  Friend Overrides Sub Save(transaction As DbTransaction)
    Dim systemTransactionType As Enums.SystemTransactionType = Nothing
    ' The audit type comes from the row state before saving: a detached row gives Created, a
    ' deleted one gives Deleted, and any other state gives Updated.
    If _row.RowState = DataRowState.Detached Then
      systemTransactionType = Enums.SystemTransactionType.Created
    ElseIf _row.RowState = DataRowState.Deleted Then
      systemTransactionType = Enums.SystemTransactionType.Deleted
    Else
      systemTransactionType = Enums.SystemTransactionType.Updated
    End If

    If _row.RowState <> DataRowState.Deleted Then
      DAL.CommandAction.Add(_row)
    End If
    DAL.CommandAction.Save(_row, transaction)

    ' A delete entry prepared by Delete takes precedence; otherwise an audit transaction is
    ' written only when at least one property was changed.
    If _deletedSystemTransaction Is Nothing AndAlso _propertyHistory.Count > 0 Then
      _savedSystemTransaction = PropertyHistory.CreateSystemTransaction(systemTransactionType, New List(Of Object) From {Me}, _propertyHistory, Parent.Parent, , Parent.Name)
      _savedSystemTransaction.Save(transaction)
    ElseIf _deletedSystemTransaction IsNot Nothing Then
      _deletedSystemTransaction.Save(transaction)
    End If
  End Sub

  Private _savedSystemTransaction As SystemTransaction = Nothing
  Private _deletedSystemTransaction As SystemTransaction = Nothing
  Protected Friend Overrides Sub Delete()
    ' The entry is built once, so a second Delete reuses the first one; its text captures the
    ' command and the schedule name before the row is removed.
    If _deletedSystemTransaction Is Nothing Then
      Dim historyText As New Text.StringBuilder
      historyText.Append("Command: " & Command & System.Environment.NewLine)
      historyText.AppendLine("Schedule: " & TimeZone.Name & System.Environment.NewLine)
      _deletedSystemTransaction = PropertyHistory.CreateSystemTransaction(Enums.SystemTransactionType.Deleted, New List(Of Object) From {Me}, Nothing, Parent.Parent, historyText.ToString, Parent.Name)
    End If
    DAL.CommandAction.Delete(_row)
  End Sub

  Friend Sub AcceptChanges()
    _row.AcceptChanges()
    ' Accepting a deleted row detaches it, so the instance stops listening for replacement rows.
    If _row.RowState = DataRowState.Detached Then
      RemoveHandler DAL.CommandAction.ModifiedRowDeletedEvent, AddressOf ModifiedRowDeletedEventHandler
    End If

    _propertyHistory.Clear()
    If _savedSystemTransaction IsNot Nothing Then
      _savedSystemTransaction.AcceptChanges()
      _savedSystemTransaction = Nothing
    End If
    If _deletedSystemTransaction IsNot Nothing Then
      _deletedSystemTransaction.AcceptChanges()
      _deletedSystemTransaction = Nothing
    End If
    _wasModified = False
  End Sub

  Friend Overloads Sub Refresh(Optional keepChanges As Boolean = False, Optional ByVal modifiedIDs As List(Of Guid) = Nothing)
    Dim previousWasModified As Boolean = _wasModified
    ' Read before repopulating so that CheckForChanges can tell whether the reloaded row is newer
    ' than anything known beforehand.
    Dim previousMaxRowVersion As Long = DAL.CommandAction.GetMaxRowVersion(DirectCast(Parent, TransactionSettings).ID)
    ' With keepChanges, an edited action adds its own ID to the modified list handed to Populate,
    ' creating the list when none was passed.
    If keepChanges And WasModified Then
      If modifiedIDs Is Nothing Then
        modifiedIDs = New List(Of Guid)
        modifiedIDs.Add(ID)
      ElseIf Not modifiedIDs.Contains(ID) Then
        modifiedIDs.Add(ID)
      End If
    End If
    DAL.JoinTransactionSettingsCommandActions.Populate(DirectCast(Parent, TransactionSettings).ID, keepChanges)
    DAL.CommandAction.Populate(DirectCast(Parent, TransactionSettings).ID, keepChanges, modifiedIDs)
    ' Raised change events run PropertyHasChanged and set the modified flag, so the flag is reset
    ' afterwards: kept as before with keepChanges, cleared otherwise.
    CheckForChanges(previousMaxRowVersion)
    If keepChanges Then
      _wasModified = previousWasModified
    Else
      _wasModified = False
    End If
  End Sub

  Protected Friend Overrides Sub CheckForChanges(maxRowVersion As Long)
    ' Example: if the highest version before the refresh was 40 and this row now carries 42, every
    ' property raises a change; at 40 or below nothing is raised.
    If OriginalRowVersion > maxRowVersion Then RaisePropertyChangedEvents()
  End Sub

  Public Overrides Sub RejectChanges()
    ' A detached row has nothing to restore, so the rejected event is raised for the owner to drop
    ' the action; the same happens when the base rejection leaves the row detached.
    If _row.RowState = DataRowState.Detached Then
      RemoveHandler DAL.CommandAction.ModifiedRowDeletedEvent, AddressOf ModifiedRowDeletedEventHandler
      RaiseEvent CommandActionRejectedEvent(Me)
    Else
      MyBase.RejectChanges()
      If _row.RowState = DataRowState.Detached Then
        RemoveHandler DAL.CommandAction.ModifiedRowDeletedEvent, AddressOf ModifiedRowDeletedEventHandler
        RaiseEvent CommandActionRejectedEvent(Me)
      Else
        RaisePropertyChangedEvents()
      End If
    End If

    _propertyHistory.Clear()
    If _savedSystemTransaction IsNot Nothing Then
      _savedSystemTransaction.RejectChanges()
      _savedSystemTransaction = Nothing
    End If
    If _deletedSystemTransaction IsNot Nothing Then
      _deletedSystemTransaction.RejectChanges()
      _deletedSystemTransaction = Nothing
    End If
    _wasModified = False
  End Sub

  ''' <summary>
  ''' When the data layer supplies a row with the same ID, the old row is removed from its table and
  ''' this instance switches to the supplied one.
  ''' </summary>
  Private Sub ModifiedRowDeletedEventHandler(row As DataRow)
    If Object.Equals(row("ID"), ID) Then
      _row.Table.Rows.Remove(_row)
      _row = row
    End If
  End Sub

  Protected Overrides Sub RaisePropertyChangedEvents()
    MyBase.RaisePropertyChangedEvents()
    OnPropertyChanged(CommandEventArgs)
  End Sub

  Private Sub PropertyHasChanged(sender As Object, e As System.ComponentModel.PropertyChangedEventArgs)
    ' LastRefreshed changes come from refreshing, not editing, so they do not mark the action
    ' modified.
    If e.PropertyName <> "LastRefreshed" Then _wasModified = True
  End Sub
  Private Sub ItemHasChanged(sender As Object)
    _wasModified = True
  End Sub
  Private Sub CollectionHasChanged(sender As Object, e As System.Collections.Specialized.NotifyCollectionChangedEventArgs)
    _wasModified = True
  End Sub
#End Region
End Class
