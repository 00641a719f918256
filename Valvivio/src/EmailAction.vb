' Wraps one email-action data row that belongs to a parent set of transaction settings: the
' validated address list, the send-picture flag and a lazily loaded list of linked people. Each
' setter validates the value, records the old value in the property history, writes the row and
' raises a change notification that sets the modified flag; changes in the people list set it too.
' Once the people list is loaded, Save, Delete, AcceptChanges, RejectChanges and CheckForChanges
' all pass on to it. Refresh reloads the rows, then the people, and then compares row versions.
Imports System.ComponentModel
Imports System.ComponentModel.DataAnnotations
Imports System.Collections.Specialized

Public Class EmailAction
  Inherits EventAction

#Region "Constructors"
  ''' <summary>
  ''' Wraps an existing row, so the modified flag starts False.
  ''' </summary>
  Protected Friend Sub New(row As DataRow, parentTransactionSettings As TransactionSettings)
    MyBase.New(row, parentTransactionSettings, Enums.EventActionType.EmailAction)
    AddHandler PropertyChanged, AddressOf PropertyHasChanged
    AddHandler DAL.ViewFilter.ModifiedRowDeletedEvent, AddressOf ModifiedRowDeletedEventHandler
  End Sub

  Protected Friend Sub New(parentTransactionSettings As TransactionSettings)
    ' Creates a fresh row with an all-day schedule and no picture, marked modified so it counts as
    ' unsaved until AcceptChanges.
    MyBase.New(DAL.EmailAction.Create, parentTransactionSettings, Enums.EventActionType.EmailAction)
    TimeZone = TimeZone.AllDay
    _row("DuringTimeZone") = True
    _row("SendPicture") = False
    AddHandler PropertyChanged, AddressOf PropertyHasChanged
    AddHandler DAL.ViewFilter.ModifiedRowDeletedEvent, AddressOf ModifiedRowDeletedEventHandler
    _wasModified = True
  End Sub
#End Region

#Region "Properties"
#Region "Property Change Event Arguments"
  Protected Shared ReadOnly EmailsEventArgs As New PropertyChangedEventArgs("Emails")
  Protected Shared ReadOnly SendPictureEventArgs As New PropertyChangedEventArgs("SendPicture")
#End Region

#Region "Value Data Annotations Validation Contexts"
  ''' <summary>
  ''' Each context names its member so Validator.ValidateProperty finds the attributes declared on
  ''' that property.
  ''' </summary>
  Private EmailsValidationContext = New ValidationContext(Me) With {.MemberName = "Emails"}
  Private SendPictureValidationContext = New ValidationContext(Me) With {.MemberName = "SendPicture"}
#End Region

#Region "Values"
  <Required(ErrorMessageResourceName:="RequiredEmail", ErrorMessageResourceType:=GetType(My.Resources.DataValidation))>
  Public Property Emails As String
    Get
      Return _row("Email").ToString
    End Get
    Set(value As String)
      ' The Required check runs first, then the address-list check; either failure throws before
      ' the history or the row is touched, so the row keeps its old value.
      Validator.ValidateProperty(value, EmailsValidationContext)
      If Not Utils.ValidateEmailAddresses(value) Then Throw New ValidationException(Utils.GetResource("ProvideValidEmails"))
      ' History records the old value under the name Emails, while the row column is Email.
      _propertyHistory.Add("Emails", Emails, Me)
      _row("Email") = value
      OnPropertyChanged(EmailsEventArgs)
    End Set
  End Property

  <Required(ErrorMessageResourceName:="RequiredSendPicture", ErrorMessageResourceType:=GetType(My.Resources.DataValidation))>
  Public Property SendPicture As Boolean
    Get
      Return _row("SendPicture")
    End Get
    Set(value As Boolean)
      ' A Boolean value is never Nothing, so the Required check here cannot fail.
      Validator.ValidateProperty(value, SendPictureValidationContext)
      _propertyHistory.Add("SendPicture", SendPicture, Me)
      _row("SendPicture") = value
      OnPropertyChanged(SendPictureEventArgs)
    End Set
  End Property
#End Region

#Region "Composite Children"
  Private _people As EmailActionPeopleList
  Public ReadOnly Property People As EmailActionPeopleList
    Get
      ' Created on first access and wired so that any item or collection change marks the action
      ' modified; until then the field is Nothing and the methods below skip the people entirely.
      If _people Is Nothing Then
        _people = New EmailActionPeopleList(Me)
        AddHandler _people.CollectionChanged, AddressOf CollectionHasChanged
        AddHandler _people.ItemChanged, AddressOf ItemHasChanged
      End If
      Return _people
    End Get
  End Property
#End Region

  Default Public Overrides ReadOnly Property Item(propertyName As String) As String
    Get
      Return MyBase.Item(propertyName)
    End Get
  End Property

  Private _wasModified As Boolean
  Public Overrides ReadOnly Property WasModified As Boolean
    Get
      Return _wasModified
    End Get
  End Property

  Friend Event EmailActionRejectedEvent(sender As EmailAction)
  Public Event ItemChanged(sender As EmailAction)

  Private _changedPeople As List(Of Guid)
  Public ReadOnly Property changedPeople As List(Of Guid)
    Get
      ' Created on first read; RefreshChildren fills it and hands it to the people list's Refresh.
      If _changedPeople Is Nothing Then _changedPeople = New List(Of Guid)
      Return _changedPeople
    End Get
  End Property

  Protected ModifiedRowDeleted As Boolean
#End Region

#Region "Methods"
  Friend Overrides Sub Save(transaction As DbTransaction)
    Dim systemTransactionType As Enums.SystemTransactionType = Nothing
    ' The audit type comes from the row state before saving: detached gives Created, deleted gives
    ' Deleted, anything else gives Updated.
    If _row.RowState = DataRowState.Detached Then
      systemTransactionType = Enums.SystemTransactionType.Created
    ElseIf _row.RowState = DataRowState.Deleted Then
      systemTransactionType = Enums.SystemTransactionType.Deleted
    Else
      systemTransactionType = Enums.SystemTransactionType.Updated
    End If

    ' A kept action row is written before its people, and a deleted one only after its people have
    ' been saved.
    If _row.RowState <> DataRowState.Deleted Then
      DAL.EmailAction.Add(_row)
      DAL.EmailAction.Save(_row, transaction)
      If _people IsNot Nothing Then _people.Save(transaction)
    Else
      If _people IsNot Nothing Then _people.Save(transaction)
      DAL.EmailAction.Save(_row, transaction)
    End If

    ' A delete entry prepared by Delete takes precedence; otherwise an audit transaction is
    ' written only when some property was changed.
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
    ' The entry is built once, so a second Delete reuses it; the text captures the addresses and
    ' the schedule name before the row goes.
    If _deletedSystemTransaction Is Nothing Then
      Dim historyText As New Text.StringBuilder
      historyText.Append("Email(s): " & Emails & System.Environment.NewLine)
      historyText.AppendLine("Schedule: " & TimeZone.Name & System.Environment.NewLine)
      _deletedSystemTransaction = PropertyHistory.CreateSystemTransaction(Enums.SystemTransactionType.Deleted, New List(Of Object) From {Me}, Nothing, Parent.Parent, historyText.ToString, Parent.Name)
    End If
    ' People are deleted together with the action, before its row.
    If _people IsNot Nothing Then _people.Delete()
    DAL.EmailAction.Delete(_row)
  End Sub

  Friend Sub AcceptChanges()
    _row.AcceptChanges()
    ' Accepting a deleted row detaches it, so the handler is removed.
    If _row.RowState = DataRowState.Detached Then
      RemoveHandler DAL.ViewFilter.ModifiedRowDeletedEvent, AddressOf ModifiedRowDeletedEventHandler
    End If
    If _people IsNot Nothing Then _people.AcceptChanges()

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
    ' Read before repopulating so that CheckForChanges can compare the reloaded row against it.
    Dim previousMaxRowVersion As Long = DAL.EmailAction.GetMaxRowVersion(DirectCast(Parent, TransactionSettings).ID)
    DAL.JoinTransactionSettingsEmailActions.Populate(DirectCast(Parent, TransactionSettings).ID, keepChanges)
    DAL.EmailAction.Populate(DirectCast(Parent, TransactionSettings).ID, keepChanges, modifiedIDs)
    ' Children are refreshed before CheckForChanges, which also asks the people list to check for
    ' changes.
    RefreshChildren(keepChanges)
    CheckForChanges(previousMaxRowVersion)
    ' Raised change events set the modified flag, so the flag is reset: restored with keepChanges,
    ' cleared otherwise.
    If keepChanges Then
      _wasModified = previousWasModified
    Else
      _wasModified = False
    End If
  End Sub

  Friend Sub RefreshChildren(Optional keepChanges As Boolean = False)
    ' When the row was replaced, keepChanges is set and no person is yet listed, every loaded
    ' person's ID is marked changed; with three people the list passed on holds three IDs. The
    ' plain And reads changedPeople even when no people are loaded, which only creates an empty
    ' list.
    If keepChanges And ModifiedRowDeleted AndAlso (_people IsNot Nothing And changedPeople.Count = 0) Then
      For Each person In _people
        changedPeople.Add(person.ID)
      Next
    End If

    If _people IsNot Nothing Then _people.Refresh(keepChanges, changedPeople)
  End Sub

  Protected Friend Overrides Sub CheckForChanges(maxRowVersion As Long)
    ' Example: with a previous maximum of 40 and a reloaded version of 42, every property raises a
    ' change; at 40 or below nothing is raised.
    If OriginalRowVersion > maxRowVersion Then RaisePropertyChangedEvents()
    If _people IsNot Nothing Then _people.CheckForChanges()
  End Sub

  Public Overrides Sub RejectChanges()
    ' A detached row has nothing to restore, so the rejected event lets the owner drop the action;
    ' the same applies when the base rejection leaves the row detached.
    If _row.RowState = DataRowState.Detached Then
      RemoveHandler DAL.ViewFilter.ModifiedRowDeletedEvent, AddressOf ModifiedRowDeletedEventHandler
      RaiseEvent EmailActionRejectedEvent(Me)
    Else
      MyBase.RejectChanges()
      If _row.RowState = DataRowState.Detached Then
        RemoveHandler DAL.ViewFilter.ModifiedRowDeletedEvent, AddressOf ModifiedRowDeletedEventHandler
        RaiseEvent EmailActionRejectedEvent(Me)
      Else
        RaisePropertyChangedEvents()
      End If
    End If

    ' The people list is rolled back whichever branch handled the row.
    If _people IsNot Nothing Then _people.RejectChanges()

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
  ''' A row with the same ID replaces the current one, and ModifiedRowDeleted is set so that
  ''' RefreshChildren treats all people as changed.
  ''' </summary>
  Private Sub ModifiedRowDeletedEventHandler(row As DataRow)
    If Object.Equals(row("ID"), ID) Then
      _row.Table.Rows.Remove(_row)
      _row = row
      ModifiedRowDeleted = True
    End If
  End Sub

  Protected Overrides Sub RaisePropertyChangedEvents()
    MyBase.RaisePropertyChangedEvents()
    OnPropertyChanged(EmailsEventArgs)
    OnPropertyChanged(SendPictureEventArgs)
  End Sub

  Private Sub PropertyHasChanged(sender As Object, e As System.ComponentModel.PropertyChangedEventArgs)
    ' LastRefreshed changes come from refreshing, so they do not mark the action modified.
    If e.PropertyName <> "LastRefreshed" Then _wasModified = True
  End Sub
  Private Sub ItemHasChanged(sender As Object)
    _wasModified = True
  End Sub
  Private Sub CollectionHasChanged(sender As Object, e As System.Collections.Specialized.NotifyCollectionChangedEventArgs)
    ' Besides marking the action modified, a change in the people list is passed on to listeners
    ' of ItemChanged.
    _wasModified = True
    RaiseEvent ItemChanged(Me)
  End Sub
#End Region
End Class
