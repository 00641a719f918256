' Wraps one DataRow that holds a door group's on and off reader schedule modes for one time zone.
' The modes live in fields that mirror the row's TimeZoneOnMode and TimeZoneOffMode columns, with
' DBNull read as NoMode. The property setters check data annotations and keep both modes equal
' under the all-day time zone, and the indexer adds cross-field rules that Validate reports. Edits
' reach the row only in PreSave, which Save runs when WasModified finds a difference. Save then
' writes the row through the DAL and records a system transaction from the property history.
' AcceptChanges or RejectChanges then settle both the row and any pending transaction records.
Imports Valvivio.Enums
Imports System.ComponentModel
Imports System.ComponentModel.DataAnnotations
Imports System.Text
Imports System.Data.Common

''' <summary>
''' Identity is the pair of parent door group ID and time zone ID, as the Equals overloads and
''' GetHashCode show, not the row itself.
''' </summary>
Public Class BestDoorGroupScheduleMode
    Inherits UniqueBase
    ''' <summary>
    ''' Mirrors the row's TimeZone_ID column. It is reloaded from the row in InitializeInnerMembers
    ''' and RejectChanges, and the mode setters and the indexer compare it with the all-day time
    ''' zone ID.
    ''' </summary>
    Private _timeZoneID As Guid ' selectable (saved in database)
    ''' <summary>
    ''' Filled lazily by the TimeZone getter, or set directly by the TimeZone setter and the
    ''' new-record constructor.
    ''' </summary>
    Private _timeZone As TimeZone ' selectable 
    ''' <summary>
    ''' In-memory mode that can differ from the row until PreSave copies it across; WasModified
    ''' detects edits through that difference.
    ''' </summary>
    Private _timeZoneOnMode As BestReaderScheduleModes
    Private _timeZoneOffMode As BestReaderScheduleModes
    Private _wasModified As Boolean
    ''' <summary>
    ''' Never created in this class, only saved, accepted or rejected. When set, SystemLogging saves
    ''' it instead of building a record from property history.
    ''' </summary>
    Private _deletedSystemTransaction As SystemTransaction = Nothing
    ''' <summary>
    ''' Record created by Save or SystemLogging. Any earlier one is rejected before a new one is
    ''' made, so only one stays pending until an accept or reject call clears it.
    ''' </summary>
    Private _savedSystemTransaction As SystemTransaction = Nothing
    ''' <summary>
    ''' Built once per instance and reused by the setters; MemberName picks which property's
    ''' attributes Validator checks.
    ''' </summary>
    Private TimeZoneOnModeValidationContext = New ValidationContext(Me, Nothing, Nothing) With {.MemberName = "TimeZoneOnMode"}
    Private TimeZoneOffModeValidationContext = New ValidationContext(Me, Nothing, Nothing) With {.MemberName = "TimeZoneOffMode"}
    Private TimeZoneValidationContext = New ValidationContext(Me, Nothing, Nothing) With {.MemberName = "TimeZone"}
    ''' <summary>
    ''' Shared instances reused for every notification of the same property.
    ''' </summary>
    Protected Shared ReadOnly TimeZoneOnModeEventArgs As New PropertyChangedEventArgs("TimeZoneOnMode")
    Protected Shared ReadOnly TimeZoneOffModeEventArgs As New PropertyChangedEventArgs("TimeZoneOffMode")
    Protected Shared ReadOnly TimeZoneEventArgs As New PropertyChangedEventArgs("TimeZone")

    <Required(ErrorMessageResourceName:="RequiredTimeZoneMode", ErrorMessageResourceType:=GetType(My.Resources.DataValidation))>
    <EnumDataType(GetType(BestReaderScheduleModes), ErrorMessageResourceName:="RequiredTimeZoneMode", ErrorMessageResourceType:=GetType(My.Resources.DataValidation))>
    Public Property TimeZoneOnMode As BestReaderScheduleModes
        Get
            Return _timeZoneOnMode
        End Get
        Set(value As BestReaderScheduleModes)

            ' Throws ValidationException before any state changes if the value fails the Required
            ' or EnumDataType attributes.
            Validator.ValidateProperty(value, TimeZoneOnModeValidationContext)
            ' Assigning the current value again raises no events.
            If value <> _timeZoneOnMode Then
                _timeZoneOnMode = value
                ' Under the all-day time zone the off mode follows the on mode, because the off
                ' setter refuses direct changes there. For example, setting on to mode X also
                ' makes off X.
                If Equals(DAL.TimeZone.AllDayTimeZoneID, _timeZoneID) Then
                    _timeZoneOffMode = value
                End If
                ' Both events are raised because each property's mismatch rule in the indexer
                ' depends on both modes.
                OnPropertyChanged(TimeZoneOnModeEventArgs)
                OnPropertyChanged(TimeZoneOffModeEventArgs)
            End If
        End Set
    End Property
    <Required(ErrorMessageResourceName:="RequiredTimeZoneMode", ErrorMessageResourceType:=GetType(My.Resources.DataValidation))>
    <EnumDataType(GetType(BestReaderScheduleModes), ErrorMessageResourceName:="RequiredTimeZoneMode", ErrorMessageResourceType:=GetType(My.Resources.DataValidation))>
    Public Property TimeZoneOffMode As BestReaderScheduleModes
        Get
            Return _timeZoneOffMode
        End Get
        Set(value As BestReaderScheduleModes)
            ' Under the all-day time zone the off mode can change only through TimeZoneOnMode; any
            ' direct assignment throws, even one equal to the current value.
            If Equals(DAL.TimeZone.AllDayTimeZoneID, _timeZoneID) Then
                Throw New ArgumentException(GetDataValidationResource("InvalidAllDayScheduleOffMode"))
            Else
                Validator.ValidateProperty(value, TimeZoneOffModeValidationContext)
                ' Unlike the on setter there is no equality check, so events fire even when the
                ' value is unchanged.
                _timeZoneOffMode = value
                OnPropertyChanged(TimeZoneOffModeEventArgs)
                OnPropertyChanged(TimeZoneOnModeEventArgs)
            End If
        End Set
    End Property
    Friend ReadOnly Property TimeZoneID As Guid
        Get
            Return _timeZoneID
        End Get
    End Property

    Public Property TimeZone As TimeZone
        Get
            ' Resolved on first read from ApplicationSettings.TimeZones by the row's ID. If
            ' nothing matches, the getter returns Nothing and the lookup runs again on the next
            ' read.
            If _timeZone Is Nothing AndAlso Not IsDBNull(_row("TimeZone_ID")) Then
                _timeZone = ApplicationSettings.TimeZones.Where(Function(x) Equals(x.ID, _row("TimeZone_ID"))).FirstOrDefault
            End If
            Return _timeZone
        End Get
        Set(value As TimeZone)
            ' The history entry holds the previous time zone, because the getter runs before the
            ' field is replaced. The value must not be Nothing, since value.ID dereferences it.
            _propertyHistory.Add("TimeZone", TimeZone, Me, False, "", True, Nothing)
            _timeZone = value
            _timeZoneID = value.ID
            ' TimeZone here reads the field just assigned, so the column receives value.ID.
            _row("TimeZone_ID") = TimeZone.ID
            OnPropertyChanged(TimeZoneEventArgs)
        End Set
    End Property
    Public Overrides ReadOnly Property WasModified As Boolean
        Get
            ' Deleted and detached rows always count as modified, so Save writes new rows and
            ' deletions without comparing values.
            If _row.RowState = DataRowState.Deleted Or _row.RowState = DataRowState.Detached Then
                _wasModified = True
            End If
            ' Otherwise the fields are compared with the row's current columns, with DBNull read
            ' as NoMode. For example, a field holding mode A against a DBNull column (NoMode)
            ' gives True. Once True, the flag stays set until AcceptChanges or RejectChanges
            ' clears it.
            If _wasModified = False AndAlso _row.RowState <> DataRowState.Deleted Then
                If _row.HasVersion(DataRowVersion.Original) Then
                    Dim treeTimeZoneOnMode As BestReaderScheduleModes = If(IsDBNull(_row("TimeZoneOnMode")), BestReaderScheduleModes.NoMode, CInt(_row("TimeZoneOnMode")))
                    Dim treeTimeZoneOffMode As BestReaderScheduleModes = If(IsDBNull(_row("TimeZoneOffMode")), BestReaderScheduleModes.NoMode, CInt(_row("TimeZoneOffMode")))


                    If _timeZoneOnMode <> treeTimeZoneOnMode Then
                        _wasModified = True
                    End If
                    If _timeZoneOffMode <> treeTimeZoneOffMode Then
                        _wasModified = True
                    End If
                End If
            End If

            Return _wasModified
        End Get
    End Property
    ''' <summary>
    ''' Returns every validation message for the named property, one per line, or an empty string
    ''' when there are none.
    ''' </summary>
    Default Public Overrides ReadOnly Property Item(propertyName As String) As String
        Get
            Dim result As String = String.Empty
            Try
                ' First runs the property's data annotation attributes and joins every resulting
                ' message.
                Dim results As New List(Of ValidationResult)
                Dim context As New ValidationContext(Me, Nothing, Nothing)
                context.MemberName = propertyName
                ' An unknown name gives no descriptor; TryValidateProperty then throws
                ' ArgumentException for the missing member, which the catch below swallows,
                ' leaving the result empty.
                Dim descriptor As PropertyDescriptor = TypeDescriptor.GetProperties(Me)(propertyName)
                Validator.TryValidateProperty(If(descriptor Is Nothing, Nothing, descriptor.GetValue(Me)), context, results)
                If results.Count > 0 Then
                    Dim errorMessage As New StringBuilder
                    For Each itemResult As ValidationResult In results
                        errorMessage.AppendLine(itemResult.ErrorMessage)
                    Next
                    result = errorMessage.ToString
                End If
            Catch ex As ArgumentException
                ' Unknown column
            End Try

            ' The cross-field rules run only when the attribute checks produced no message.
            If String.IsNullOrEmpty(result) Then
                ' Both sides are lowercased, so the match ignores case.
                Select Case propertyName.ToLower
                    Case "TimeZoneOnMode".ToLower
                        ' For an ordinary time zone, exactly one mode being NoMode is an error;
                        ' both set, or both NoMode, passes. For example, on = X with off = NoMode
                        ' yields the mismatch message.
                        If Not Equals(DAL.TimeZone.AllDayTimeZoneID, TimeZoneID) Then
                            If Not TimeZoneOnMode = BestReaderScheduleModes.NoMode And TimeZoneOffMode = BestReaderScheduleModes.NoMode Or TimeZoneOnMode = BestReaderScheduleModes.NoMode And Not TimeZoneOffMode = BestReaderScheduleModes.NoMode Then
                                ' The message is prefixed with the time zone's name, which the
                                ' TimeZone getter resolves.
                                result = String.Format("({0}) {1}", TimeZone.Name, GetDataValidationResource("TimeZoneReaderModesUsageMismatch"))
                            End If
                        ElseIf Not TimeZoneOnMode = TimeZoneOffMode Then
                            result = String.Format("({0}) {1}", TimeZone.Name, GetDataValidationResource("AllDayTimeZoneReaderModesUsageMismatch"))
                        End If
                    Case "TimeZoneOffMode".ToLower
                        If Not Equals(DAL.TimeZone.AllDayTimeZoneID, TimeZoneID) Then
                            ' Repeats the on-mode rule, so both properties report the same message
                            ' for the same pair.
                            If Not TimeZoneOnMode = BestReaderScheduleModes.NoMode And TimeZoneOffMode = BestReaderScheduleModes.NoMode Or TimeZoneOnMode = BestReaderScheduleModes.NoMode And Not TimeZoneOffMode = BestReaderScheduleModes.NoMode Then
                                result = String.Format("({0}) {1}", TimeZone.Name, GetDataValidationResource("TimeZoneReaderModesUsageMismatch"))
                            End If
                        ElseIf Not TimeZoneOnMode = TimeZoneOffMode Then
                            result = String.Format("({0}) {1}", TimeZone.Name, GetDataValidationResource("AllDayTimeZoneReaderModesUsageMismatch"))
                        End If
                    Case Else
                        ' Any other property falls through to the base class rules.
                        result = MyBase.Item(propertyName)
                End Select
            End If

            Return result
        End Get
    End Property
    ''' <summary>
    ''' Wraps an existing row; the fields are loaded from its columns.
    ''' </summary>
    Protected Friend Sub New(row As DataRow, parent As BestDoorGroup)
        MyBase.New(row, parent)
        InitializeInnerMembers()
    End Sub
    Protected Friend Sub New(parent As BestDoorGroup, tz As TimeZone)
        ' New record: the DAL builds the row from the parent and time zone IDs. Parent is assigned
        ' here because this base constructor call receives no parent.
        MyBase.New(DAL.BestDoorGroupScheduleMode.Create(parent.ID, tz.ID))
        Me.Parent = parent
        Me._timeZone = tz
        Me._timeZoneID = tz.ID
        ' Both columns start as DBNull, so both fields start as NoMode.
        Me._row("TimeZoneOnMode") = DBNull.Value
        Me._row("TimeZoneOffMode") = DBNull.Value
        InitializeInnerMembers()
    End Sub

    ''' <summary>
    ''' Maps DBNull to NoMode and casts any other value to the enum; the same mapping is used
    ''' everywhere the class reads a mode column.
    ''' </summary>
    Private Sub InitializeInnerMembers()

        If IsDBNull(_row("TimeZoneOnMode")) Then
            Me._timeZoneOnMode = BestReaderScheduleModes.NoMode
        Else
            Me._timeZoneOnMode = CInt(_row("TimeZoneOnMode"))
        End If

        If IsDBNull(_row("TimeZoneOffMode")) Then
            Me._timeZoneOffMode = BestReaderScheduleModes.NoMode
        Else
            Me._timeZoneOffMode = CInt(_row("TimeZoneOffMode"))
        End If
        Me._timeZoneID = _row("TimeZone_ID")
    End Sub
    ''' <summary>
    ''' Copies each field into its column only where it differs from the row, writing DBNull for
    ''' NoMode to match how the columns are read back. Each difference adds a history entry holding
    ''' the old column value and sets the modified flag. Deleted rows skip everything, including the
    ''' base PreSave.
    ''' </summary>
    Friend Overrides Sub PreSave()
        Dim rowState As DataRowState = _row.RowState
        If rowState <> DataRowState.Deleted Then
            Dim treeTimeZoneOnMode As BestReaderScheduleModes
            If IsDBNull(_row("TimeZoneOnMode")) Then
                treeTimeZoneOnMode = BestReaderScheduleModes.NoMode
            Else
                treeTimeZoneOnMode = CInt(_row("TimeZoneOnMode"))
            End If
            Dim treeTimeZoneOffMode As BestReaderScheduleModes
            If IsDBNull(_row("TimeZoneOffMode")) Then
                treeTimeZoneOffMode = BestReaderScheduleModes.NoMode
            Else
                treeTimeZoneOffMode = CInt(_row("TimeZoneOffMode"))
            End If

            If treeTimeZoneOnMode <> Me._timeZoneOnMode Then
                _propertyHistory.Add("TimeZoneOnMode", treeTimeZoneOnMode, Me, False, "", True, Nothing)
                If Me._timeZoneOnMode = BestReaderScheduleModes.NoMode Then
                    _row("TimeZoneOnMode") = DBNull.Value
                Else
                    _row("TimeZoneOnMode") = Me._timeZoneOnMode
                End If
                _wasModified = True
            End If
            If treeTimeZoneOffMode <> Me._timeZoneOffMode Then
                _propertyHistory.Add("TimeZoneOffMode", treeTimeZoneOffMode, Me, False, "", True, Nothing)
                If Me._timeZoneOffMode = BestReaderScheduleModes.NoMode Then
                    _row("TimeZoneOffMode") = DBNull.Value
                Else
                    _row("TimeZoneOffMode") = Me._timeZoneOffMode
                End If
                _wasModified = True
            End If
            MyBase.PreSave()
        End If


    End Sub

    Protected Friend Overloads Sub Save(transaction As DbTransaction)
        ' Nothing happens unless WasModified reports a change. PreSave runs first because it
        ' writes the columns that the state checks below depend on.
        If WasModified Then
            PreSave()
            ' Marks the row Modified so the DAL save still writes it even when PreSave changed no
            ' column.
            If _row.RowState = DataRowState.Unchanged Then
                _row.SetModified()
            End If
            ' The log type comes from the row state on entry: Detached gives Created, Deleted
            ' gives Deleted, and anything else gives Updated. It is read before the DAL calls
            ' below.
            Dim sysTranType As SystemTransactionType
            If _row.RowState = DataRowState.Detached Then
                sysTranType = SystemTransactionType.Created
            ElseIf _row.RowState = DataRowState.Deleted Then
                sysTranType = SystemTransactionType.Deleted
            Else
                sysTranType = SystemTransactionType.Updated
            End If
            ' Rolls back a record left by an earlier Save that was never accepted, so a repeated
            ' save does not log twice.
            If Not _savedSystemTransaction Is Nothing Then
                _savedSystemTransaction.RejectChanges()
            End If

            ' A deleted row is saved without being added again.
            If _row.RowState <> DataRowState.Deleted Then
                DAL.BestDoorGroupScheduleMode.Add(_row)
            End If
            DAL.BestDoorGroupScheduleMode.Save(_row, transaction)

            ' Logs only when PreSave or the TimeZone setter recorded history. The summary names
            ' the parent door group and the time zone.
            If _propertyHistory.Count > 0 Then
                Dim summary As String = String.Format("Reader Mode Changed for Door Group ({0}) using Schedule ({1})", CType(Me.Parent, BestDoorGroup).Name, TimeZone.Name)
                _savedSystemTransaction = PropertyHistory.CreateSystemTransaction(sysTranType, New List(Of Object)({Me}), _propertyHistory, Nothing, summary, "Reader Mode")
                Me._savedSystemTransaction.Save(transaction)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Commits the row through the DAL unless it is detached, accepts any pending records, then
    ''' clears history and the modified flag. The next WasModified check then compares against the
    ''' new baseline.
    ''' </summary>
    Friend Sub AcceptChanges()
        If _row.RowState <> DataRowState.Detached Then
            DAL.BestDoorGroupScheduleMode.AcceptChanges(_row)
        End If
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

    ''' <summary>
    ''' Only marks the row through the DAL; a later Save sees the Deleted state and logs it as a
    ''' deletion.
    ''' </summary>
    Protected Friend Overrides Sub Delete()
        DAL.BestDoorGroupScheduleMode.Delete(_row)
    End Sub

    ''' <summary>
    ''' After the base rejection, clears history and rolls back pending records. Then, unless the
    ''' row is detached, it reloads the fields and time zone ID from the row and raises every change
    ''' event so bindings show the restored values.
    ''' </summary>
    Public Overrides Sub RejectChanges()
        MyBase.RejectChanges()
        _propertyHistory.Clear()
        If Not _savedSystemTransaction Is Nothing Then
            _savedSystemTransaction.RejectChanges()
            _savedSystemTransaction = Nothing
        End If
        If Not _deletedSystemTransaction Is Nothing Then
            _deletedSystemTransaction.RejectChanges()
            _deletedSystemTransaction = Nothing
        End If
        If Not _row.RowState = DataRowState.Detached Then
            Me._timeZoneOnMode = If(IsDBNull(_row("TimeZoneOnMode")), BestReaderScheduleModes.NoMode, CInt(_row("TimeZoneOnMode")))
            Me._timeZoneOffMode = If(IsDBNull(_row("TimeZoneOffMode")), BestReaderScheduleModes.NoMode, CInt(_row("TimeZoneOffMode")))
            Me._timeZoneID = _row("TimeZone_ID")
            RaisePropertyChangedEvents()
        End If
        _wasModified = False

    End Sub
    ''' <summary>
    ''' Runs the opposite way from PreSave: where a field differs from the row, the field takes the
    ''' row's value and raises its own event. A row whose original version is newer than
    ''' maxRowVersion first raises all change events.
    ''' </summary>
    Protected Friend Overrides Sub CheckForChanges(maxRowVersion As Long)
        Try
            'If we are using sync then we have to handle detecting if the row has been changed by a sync
            If Not IsNew AndAlso OriginalRowVersion > maxRowVersion Then
                MyBase.RaisePropertyChangedEvents()
            End If

            If _row.RowState <> DataRowState.Deleted AndAlso _row.HasVersion(DataRowVersion.Original) Then
                Dim treeTimeZoneOnMode As BestReaderScheduleModes = If(IsDBNull(_row("TimeZoneOnMode")), BestReaderScheduleModes.NoMode, CInt(_row("TimeZoneOnMode")))
                Dim treeTimeZoneOffMode As BestReaderScheduleModes = If(IsDBNull(_row("TimeZoneOffMode")), BestReaderScheduleModes.NoMode, CInt(_row("TimeZoneOffMode")))
                If Me._timeZoneOnMode <> treeTimeZoneOnMode Then
                    Me._timeZoneOnMode = If(IsDBNull(_row("TimeZoneOnMode")), BestReaderScheduleModes.NoMode, CInt(_row("TimeZoneOnMode")))
                    OnPropertyChanged(TimeZoneOnModeEventArgs)
                End If
                If Me._timeZoneOffMode <> treeTimeZoneOffMode Then
                    Me._timeZoneOffMode = If(IsDBNull(_row("TimeZoneOffMode")), BestReaderScheduleModes.NoMode, CInt(_row("TimeZoneOffMode")))
                    OnPropertyChanged(TimeZoneOffModeEventArgs)
                End If
            End If

        Catch ex As VersionNotFoundException
            'I cant find a way to stop this exception from happening otherwise
        End Try
    End Sub
    ''' <summary>
    ''' Runs the base checks, then the indexer's on-mode rule. That rule yields the same text as the
    ''' off-mode rule, so one error is recorded against both properties. The result is False
    ''' whenever the list holds any entry, including entries already present on entry.
    ''' </summary>
    Public Overrides Function Validate(validationErrors As List(Of ValvivioValidationError)) As Boolean
        MyBase.Validate(validationErrors)
        Dim modeOnError As String = Me.Item("TimeZoneOnMode")
        Dim modeOffError As String = Me.Item("TimeZoneOffMode")
        If Not String.IsNullOrEmpty(modeOnError) Then
            validationErrors.Add(New ValvivioValidationError(Me, {"TimeZoneOnMode", "TimeZoneOffMode"}, modeOnError))
        End If
        Return validationErrors.Count = 0
    End Function
    ''' <summary>
    ''' Writes only a system transaction, not the row. A pending deletion record takes precedence
    ''' over property history, and with neither present nothing is saved. Any earlier saved record
    ''' is rejected first.
    ''' </summary>
    Friend Sub SystemLogging(transaction As DbTransaction)
        Dim sysTranType As SystemTransactionType
        If _row.RowState = DataRowState.Detached Then
            sysTranType = SystemTransactionType.Created
        ElseIf _row.RowState = DataRowState.Deleted Then
            sysTranType = SystemTransactionType.Deleted
        Else
            sysTranType = SystemTransactionType.Updated
        End If
        If Not _savedSystemTransaction Is Nothing Then
            _savedSystemTransaction.RejectChanges()
        End If
        If _deletedSystemTransaction Is Nothing AndAlso _propertyHistory.Count > 0 Then
            Me._savedSystemTransaction = PropertyHistory.CreateSystemTransaction(sysTranType, New List(Of Object)({Me}), _propertyHistory, Nothing, "", "")
            Me._savedSystemTransaction.Save(transaction)
        ElseIf Not _deletedSystemTransaction Is Nothing Then
            _deletedSystemTransaction.Save(transaction)
        End If
    End Sub
    ''' <summary>
    ''' Settles the pending records and history without touching the row or the modified flag.
    ''' </summary>
    Friend Sub SystemLoggingAccept()
        _propertyHistory.Clear()
        If Not _savedSystemTransaction Is Nothing Then
            _savedSystemTransaction.AcceptChanges()
            _savedSystemTransaction = Nothing
        End If
        If Not _deletedSystemTransaction Is Nothing Then
            _deletedSystemTransaction.AcceptChanges()
            _deletedSystemTransaction = Nothing

        End If
    End Sub
    ''' <summary>
    ''' Rolls back the pending records and clears history; the row and fields are left as they are.
    ''' </summary>
    Friend Sub SystemLoggingReject()
        _propertyHistory.Clear()
        If Not _savedSystemTransaction Is Nothing Then
            _savedSystemTransaction.RejectChanges()
            _savedSystemTransaction = Nothing
        End If
        If Not _deletedSystemTransaction Is Nothing Then
            _deletedSystemTransaction.RejectChanges()
            _deletedSystemTransaction = Nothing
        End If
    End Sub
    ''' <summary>
    ''' Swaps in a replacement row. With keepChanges, field values that differ from the new row are
    ''' written into it first; without it, field edits are lost because the fields reload from the
    ''' new row below. No change events are raised.
    ''' </summary>
    Friend Sub ReplaceRow(row As DataRow, keepChanges As Boolean)
        If keepChanges Then
            If _timeZoneOffMode <> If(IsDBNull(row("TimeZoneOffMode")), BestReaderScheduleModes.NoMode, CInt(row("TimeZoneOffMode"))) Then
                row("TimeZoneOffMode") = _timeZoneOffMode
            End If
            If _timeZoneOnMode <> If(IsDBNull(row("TimeZoneOnMode")), BestReaderScheduleModes.NoMode, CInt(row("TimeZoneOnMode"))) Then
                row("TimeZoneOnMode") = _timeZoneOnMode
            End If

        End If
        _timeZoneOffMode = If(IsDBNull(row("TimeZoneOffMode")), BestReaderScheduleModes.NoMode, CInt(row("TimeZoneOffMode")))
        _timeZoneOnMode = If(IsDBNull(row("TimeZoneOnMode")), BestReaderScheduleModes.NoMode, CInt(row("TimeZoneOnMode")))
        _row = row
    End Sub

    ''' <summary>
    ''' When r carries this record's ID, the current row is removed from its table and r takes its
    ''' place. The mode fields are not reloaded from r.
    ''' </summary>
    Private Sub ModifiedRowDeleted(r As DataRow)
        If Equals(r("ID"), Me.ID) Then
            Me._row.Table.Rows.Remove(Me._row)
            Me._row = r

        End If
    End Sub

    ''' <summary>
    ''' Adds this class's three properties to the base notifications.
    ''' </summary>
    Protected Overrides Sub RaisePropertyChangedEvents()
        MyBase.RaisePropertyChangedEvents()
        OnPropertyChanged(TimeZoneOnModeEventArgs)
        OnPropertyChanged(TimeZoneOffModeEventArgs)
        OnPropertyChanged(TimeZoneEventArgs)
    End Sub
    ''' <summary>
    ''' Two instances for the same parent and time zone are equal whatever their row contents. Both
    ''' time zones must resolve, since TimeZone.ID is read on each side.
    ''' </summary>
    Public Overloads Function Equals(other As BestDoorGroupScheduleMode) As Boolean
        If other Is Nothing Then Return False
        Return (Equals(Parent.id, other.Parent.id) AndAlso Equals(Me.TimeZone.ID, other.TimeZone.ID))
    End Function
    ''' <summary>
    ''' Same identity rule as the typed overload; any object that is not this type is unequal.
    ''' </summary>
    Public Overloads Overrides Function Equals(other As Base) As Boolean
        If Not TypeOf (other) Is BestDoorGroupScheduleMode Then Return False
        Return (Equals(Parent.id, CType(other, BestDoorGroupScheduleMode).Parent.id) AndAlso Equals(Me.TimeZone.ID, CType(other, BestDoorGroupScheduleMode).TimeZone.ID))
    End Function

    Public Overrides Function Equals(other As Object) As Boolean
        If Not TypeOf (other) Is BestDoorGroupScheduleMode Then Return False
        Return (Equals(Parent.id, CType(other, BestDoorGroupScheduleMode).Parent.id) AndAlso Equals(Me.TimeZone.ID, CType(other, BestDoorGroupScheduleMode).TimeZone.ID))
    End Function

    ''' <summary>
    ''' XOR of the same two IDs that Equals compares, so equal instances hash alike.
    ''' </summary>
    Public Overrides Function GetHashCode() As Integer
        Return Me.TimeZone.ID.GetHashCode Xor Parent.ID.GetHashCode
    End Function
    ''' <summary>
    ''' Delegates to Equals, so base1 must not be Nothing.
    ''' </summary>
    Public Shared Operator =(base1 As BestDoorGroupScheduleMode, base2 As BestDoorGroupScheduleMode) As Boolean
        Return base1.Equals(base2)
    End Operator
    Public Shared Operator <>(base1 As BestDoorGroupScheduleMode, base2 As BestDoorGroupScheduleMode) As Boolean
        Return Not base1.Equals(base2)
    End Operator

    ''' <summary>
    ''' Passes straight through to the base implementation.
    ''' </summary>
    Protected Overrides Sub OnPropertyChanged(e As PropertyChangedEventArgs)
        MyBase.OnPropertyChanged(e)
    End Sub

End Class
