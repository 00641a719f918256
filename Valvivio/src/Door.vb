' Door exposes one door of an ACU panel as typed properties over a single DataRow, plus commands
' that send packages to the door. Getters read the row and fall back to 0 when the row is deleted
' or the field is DBNull. Setters validate, record the old value in _propertyHistory, write the
' row and raise PropertyChanged. The dual custody, FPI group range and assigned readers children
' are created on first use and share the row or history. Accept, reject, refresh, delete and save
' cascade only to children that already exist, and each command checks connectivity, then role,
' before sending a package and logging a SystemTransaction.
Imports System.Runtime.Serialization
Imports System.ComponentModel.DataAnnotations
Imports System.ComponentModel
Imports System.Security
Imports System.Threading
Imports System.Data.Common
Imports System.Collections.Specialized

''' <summary>
''' Each instance wraps one DataRow. The private fields below cache objects that are resolved from
''' that row or layered on top of it.
''' </summary>
<System.Runtime.Serialization.DataContractAttribute()> _
Public Class Door
  Inherits TogglableDevice
  Implements IDoor

#Region "Fields"

  ''' <summary>
  ''' This cache is filled lazily from DoorHeldOpenOutput_ID. RejectChanges and
  ''' RaisePropertyChangedEvents reset it to Nothing when it may no longer match the row.
  ''' </summary>
  Private _doorHeldOpenOutput As AuxiliaryOutput
  Private _forcedEntryOutput As AuxiliaryOutput
  ''' <summary>
  ''' Nothing means dual custody has never been touched, so save, refresh, accept, reject and delete
  ''' all skip it.
  ''' </summary>
  Private _dualCustody As DualCustody
  Private _fpiGroupRange As GroupRange
  Private _assignedReaders As ReaderList
  ''' <summary>
  ''' When this is set, it is accepted or rejected and then cleared together with the door's own
  ''' changes.
  ''' </summary>
  Private _savedSystemTransaction As SystemTransaction = Nothing

#End Region

#Region "EventArgs"

  ''' <summary>
  ''' Shared, reusable notification arguments. Each name must match its property exactly so that
  ''' bound views refresh the right member.
  ''' </summary>
  Protected Shared ReadOnly AccessibilityDoorHeldOpenTimeEventArgs As New PropertyChangedEventArgs("AccessibilityDoorHeldOpenTime")
  Protected Shared ReadOnly AccessibilityRelayUnlockTimeEventArgs As New PropertyChangedEventArgs("AccessibilityRelayUnlockTime")
  Protected Shared ReadOnly DoorHeldOpenOutputEventArgs As New PropertyChangedEventArgs("DoorHeldOpenOutput")
  Protected Shared ReadOnly DoorHeldOpenTimeEventArgs As New PropertyChangedEventArgs("DoorHeldOpenTime")
  Protected Shared ReadOnly ForcedEntryOutputEventArgs As New PropertyChangedEventArgs("ForcedEntryOutput")
  Protected Shared ReadOnly OperationModeEventArgs As New PropertyChangedEventArgs("OperationMode")
  Protected Shared ReadOnly RelayUnlockTimeEventArgs As New PropertyChangedEventArgs("RelayUnlockTime")
  Protected Shared ReadOnly AssignedReadersEventArgs As New PropertyChangedEventArgs("AssignedReaders")
  Protected Shared ReadOnly DualCustodyEventArgs As New PropertyChangedEventArgs("DualCustody")
  Protected Shared ReadOnly ShuntOnlyEventArgs As New PropertyChangedEventArgs("ShuntOnly")
  Protected Shared ReadOnly FPIGroupRangeEventArgs As New PropertyChangedEventArgs("FPIGroupRange")

#End Region

#Region "Fields - Do not use directly. Use Properties."

  ''' <summary>
  ''' Each context is built once per instance and carries MemberName, so Validator.ValidateProperty
  ''' applies the attributes of that named property.
  ''' </summary>
  Private AccessibilityDoorHeldOpenTimeValidationContext As Object = New ValidationContext(Me, Nothing, Nothing) With {.MemberName = "AccessibilityDoorHeldOpenTime"}
  Private AccessibilityRelayUnlockTimeValidationContext As Object = New ValidationContext(Me, Nothing, Nothing) With {.MemberName = "AccessibilityRelayUnlockTime"}
  Private DoorHeldOpenTimeValidationContext As Object = New ValidationContext(Me, Nothing, Nothing) With {.MemberName = "DoorHeldOpenTime"}
  Private OperationModeValidationContext As Object = New ValidationContext(Me, Nothing, Nothing) With {.MemberName = "OperationMode"}
  Private RelayUnlockTimeValidationContext As Object = New ValidationContext(Me, Nothing, Nothing) With {.MemberName = "RelayUnlockTime"}
  Private ShuntOnlyValidationContext As Object = New ValidationContext(Me, Nothing, Nothing) With {.MemberName = "ShuntOnly"}

#End Region

#Region "Properties"

  ''' <summary>
  ''' The setter enforces the range 1 to 255. For example, 0 or 256 throws a ValidationException
  ''' before the row or the history is touched.
  ''' </summary>
  <Required(ErrorMessageResourceName:="RequiredAccessDoorHeldOpenTime", ErrorMessageResourceType:=GetType(My.Resources.DataValidation))>
  <Range(1, 255, ErrorMessageResourceName:="RequiredAccessDoorHeldOpenTime", ErrorMessageResourceType:=GetType(My.Resources.DataValidation))>
  Public Property AccessibilityDoorHeldOpenTime As Integer
    Get
      ' Reading the current version of a deleted DataRow throws, so a deleted row or a DBNull
      ' field yields 0 instead.
      Return If(_row.RowState <> DataRowState.Deleted AndAlso Not IsDBNull(_row("AccessibilityDoorHeldOpenTime")), CInt(_row("AccessibilityDoorHeldOpenTime")), 0)
    End Get
    Set(ByVal value As Integer)
      Validator.ValidateProperty(value, AccessibilityDoorHeldOpenTimeValidationContext)
      ' The getter is called before the row is overwritten, so the history stores the previous
      ' value, not the new one.
      _propertyHistory.Add("AccessibilityDoorHeldOpenTime", AccessibilityDoorHeldOpenTime, Me, False, "", True, Nothing)
      _row("AccessibilityDoorHeldOpenTime") = value
      OnPropertyChanged(AccessibilityDoorHeldOpenTimeEventArgs)
    End Set
  End Property

  ''' <summary>
  ''' The setter enforces the range 2 to 99 through the validation context.
  ''' </summary>
  <Required(ErrorMessageResourceName:="RequiredAccessDoorHeldOpenTime", ErrorMessageResourceType:=GetType(My.Resources.DataValidation))>
  <Range(2, 99, ErrorMessageResourceName:="RequiredAccessRelayUnlockTime", ErrorMessageResourceType:=GetType(My.Resources.DataValidation))>
  Public Property AccessibilityRelayUnlockTime As Integer
    Get
      Return If(_row.RowState <> DataRowState.Deleted AndAlso Not IsDBNull(_row("AccessibilityRelayUnlockTime")), CInt(_row("AccessibilityRelayUnlockTime")), 0)
    End Get
    Set(ByVal value As Integer)
      Validator.ValidateProperty(value, AccessibilityRelayUnlockTimeValidationContext)
      _propertyHistory.Add("AccessibilityRelayUnlockTime", AccessibilityRelayUnlockTime, Me, False, "", True, Nothing)
      _row("AccessibilityRelayUnlockTime") = value
      OnPropertyChanged(AccessibilityRelayUnlockTimeEventArgs)
    End Set
  End Property

  Public Property DoorHeldOpenOutput As AuxiliaryOutput
    Get
      ' The lookup runs only while the cache is empty, an ID is stored and the parent has an
      ' output list. First throws if no output in the parent's list has that ID.
      If _doorHeldOpenOutput Is Nothing AndAlso Not IsDBNull(_row("DoorHeldOpenOutput_ID")) AndAlso Parent.AuxiliaryOutputs IsNot Nothing Then
        _doorHeldOpenOutput = Parent.AuxiliaryOutputs.First(Function(x) Object.Equals(x.ID, _row("DoorHeldOpenOutput_ID")))
      End If
      Return _doorHeldOpenOutput
    End Get
    Set(ByVal value As AuxiliaryOutput)
      ' The output must belong to this door's own ACU, and its Number must not exceed 8. For
      ' example, output 9 is refused. Nothing is the one value that skips both checks.
      If value IsNot Nothing AndAlso Not Parent.AuxiliaryOutputs.Contains(value) Then
        Throw New System.ArgumentException(Utils.GetResource("SelectAOonSameACU"))
      End If
      If value IsNot Nothing AndAlso value.Number > 8 Then
        Throw New ArgumentException(Utils.GetResource("SelectAObetween1and8"))
      End If
      _propertyHistory.Add("DoorHeldOpenOutput", DoorHeldOpenOutput, Me, False, "", True, Nothing)
      _doorHeldOpenOutput = value
      ' Assigning Nothing stores DBNull in the foreign key column, so the getter returns Nothing
      ' afterwards.
      If _doorHeldOpenOutput Is Nothing Then
        _row("DoorHeldOpenOutput_ID") = DBNull.Value
      Else
        _row("DoorHeldOpenOutput_ID") = _doorHeldOpenOutput.ID
      End If
      Me.OnPropertyChanged(Door.DoorHeldOpenOutputEventArgs)
    End Set
  End Property

  ''' <summary>
  ''' The setter enforces the range 1 to 16383 before writing the row.
  ''' </summary>
  <Required(ErrorMessageResourceName:="RequiredDoorHeldOpenTime", ErrorMessageResourceType:=GetType(My.Resources.DataValidation))>
  <Range(1, 16383, ErrorMessageResourceName:="RequiredDoorHeldOpenTime", ErrorMessageResourceType:=GetType(My.Resources.DataValidation))>
  Public Property DoorHeldOpenTime As Integer
    Get
      Return If(_row.RowState <> DataRowState.Deleted AndAlso Not IsDBNull(_row("DoorHeldOpenTime")), CInt(_row("DoorHeldOpenTime")), 0)
    End Get
    Set(ByVal value As Integer)
      Validator.ValidateProperty(value, DoorHeldOpenTimeValidationContext)
      _propertyHistory.Add("DoorHeldOpenTime", DoorHeldOpenTime, Me, False, "", True, Nothing)
      _row("DoorHeldOpenTime") = value
      OnPropertyChanged(DoorHeldOpenTimeEventArgs)
    End Set
  End Property

  ''' <summary>
  ''' Dual custody works on this door's row and shares its history, so its edits are recorded
  ''' together with the door's. Its changes surface as a DualCustody notification through
  ''' PropertyWasChanged.
  ''' </summary>
  Public ReadOnly Property DualCustody As DualCustody
    Get
      If _dualCustody Is Nothing Then
        _dualCustody = New DualCustody(_row, Me)
        _dualCustody._propertyHistory = _propertyHistory
        AddHandler _dualCustody.PropertyChanged, AddressOf PropertyWasChanged
      End If
      Return _dualCustody
    End Get
  End Property

  Public Property ForcedEntryOutput As AuxiliaryOutput
    Get
      If _forcedEntryOutput Is Nothing AndAlso Not IsDBNull(_row("ForcedEntryOutput_ID")) AndAlso Parent.AuxiliaryOutputs IsNot Nothing Then
        _forcedEntryOutput = Parent.AuxiliaryOutputs.First(Function(x) Object.Equals(x.ID, _row("ForcedEntryOutput_ID")))
      End If
      Return _forcedEntryOutput
    End Get
    Set(ByVal value As AuxiliaryOutput)
      If value IsNot Nothing AndAlso Not Parent.AuxiliaryOutputs.Contains(value) Then
        Throw New System.ArgumentException(Utils.GetResource("SelectAOonSameACU"))
      End If
      If value IsNot Nothing AndAlso value.Number > 8 Then
        Throw New ArgumentException(Utils.GetResource("SelectAObetween1and8"))
      End If
      _propertyHistory.Add("ForcedEntryOutput", ForcedEntryOutput, Me, False, "", True, Nothing)
      _forcedEntryOutput = value
      If _forcedEntryOutput Is Nothing Then
        _row("ForcedEntryOutput_ID") = DBNull.Value
      Else
        _row("ForcedEntryOutput_ID") = _forcedEntryOutput.ID
      End If
      Me.OnPropertyChanged(Door.ForcedEntryOutputEventArgs)
    End Set
  End Property

  <Required(ErrorMessageResourceName:="RequiredDoorOperationMode", ErrorMessageResourceType:=GetType(My.Resources.DataValidation))>
  <EnumDataType(GetType(Enums.DoorOperationMode), ErrorMessageResourceName:="RequiredDoorOperationMode", ErrorMessageResourceType:=GetType(My.Resources.DataValidation))>
  Public Property OperationMode As Enums.DoorOperationMode
    Get
      ' A deleted row or a DBNull field yields the enum member whose value is 0.
      Return CType(If(_row.RowState <> DataRowState.Deleted AndAlso Not IsDBNull(_row("OperationMode")), _row("OperationMode"), 0), Enums.DoorOperationMode)
    End Get
    Set(ByVal value As Enums.DoorOperationMode)
      ' EnumDataType rejects any value that is not defined in DoorOperationMode.
      Validator.ValidateProperty(value, OperationModeValidationContext)
      _propertyHistory.Add("OperationMode", OperationMode, Me, False, "", True, Nothing)
      _row("OperationMode") = value
      Me.OnPropertyChanged(Door.OperationModeEventArgs)
    End Set
  End Property

  ''' <summary>
  ''' This narrows the base Parent to ACU. The CType throws if the base parent is not an ACU.
  ''' </summary>
  Public Shadows ReadOnly Property Parent As ACU
    Get
      Return CType(MyBase.Parent, ACU)
    End Get
  End Property

  ''' <summary>
  ''' The attribute allows 0 to 99 and the setter also refuses 1, so the accepted values are 0 and 2
  ''' to 99.
  ''' </summary>
  <Required(ErrorMessageResourceName:="RequiredRelayUnlockTime", ErrorMessageResourceType:=GetType(My.Resources.DataValidation))>
  <Range(0, 99, ErrorMessageResourceName:="RequiredRelayUnlockTime", ErrorMessageResourceType:=GetType(My.Resources.DataValidation))>
  Public Property RelayUnlockTime As Integer
    Get
      Return If(_row.RowState <> DataRowState.Deleted AndAlso Not IsDBNull(_row("RelayUnlockTime")), CInt(_row("RelayUnlockTime")), 0)
    End Get
    Set(ByVal value As Integer)
      Validator.ValidateProperty(value, RelayUnlockTimeValidationContext)
      ' This check runs after attribute validation but before the history is recorded, so a
      ' rejected 1 leaves no trace.
      If value = 1 Then Throw New System.ArgumentException(Utils.GetResource("SelectRelayUnlockTime"))
      _propertyHistory.Add("RelayUnlockTime", RelayUnlockTime, Me, False, "", True, Nothing)
      _row("RelayUnlockTime") = value
      Me.OnPropertyChanged(Door.RelayUnlockTimeEventArgs)
    End Set
  End Property

  Public ReadOnly Property AssignedReaders As ReaderList
    Get
      If _assignedReaders Is Nothing Then
        ' IsRefreshing stays set on the parent for as long as the ReaderList builds itself from
        ' this door.
        Parent.IsRefreshing = True
        _assignedReaders = New ReaderList(Me)
        ' The handler is attached after construction, so collection events raised while the list
        ' loads do not mark the row modified.
        AddHandler _assignedReaders.CollectionChanged, AddressOf ReaderAssignmentChanged
        Parent.IsRefreshing = False
      End If
      Return _assignedReaders
    End Get
  End Property

  ''' <summary>
  ''' Unlike dual custody, FPI group range changes also mark an unchanged row modified, through
  ''' FPIGroupRangePropertyWasChanged.
  ''' </summary>
  Public ReadOnly Property FPIGroupRange As GroupRange
    Get
      If _fpiGroupRange Is Nothing Then
        _fpiGroupRange = New GroupRange(Me)
        _fpiGroupRange._propertyHistory = Me._propertyHistory
        AddHandler _fpiGroupRange.PropertyChanged, AddressOf FPIGroupRangePropertyWasChanged
      End If
      Return _fpiGroupRange
    End Get
  End Property

  ''' <summary>
  ''' Returns the error text for one property: each validation message on its own line, or an empty
  ''' string when the property is valid.
  ''' </summary>
  Default Public Overrides ReadOnly Property Item(ByVal propertyName As String) As String
    Get
      Dim result As String = String.Empty
      Select Case propertyName
        Case "AccessibilityDoorHeldOpenTime", "AccessibilityRelayUnlockTime", "DoorHeldOpenTime", "OperationMode", "RelayUnlockTime"
          Try
            Dim results As New List(Of ValidationResult)()
            Dim vc As New ValidationContext(Me, Nothing, Nothing) With {.MemberName = propertyName}
            ' The value is read through the property getter via TypeDescriptor, so the deleted and
            ' DBNull fallbacks of 0 apply here too.
            Validator.TryValidateProperty(TypeDescriptor.GetProperties(Me)(propertyName).GetValue(Me), vc, results)
            If results.Count > 0 Then
              Dim sb As New System.Text.StringBuilder()
              For Each singleResult As ValidationResult In results
                sb.AppendLine(singleResult.ErrorMessage)
              Next
              result = sb.ToString()
            End If
          Catch ex As ArgumentException
          End Try
        ' This case is deliberately empty. These properties report no error here and never reach
        ' the base indexer.
        Case "DoorHeldOpenOutput", "ForcedEntryOutput", "Parent", "AssignedReaders"
        Case Else
          result = MyBase.Item(propertyName)
      End Select
      Return result
    End Get
  End Property

  <Required(ErrorMessageResourceName:="RequiredShuntOnly", ErrorMessageResourceType:=GetType(My.Resources.DataValidation))>
  Public Property ShuntOnly As Boolean
    Get
      ' Unlike the other getters, this reads the field directly, with no fallback for deleted rows
      ' or DBNull. The 0 stored by the new-door constructor converts to False.
      Return CBool(_row("ShuntOnly"))
    End Get
    Set(ByVal value As Boolean)
      Validator.ValidateProperty(value, ShuntOnlyValidationContext)
      _propertyHistory.Add("ShuntOnly", ShuntOnly, Me, False, "", True, Nothing)
      _row("ShuntOnly") = value
      Me.OnPropertyChanged(Door.ShuntOnlyEventArgs)
    End Set
  End Property

#End Region

#Region "Constructors"

  ''' <summary>
  ''' Wraps a door row that already exists.
  ''' </summary>
  Protected Friend Sub New(ByVal row As DataRow, ByVal parent As ACU)
    MyBase.New(row, parent)
  End Sub

  Protected Friend Sub New(ByVal parent As ACU, ByVal name As String, ByVal number As Integer)
    ' Creates a fresh row through DAL. The defaults below all pass the setters' checks: 5 is
    ' within 0 to 99 and is not 1, 25 is within both held-open ranges, and 10 is within 2 to 99.
    MyBase.New(DAL.Door.Create(), parent, number)
    _row("Name") = name
    _row("Panel_ID") = parent.ID
    _row("OperationMode") = Enums.DoorOperationMode.UnlocksDoorAndShuntsDoorContact
    _row("RelayUnlockTime") = 5
    _row("DoorHeldOpenTime") = 25
    _row("AccessibilityDoorHeldOpenTime") = 25
    _row("AccessibilityRelayUnlockTime") = 10
    _row("ShuntOnly") = 0
    ' A new door gets its dual custody eagerly, with explicit defaults, so it always has one to
    ' save.
    _dualCustody = New DualCustody(_row, Me, 5, TimeZone.NotApplicable, Enums.DualCustodyMode.NotAssigned, Enums.DualCustodyMode.NotAssigned)
    _dualCustody._propertyHistory = Me._propertyHistory
    AddHandler _dualCustody.PropertyChanged, AddressOf PropertyWasChanged
  End Sub

#End Region

#Region "Methods - User Initiated"

  Public Function Lock() As Guid Implements IDoor.Lock
    Dim result As Guid = Guid.Empty
    ' The connectivity check comes before the role check. A disconnected caller gets Guid.Empty
    ' with no SecurityException and no transaction logged.
    If Not DAL.DbExtensions.DatabaseState.CanConnect Then Return result
    ' The principal must be a ValvivioPrincipal as well as hold the role. A different principal
    ' type holding the same role is refused.
    If Not (TypeOf Thread.CurrentPrincipal Is ValvivioPrincipal AndAlso Thread.CurrentPrincipal.IsInRole("CanArm")) Then
      Throw New SecurityException(Utils.GetResource("CanArm"))
    End If
    ' The returned Guid is the one the package call produced. The same arguments are used by
    ' RevertToTimeZoneAssigned whenever it locks.
    result = Comms.CreateDoorLockUnlockPackage(Me, "a", Enums.PackageType.DoorLock)
    ' The door is logged against Parent.Parent, which must be a Site or the CType throws.
    Dim transaction As New SystemTransaction(Enums.SystemTransactionType.Armed, "Lock Attempted", New List(Of Object)(New Object() {Me}), CType(Parent.Parent, Site), "", Nothing)
    transaction.Save()
    Return result
  End Function

  Public Function Pulse() As Guid Implements IDoor.Pulse
    Dim result As Guid = Guid.Empty
    If Not DAL.DbExtensions.DatabaseState.CanConnect Then Return result
    If Not (TypeOf Thread.CurrentPrincipal Is ValvivioPrincipal AndAlso Thread.CurrentPrincipal.IsInRole("CanPulse")) Then
      Throw New SecurityException(Utils.GetResource("CanPulse"))
    End If
    ' This check comes after the role check. With an unknown armed status nothing is sent or
    ' logged, and Guid.Empty is returned.
    If Object.Equals(ArmedStatus, Enums.ArmedStatus.Unknown) Then Return result
    result = Comms.CreateDoorPulsePackage(Me)
    Dim transaction As New SystemTransaction(Enums.SystemTransactionType.Pulse, "Pulse Attempted", New List(Of Object)(New Object() {Me}), CType(Parent.Parent, Site), "", Nothing)
    transaction.Save()
    Return result
  End Function

  Public Function TimedUnlock(ByVal minutes As Integer) As Guid Implements IDoor.TimedUnlock
    Dim result As Guid = Guid.Empty
    If Not DAL.DbExtensions.DatabaseState.CanConnect Then Return result
    If Not (TypeOf Thread.CurrentPrincipal Is ValvivioPrincipal AndAlso Thread.CurrentPrincipal.IsInRole("CanTimed")) Then
      Throw New SecurityException(Utils.GetResource("CanTimed"))
    End If
    ' Minutes must be between 2 and 10080 inclusive, where 10080 is 7 × 24 × 60, one week. This
    ' overload does not look at ArmedStatus.
    If minutes < 2 Or minutes > 10080 Then Throw New InvalidOperationException(Utils.GetDataValidationResource("InvalidUnlockTime"))
    result = Comms.CreateDoorTimedUnlockPackage(Me, minutes)
    Dim transaction As New SystemTransaction(Enums.SystemTransactionType.Disarmed, "Timed Unlock Attempted", New List(Of Object)(New Object() {Me}), CType(Parent.Parent, Site), "", Nothing)
    transaction.Save()
    Return result
  End Function

  ''' <summary>
  ''' Converts a target time into whole minutes from now and applies the same 2 to 10080 rule as the
  ''' minutes overload. An unknown armed status returns Guid.Empty silently.
  ''' </summary>
  Public Function TimedUnlock(ByVal untilTime As Date) As Guid
    Dim result As Guid = Guid.Empty
    If Not DAL.DbExtensions.DatabaseState.CanConnect Then Return result
    If Not (TypeOf Thread.CurrentPrincipal Is ValvivioPrincipal AndAlso Thread.CurrentPrincipal.IsInRole("CanTimed")) Then
      Throw New SecurityException(Utils.GetResource("CanTimed"))
    End If
    If Not Object.Equals(ArmedStatus, Enums.ArmedStatus.Unknown) Then
      ' Now is local time, so untilTime is measured against the local clock. A time in the past
      ' gives a negative span and throws below.
      Dim span As TimeSpan = untilTime.Subtract(Now)
      Dim totalMinutes As Integer = 0
      ' Seconds and smaller units are dropped. For example, a span of 1 day, 2 h, 30 min, 45 s
      ' gives 1440 + 120 + 30 = 1590 minutes.
      totalMinutes = span.Days * 24 * 60
      totalMinutes += span.Hours * 60
      totalMinutes += span.Minutes
      If totalMinutes >= 2 AndAlso totalMinutes <= 10080 Then
        result = Comms.CreateDoorTimedUnlockPackage(Me, totalMinutes)
        Dim transaction As New SystemTransaction(Enums.SystemTransactionType.Disarmed, "Timed Unlock Attempted", New List(Of Object)(New Object() {Me}), CType(Parent.Parent, Site), "", Nothing)
        transaction.Save()
      Else
        Throw New InvalidOperationException(Utils.GetDataValidationResource("InvalidUnlockTime"))
      End If
    End If
    Return result
  End Function

  Public Function Unlock() As Guid Implements IDoor.Unlock
    Dim result As Guid = Guid.Empty
    If Not DAL.DbExtensions.DatabaseState.CanConnect Then Return result
    If Not (TypeOf Thread.CurrentPrincipal Is ValvivioPrincipal AndAlso Thread.CurrentPrincipal.IsInRole("CanDisarm")) Then
      Throw New SecurityException(Utils.GetResource("CanDisarm"))
    End If
    ' Same flow as Lock, but with a different character argument and package type, and logged as
    ' Disarmed.
    result = Comms.CreateDoorLockUnlockPackage(Me, ChrW(129), Enums.PackageType.DoorUnlock)
    Dim transaction As New SystemTransaction(Enums.SystemTransactionType.Disarmed, "Unlock Attempted", New List(Of Object)(New Object() {Me}), CType(Parent.Parent, Site), "", Nothing)
    transaction.Save()
    Return result
  End Function

  Public Function RevertToTimeZoneAssigned() As Guid
    Dim result As Guid = Guid.Empty
    If Not DAL.DbExtensions.DatabaseState.CanConnect Then Return result
    If Not (TypeOf Thread.CurrentPrincipal Is ValvivioPrincipal AndAlso Thread.CurrentPrincipal.IsInRole("CanRevertToSchedule")) Then
      Throw New SecurityException(Utils.GetResource("RevertToSchedule"))
    End If
    ' For these three panel types a normal package is sent and no transaction is logged.
    If Parent.PanelType = Enums.PanelType.KC2A OrElse Parent.PanelType = Enums.PanelType.KC4A OrElse Parent.PanelType = Enums.PanelType.KC8A Then
      result = Comms.CreateDoorNormalPackage(Me)
    Else
      ' With no schedule assigned, reverting means locking.
      If Object.Equals(AssignedTimeZone, TimeZone.NotApplicable) Then
        result = Comms.CreateDoorLockUnlockPackage(Me, "a", Enums.PackageType.DoorLock)
        Dim transaction As New SystemTransaction(Enums.SystemTransactionType.Armed, "Revert To Assigned Schedule Attempted", New List(Of Object)(New Object() {Me}), CType(Parent.Parent, Site), "", Nothing)
        transaction.Save()
      Else
        ' Looks up the parent's live status entry for the assigned time zone. Find returns Nothing
        ' when there is no match, and then nothing is sent and Guid.Empty is returned.
        Dim status As TimeZoneStatus = Parent.TimeZonesStatus.ToList().Find(Function(tz) tz.TimeZoneSetting.TimeZone.ID = AssignedTimeZone.ID)
        If status IsNot Nothing Then
          ' An active time zone unlocks the door and an inactive one locks it, each logged with
          ' the matching transaction type.
          If status.Status = True Then
            result = Comms.CreateDoorLockUnlockPackage(Me, ChrW(129), Enums.PackageType.DoorUnlock)
            Dim transaction As New SystemTransaction(Enums.SystemTransactionType.Disarmed, "Revert To Assigned Schedule Attempted", New List(Of Object)(New Object() {Me}), CType(Parent.Parent, Site), "", Nothing)
            transaction.Save()
          ElseIf status.Status = False Then
            result = Comms.CreateDoorLockUnlockPackage(Me, "a", Enums.PackageType.DoorLock)
            Dim transaction As New SystemTransaction(Enums.SystemTransactionType.Armed, "Revert To Assigned Schedule Attempted", New List(Of Object)(New Object() {Me}), CType(Parent.Parent, Site), "", Nothing)
            transaction.Save()
          End If
        End If
      End If
    End If
    Return result
  End Function

#End Region

#Region "Methods - Overridden"

  Protected Overrides Sub PreSave()
    ' Dual custody writes to the shared row through its own object, so a change made only there
    ' can leave the row Unchanged. Forcing it to Modified makes the save include the door.
    If Me._row.RowState = DataRowState.Unchanged AndAlso Me._dualCustody IsNot Nothing AndAlso Me._dualCustody.WasModified Then Me._row.SetModified()
    MyBase.PreSave()
    DAL.Door.Add(_row)
  End Sub

  ''' <summary>
  ''' Saves dual custody inside the caller's transaction. It does nothing if dual custody was never
  ''' loaded.
  ''' </summary>
  Protected Friend Overloads Sub SaveDualCustody(ByVal transaction As System.Data.Common.DbTransaction)
    If Me._dualCustody IsNot Nothing Then _dualCustody.Save(transaction)
  End Sub

  Protected Friend Overrides Sub Delete()
    ' Loaded children are deleted before the door's own row is deleted through DAL and the base.
    If Me._assignedReaders IsNot Nothing Then _assignedReaders.DeleteAllItems()
    If Me._dualCustody IsNot Nothing Then _dualCustody.Delete()
    If Me._fpiGroupRange IsNot Nothing Then _fpiGroupRange.Delete()
    DAL.Door.Delete(_row)
    MyBase.Delete()
  End Sub

  Protected Friend Overrides Sub CheckForChanges(ByVal maxRowVersion As Long)
    ' All notifications are raised only when this row's version is newer than maxRowVersion. Dual
    ' custody is checked on every call regardless.
    If Me.OriginalRowVersion > maxRowVersion Then
      Me.RaisePropertyChangedEvents()
    End If
    If Me._dualCustody IsNot Nothing Then Me._dualCustody.CheckForChanges(maxRowVersion)
  End Sub

  Friend Overloads Sub RefreshAssignedReaders(ByVal keepChanges As Boolean)
    ' Refresh calls reach only children that were already created, so unloaded ones simply load
    ' fresh on their next access.
    If Me._assignedReaders IsNot Nothing Then Me._assignedReaders.Refresh(keepChanges, Nothing)
  End Sub

  Friend Overloads Sub RefreshDualCustody(ByVal keepChanges As Boolean)
    If Me._dualCustody IsNot Nothing Then Me._dualCustody.Refresh(keepChanges)
  End Sub

  Friend Overloads Sub RefreshFPIGroupRange(ByVal keepChanges As Boolean)
    If Me._fpiGroupRange IsNot Nothing Then Me._fpiGroupRange.Refresh(keepChanges)
  End Sub

  ''' <summary>
  ''' The base is accepted first, then the loaded children, then the row through DAL unless it is
  ''' detached. Only then is the history cleared, so it matches the accepted state.
  ''' </summary>
  Friend Overloads Overrides Sub AcceptChanges()
    MyBase.AcceptChanges()
    If Me._assignedReaders IsNot Nothing Then Me._assignedReaders.AcceptChanges()
    If Me._dualCustody IsNot Nothing Then Me._dualCustody.AcceptChanges()
    If Me._fpiGroupRange IsNot Nothing Then Me._fpiGroupRange.AcceptChanges()
    If Not _row.RowState = DataRowState.Detached Then DAL.Door.AcceptChanges(_row)
    Me._propertyHistory.Clear()
    If Me._savedSystemTransaction IsNot Nothing Then
      _savedSystemTransaction.AcceptChanges()
      _savedSystemTransaction = Nothing
    End If
  End Sub

  Public Overrides Sub RejectChanges()
    MyBase.RejectChanges()
    ' Clearing the cached outputs makes the next getter resolve them again from the reverted IDs.
    Me._doorHeldOpenOutput = Nothing
    Me._forcedEntryOutput = Nothing
    If Me._assignedReaders IsNot Nothing Then Me._assignedReaders.RejectChanges()
    If Me._dualCustody IsNot Nothing Then Me._dualCustody.RejectChanges()
    If Me._fpiGroupRange IsNot Nothing Then Me._fpiGroupRange.RejectChanges()
    Me._propertyHistory.Clear()
    If Me._savedSystemTransaction IsNot Nothing Then
      Me._savedSystemTransaction.RejectChanges()
      _savedSystemTransaction = Nothing
    End If
    ' Notifications are raised only for an attached row that has an original version, not for one
    ' that was only ever added.
    If _row.RowState <> DataRowState.Detached AndAlso _row.HasVersion(DataRowVersion.Original) Then Me.RaisePropertyChangedEvents()
  End Sub

  Protected Overrides Sub RaisePropertyChangedEvents()
    MyBase.RaisePropertyChangedEvents()
    Me.OnPropertyChanged(AccessibilityDoorHeldOpenTimeEventArgs)
    Me.OnPropertyChanged(AccessibilityRelayUnlockTimeEventArgs)
    ' The output notification fires only when the cache disagrees with the row: cache empty but ID
    ' set, cache set but ID DBNull, or IDs that differ. Clearing the cache forces a new lookup.
    If (_doorHeldOpenOutput Is Nothing And Not IsDBNull(_row("DoorHeldOpenOutput_ID"))) OrElse (_doorHeldOpenOutput IsNot Nothing And IsDBNull(_row("DoorHeldOpenOutput_ID"))) OrElse _
    (_doorHeldOpenOutput IsNot Nothing AndAlso Not IsDBNull(_row("DoorHeldOpenOutput_ID")) AndAlso Not Object.Equals(_row("DoorHeldOpenOutput_ID"), _doorHeldOpenOutput.ID)) Then
      _doorHeldOpenOutput = Nothing
      Me.OnPropertyChanged(Door.DoorHeldOpenOutputEventArgs)
    End If
    Me.OnPropertyChanged(DoorHeldOpenTimeEventArgs)
    If (_forcedEntryOutput Is Nothing And Not IsDBNull(_row("ForcedEntryOutput_ID"))) OrElse (_forcedEntryOutput IsNot Nothing And IsDBNull(_row("ForcedEntryOutput_ID"))) OrElse _
    (_forcedEntryOutput IsNot Nothing AndAlso Not IsDBNull(_row("ForcedEntryOutput_ID")) AndAlso Not Object.Equals(_row("ForcedEntryOutput_ID"), _forcedEntryOutput.ID)) Then
      _forcedEntryOutput = Nothing
      Me.OnPropertyChanged(Door.ForcedEntryOutputEventArgs)
    End If
    Me.OnPropertyChanged(OperationModeEventArgs)
    Me.OnPropertyChanged(RelayUnlockTimeEventArgs)
    Me.OnPropertyChanged(DualCustodyEventArgs)
    Me.OnPropertyChanged(ShuntOnlyEventArgs)
  End Sub

  Public Overrides Function Validate(ByVal validationErrors As System.Collections.Generic.List(Of ValvivioValidationError)) As Boolean
    Dim result As Boolean = True
    If WasModified Then
      ' The non-short-circuit And runs both validations, so the base and dual custody both add
      ' their errors even if the first fails. Reading DualCustody creates it if absent. An
      ' unmodified door returns True.
      result = result And MyBase.Validate(validationErrors) And Me.DualCustody.Validate(validationErrors)
    End If
    Return result
  End Function

#End Region

#Region "Event Handlers"

  Private Sub ReaderAssignmentChanged(ByVal sender As Object, ByVal e As System.Collections.Specialized.NotifyCollectionChangedEventArgs)
    ' A change to the reader assignments marks an unchanged row modified so that the door is
    ' included in the next save.
    If _row IsNot Nothing AndAlso _row.RowState = DataRowState.Unchanged Then _row.SetModified()
    OnPropertyChanged(AssignedReadersEventArgs)
  End Sub

  Private Sub PropertyWasChanged(ByVal sender As Object, ByVal e As PropertyChangedEventArgs)
    ' Child changes are forwarded as a single DualCustody notification. LastRefreshed is ignored
    ' so that refresh bookkeeping raises nothing. The row is not marked here because PreSave
    ' covers dual custody changes.
    If Not e.PropertyName = "LastRefreshed" Then Me.OnPropertyChanged(Door.DualCustodyEventArgs)
  End Sub

  Private Sub FPIGroupRangePropertyWasChanged(ByVal sender As Object, ByVal e As PropertyChangedEventArgs)
    If Not e.PropertyName = "LastRefreshed" Then
      ' Mirrors ReaderAssignmentChanged: a real change in the group range marks the row modified
      ' and then notifies listeners.
      If _row IsNot Nothing AndAlso _row.RowState = DataRowState.Unchanged Then _row.SetModified()
      Me.OnPropertyChanged(Door.FPIGroupRangeEventArgs)
    End If
  End Sub

#End Region

End Class
