' Wraps one DataRow of antipassback settings that belongs to an ACU, along with a lazily created
' GroupRange of executive groups. Each property setter records the old value in _propertyHistory,
' writes the row, and raises PropertyChanged, which also flags that comms packages are needed.
' Save writes the row, the group range, any server package rows and an audit SystemTransaction
' inside the caller's DbTransaction. AcceptChanges or RejectChanges must follow to commit or roll
' back those pending rows, and Refresh reloads the data from the DAL.
Option Explicit On
Option Strict Off

Imports System.ComponentModel
Imports System.ComponentModel.DataAnnotations
Imports System.Data
Imports System.Data.Common

Public Class AntiPassback
  Inherits Base
  Implements INotifyPropertyChanged

#Region "Members"

  ''' <summary>
  ''' Created on first access to ExecutiveGroups, and every method here skips it while it is still
  ''' Nothing.
  ''' </summary>
  Private _executiveGroups As GroupRange
  Private _acu As ACU
  ''' <summary>
  ''' Refresh sets this from the DAL; the parameterless CheckForChanges compares OriginalRowVersion
  ''' against it.
  ''' </summary>
  Private maxRowVersion As Long 'used to ensure current data

#End Region '"Members"

#Region "Properties"

  ''' <summary>
  ''' Holds the server package rows built during Save until AcceptChanges or RejectChanges settles
  ''' them and clears the list.
  ''' </summary>
  Private _CommsAntiPassbackRows As New List(Of DataRow)
  ''' <summary>
  ''' Save builds comms packages only while this is True. The new-object constructor sets it, and so
  ''' does every property change except LastRefreshed.
  ''' </summary>
  Private _getCommsPackages As Boolean = False

  ''' <summary>
  ''' The audit record written by Save. AcceptChanges accepts it, while RejectChanges and a Refresh
  ''' without keepChanges reject it.
  ''' </summary>
  Private _savedSystemTransaction As SystemTransaction = Nothing

#Region "GlobalExecutive"

  Public Property GlobalExecutive As Boolean?
    Get
      ' A deleted row or a DB null both read as Nothing.
      If _row.RowState = DataRowState.Deleted OrElse IsDBNull(_row("AntiPassbackGlobalExecutive")) Then
        Return Nothing
      Else
        Return DirectCast(_row("AntiPassbackGlobalExecutive"), Boolean)
      End If
    End Get
    Set(ByVal value As Boolean?)
      ' The previous value is recorded before the row is overwritten, so the history holds old
      ' values.
      _propertyHistory.Add("GlobalExecutive", GlobalExecutive, Me, False, "", True, Nothing)
      If value.HasValue Then
        _row("AntiPassbackGlobalExecutive") = value
      Else
        _row("AntiPassbackGlobalExecutive") = DBNull.Value
      End If
      ' Nothing counts as False here, so clearing the flag makes the executive groups optional.
      ' Reading ExecutiveGroups may create the range at this point.
      ExecutiveGroups.IsRequired = value.GetValueOrDefault()
      OnPropertyChanged(GlobalExecutiveEventArgs)
      OnPropertyChanged(ExecutiveGroupsEventArgs)
    End Set
  End Property

  Protected Shared ReadOnly GlobalExecutiveEventArgs As New PropertyChangedEventArgs("GlobalExecutive")

#End Region '"GlobalExecutive"

#Region "Mode"

  <Required(ErrorMessageResourceName:="RequiredAntiPassbackMode",
            ErrorMessageResourceType:=GetType(My.Resources.DataValidation)),
   EnumDataType(GetType(Enums.AntiPassbackMode), ErrorMessageResourceName:="RequiredAntiPassbackMode",
                ErrorMessageResourceType:=GetType(My.Resources.DataValidation))>
  Public Property Mode As Enums.AntiPassbackMode

    Get
      ' Falls back to Hard when the row is deleted or the column is null.
      If _row.RowState <> DataRowState.Deleted AndAlso Not IsDBNull(_row("AntiPassbackMode")) Then
        Return CType(CInt(_row("AntiPassbackMode")), Enums.AntiPassbackMode)
      End If
      Return Enums.AntiPassbackMode.Hard
    End Get
    Set(ByVal value As Enums.AntiPassbackMode)
      ' Validates the Required and EnumDataType rules first, so an undefined enum value throws
      ' before any history or row change.
      Validator.ValidateProperty(value, ModeValidationContext)

      _propertyHistory.Add("Mode", Mode, Me, False, "", True, Nothing)
      ' The row must hold the new mode before TimedMinutes is set, because that setter checks
      ' Mode. Switching to Timed then accepts 5, and switching away accepts Nothing; in the other
      ' order, either call would throw.
      _row("AntiPassbackMode") = value
      If value = Enums.AntiPassbackMode.Timed Then
        TimedMinutes = 5
      Else
        TimedMinutes = Nothing
      End If

      OnPropertyChanged(ModeEventArgs)
    End Set
  End Property

  Protected Shared ReadOnly ModeEventArgs As New PropertyChangedEventArgs("Mode")
  Private ModeValidationContext As Object

#End Region

#Region "TimedMinutes"

  ''' <summary>
  ''' The Range check passes Nothing, so a null value is valid as far as the attribute is concerned.
  ''' </summary>
  <Range(2, 59, ErrorMessageResourceName:="RangeAntiPassbackTimedMinutes",
         ErrorMessageResourceType:=GetType(My.Resources.DataValidation))>
  Public Property TimedMinutes As Integer?
    Get
      If _row.RowState <> DataRowState.Deleted AndAlso Not IsDBNull(_row("AntiPassbackTimedMinutes")) Then
        Return DirectCast(_row("AntiPassbackTimedMinutes"), Integer)
      End If
      Return Nothing
    End Get
    Set(ByVal newValue As Integer?)
      ' The range is checked first. For example, 1 throws a ValidationException before the mode
      ' check runs.
      Validator.ValidateProperty(newValue, TimedMinutesValidationContext)
      ' Timed mode requires a value and every other mode requires Nothing. For example, setting 10
      ' while Mode is Hard throws an ArgumentException.
      If Mode = Enums.AntiPassbackMode.Timed Then
        If Not newValue.HasValue Then Throw New ArgumentNullException(Nothing, GetResource("SelectAntipassbackTime"))
      Else
        If newValue.HasValue Then Throw New ArgumentException(GetResource("NotAllowedToSetAntipassbackTime"))
      End If

      _propertyHistory.Add("TimedMinutes", TimedMinutes, Me, False, "", True, Nothing)
      If Not newValue.HasValue Then
        _row("AntiPassbackTimedMinutes") = DBNull.Value
      Else
        _row("AntiPassbackTimedMinutes") = newValue
      End If

      OnPropertyChanged(TimedMinutesEventArgs)
    End Set
  End Property

  Protected Shared ReadOnly TimedMinutesEventArgs As New PropertyChangedEventArgs("TimedMinutes")
  Private TimedMinutesValidationContext As Object

#End Region '"TimedMinutes"

#Region "ExecutiveGroups"

  Public ReadOnly Property ExecutiveGroups As GroupRange
    Get
      ' A deleted row with no existing range returns Nothing instead of creating one.
      If _row.RowState <> DataRowState.Deleted AndAlso _executiveGroups Is Nothing Then
        _executiveGroups = New GroupRange(Me)
        If GlobalExecutive IsNot Nothing Then
          _executiveGroups.IsRequired = CBool(GlobalExecutive)
          ' The group range shares this history only when GlobalExecutive is not null.
          _executiveGroups._propertyHistory = _propertyHistory
        End If
        ' Changes raised by the range are forwarded as ExecutiveGroups changes and also flag comms
        ' packages.
        AddHandler _executiveGroups.PropertyChanged, AddressOf GlobalExecutiveGroupRangePropertyWasChanged
      End If
      Return _executiveGroups
    End Get
  End Property

  Protected Shared ReadOnly ExecutiveGroupsEventArgs As PropertyChangedEventArgs = New PropertyChangedEventArgs("ExecutiveGroups")

#End Region '"ExecutiveGroups"

#End Region '"Properties"

#Region "Public Read-Only Properties"

  Public Overrides ReadOnly Property WasModified As Boolean
    Get
      ' Added, Deleted, Detached and Modified rows all count as modified.
      Return _row.RowState <> DataRowState.Unchanged
    End Get
  End Property

#End Region

#Region "Indexer"

  Public Overrides ReadOnly Property Item(propertyName As String) As String
    Get
      ' Initialize the error message.
      Dim result As String = MyBase.Item(propertyName)

      ' Validate the property and set the error message.
      Select Case propertyName
        Case "TimedMinutes"
          ' These checks run only when the base validation found nothing. A null TimedMinutes
          ' compares as Nothing, which If treats as False, so it produces no message here. For
          ' example, Timed with 3 passes the 2 to 59 range but still reports
          ' SelectAntipassbackTime.
          If String.IsNullOrWhiteSpace(result) Then
            If (TimedMinutes < 5) AndAlso (Mode = Enums.AntiPassbackMode.Timed) Then
              result = GetResource("SelectAntipassbackTime")
            ElseIf (TimedMinutes > 0) AndAlso (Mode <> Enums.AntiPassbackMode.Timed) Then
              result = GetResource("NotAllowedToSetAntipassbackTime")
            End If
          End If
        Case Else
          ' Ignore other properties.
          result = MyBase.Item(propertyName)
      End Select

      ' Return the error message.
      Return result
    End Get
  End Property

#End Region '"Indexer"

#Region "Constructors"

  ''' <summary>
  ''' Wraps an existing row. Like the other constructor, it subscribes to the shared DAL event so
  ''' that a replacement row can be adopted.
  ''' </summary>
  Protected Friend Sub New(ByVal row As DataRow, ByVal parent As Object)
    MyBase.New(row, parent)
    ModeValidationContext = New ValidationContext(Me, Nothing, Nothing) With {.MemberName = "Mode"}
    TimedMinutesValidationContext = New ValidationContext(Me, Nothing, Nothing) With {.MemberName = "TimedMinutes"}
    AddHandler Valvivio.DAL.AntiPassback.ModifiedAntiPassbackeRemoved, AddressOf ModifiedRowDeleted
  End Sub

  Protected Friend Sub New(ByVal acu As ACU)
    ' Builds a new row with defaults Hard and not global executive, written directly so they add
    ' no history. The flag ensures the first Save sends comms packages.
    MyBase.New(DAL.AntiPassback.Create, acu)
    ModeValidationContext = New ValidationContext(Me, Nothing, Nothing) With {.MemberName = "Mode"}
    TimedMinutesValidationContext = New ValidationContext(Me, Nothing, Nothing) With {.MemberName = "TimedMinutes"}
    _row("AntiPassbackMode") = Enums.AntiPassbackMode.Hard
    _row("AntiPassbackGlobalExecutive") = False

    _getCommsPackages = True

    AddHandler DAL.AntiPassback.ModifiedAntiPassbackeRemoved, AddressOf ModifiedRowDeleted
  End Sub

#End Region '"Constructors"

#Region "Methods"

#Region "Friend (Classic BCL)"

  Protected Friend Sub Save(ByVal transaction As DbTransaction)
    ' Nothing needs to be done if this antipassback was not modified.
    If Not WasModified AndAlso (_executiveGroups Is Nothing OrElse Not _executiveGroups.WasModified) Then
      Exit Sub
    End If

    ' Force an update in case only history properties have changed.
    If _row.RowState = DataRowState.Unchanged AndAlso _propertyHistory.Count > 0 Then
      ' Reached when only the group range changed. Entries in the shared history mark the row
      ' modified so that it is written and audited as well.
      _row.SetModified()
    End If

    ' Get the SystemTransactionType that will be used.
    Dim systemTransactionType As Enums.SystemTransactionType = Nothing
    ' The transaction type is chosen from the row state before the DAL save calls run. Detached
    ' and Added count as Created.
    If _row.RowState = DataRowState.Detached Or _row.RowState = DataRowState.Added Then
      systemTransactionType = Enums.SystemTransactionType.Created
    ElseIf _row.RowState = DataRowState.Deleted Then
      systemTransactionType = Enums.SystemTransactionType.Deleted
    Else
      systemTransactionType = Enums.SystemTransactionType.Updated
    End If

    ' Save the antipassback to the database.
    DAL.AntiPassback.Add(_row)
    DAL.AntiPassback.Save(_row, transaction)

    ' The group range is saved in the same DbTransaction as the row.
    If _executiveGroups IsNot Nothing Then _executiveGroups.Save(transaction)
    ' Create comms and server packages.
    If Not Equals(DirectCast(Parent, Panel).Status, Enums.PanelStatus.Disabled) AndAlso _getCommsPackages Then
      _CommsAntiPassbackRows = Comms.CreateAntiPassbackPackageRows(CType(Parent, ACU))

      For Each antipassbackCommsRow As DataRow In _CommsAntiPassbackRows
        DAL.ServerPackage.Add(antipassbackCommsRow)
        DAL.ServerPackage.Save(antipassbackCommsRow, transaction)
      Next
    End If
    ' Create the system transaction.
    If _propertyHistory.Count > 0 Then
      ' The audit record is tied to the grandparent Site and labelled with the ACU's name.
      _savedSystemTransaction = PropertyHistory.CreateSystemTransaction(
        systemTransactionType,
        New List(Of Object) From {Me},
        _propertyHistory,
        CType(Parent.Parent, Site),
        String.Empty,
        CType(Parent, ACU).Name)
      _savedSystemTransaction.Save(transaction)
    End If


  End Sub

  '''<summary>
  ''' Refreshes the row data if necessary.
  ''' </summary>
  Friend Sub Refresh(Optional keepChanges As Boolean = False, Optional modifiedGuids As List(Of Guid) = Nothing)
    ' Get the highest new row version.
    maxRowVersion = DAL.AntiPassback.GetMaxRowVersion(ID)

    ' Retrieve the current data.
    DAL.AntiPassback.Populate(ID, keepChanges, modifiedGuids)

    ' Without keepChanges, pending history and the unsaved audit record are dropped so the object
    ' matches the reloaded data.
    If _executiveGroups IsNot Nothing Then _executiveGroups.Refresh(keepChanges)

    If Not keepChanges Then
      _propertyHistory.Clear()
      If _savedSystemTransaction IsNot Nothing Then
        _savedSystemTransaction.RejectChanges()
        _savedSystemTransaction = Nothing
      End If
    End If
  End Sub

  Protected Friend Overrides Sub Delete()
    ' The group range is deleted before the row itself.
    If _executiveGroups IsNot Nothing Then _executiveGroups.Delete()

    DAL.AntiPassback.Delete(_row)
  End Sub

  Friend Sub AcceptChanges()
    ' Accept the physical antipassback.
    DAL.AntiPassback.AcceptChanges(_row)

    ' Accept the executive group range.
    If _executiveGroups IsNot Nothing Then _executiveGroups.AcceptChanges()

    ' Accepts the package rows created by the last Save, then resets the comms state for the next
    ' edit.
    For Each r In _CommsAntiPassbackRows
      DAL.ServerPackage.AcceptChanges(r)
    Next

    _getCommsPackages = False
    _CommsAntiPassbackRows.Clear()
    _propertyHistory.Clear()
    If _savedSystemTransaction IsNot Nothing Then
      _savedSystemTransaction.AcceptChanges()
      _savedSystemTransaction = Nothing
    End If
  End Sub

  Friend Overloads Sub CheckForChanges()

    ' Determine if any additional data needs to be retrieved.
    If OriginalRowVersion > maxRowVersion Then

      ' Raise the changed events.
      RaisePropertyChangedEvents()
    End If
  End Sub

  Public Overrides Sub RejectChanges()

    MyBase.RejectChanges()

    If _executiveGroups IsNot Nothing Then
      ' GlobalExecutive has been reverted by the base call at this point, so IsRequired is
      ' restored to match it. A detached row is skipped.
      If _row.RowState <> DataRowState.Detached Then _executiveGroups.IsRequired = CBool(GlobalExecutive)
      _executiveGroups.RejectChanges()
    End If

    For Each r In _CommsAntiPassbackRows
      DAL.ServerPackage.RejectChanges(r)
    Next

    _getCommsPackages = False
    _CommsAntiPassbackRows.Clear()

    ' There is a potential that the current antipassback does not correctly show the
    ' original data.  This ensures that the views are showing the current original
    ' data.
    If _row.RowState <> DataRowState.Detached AndAlso _row.HasVersion(DataRowVersion.Original) Then
      RaisePropertyChangedEvents()
    End If
    _propertyHistory.Clear()
    If _savedSystemTransaction IsNot Nothing Then
      _savedSystemTransaction.RejectChanges()
      _savedSystemTransaction = Nothing
    End If


  End Sub

  ''' <summary>
  ''' Intentionally empty; this type uses the parameterless overload together with the version
  ''' stored by Refresh.
  ''' </summary>
  Protected Friend Overrides Sub CheckForChanges(maxRowVersion As Long)
  End Sub

  ''' <summary>
  ''' Raises events only for the stored properties. ExecutiveGroups changes are raised separately.
  ''' </summary>
  Protected Overrides Sub RaisePropertyChangedEvents()
    OnPropertyChanged(GlobalExecutiveEventArgs)

    OnPropertyChanged(ModeEventArgs)
    OnPropertyChanged(TimedMinutesEventArgs)

    OnPropertyChanged(GlobalExecutiveEventArgs)

  End Sub


#End Region '"Friend (Classic BCL)"

#Region "Public (Classic BCL)"

  ''' <summary>
  ''' Returns True only if the list is empty, so errors the caller added beforehand also make it
  ''' False.
  ''' </summary>
  Public Overrides Function Validate(ByVal validationErrors As List(Of ValvivioValidationError)) As Boolean
	' Don’t bother validating if the antipassback hasn’t been modified.
	If WasModified OrElse (_executiveGroups IsNot Nothing AndAlso _executiveGroups.WasModified) Then

	' Validate the base antipassback.
	Dim valid As Boolean = MyBase.Validate(validationErrors)

	' Validate the executive group range.
	If _executiveGroups IsNot Nothing Then
		' Group range errors are gathered apart from the others, and only the first message is
		' reported against ExecutiveGroups.
		Dim groupRangeValidationErrors As New List(Of ValvivioValidationError)
		valid = valid And _executiveGroups.Validate(groupRangeValidationErrors)
		' Add errors for the group range.
		If groupRangeValidationErrors.Count > 0 Then
		validationErrors.Add(New ValvivioValidationError(ExecutiveGroups,
																 {"ExecutiveGroups"}, groupRangeValidationErrors(0).ErrorMessage.ToString))
		End If
	End If


	End If

	Return validationErrors.Count = 0
  End Function

#End Region '"Public (Classic BCL)"

#Region "Private (Classic BCL)"

  Private Sub ModifiedRowDeleted(ByVal r As DataRow)
    ' Replace this row and call the sub classes event
    If Equals(r("ID"), ID) Then
      _row.Table.Rows.Remove(_row)
      _row = r
      ExecutiveGroups.ModifiedRangeWasDeleted()
    End If

  End Sub

  Private Sub GlobalExecutiveGroupRangePropertyWasChanged(ByVal sender As Object, ByVal e As PropertyChangedEventArgs)
    ' LastRefreshed notifications are ignored. Any other change means the groups sent to the panel
    ' may differ.
    If e.PropertyName <> "LastRefreshed" Then
      _getCommsPackages = True
      OnPropertyChanged(ExecutiveGroupsEventArgs)
    End If
  End Sub

#End Region '"Private (Classic BCL)"

#End Region '"Methods"

#Region "INotifyPropertyChanged"

  Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

  Protected Sub OnPropertyChanged(ByVal e As PropertyChangedEventArgs)
    ' Raise the PropertyChanged on the MainThread.
    MTDispatchHelper.BeginInvoke(
          Sub()
            ' The event is queued to the main thread and runs later, but the comms flag below is
            ' set at once.
            RaiseEvent PropertyChanged(Me, e)
          End Sub)

    If e.PropertyName <> "LastRefreshed" Then
      _getCommsPackages = True

    End If

  End Sub

#End Region

End Class
