' Keeps one escalation's settings in a DataRow and exposes them as validated properties. Each
' setter records the old value in _propertyHistory before writing the row, then raises
' PropertyChanged through MTDispatchHelper, and that event sets the modified flag. The auxiliary
' output list is created on first access, and its events feed the same flag and the
' ChildCollectionChanged event. Save writes the row, then the children, then a system transaction
' log entry built from the history or from Delete. AcceptChanges and RejectChanges then commit or
' discard all of these and reset the flag. Refresh repopulates the rows from DAL and restores the
' flag afterwards.
#Region " Imports "

Imports Valvivio.Enums
Imports System.Collections.Specialized
Imports System.ComponentModel
Imports System.ComponentModel.DataAnnotations
Imports System.Data.Common

#End Region

Public Class Escalation : Inherits Base
  Implements INotifyPropertyChanged

#Region " Fields "

  ''' <summary>
  ''' Cache of the TimeZone object matched to the row's TimeZone_ID; RejectChanges and
  ''' RaisePropertyChangedEvents set it to Nothing so the next read looks it up again.
  ''' </summary>
  Private _timeZone As TimeZone
  Private _auxiliaryOutputs As AuxiliaryOutputList
  ''' <summary>
  ''' Set by PropertyHasChanged, ItemHasChanged and the new-row constructor; cleared by
  ''' AcceptChanges, RejectChanges and Refresh without keepChanges.
  ''' </summary>
  Private _wasModified As Boolean
  ''' <summary>
  ''' IDs of auxiliary outputs handed to the child list's Refresh; RefreshChildren fills it from the
  ''' current outputs when keepChanges and ModifiedRowDeleted are both true.
  ''' </summary>
  Private _changedOutputs As List(Of Guid)
  Protected ModifiedRowDeleted As Boolean
  ''' <summary>
  ''' Log entries wait here until AcceptChanges commits them or RejectChanges rolls them back; the
  ''' deleted one is built by Delete and takes priority in Save.
  ''' </summary>
  Private _savedSystemTransaction As SystemTransaction = Nothing
  Private _deletedSystemTransaction As SystemTransaction = Nothing

#End Region

#Region " Events "

  ''' <summary>
  ''' Raised by RejectChanges when the row ends up Detached, either before or after the base
  ''' rollback.
  ''' </summary>
  Friend Event EscalationRejectedEvent(ByVal sender As Escalation)
  ''' <summary>
  ''' Re-raises the auxiliary output list's CollectionChanged with the original sender and args.
  ''' </summary>
  Friend Event ChildCollectionChanged(ByVal sender As Object, ByVal e As NotifyCollectionChangedEventArgs)

#End Region

#Region " Properties "

  <Range(0, 10, ErrorMessageResourceName:="RangeAuxiliaryOutputTime", ErrorMessageResourceType:=GetType(My.Resources.DataValidation))> _
  Public Property AuxiliaryOutputTime As Integer?
    Get
      ' DBNull is mapped to Nothing, so an unset column reads as no value instead of failing the
      ' cast.
      Dim Result As Integer? = Nothing
      If Not IsDBNull(_row("AuxiliaryOutputTime")) Then Result = _row("AuxiliaryOutputTime")
      Return Result
    End Get
    Set(ByVal value As Integer?)
      Validator.ValidateProperty(value, AuxiliaryOutputTimeValidationContext)
      ' And binds before Or, so 0 through 10 pass and 11 throws. For Nothing the comparisons yield
      ' Nothing, which If treats as not true, so clearing the value passes.
      If Not (value = 0 Or value >= 1 And value <= 10) Then
        Throw New ValidationException(GetResource("ProvideValidNumberOfDays"))
      End If
      ' The old value is taken from the getter before the row write, so the history holds what the
      ' field was before this change.
      _propertyHistory.Add("AuxiliaryOutputTime", AuxiliaryOutputTime, Me, False, "", True, Nothing)
      _row("AuxiliaryOutputTime") = value
      OnPropertyChanged(AuxiliaryOutputTimeEventArgs)
    End Set
  End Property

  <Required(ErrorMessageResourceName:="RequiredDuringTimeZone", ErrorMessageResourceType:=GetType(My.Resources.DataValidation))> _
  Public Property DuringTimeZone As Boolean
    Get
      ' A DBNull column returns Nothing, which converts to False for the Boolean property.
      Return If(IsDBNull(_row("DuringTimeZone")), Nothing, _row("DuringTimeZone"))
    End Get
    Set(ByVal value As Boolean)
      ' Rule: the AllDay time zone requires DuringTimeZone to be True, and this is enforced before
      ' attribute validation runs.
      If value = False And Me.TimeZone = TimeZone.AllDay Then Throw New ArgumentException(GetResource("DuringTimeZoneHasToBeChecked"))
      Validator.ValidateProperty(value, DuringTimeZoneValidationContext)
      _propertyHistory.Add("DuringTimeZone", DuringTimeZone, Me, False, "", True, Nothing)
      _row("DuringTimeZone") = value
      OnPropertyChanged(DuringTimeZoneEventArgs)
    End Set
  End Property

  Public Property Email As String
    Get
      ' ToString turns a DBNull column into an empty string, so this getter does not return
      ' DBNull.
      Return _row("Email").ToString
    End Get
    Set(ByVal value As String)
      Validator.ValidateProperty(value, EmailValidationContext)
      ' Blank or whitespace text is allowed here; only non-blank text has to pass
      ' ValidateEmailAddresses.
      If Not String.IsNullOrWhiteSpace(value) AndAlso ValidateEmailAddresses(value) = False Then Throw New ValidationException(GetResource("ProvideValidEmails"))
      _propertyHistory.Add("Email", Email, Me, False, "", True, Nothing)
      _row("Email") = value
      OnPropertyChanged(EmailEventArgs)
    End Set
  End Property

  <Range(0, 10, ErrorMessageResourceName:="RangeEmailTime", ErrorMessageResourceType:=GetType(My.Resources.DataValidation))> _
  Public Property EmailTime As Integer?
    Get
      Dim Result As Integer? = Nothing
      If Not IsDBNull(_row("EmailTime")) Then Result = _row("EmailTime")
      Return Result
    End Get
    Set(ByVal value As Integer?)
      ' Unlike AuxiliaryOutputTime, only the Range attribute is checked here.
      Validator.ValidateProperty(value, EmailTimeValidationContext)
      _propertyHistory.Add("EmailTime", EmailTime, Me, False, "", True, Nothing)
      _row("EmailTime") = value
      OnPropertyChanged(EmailTimeEventArgs)
    End Set
  End Property

  Public Property TimeZone As TimeZone
    Get
      If _TimeZone Is Nothing Then
        ' FirstOrDefault leaves the cache Nothing when no time zone matches, so the lookup runs
        ' again on the next read.
        _timeZone = ApplicationSettings.TimeZones.FirstOrDefault(Function(x) Object.Equals(x.ID, _row("TimeZone_ID")))
      End If
      Return _TimeZone
    End Get
    Set(ByVal value As TimeZone)
      ' NotApplicable is rejected outright, and nothing is recorded or written.
      If value = TimeZone.NotApplicable Then
        Throw New ArgumentOutOfRangeException(Nothing, GetResource("SelectTimeZone"))
      Else
        _propertyHistory.Add("TimeZone", Me.TimeZone, Me, False, "", True, Nothing)

        'Special case we always have to set TimeZone before DuringTimeZone for existing parents. So we need to make sure
        'That we change it for not so much the user but the system.
        'This should not happen if we populate the tables first
        If Not IsDBNull(_row("DuringTimeZone")) AndAlso (value = TimeZone.AllDay And DuringTimeZone = False) Then
          DuringTimeZone = True
        End If
        ' The cache is assigned before the row, so the getter does not look the time zone up
        ' again.
        _timeZone = value
        _row("TimeZone_ID") = _timeZone.ID
        OnPropertyChanged(TimeZoneEventArgs)
      End If
    End Set
  End Property

  Public ReadOnly Property AuxiliaryOutputs As AuxiliaryOutputList
    Get
      ' Members that test _auxiliaryOutputs directly skip the children when this getter was never
      ' called.
      If _auxiliaryOutputs Is Nothing Then
        _auxiliaryOutputs = New AuxiliaryOutputList(Me)
        AddHandler _auxiliaryOutputs.CollectionChanged, AddressOf CollectionHasChanged
        AddHandler _auxiliaryOutputs.ItemChanged, AddressOf ItemHasChanged
      End If
      Return _auxiliaryOutputs
    End Get
  End Property

  ''' <summary>
  ''' Returns the error text for one property. A non-empty base result is returned as is; the
  ''' cross-property rules below run only when the base reports nothing.
  ''' </summary>
  Default Public Overrides ReadOnly Property Item(propertyName As String) As String
    Get
      Dim Result As String = ""
      ' Reading current values from a deleted DataRow throws, so deleted rows report no error.
      If _row.RowState <> DataRowState.Deleted Then
        Result = MyBase.Item(propertyName)
        If Result = String.Empty Then
          Select Case propertyName
            'Here we only need to test sibilings
            Case "TimeZone"
              If Me.TimeZone = TimeZone.NotApplicable Then
                Result = GetResource("SelectTimeZone")
              End If
              ' Checked after NotApplicable, so the AllDay message wins when both apply.
              If Not DuringTimeZone And Me.TimeZone = TimeZone.AllDay Then
                Result = GetResource("DuringTimeZoneHasToBeChecked")
              End If
            Case "DuringTimeZone"
              If Not DuringTimeZone And Me.TimeZone = TimeZone.AllDay Then
                Result = GetResource("DuringTimeZoneHasToBeChecked")
              End If
            Case "Email"
              If Not String.IsNullOrWhiteSpace(Email) AndAlso ValidateEmailAddresses(Email) = False Then Result = GetResource("ProvideValidEmails")
            ' Outputs and wait time must come together. With 2 outputs and a time of 0 or Nothing,
            ' the result is ProvideTriggerWaitTime; with a time of 3 and no outputs, it is
            ' ProvideTriggerAuxiliaryOutputs. Both checks apply only once the list has been
            ' loaded.
            Case "AuxiliaryOutputs", "AuxiliaryOutputTime"
              If Not _auxiliaryOutputs Is Nothing Then
                If _auxiliaryOutputs.Count > 0 Then
                  If AuxiliaryOutputTime = 0 Or Not AuxiliaryOutputTime.HasValue Then Result = GetResource("ProvideTriggerWaitTime")
                End If
                If (AuxiliaryOutputTime.HasValue AndAlso AuxiliaryOutputTime > 0) And _auxiliaryOutputs.Count = 0 Then
                  Result = GetResource("ProvideTriggerAuxiliaryOutputs")
                End If
              End If
          End Select
        End If
      End If
      Return Result
    End Get
  End Property

  Public Overrides ReadOnly Property WasModified As Boolean
    Get
      Return _wasModified
    End Get
  End Property

  Public ReadOnly Property changedOutputs As List(Of Guid)
    Get
      ' Created on first read, so RefreshChildren can add IDs without checking for Nothing.
      If _changedOutputs Is Nothing Then
        _changedOutputs = New List(Of Guid)
      End If
      Return _changedOutputs
    End Get
  End Property

#End Region

#Region " Validation Context Fields "

  ''' <summary>
  ''' The shared args are reused for every notification. The per-instance validation contexts are
  ''' built in the constructors because they need Me.
  ''' </summary>
  Protected Shared ReadOnly AuxiliaryOutputTimeEventArgs As New PropertyChangedEventArgs("AuxiliaryOutputTime")
  Private AuxiliaryOutputTimeValidationContext As Object
  Protected Shared ReadOnly DuringTimeZoneEventArgs As New PropertyChangedEventArgs("DuringTimeZone")
  Private DuringTimeZoneValidationContext As Object
  Protected Shared ReadOnly EmailEventArgs As New PropertyChangedEventArgs("Email")
  Private EmailValidationContext As Object
  Protected Shared ReadOnly EmailTimeEventArgs As New PropertyChangedEventArgs("EmailTime")
  Private EmailTimeValidationContext As Object
  Protected Shared ReadOnly TimeZoneEventArgs As New PropertyChangedEventArgs("TimeZone")

#End Region

#Region " Constructors "

  ''' <summary>
  ''' Wraps an existing row and leaves _wasModified False.
  ''' </summary>
  Protected Friend Sub New(ByVal row As DataRow, ByVal parentTransactionSettings As TransactionSettings)
    MyBase.New(row, parentTransactionSettings)

    AuxiliaryOutputTimeValidationContext = New ValidationContext(Me, Nothing, Nothing) With {.MemberName = "AuxiliaryOutputTime"}
    DuringTimeZoneValidationContext = New ValidationContext(Me, Nothing, Nothing) With {.MemberName = "DuringTimeZone"}
    EmailValidationContext = New ValidationContext(Me, Nothing, Nothing) With {.MemberName = "Email"}
    EmailTimeValidationContext = New ValidationContext(Me, Nothing, Nothing) With {.MemberName = "EmailTime"}

    AddHandler PropertyChanged, AddressOf PropertyHasChanged
    ' The DAL event is shared; the handler filters on the parent ID and the row ID.
    AddHandler DAL.Escalation.ModifiedRowDeletedEvent, AddressOf ModifiedRowDeletedEventHandler
  End Sub

  ''' <summary>
  ''' Builds a fresh row from DAL.Escalation.Create and sets the defaults AllDay and DuringTimeZone
  ''' True, which satisfy the AllDay rule.
  ''' </summary>
  Protected Friend Sub New(ByVal parentTransactionSettings As TransactionSettings)
    MyBase.New(DAL.Escalation.Create, parentTransactionSettings)
    AuxiliaryOutputTimeValidationContext = New ValidationContext(Me, Nothing, Nothing) With {.MemberName = "AuxiliaryOutputTime"}
    DuringTimeZoneValidationContext = New ValidationContext(Me, Nothing, Nothing) With {.MemberName = "DuringTimeZone"}
    EmailValidationContext = New ValidationContext(Me, Nothing, Nothing) With {.MemberName = "Email"}
    EmailTimeValidationContext = New ValidationContext(Me, Nothing, Nothing) With {.MemberName = "EmailTime"}

    TimeZone = TimeZone.AllDay
    ' Written straight to the row, bypassing the setter, so it adds no history entry and raises no
    ' change event.
    _row("DuringTimeZone") = True
    AddHandler PropertyChanged, AddressOf PropertyHasChanged
    AddHandler DAL.Escalation.ModifiedRowDeletedEvent, AddressOf ModifiedRowDeletedEventHandler
    ' A new escalation counts as modified from the start.
    _wasModified = True
  End Sub

#End Region

#Region " Methods "

  ''' <summary>
  ''' Adds errors to the caller's list and returns True only if the list is empty afterwards, so
  ''' errors already in the list also make it return False.
  ''' </summary>
  Public Overrides Function Validate(ByVal validationErrors As List(Of ValvivioValidationError)) As Boolean
    MyBase.Validate(validationErrors)

    'Checking that we don't have duplicates
    If Not _timeZone Is Nothing Then
      If _timeZone = TimeZone.NotApplicable Then
        validationErrors.Add(New ValvivioValidationError(Me, {GetResource("TimeZone")}, GetResource("SelectTimeZone")))
      End If
      ' Siblings come from the parent TransactionSettings, with this escalation excluded by ID.
      Dim Escalations As IEnumerable(Of Escalation) = CType(Parent, TransactionSettings).Escalations.Where(Function(otherEscalations) Not Object.Equals(otherEscalations.ID, ID))
      For Each OtherEscalation In Escalations
        ' A duplicate means the same time zone and the same during/outside flag; only the first
        ' duplicate found is reported.
        If _timeZone = OtherEscalation.TimeZone AndAlso DuringTimeZone = OtherEscalation.DuringTimeZone Then
          Dim ValidationError As String = String.Empty
          If DuringTimeZone Then
            ValidationError = $"{GetResource("EventSettingHasEscalationDuring")}: {TimeZone.Name}"
          Else
            ValidationError = $"{GetResource("EventSettingHasEscalationOutside")}: {TimeZone.Name}"
          End If
          validationErrors.Add(New ValvivioValidationError(Me, {"TimeZone"}, ValidationError))
          Exit For
        End If
      Next
    End If

    If Not Email Is Nothing Then
      If Not String.IsNullOrWhiteSpace(Email) AndAlso ValidateEmailAddresses(Email) = False Then
        validationErrors.Add(New ValvivioValidationError(Me, {"Email"}, GetResource("ProvideValidEmails")))
      End If
      ' A non-blank email needs a wait time above 0; for example, Email set with EmailTime 0 adds
      ' ProvideEmailSentWaitTime.
      If Not String.IsNullOrWhiteSpace(Email) AndAlso (EmailTime = 0 Or Not EmailTime.HasValue) Then
        validationErrors.Add(New ValvivioValidationError(Me, {"EmailTime"}, GetResource("ProvideEmailSentWaitTime")))
      End If
      If EmailTime > 0 AndAlso (Email Is Nothing Or String.IsNullOrWhiteSpace(Email)) Then
        validationErrors.Add(New ValvivioValidationError(Me, {"Email"}, GetResource("ProvideValidEmails")))
      End If
    End If

    ' Fires only when both times are explicitly 0; a Nothing time does not trigger it.
    If AuxiliaryOutputTime.HasValue AndAlso AuxiliaryOutputTime = 0 AndAlso EmailTime.HasValue AndAlso EmailTime = 0 Then
      validationErrors.Add(New ValvivioValidationError(Me, {"EmailTime", "AuxiliaryOutputTime"}, GetResource("ProvideAuxiliaryOutputsOrEmail")))
    End If

    Return (validationErrors.Count = 0)
  End Function

  Friend Overloads Sub Save(ByVal transaction As DbTransaction)
    ' The transaction type is taken from the row state before the DAL calls act on the row.
    Dim TransactionType As New SystemTransactionType

    If _row.RowState = DataRowState.Detached Then
      TransactionType = SystemTransactionType.Created
    ElseIf _row.RowState = DataRowState.Deleted Then
      TransactionType = SystemTransactionType.Deleted
    Else
      TransactionType = SystemTransactionType.Updated
    End If

    DAL.Escalation.Add(_row)
    DAL.Escalation.Save(_row, transaction)

    'We only save our child recordset if the parent is alive
    If Not _auxiliaryOutputs Is Nothing Then
      _auxiliaryOutputs.Save(transaction)
    End If

    'We Reject our SystemTransaction only after our children are saved
    If Not _savedSystemTransaction Is Nothing Then
      _savedSystemTransaction.RejectChanges()
    End If

    ' A pending deletion log is saved in place of an update log. An update log is created only
    ' when the history has entries.
    If _deletedSystemTransaction Is Nothing AndAlso _propertyHistory.Count > 0 Then
      ' The site passed in is the grandparent, and the parent's Name is used for the log.
      _savedSystemTransaction = PropertyHistory.CreateSystemTransaction(TransactionType, New List(Of Object)({Me}), _propertyHistory, CType(Parent.Parent, Site), "", Parent.Name)
      _savedSystemTransaction.Save(transaction)
    ElseIf Not _deletedSystemTransaction Is Nothing Then
      _deletedSystemTransaction.Save(transaction)
    End If

  End Sub

  Protected Friend Overrides Sub Delete()
    ' The description is built only on the first Delete; later calls reuse the same log entry.
    If _deletedSystemTransaction Is Nothing Then
      Dim StringActivity As New Text.StringBuilder
      StringActivity.Append("Auxiliary Output Time: " & AuxiliaryOutputTime & Environment.NewLine)
      StringActivity.AppendLine("Email Time: " & EmailTime)
      StringActivity.AppendLine("Email(s): " & Email)
      StringActivity.AppendLine("Schedule: " & TimeZone.Name & Environment.NewLine)
      _deletedSystemTransaction = PropertyHistory.CreateSystemTransaction(SystemTransactionType.Deleted, New List(Of Object)({Me}), Nothing, CType(Parent.Parent, Site), StringActivity.ToString, Parent.Name)
    End If
    ' Children are deleted before this row is handed to DAL.Escalation.Delete.
    If Not _auxiliaryOutputs Is Nothing Then
      _auxiliaryOutputs.DeleteAllItems()
    End If
    DAL.Escalation.Delete(_row)
  End Sub

  Friend Sub AcceptChanges()
    _row.AcceptChanges()
    If Not _auxiliaryOutputs Is Nothing Then _auxiliaryOutputs.AcceptChanges()
    ' History is cleared together with the committed logs, so the next Save starts from new
    ' changes only.
    _propertyHistory.Clear()
    If Not _savedSystemTransaction Is Nothing Then
      _savedSystemTransaction.AcceptChanges()
      _savedSystemTransaction = Nothing
    End If
    If Not _deletedSystemTransaction Is Nothing Then
      _deletedSystemTransaction.AcceptChanges()
      _deletedSystemTransaction = Nothing
    End If
    _wasModified = False
  End Sub

  Friend Shadows Sub Refresh(Optional ByVal keepChanges As Boolean = False, Optional ByVal modifiedIDs As List(Of Guid) = Nothing)
    ' The max row version is read before repopulating, so CheckForChanges compares against the
    ' state before the reload.
    Dim MaxRowVersion As Long = DAL.Escalation.GetMaxRowVersion(CType(Parent, TransactionSettings).ID)
    ' Saved because the reload and its change events set _wasModified again through
    ' PropertyHasChanged.
    Dim localWasModified As Boolean = _wasModified
    ' With keepChanges, a modified escalation adds its own ID to modifiedIDs, creating the list if
    ' needed, and the list goes to DAL.Escalation.Populate.
    If keepChanges And localWasModified Then
      If modifiedIDs Is Nothing Then
        modifiedIDs = New List(Of Guid)
        modifiedIDs.Add(Me.ID)
      Else
        If Not modifiedIDs.Contains(ID) Then modifiedIDs.Add(ID)
      End If
    End If

    DAL.JoinTransactionSettingsEscalations.Populate(CType(Parent, TransactionSettings).ID, keepChanges, False)
    DAL.Escalation.Populate(CType(Parent, TransactionSettings).ID, keepChanges, modifiedIDs)

    RefreshChildren(keepChanges)

    CheckForChanges(MaxRowVersion)

    'The WasModified flag is not per property but should be integrated at the table level
    'The property is ok because I don't want to have it present every time if I assume that the developper will
    'do the correct implementation.
    If keepChanges Then
      _wasModified = localWasModified
    Else
      _wasModified = False
    End If
    ' Property events are dispatched asynchronously, so the same value is applied again after them.
    Dim finalWasModified As Boolean = _wasModified
    MTDispatchHelper.BeginInvoke(Sub() _wasModified = finalWasModified)
  End Sub

  Friend Sub RefreshChildren(Optional ByVal keepChanges As Boolean = False)
    If keepChanges And ModifiedRowDeleted Then
      ' The list is filled only while empty, so repeated calls do not add duplicate IDs.
      If Not _auxiliaryOutputs Is Nothing And changedOutputs.Count = 0 Then
        For Each Output In _auxiliaryOutputs
          changedOutputs.Add(Output.ID)
        Next
      End If
    End If
    If Not _auxiliaryOutputs Is Nothing Then _auxiliaryOutputs.Refresh(keepChanges, changedOutputs)
  End Sub

  ''' <summary>
  ''' When OriginalRowVersion is above the version read before the reload, every property event is
  ''' raised. The children are checked whether or not that happens.
  ''' </summary>
  Protected Friend Overrides Sub CheckForChanges(ByVal maxRowVersion As Long)
    If OriginalRowVersion > maxRowVersion Then
      RaisePropertyChangedEvents()
    End If

    If Not _auxiliaryOutputs Is Nothing Then
      _auxiliaryOutputs.CheckForChanges()
    End If
  End Sub

  Public Overrides Sub RejectChanges()
    ' The cache is cleared so the time zone is looked up again from the rolled-back row.
    _timeZone = Nothing
    If Not _auxiliaryOutputs Is Nothing Then
      _auxiliaryOutputs.RejectChanges()
    End If

    ' A Detached row only raises EscalationRejectedEvent. Otherwise the base rollback runs, and if
    ' the row becomes Detached the event is raised; if not, listeners are told that every property
    ' changed.
    If _row.RowState = DataRowState.Detached Then
      RaiseEvent EscalationRejectedEvent(Me)
    Else
      MyBase.RejectChanges()
      If _row.RowState = DataRowState.Detached Then
        RaiseEvent EscalationRejectedEvent(Me)
      Else
        RaisePropertyChangedEvents()
      End If
    End If

    _propertyHistory.Clear()
    If Not _savedSystemTransaction Is Nothing Then
      _savedSystemTransaction.RejectChanges()
      _savedSystemTransaction = Nothing
    End If
    If Not _deletedSystemTransaction Is Nothing Then
      _deletedSystemTransaction.RejectChanges()
      _deletedSystemTransaction = Nothing
    End If
    _wasModified = False
    ' Property events are dispatched asynchronously, so the flag is cleared again after them.
    MTDispatchHelper.BeginInvoke(Sub() _wasModified = False)
  End Sub

  ''' <summary>
  ''' Saves _deletedSystemTransaction without checking for Nothing, so Delete must have run first.
  ''' Any pending update log is rolled back before that.
  ''' </summary>
  Friend Sub SystemLoggingDeleteSave(ByVal transaction As DbTransaction)
    Select Case _row.RowState
      Case DataRowState.Detached
      Case DataRowState.Modified
        'This cannot happen since the class cannot be modified
      Case DataRowState.Deleted, DataRowState.Unchanged
    End Select
    If _savedSystemTransaction IsNot Nothing Then _savedSystemTransaction.RejectChanges()
    _deletedSystemTransaction.Save(transaction)
  End Sub

#Region " Events Handlers "

  Private Sub ModifiedRowDeletedEventHandler(ByVal row As DataRow, ByVal transactionSettingsID As Guid)
    ' Reacts only to the row with this ID under this escalation's parent. It removes the current
    ' row from its table, takes the incoming row, and has the parent's escalation list and the
    ' children call AddModifiedListToDatabase.
    If transactionSettingsID = CType(Me.Parent.ID, Guid) AndAlso Object.Equals(row("ID"), Me.ID) Then
      _row.Table.Rows.Remove(_row)
      _row = row
      CType(Parent, TransactionSettings).Escalations.AddModifiedListToDatabase()
      If Not _auxiliaryOutputs Is Nothing Then
        _auxiliaryOutputs.AddModifiedListToDatabase()
      End If
    End If
  End Sub

  Protected Overrides Sub RaisePropertyChangedEvents()
    ' Clearing the cache makes listeners that read TimeZone see the value resolved from the row.
    _timeZone = Nothing

    OnPropertyChanged(AuxiliaryOutputTimeEventArgs)
    OnPropertyChanged(DuringTimeZoneEventArgs)
    OnPropertyChanged(EmailEventArgs)
    OnPropertyChanged(EmailTimeEventArgs)
    OnPropertyChanged(TimeZoneEventArgs)
  End Sub

  Private Sub PropertyHasChanged(ByVal sender As Object, ByVal e As PropertyChangedEventArgs)
    ' LastRefreshed is ignored; a change to any other property marks the escalation modified.
    If e.PropertyName <> "LastRefreshed" Then _wasModified = True
  End Sub

  Private Sub ItemHasChanged(ByVal sender As Object)
    _wasModified = True
  End Sub

  ''' <summary>
  ''' AuxiliaryOutputTime is re-announced because its error in the indexer depends on how many
  ''' outputs there are.
  ''' </summary>
  Private Sub CollectionHasChanged(ByVal sender As Object, ByVal e As NotifyCollectionChangedEventArgs)
    RaiseEvent ChildCollectionChanged(sender, e)
    OnPropertyChanged(AuxiliaryOutputTimeEventArgs)
  End Sub

#End Region

#End Region

#Region " INotifyPropertyChanged "

  Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

  Protected Sub OnPropertyChanged(ByVal e As PropertyChangedEventArgs)
    ' The event is queued through MTDispatchHelper rather than raised inline, so handlers such as
    ' PropertyHasChanged run after this call returns.
    MTDispatchHelper.BeginInvoke(Sub() RaiseEvent PropertyChanged(Me, e))
  End Sub

#End Region

End Class
