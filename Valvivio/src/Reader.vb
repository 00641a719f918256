' Wraps one reader's DataRow and exposes its settings (direction, anti-passback, RTE, time-zone
' on/off modes) as validated, change-tracked properties. Each setter records the old value in
' _propertyHistory, writes the row, then raises PropertyChanged and ItemChanged. On an ACU the
' reader's name follows its door, kept in step by handlers on the door's PropertyChanged and on
' JoinDoorReaders.ReaderAssignmentAdded; elsewhere it is built from a resource and the reader
' number. Save writes Present3, the reader row and the status row, then a system transaction built
' from the history, which AcceptChanges or RejectChanges later settles. ChangeMode and
' RevertToTimeZoneAssigned send mode requests through Comms and log an attempt transaction.
Imports System.ComponentModel
Imports System.ComponentModel.DataAnnotations
Imports System.Data.Common
Imports System.Runtime.Serialization
Imports System.Text
Imports Valvivio.DAL
Imports Valvivio.Enums

<DataContract()> _
Public Class Reader
    Inherits TogglableDevice


    ''' <summary>
    ''' Shared argument objects are reused for every notification instead of being built on each
    ''' raise.
    ''' </summary>
    Protected Shared ReadOnly AntiPassbackEventArgs As PropertyChangedEventArgs = New PropertyChangedEventArgs("AntiPassback")
    Protected Shared ReadOnly RTEEventArgs As PropertyChangedEventArgs = New PropertyChangedEventArgs("RTE")
    Protected Shared ReadOnly DirectionEventArgs As PropertyChangedEventArgs = New PropertyChangedEventArgs("Direction")
    Protected Shared ReadOnly TimeZoneOffModeEventArgs As PropertyChangedEventArgs = New PropertyChangedEventArgs("TimeZoneOffMode")
    Protected Shared ReadOnly TimeZoneOnModeEventArgs As PropertyChangedEventArgs = New PropertyChangedEventArgs("TimeZoneOnMode")
    ''' <summary>
    ''' Carries "Name" and is raised whenever _name is refreshed from the door.
    ''' </summary>
    Protected Shared ReadOnly ReaderNameEventArgs As PropertyChangedEventArgs = New PropertyChangedEventArgs("Name")
    Protected Shared ReadOnly Present3EventArgs As PropertyChangedEventArgs = New PropertyChangedEventArgs("Present3")
    Protected Shared ReadOnly AssignedDoorEventArgs As PropertyChangedEventArgs = New PropertyChangedEventArgs("AssignedDoor")

    ''' <summary>
    ''' Raised by each setter, and relayed from Present3 through ItemWasChanged, in which case the
    ''' sender is the Present3 object rather than this reader.
    ''' </summary>
    Friend Event ItemChanged(ByVal sender As Object)

    ''' <summary>
    ''' Set by the new-ACU constructor or loaded on first read of the Present3 property.
    ''' </summary>
    Private _present3 As Present3 'Nothing on first init
    Private _name As String
    Private _parentDoor As Door
    ''' <summary>
    ''' Transaction written by the last Save. It is held until AcceptChanges or RejectChanges, and a
    ''' repeated Save rejects it before making a new one.
    ''' </summary>
    Private _savedSystemTransaction As SystemTransaction = Nothing
    ''' <summary>
    ''' Built once per instance with MemberName set, so each setter can validate the incoming value
    ''' against the attributes of its own property.
    ''' </summary>
    Private DirectionValidationContext As Object = New ComponentModel.DataAnnotations.ValidationContext(Me, Nothing, Nothing) With {.MemberName = "Direction"}
    Private TimeZoneOffModeValidationContext As Object = New ComponentModel.DataAnnotations.ValidationContext(Me, Nothing, Nothing) With {.MemberName = "TimeZoneOffMode"}
    Private TimeZoneOnModeValidationContext As Object = New ComponentModel.DataAnnotations.ValidationContext(Me, Nothing, Nothing) With {.MemberName = "TimeZoneOnMode"}

    ''' <summary>
    ''' Loading constructor. On an ACU it fills the door-reader join data for this reader's ID and
    ''' takes the name of the door that the join points to. Other panels name by number: 1 gives
    ''' "&lt;CabA&gt; #1", 2 gives "&lt;CabB&gt; #2", and 3 gives "&lt;Reader&gt; #3".
    ''' </summary>
    Protected Friend Sub New(ByVal row As DataRow, ByVal parent As Panel)
        MyBase.New(row, parent)

        If TypeOf parent Is ACU Then
            JoinDoorReaders.PopulateBasedOnReader(CType(row.Item("ID"), Guid), False, False)
            Dim doorId = JoinDoorReaders.FindDoorID(CType(row.Item("ID"), Guid))

            ' Picks the door in the ACU's list whose ID equals the joined door ID.
            _parentDoor = CType(parent, ACU).Doors.FirstOrDefault(Function(x) Equals(x.ID, doorId))
            _name = _parentDoor.Name
            AddHandler _parentDoor.PropertyChanged, AddressOf ParentDoorPropertyChanged

            ' Lets a later assignment of this reader to another door re-point _parentDoor (see
            ' ReaderAssignmentAdded).
            AddHandler JoinDoorReaders.ReaderAssignmentAdded, AddressOf ReaderAssignmentAdded
        Else
            Select Case Number
                Case 1
                    _name = String.Format("{0} #{1}", Utils.GetResource("CabA"), Number)
                Case 2
                    _name = String.Format("{0} #{1}", Utils.GetResource("CabB"), Number)
                Case Else
                    _name = String.Format("{0} #{1}", Utils.GetResource("Reader"), Number)
            End Select
        End If

    End Sub

    ''' <summary>
    ''' Creates a new reader on an ACU with defaults: direction In, anti-passback and RTE off, and
    ''' both time-zone modes CardOrKeypad. It also creates a Present3 that shares this reader's
    ''' property history.
    ''' </summary>
    Protected Friend Sub New(ByVal parent As ACU, ByVal parentDoor As Door, ByVal number As Integer)
        MyBase.New(DAL.Reader.Create(), parent, number)

        _parentDoor = parentDoor

        _row("Panel_ID") = parent.ID
        _row("Direction") = Direction.In
        _row("AntiPassback") = False
        _row("TimeZoneOnMode") = TimeZoneMode.CardOrKeypad
        _row("TimeZoneOffMode") = TimeZoneMode.CardOrKeypad
        _row("RTE") = False

        _name = _parentDoor.Name
        AddHandler _parentDoor.PropertyChanged, AddressOf ParentDoorPropertyChanged
        AddHandler JoinDoorReaders.ReaderAssignmentAdded, AddressOf ReaderAssignmentAdded
        'setup present3
        _present3 = New Present3(Me, "Present3 for Reader # (" & (CStr(Number)) & ")", _propertyHistory)

        ' Storing the child's ID lets the Present3 property reload it after the row has been
        ' saved.
        _row("Present3_ID") = _present3.ID

        ' Present3 edits then mark this row modified and bubble up as ItemChanged.
        AddHandler _present3.ItemChanged, AddressOf ItemWasChanged
    End Sub

    ''' <summary>
    ''' ECU readers get the same defaults but no door, handlers or Present3. Their name is always
    ''' "&lt;Reader&gt; #n", even for numbers 1 and 2.
    ''' </summary>
    Protected Friend Sub New(ByVal parent As ECU, ByVal number As Integer)
        MyBase.New(DAL.Reader.Create(), parent, number)

        _row("Panel_ID") = parent.ID
        _row("Direction") = Direction.In
        _row("AntiPassback") = False
        _row("TimeZoneOnMode") = TimeZoneMode.CardOrKeypad
        _row("TimeZoneOffMode") = TimeZoneMode.CardOrKeypad
        _row("RTE") = False

        _name = String.Format("{0} #{1}", Utils.GetResource("Reader"), number)
    End Sub

    ''' <summary>
    ''' Called by Save only for rows that are not deleted, so the row is added through DAL.Reader
    ''' before being saved.
    ''' </summary>
    Protected Overrides Sub PreSave()
        MyBase.PreSave()
        DAL.Reader.Add(_row)
    End Sub

    ''' <summary>
    ''' The row is removed through DAL.Reader before the base deletion runs.
    ''' </summary>
    Protected Friend Overrides Sub Delete()
        DAL.Reader.Delete(_row)
        MyBase.Delete()
    End Sub

#Region "Properties"

    <StringLength(60, ErrorMessageResourceName:="LengthName", ErrorMessageResourceType:=GetType(My.Resources.DataValidation)),
    DataMember(Order:=0, Name:="Name")>
    Public Overrides Property Name As String
        Get
            ' Appends the direction's enum name, so a door named "Lobby" with direction In reads
            ' "Lobby (In)".
            Return String.Format("{0} ({1})", _name, Direction.ToString)
        End Get
        Set(ByVal value As String)
            ' Always throws; the name comes only from the door or the reader number.
            Throw New System.NotImplementedException("You cannot set the name of a reader")
        End Set
    End Property

    <Required(ErrorMessageResourceName:="RequiredAntiPassback", ErrorMessageResourceType:=GetType(My.Resources.DataValidation))>
    Public Property AntiPassback As Boolean
        Get
            ' Deleted rows and DBNull read as False, so bindings never fail on a removed reader.
            Return If(_row.RowState = DataRowState.Deleted OrElse IsDBNull(_row("AntiPassback")), False, _row("AntiPassback"))
        End Get
        Set(ByVal value As Boolean)
            ' The old value is read through the getter before the row is overwritten, so the
            ' history holds what was there before.
            _propertyHistory.Add("AntiPassback", AntiPassback, Me, False, "", True, Nothing)
            _row("AntiPassback") = value
            OnPropertyChanged(AntiPassbackEventArgs)

            RaiseEvent ItemChanged(Me)
        End Set
    End Property

    <Required(ErrorMessageResourceName:="RequiredDirection", ErrorMessageResourceType:=GetType(My.Resources.DataValidation)),
    EnumDataType(GetType(Direction), ErrorMessageResourceName:="EnumDirection", ErrorMessageResourceType:=GetType(My.Resources.DataValidation))>
    Public Property Direction As Direction
        Get
            ' Deleted or null rows read as 0; otherwise the stored value is converted to
            ' Direction.
            Return If(_row.RowState = DataRowState.Deleted OrElse IsDBNull(_row("Direction")), 0, _row("Direction"))
        End Get
        Set(ByVal value As Direction)
            ' ValidateProperty throws before anything is recorded or written, so a rejected value
            ' leaves the row and the history untouched.
            System.ComponentModel.DataAnnotations.Validator.ValidateProperty(value, DirectionValidationContext)
            _propertyHistory.Add("Direction", CType(_row("Direction"), Direction), Me, False, "", True, Nothing)
            _row("Direction") = value
            OnPropertyChanged(DirectionEventArgs)

            RaiseEvent ItemChanged(Me)
        End Set
    End Property

    ''' <summary>
    ''' Shadows the base Parent only to return it typed as Panel.
    ''' </summary>
    Public Shadows ReadOnly Property Parent As Panel
        Get
            Return CType(MyBase.Parent, Panel)
        End Get
    End Property

    Public ReadOnly Property Present3 As Present3
        Get
            ' Loads lazily, only while nothing is loaded and the row holds a Present3_ID; a row
            ' without one yields Nothing. Because loading happens once, the handler is attached
            ' once.
            If _present3 Is Nothing AndAlso Not IsDBNull(_row("Present3_ID")) Then
                _present3 = DAL.Present3.GetPresent3(CType(_row("Present3_ID"), Guid), Me)
                AddHandler _present3.ItemChanged, AddressOf ItemWasChanged
            End If

            Return _present3
        End Get
    End Property

    Public Property AssignedDoor As Door
        Get
            Return _parentDoor
        End Get
        Set(ByVal value As Door)
            ' The old door is recorded first. This setter never writes _parentDoor itself; the
            ' field changes only through ParentDoor, ReaderAssignmentChanged or
            ' ReaderAssignmentAdded.
            _propertyHistory.Add("AssignedDoor", AssignedDoor, Me, False, "", True, Nothing)
            Dim newDoor = value
            Dim oldDoor = _parentDoor
            ' Reassignment is asked of the old door's reader list. If there is no old door, or it
            ' equals the new one, nothing moves but the notifications below still fire.
            If oldDoor IsNot Nothing AndAlso Not oldDoor = newDoor Then
                oldDoor.AssignedReaders.ReassignReader(Me, newDoor)
            End If
            OnPropertyChanged(AssignedDoorEventArgs)
            OnPropertyChanged(NameEventArgs)

            RaiseEvent ItemChanged(Me)
        End Set
    End Property

    ''' <summary>
    ''' Assigns the field directly under the "AssignedDoor" history key. Unlike
    ''' ReaderAssignmentChanged, it neither moves the PropertyChanged handler nor refreshes _name.
    ''' </summary>
    Friend Property ParentDoor As Door
        Get
            Return _parentDoor
        End Get
        Set(ByVal value As Door)
            _propertyHistory.Add("AssignedDoor", AssignedDoor, Me, False, "", True, Nothing)
            _parentDoor = value
            OnPropertyChanged(AssignedDoorEventArgs)
            OnPropertyChanged(NameEventArgs)

            RaiseEvent ItemChanged(Me)
        End Set
    End Property

    <Required(ErrorMessageResourceName:="RequiredTimeZoneMode", ErrorMessageResourceType:=GetType(My.Resources.DataValidation)),
    EnumDataType(GetType(TimeZoneMode), ErrorMessageResourceName:="RequiredTimeZoneMode", ErrorMessageResourceType:=GetType(My.Resources.DataValidation))>
    Public Property TimeZoneOffMode As TimeZoneMode
        Get
            ' Same pattern as Direction: deleted or null rows read as 0.
            Return If(_row.RowState = DataRowState.Deleted OrElse IsDBNull(_row("TimeZoneOffMode")), 0, _row("TimeZoneOffMode"))
        End Get
        Set(ByVal value As TimeZoneMode)
            System.ComponentModel.DataAnnotations.Validator.ValidateProperty(value, TimeZoneOffModeValidationContext)
            ' The old mode is kept in history as its enum name, whereas Direction keeps the enum
            ' value.
            _propertyHistory.Add("TimeZoneOffMode", CType(_row("TimeZoneOffMode"), TimeZoneMode).ToString, Me, False, "", True, Nothing)
            _row("TimeZoneOffMode") = value
            OnPropertyChanged(TimeZoneOffModeEventArgs)

            RaiseEvent ItemChanged(Me)
        End Set
    End Property

    <Required(ErrorMessageResourceName:="RequiredTimeZoneMode", ErrorMessageResourceType:=GetType(My.Resources.DataValidation)),
    EnumDataType(GetType(TimeZoneMode), ErrorMessageResourceName:="RequiredTimeZoneMode", ErrorMessageResourceType:=GetType(My.Resources.DataValidation))>
    Public Property TimeZoneOnMode As TimeZoneMode
        Get
            ' Deleted or null rows read as 0.
            Return If(_row.RowState = DataRowState.Deleted OrElse IsDBNull(_row("TimeZoneOnMode")), 0, _row("TimeZoneOnMode"))
        End Get
        Set(ByVal value As TimeZoneMode)
            System.ComponentModel.DataAnnotations.Validator.ValidateProperty(value, TimeZoneOnModeValidationContext)
            ' The old mode is recorded as its enum name before the new value is written.
            _propertyHistory.Add("TimeZoneOnMode", CType(_row("TimeZoneOnMode"), TimeZoneMode).ToString, Me, False, "", True, Nothing)
            _row("TimeZoneOnMode") = value
            OnPropertyChanged(TimeZoneOnModeEventArgs)

            RaiseEvent ItemChanged(Me)
        End Set
    End Property

    <Required(ErrorMessageResourceName:="RequiredRTE", ErrorMessageResourceType:=GetType(My.Resources.DataValidation))>
    Public Property RTE As Boolean
        Get
            ' Deleted rows and DBNull read as False.
            Return If(_row.RowState = DataRowState.Deleted OrElse IsDBNull(_row("RTE")), False, _row("RTE"))
        End Get
        Set(ByVal value As Boolean)
            _propertyHistory.Add("RTE", RTE, Me, False, "", True, Nothing)
            _row("RTE") = value
            OnPropertyChanged(RTEEventArgs)

            RaiseEvent ItemChanged(Me)
        End Set
    End Property

    ''' <summary>
    ''' Error text per property. Present3 and Parent yield empty. The five settings are validated
    ''' against their current value, read through TypeDescriptor, with messages joined one per line.
    ''' Any other name goes to the base.
    ''' </summary>
    Public Overrides ReadOnly Property Item(ByVal propertyName As String) As String
        Get
            Dim result As String = String.Empty
            Select Case propertyName
                Case "Present3", "Parent"
                Case "Direction", "TimeZoneOnMode", "TimeZoneOffMode", "AntiPassback", "RTE"
                    Try
                        Dim errors As List(Of System.ComponentModel.DataAnnotations.ValidationResult) = New List(Of System.ComponentModel.DataAnnotations.ValidationResult)
                        Dim validationContext = New System.ComponentModel.DataAnnotations.ValidationContext(Me, Nothing, Nothing) With {.MemberName = propertyName}
                        System.ComponentModel.DataAnnotations.Validator.TryValidateProperty(TypeDescriptor.GetProperties(Me)(propertyName).GetValue(Me), validationContext, errors)
                        If errors.Count > 0 Then
                            Dim sb As New StringBuilder
                            For Each validationError In errors
                                sb.AppendLine(validationError.ErrorMessage)
                            Next
                            result = sb.ToString
                        End If
                    Catch ex As ArgumentException
                        'Ignore exceptions
                    End Try
                Case Else
                    result = MyBase.Item(propertyName)
            End Select
            Return result
        End Get
    End Property
#End Region

    ''' <summary>
    ''' Does nothing unless the reader was modified. Any transaction from an earlier, unaccepted
    ''' Save is rejected first, so only one is ever pending.
    ''' </summary>
    Protected Friend Overloads Sub Save(ByVal transaction As DbTransaction)
        If Not WasModified Then Exit Sub

        If _savedSystemTransaction IsNot Nothing Then
            _savedSystemTransaction.RejectChanges()
        End If

        Dim savedSysStatus As SystemTransactionType = Nothing
        ' Row state picks the transaction kind: Detached means the row was never added and maps to
        ' Created, Deleted maps to Deleted, and any other state maps to Updated.
        If _row.RowState = DataRowState.Detached Then
            savedSysStatus = SystemTransactionType.Created
        ElseIf _row.RowState = DataRowState.Deleted Then
            savedSysStatus = SystemTransactionType.Deleted
        Else
            savedSysStatus = SystemTransactionType.Updated
        End If

        ' PreSave adds the row, so it must run before DAL.Reader.Save and is skipped for deleted
        ' rows. Present3 is saved ahead of the reader row.
        If _row.RowState <> DataRowState.Deleted Then PreSave()
        If _present3 IsNot Nothing Then _present3.Save(transaction)
        DAL.Reader.Save(_row, transaction)
        SaveStatusRow(transaction)

        ' When the history has entries but none under the reader's own keys, for example entries
        ' from the Present3 created with this history, the transaction gets a description naming
        ' the reader. Otherwise the description is left empty.
        If _propertyHistory.Count > 0 Then
            If Not (_propertyHistory.HasPropertyHistory("Name") Or
            _propertyHistory.HasPropertyHistory("AntiPassback") Or
            _propertyHistory.HasPropertyHistory("Direction") Or
            _propertyHistory.HasPropertyHistory("AssignedDoor") Or
            _propertyHistory.HasPropertyHistory("TimeZoneOffMode") Or
            _propertyHistory.HasPropertyHistory("RTE") Or
            _propertyHistory.HasPropertyHistory("TimeZoneOnMode")) Then
                _savedSystemTransaction = PropertyHistory.CreateSystemTransaction(savedSysStatus, New List(Of Object) From {Me}, _propertyHistory, Parent.Parent, $"Present 3 Settings Updated {Name.ToString}", "")
            Else
                _savedSystemTransaction = PropertyHistory.CreateSystemTransaction(savedSysStatus, New List(Of Object) From {Me}, _propertyHistory, Parent.Parent, "", "")
            End If
            _savedSystemTransaction.Save(transaction)
        End If

    End Sub

    ''' <summary>
    ''' After the base check, a stored version newer than maxRowVersion re-raises every notification
    ''' so views reread the row. Present3 is checked in either case.
    ''' </summary>
    Protected Friend Overrides Sub CheckForChanges(ByVal maxRowVersion As Long)
        MyBase.CheckForChanges(maxRowVersion)
        If OriginalRowVersion > maxRowVersion Then
            RaisePropertyChangedEvents()
        End If
        If _present3 IsNot Nothing Then _present3.CheckForChanges()
    End Sub

    ''' <summary>
    ''' The DAL accept is skipped for Detached rows. History is cleared and the pending transaction
    ''' is accepted and dropped. Present3 is accepted separately through AcceptP3Changes.
    ''' </summary>
    Friend Overrides Sub AcceptChanges()
        MyBase.AcceptChanges()
        If _row.RowState <> DataRowState.Detached Then
            DAL.Reader.AcceptChanges(_row)
        End If
        _propertyHistory.Clear()
        If _savedSystemTransaction IsNot Nothing Then
            _savedSystemTransaction.AcceptChanges()
            _savedSystemTransaction = Nothing
        End If
    End Sub

    ''' <summary>
    ''' After the base and Present3 are rolled back, every property is re-announced so bindings show
    ''' the restored values. Then the history and the pending transaction are discarded.
    ''' </summary>
    Public Overrides Sub RejectChanges()
        MyBase.RejectChanges()
        If _present3 IsNot Nothing Then _present3.RejectChanges()
        RaisePropertyChangedEvents()
        _propertyHistory.Clear()
        If _savedSystemTransaction IsNot Nothing Then
            _savedSystemTransaction.RejectChanges()
            _savedSystemTransaction = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Announces every reader property, including Name, Present3 and AssignedDoor.
    ''' </summary>
    Protected Overrides Sub RaisePropertyChangedEvents()
        MyBase.RaisePropertyChangedEvents()
        OnPropertyChanged(AntiPassbackEventArgs)
        OnPropertyChanged(RTEEventArgs)
        OnPropertyChanged(DirectionEventArgs)
        OnPropertyChanged(TimeZoneOffModeEventArgs)
        OnPropertyChanged(TimeZoneOnModeEventArgs)
        OnPropertyChanged(ReaderNameEventArgs)
        OnPropertyChanged(Present3EventArgs)
        OnPropertyChanged(AssignedDoorEventArgs)
    End Sub

    Friend Sub AcceptP3Changes()
        If _present3 IsNot Nothing Then
            _present3.AcceptChanges()
        End If
    End Sub

    ''' <summary>
    ''' Unmodified readers pass without checks. The non-short-circuit And still collects Present3's
    ''' errors when the base validation fails.
    ''' </summary>
    Public Overrides Function Validate(ByVal validationErrors As List(Of ValvivioValidationError)) As Boolean
        If WasModified Then
            Return MyBase.Validate(validationErrors) And
                If(_present3 Is Nothing, True, _present3.Validate(validationErrors))
        Else
            Return True
        End If
    End Function

    ''' <summary>
    ''' Sends a mode change only while the database can be reached. It returns the Guid from Comms,
    ''' or Guid.Empty if nothing was sent, and logs an Attempt transaction labelled with the
    ''' localized mode name.
    ''' </summary>
    Public Function ChangeMode(Mode As TimeZoneMode) As Guid
        Dim rc As Guid = Guid.Empty
        If DbExtensions.DatabaseState.CanConnect Then
            rc = Comms.CreateChangeReaderMode(Me, Mode)
            Dim sysTran As New SystemTransaction(SystemTransactionType.Attempt, $"Change Reader Mode Attempted - ({Utils.GetEnumResource(Mode)})", New List(Of Object) From {Me}, Parent.Parent.Parent, "", Nothing)
            sysTran.Save()
        End If

        Return rc
    End Function

    ''' <summary>
    ''' Returns Guid.Empty when offline or when no command is needed.
    ''' </summary>
    Public Function RevertToTimeZoneAssigned() As Guid
        Dim rc As Guid = Guid.Empty
        If DbExtensions.DatabaseState.CanConnect Then
            ' With no schedule assigned, mode 0 is sent and an Armed transaction is logged.
            If Equals(AssignedTimeZone, TimeZone.NotApplicable) Then
                rc = Comms.CreateChangeReaderMode(Me, 0)
                Dim sysTran As New SystemTransaction(SystemTransactionType.Armed, "Revert To Assigned Schedule Attempted", New List(Of Object) From {Me}, Parent.Parent.Parent, "", Nothing)
                sysTran.Save()
            Else
                Dim tzStatus As TimeZoneStatus = Nothing
                ' Only ACU and ECU parents are searched. For any other panel tzStatus stays
                ' Nothing and nothing is sent.
                Select Case Parent.GetType
                    Case GetType(ACU)
                        tzStatus = CType(Parent, ACU).TimeZonesStatus.ToList.Find(Function(tz) tz.TimeZoneSetting.TimeZone.ID = AssignedTimeZone.ID)
                    Case GetType(ECU)
                        tzStatus = CType(Parent, ECU).TimeZonesStatus.ToList.Find(Function(tz) tz.TimeZoneSetting.TimeZone.ID = AssignedTimeZone.ID)
                End Select

                If tzStatus IsNot Nothing Then
                    ' VB evaluates <> before And, so this reads: the zone is active and the
                    ' reader's current Status differs from TimeZoneOnMode. For example, an active
                    ' zone while the reader sits in another mode sends the on-mode and logs
                    ' Disarmed.
                    If tzStatus.Status And CInt(Status) <> Me.TimeZoneOnMode Then
                        rc = Comms.CreateChangeReaderMode(Me, Me.TimeZoneOnMode)
                        Dim sysTran As New SystemTransaction(SystemTransactionType.Disarmed, "Revert To Assigned Schedule Attempted", New List(Of Object) From {Me}, Parent.Parent.Parent, "", Nothing)
                        sysTran.Save()
                    ElseIf Not tzStatus.Status And CInt(Status) <> Me.TimeZoneOffMode Then
                        rc = Comms.CreateChangeReaderMode(Me, Me.TimeZoneOffMode)
                        Dim sysTran As New SystemTransaction(SystemTransactionType.Armed, "Revert To Assigned Schedule Attempted", New List(Of Object) From {Me}, Parent.Parent.Parent, "", Nothing)
                        sysTran.Save()
                    End If
                End If
            End If

        End If

        Return rc
    End Function

    ''' <summary>
    ''' Passes keepChanges through to Present3; does nothing when Present3 has not been loaded.
    ''' </summary>
    Friend Sub RefreshPresent3(ByVal keepChanges As Boolean)
        If _present3 IsNot Nothing Then
            _present3.Refresh(keepChanges)
        End If
    End Sub

    ''' <summary>
    ''' Only door renames matter here: the new door name is copied into _name and the reader's Name
    ''' is re-announced.
    ''' </summary>
    Private Sub ParentDoorPropertyChanged(ByVal sender As Object, ByVal e As PropertyChangedEventArgs)
        Dim parentDoor As Door = CType(sender, Door)
        If e.PropertyName = "Name" Then
            _name = parentDoor.Name
            OnPropertyChanged(ReaderNameEventArgs)
        End If
    End Sub

    ''' <summary>
    ''' Every subscribed reader receives this event, so only the reader whose ID matches reacts. It
    ''' moves its handler from the old door to the matching door in the ACU's list. The cast holds
    ''' because the handler is attached only on ACU paths.
    ''' </summary>
    Private Sub ReaderAssignmentAdded(ByVal doorID As Guid, ByVal readerID As Guid)
        If Equals(readerID, ID) Then
            RemoveHandler _parentDoor.PropertyChanged, AddressOf ParentDoorPropertyChanged
            _parentDoor = CType(Parent, ACU).Doors.FirstOrDefault(Function(x As Door) Equals(x.ID, doorID))
            AddHandler _parentDoor.PropertyChanged, AddressOf ParentDoorPropertyChanged

            _name = _parentDoor.Name
            OnPropertyChanged(ReaderNameEventArgs)
        End If

    End Sub

    ''' <summary>
    ''' Moves the door handler and takes the new door's name. An Unchanged row is marked Modified so
    ''' the reassignment counts as a change even though no column is written here. No history entry
    ''' or ItemChanged is raised.
    ''' </summary>
    Friend Sub ReaderAssignmentChanged(ByVal newDoor As Door)
        If _parentDoor IsNot Nothing Then
            RemoveHandler _parentDoor.PropertyChanged, AddressOf ParentDoorPropertyChanged
        End If

        _parentDoor = newDoor
        AddHandler _parentDoor.PropertyChanged, AddressOf ParentDoorPropertyChanged

        _name = _parentDoor.Name
        If _row.RowState = DataRowState.Unchanged Then
            _row.SetModified()
        End If

        OnPropertyChanged(ReaderNameEventArgs)
    End Sub

    ''' <summary>
    ''' A Present3 change marks this reader's row Modified, but only from Unchanged, since
    ''' SetModified is valid only there. The change is then relayed with the original sender.
    ''' </summary>
    Private Sub ItemWasChanged(ByVal sender As Object)
        If _row.RowState = DataRowState.Unchanged Then
            _row.SetModified()
        End If
        RaiseEvent ItemChanged(sender)

    End Sub
End Class
